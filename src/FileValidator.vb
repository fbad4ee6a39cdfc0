''' <summary>
''' Checks an identifier file named by the user: -1 when no name was given, 1 when no such file
''' exists, 0 when it can be read.
''' </summary>
Module FileValidator
    Public Function Validate(path As String) As Integer
        If path = String.Empty Then Return -1
        If Not IO.File.Exists(path) Then Return 1
        Return 0
    End Function

    ''' <summary> Same check; on 0 the file's bytes are read into bytes. </summary>
    Public Function Validate(path As String, ByRef bytes As Byte()) As Integer
        Validate = Validate(path)
        If Validate = 0 Then bytes = IO.File.ReadAllBytes(path)
    End Function
End Module
