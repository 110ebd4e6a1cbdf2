Imports System.Web
Imports HelpersAutoprov

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets its own database, filled as the shop would, and the request of a licensing page.
''' </summary>
Public Module Fixture

  ''' <summary>
  ''' A fresh database and the request with this query; returns what the response writes.
  ''' </summary>
  Public Function NewRequest(query As String) As IO.StringWriter
    DB.FileName = IO.Path.GetTempFileName
    Dim output As New IO.StringWriter
    AppDomain.CurrentDomain.SetData(".appPath", Environment.CurrentDirectory)
    AppDomain.CurrentDomain.SetData(".appVPath", "/")
    HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/license.aspx", query), New HttpResponse(output))
    Return output
  End Function

  ''' <summary>
  ''' A scheme with its params as "name=value".
  ''' </summary>
  Public Sub AddScheme(guid As String, isBrand As Boolean, ParamArray params() As String)
    DB.Execute("INSERT INTO Schemes (GUID, IsBrand) VALUES (@p0, @p1)", guid, isBrand)
    For Each param In params
      DB.Execute("INSERT INTO SchemeParams (SchemeGUID, Name, Value) VALUES (@p0, @p1, @p2)", guid, Split(param, "=", 2)(0), Split(param, "=", 2)(1))
    Next
  End Sub

  Public Sub AddKey(licenseKey As String, Optional schemeGUID As String = "S1", Optional brandID As Integer = 12, Optional licenses As Integer = 2,
                    Optional isActive As Boolean = True, Optional validDays As Integer = 30, Optional isTestKey As Boolean = False, Optional shopArticleGUID As String = "")
    DB.Execute("INSERT INTO LicensingCodes VALUES (@p0, 'C1', 'Ada', 'Lovelace', 'Engines Ltd', @p1, @p2, @p3, @p4, @p5, @p6, @p7, 'INV-1', @p8)",
               licenseKey, schemeGUID, brandID, shopArticleGUID, isTestKey, isActive, Date.Today, Date.Today.AddDays(validDays), licenses)
  End Sub

  Public Sub AddPhone(licenseKey As String, licID As String, Optional status As AutoprovLibs.Enums.PhoneStatus = 0, Optional phoneIdGUID As String = Nothing)
    DB.Execute("INSERT INTO LicensingCodesPhoneIDs (PhoneIdGUID, LicenseKey, LicID, PhoneStatus) VALUES (@p0, @p1, @p2, @p3)", If(phoneIdGUID, Guid.NewGuid.ToString), licenseKey, licID, status)
  End Sub

  ''' <summary>
  ''' Activates key K1 for machine M1 through the licensing page's helper: status, license file lines, error.
  ''' </summary>
  Public Function Activate() As (AutoprovLibs.Enums.ResponseStatus, String(), String)
    Dim result As AutoprovLibs.Enums.ResponseStatus, apr() As Byte = Nothing, [error] = ""
    Call New HelpersLicensing_2015.DoAction(7).GenerateKeyAPR("K1", New Date(2015, 3, 7, 14, 5, 9), 0, True, "M1", "", "", result, apr, [error])
    Return (result, Lines(apr), [error])
  End Function

  ''' <summary>
  ''' A template file with these lines.
  ''' </summary>
  Public Function Template(ParamArray lines() As String) As String
    Dim path = IO.Path.GetTempFileName
    IO.File.WriteAllLines(path, lines)
    Return path
  End Function

  ''' <summary>
  ''' What the client does with an encrypted SoftphoneApi document; "" when the key is wrong.
  ''' </summary>
  Public Function Decrypt(cipherText As String, key As String) As String
    Try
      Dim data = Convert.FromBase64String(cipherText)
      Using aes = System.Security.Cryptography.Aes.Create
        aes.Key = System.Security.Cryptography.SHA256.Create.ComputeHash(Text.Encoding.UTF8.GetBytes(key))
        aes.IV = data.Take(16).ToArray
        Return Text.Encoding.UTF8.GetString(aes.CreateDecryptor.TransformFinalBlock(data, 16, data.Length - 16))
      End Using
    Catch ex As System.Security.Cryptography.CryptographicException
      Return ""
    End Try
  End Function

  Public Function Lines(buffer() As Byte) As String()
    Return Split(Text.Encoding.UTF8.GetString(If(buffer, {})), vbCrLf)
  End Function

End Module
