Module Checksums
    ''' <summary>
    ''' CRC-32 over count bytes from offset, most significant bit first: polynomial 04C11DB7,
    ''' initial value all ones, no reflection and no final XOR.
    ''' </summary>
    Public Function ComputeCrcMsb(buffer As Byte(), offset As Integer, count As Integer) As UInteger
        Dim crc As UInteger = &HFFFFFFFFUI
        For index As Integer = offset To offset + count - 1
            crc = crc Xor (CUInt(buffer(index)) << 24)
            For bit As Integer = 1 To 8
                If (crc And &H80000000UI) <> 0 Then
                    crc = (crc << 1) Xor &H4C11DB7UI
                Else
                    crc = crc << 1
                End If
            Next
        Next
        Return crc
    End Function
End Module
