''' <summary>
''' Stand-in for the program's hidden-string decoder. It decodes nothing: each id comes back as its
''' own text, the same on every call, so a peer can tell the commands apart.
''' </summary>
Module StringDecryptor
    Public Function DecodeString(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
