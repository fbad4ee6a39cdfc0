''' <summary>
''' Stand-in for the readers of MainForm2's encoded images. It decodes nothing and reads the bytes
''' as they stand.
''' </summary>
Module EncodedImage
    Public Function ReadEncodedByte(data As Byte(), offset As UInteger) As Byte
        Return data(offset)
    End Function

    Public Sub CopyEncoded(data As Byte(), offset As UInteger, count As Integer, buffer As Byte())
        Array.Copy(data, offset, buffer, 0, count)
    End Sub
End Module
