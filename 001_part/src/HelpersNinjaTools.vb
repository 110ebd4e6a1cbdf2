Public Class HelpersNinjaTools

  ''' <summary>
  ''' The license file: the template's "name=value" lines, each param replacing the line of its
  ''' name or added after them. On failure [error] says why and the buffer is empty.
  ''' </summary>
  Public Shared Function GenerateKeyBuffer(ByRef [error] As String, flags As Integer, templateFile As String, params As String, password As String) As Byte()
    Try
      Dim lines As New List(Of String)(IO.File.ReadAllLines(templateFile))
      For Each param In Split(params, vbCrLf)
        If param = "" Then Continue For
        Dim name = Split(param, "=")(0) & "="
        lines.RemoveAll(Function(x) x.StartsWith(name))
        lines.Add(param)
      Next
      Return Text.Encoding.UTF8.GetBytes(Join(lines.ToArray, vbCrLf))
    Catch ex As Exception
      [error] = ex.Message
      Return New Byte() {}
    End Try
  End Function

  ''' <summary>
  ''' AES with the SHA-256 of key as its key; Base64 of the IV followed by the cipher text.
  ''' </summary>
  Public Shared Function EncryptString(plainText As String, key As String) As String
    Using aes = Security.Cryptography.Aes.Create
      aes.Key = Security.Cryptography.SHA256.Create.ComputeHash(Text.Encoding.UTF8.GetBytes(key))
      Dim data = Text.Encoding.UTF8.GetBytes(plainText)
      Return Convert.ToBase64String(aes.IV.Concat(aes.CreateEncryptor.TransformFinalBlock(data, 0, data.Length)).ToArray)
    End Using
  End Function

End Class
