Imports System.Web
Imports AutoprovLibs.v2017.Cloud
Imports Status = AutoprovLibs.Enums.ResponseStatus

Public Class CloudTests

  ''' <summary>
  ''' The License element of the cloud answer as name=value, and the decrypted SoftphoneAPI.
  ''' </summary>
  Private Function Answer(output As IO.StringWriter) As (Dictionary(Of String, String), String)
    ' The output is JSON: LicenseKey holds the XML, and SoftphoneAPI is decrypted with
    ' "session-1", the SessionID that both tests send.
    Dim json = New Script.Serialization.JavaScriptSerializer().DeserializeObject(output.ToString)
    Dim xml As New Xml.XmlDocument : xml.LoadXml(json("LicenseKey"))
    Return (xml.SelectSingleNode("//License").Attributes.Cast(Of Xml.XmlAttribute).ToDictionary(Function(x) x.Name, Function(x) x.Value), Decrypt(json("SoftphoneAPI"), "session-1"))
  End Function

  <Fact>
  Public Sub DoResponse_WritesTheRegisteredKeyAndItsRegisteredPhones()
    Dim output = NewRequest("SchemeGUID=S1&LicID=M1&SessionID=session-1&ParentWindow=TfrmLicenseSplash&libParams=Video;Chat")
    AddScheme("S1", False)
    ' M3 is unregistered, so RegisteredPhones is expected to be 2, counting only M1 and M2.
    AddKey("K1", licenses:=5) : AddPhone("K1", "M1") : AddPhone("K1", "M2") : AddPhone("K1", "M3", AutoprovLibs.Enums.PhoneStatus._PhoneStatus_1_Unregistered)
    Dim request As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

    HelpersLicensing_2015.Response.DoResponse(Status._9003_PhoneAlreadyRegistered, request, False, New HelpersLicensing_2015.DoAction(7).GetActivationKey("K1", "S1", "M1", "", ""),
                                              Response_Licensing.License.ActionType.Register, True, True, "")

    Dim license = Answer(output)
    ' The machine is licensed, so SDKLicensedFunctionality equals libParams. MachineID is the
    ' LicID M1, and ParentWindow "1" is TfrmLicenseSplash's value.
    Assert.Equal({"True", "K1", "C1", "True", "30", "5", "2", "True", "False", "Video;Chat", "M1", "1", "1031"},
                 {"Registered", "LicenseKey", "CustomerNumber", "IsActive", "ExpiryDays", "NumberOfLicenses", "RegisteredPhones", "ActionRegistrationSuccess", "ActionLicenseCheckSuccess", "SDKLicensedFunctionality", "MachineID", "ParentWindow", "LCID"}.Select(Function(x) license.Item1(x)))
    Assert.Contains("<Command Value=""ImportLicense"" SkipResetSettings=""1"" />", license.Item2)
  End Sub

  <Fact>
  Public Sub DoResponse_LeavesOutTheKeyOfAnUnregisteredMachine()
    ' M9 has no phone row under K1, which matches the 2291 status passed to DoResponse.
    Dim output = NewRequest("SchemeGUID=S1&LicID=M9&SessionID=session-1&libParams=Video;Chat")
    AddScheme("S1", False)
    AddKey("K1")
    Dim request As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

    HelpersLicensing_2015.Response.DoResponse(Status._2291_PhoneNotRegistered, request, False, New HelpersLicensing_2015.DoAction(7).GetActivationKey("K1", "S1", "M9", "", ""),
                                              Response_Licensing.License.ActionType.LicenseCheck, False, False, "")

    Dim license = Answer(output)
    ' No key data reaches the answer: ValidUntil is the default date through AprDate, ExpiryDays
    ' is clamped to 0 and the functionality is "Basic".
    Assert.Equal({"False", "False", "0001-01-01T00-00-00", "0", "True", "Basic"},
                 {"Registered", "IsActive", "ValidUntil", "ExpiryDays", "ActionLicenseCheckSuccess", "SDKLicensedFunctionality"}.Select(Function(x) license.Item1(x)))
    Assert.Contains("<Command Value=""ImportLicense"" />", license.Item2)
  End Sub

  <Theory>
  <InlineData(-3, 0)>
  <InlineData(10, 10)>
  Public Sub SetExpiryDays_CountsTheDaysLeft(validDays As Integer, expected As Integer)
    ' SetExpiryDays compares date parts only, so the time in Date.Now does not change the result;
    ' -3 days clamps to 0.
    Dim license As New Response_Licensing.License With {.ValidUntil = Date.Now.AddDays(validDays)}
    Tools.SetExpiryDays(license)

    Assert.Equal(expected, license.ExpiryDays)
  End Sub

End Class
