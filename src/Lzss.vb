''' <summary>
''' LZSS packer. Items go in groups of eight behind a flag byte whose bit i, lowest first, is 1 for
''' a literal byte and 0 for a two-byte reference: twelve bits of distance - 1, then four bits of
''' length - 3, so a reference copies 3 to 18 bytes from up to 4096 bytes back. A reference never
''' takes more room than its bytes, so 1024 bytes never pack past 1024 + 128 = 1152.
''' </summary>
Module Lzss
    Public Function Compress(raw As Byte(), count As Integer, packed As Byte()) As Integer
        Dim position As Integer = 0, outIndex As Integer = 0, flagIndex As Integer = 0, item As Integer = 8
        Do While position < count
            If item = 8 Then
                flagIndex = outIndex : packed(flagIndex) = 0 : outIndex += 1 : item = 0
            End If
            Dim bestLength As Integer = 0, bestDistance As Integer = 0
            For start As Integer = Math.Max(0, position - 4096) To position - 1
                Dim length As Integer = 0
                Do While length < 18 AndAlso position + length < count AndAlso raw(start + length) = raw(position + length)
                    length += 1
                Loop
                If length > bestLength Then bestLength = length : bestDistance = position - start
            Next
            If bestLength >= 3 Then
                packed(outIndex) = (bestDistance - 1) >> 4
                packed(outIndex + 1) = (((bestDistance - 1) And 15) << 4) Or (bestLength - 3)
                outIndex += 2 : position += bestLength
            Else
                packed(flagIndex) = packed(flagIndex) Or (1 << item)
                packed(outIndex) = raw(position)
                outIndex += 1 : position += 1
            End If
            item += 1
        Loop
        Return outIndex
    End Function
End Module
