' Hashes count bytes of data from offset with MD5, then builds the result string by formatting
' each digest byte in order with one shared format string.
Imports System.Security.Cryptography
Imports System.Text

Module Md5Hasher
  Public Function ComputeHashHex(data As Byte(), offset As Integer, count As Integer) As String
    Using hasher = MD5.Create()
      Dim hash = hasher.ComputeHash(data, offset, count)
      Dim sBuilder As New StringBuilder()
      For i As Integer = 0 To hash.Length - 1
          sBuilder.Append(hash(i).ToString(StringDecryptor.DecodeString(-338769221)))
      Next
      Return sBuilder.ToString()
    End Using
  End Function
End Module
