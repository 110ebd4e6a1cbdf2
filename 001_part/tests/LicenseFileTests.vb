Imports System.Web.Script.Serialization
Imports AutoprovLibs
Imports HelpersAutoprov
Imports Status = AutoprovLibs.Enums.ResponseStatus

''' <summary>
''' Exercises the building of license files and the JSON answers of the licensing page. Each test
''' gets a fresh database and request from the fixture and stores scheme S1, whose params point at
''' temporary template files, plus key K1. It then calls the helpers and checks either the lines of
''' the produced file or the decoded answer. Which template is read depends only on the params the
''' test inserts under the Wizard prefix. The tests share the fixture's process-wide request and
''' database file name, so they run one after another.
''' </summary>
Public Class LicenseFileTests

  ''' <summary>
  ''' Prefix of every scheme param that names a template file or an alternative-template setting;
  ''' joined with a name and "=" into the "name=value" form that AddScheme splits at the first "=".
  ''' </summary>
  Private Const Wizard = "\CompilerValue\License\Wizard\"

  ''' <summary>
  ''' NewRequest must come first because it points the database at a new file before any rows are
  ''' inserted. The query names scheme S1, machine M1 and version 5.1, which the log row in the
  ''' first test echoes back.
  ''' </summary>
  Private Function ActivateWith(isTestKey As Boolean, shopArticleGUID As String, ParamArray schemeParams() As String) As (Status, String(), String)
    NewRequest("SchemeGUID=S1&LicID=M1&SoftwareVersion=5.1")
    AddScheme("S1", False, schemeParams)
    AddKey("K1", isTestKey:=isTestKey, shopArticleGUID:=shopArticleGUID)
    ' Per-key param row; the first test expects it as the very last line of the file, after the
    ' lines derived from the scheme.
    DB.Execute("INSERT INTO LicensingCodesParams VALUES ('K1', '\Custom\Color', 'blue')")
    Return Activate()
  End Function

  <Fact>
  Public Sub GenerateKeyAPR_RegistersLogsAndBuildsTheLicenseFile()
    ' The template marks itself as a demo; the assertions expect its own line first and the demo
    ' flag rewritten to 0 for an activated key.
    Dim activation = ActivateWith(False, "", Wizard & "XKYFile=" & Template("\System\IsDemoVersion=1", "\Main=1"))

    Assert.Equal(Status._9001_RegisterOk, activation.Item1)
    ' The || concatenation joins key, machine, version and phone status into one string, so a
    ' single comparison checks all four; phone status 0 is expected for the newly registered
    ' machine.
    Assert.Equal("K1 M1 5.1 0", DB.Query("SELECT LicenseKey || ' ' || LicID || ' ' || SoftwareVersion || ' ' || PhoneStatus FROM LicenseLog").Rows(0)(0))
    ' The creation stamp comes from the fixed time Activate passes, 2015-03-07 14:05:09, written
    ' with dashes between the time parts.
    Assert.Equal({"\Main=1", "\System\IsDemoVersion=0", "\License\ActivationID=K1", "\License\CreatedAt=2015-03-07T14-05-09"}, activation.Item2.Take(4))
    Assert.Contains("\License\CompanyName=Engines Ltd", activation.Item2)
    ' The second-to-last line is added by the helper rather than taken from the template; the
    ' key's own param always closes the file.
    Assert.Equal({"\P2PEncryption\Enabled=1", "\Custom\Color=blue"}, activation.Item2.Skip(activation.Item2.Length - 2))
  End Sub

  <Theory>
  <InlineData(True, "A1", "\Trial=1")>
  <InlineData(False, "A2", "\Alternative1=1")>
  <InlineData(False, "A3", "\Alternative2=1")>
  <InlineData(False, "A4", "\Main=1")>
  Public Sub GenerateKeyAPR_ChoosesTheTemplate(isTestKey As Boolean, shopArticleGUID As String, expected As String)
    Dim activation = ActivateWith(isTestKey, shopArticleGUID, Wizard & "XKYFile=" & Template("\Main=1"), Wizard & "TrialPeriodXKYFile=" & Template("\Trial=1"),
                              Wizard & "AlternativeXKY_1Enabled=1", Wizard & "AlternativeXKY_1File=" & Template("\Alternative1=1"), Wizard & "AlternativeXKY_1GUIDS=A1;A2",
                              Wizard & "AlternativeXKY_2Enabled=1", Wizard & "AlternativeXKY_2File=" & Template("\Alternative2=1"), Wizard & "AlternativeXKY_2GUIDS=A3")

    Assert.Equal(expected, activation.Item2(0))
  End Sub

  ''' <summary>
  ''' An empty path and a path to a file that does not exist both give status 2313; only the error
  ''' text tells the two cases apart.
  ''' </summary>
  <Theory>
  <InlineData("", "APR template path is empty")>
  <InlineData("/nowhere/main.xky", "APR template is not accessible")>
  Public Sub GenerateKeyAPR_WithoutTemplate_Answers2313(templateFile As String, expected As String)
    Dim activation = ActivateWith(False, "", Wizard & "XKYFile=" & templateFile)

    ' Comparing tuples checks the status and the error text in one assertion.
    Assert.Equal((Status._2313_CannotGenerateTheAPRFile, expected), (activation.Item1, activation.Item3))
  End Sub

  ''' <summary>
  ''' Calls the shared demo builder directly, with no request or key rows involved. The template
  ''' root is a relative path to the 002_part source folder, resolved against the current directory.
  ''' Each "name=value" param is split at its first "=" only.
  ''' </summary>
  Private Function Demo(ParamArray schemeParams() As String) As String()
    Dim apr() As Byte = Nothing, [error] = ""
    HelpersLicensing_2015.GenarateDemoAPR(IO.Path.GetFullPath("../../../../../002_part/src/"), "C1", "K1", 12, "S1", "https://autoprov.test/",
                                          schemeParams.Select(Function(x) New PhoneParams.AprParam(Split(x, "=", 2)(0), Split(x, "=", 2)(1))).ToList, apr, [error])
    Return Lines(apr)
  End Function

  <Fact>
  Public Sub GenarateDemoAPR_TriesDemoThenMainThenBundledTemplate()
    ' With a readable demo template, its line comes first. Wizard lines follow, their URL built
    ' from the given base URL plus license.aspx and SchemeGUID, and the deregister param appears
    ' as Deregister="1". The customer number and key come last.
    Assert.Equal({"\Demo=1", "\License\Wizard2\Enabled=1", "\License\Wizard2\Config=<?xml version=""1.0"" encoding=""utf-8""?><LicenseWizard><Config UseOnlyHttpRequests=""0"" Deregister=""1"" /><URL Value=""https://autoprov.test/license.aspx?SchemeGUID=S1"" /></LicenseWizard>", "\License\CustomerNumber=C1", "\License\ActivationID=K1"},
                 Demo(Wizard & "DemoXKYFile=" & Template("\Demo=1"), "\CompilerValue\WriteLicenseURLswithLicDeregister=1", Wizard & "Enabled=1"))
    ' When the demo template path is unreadable, the main template is used instead, followed by
    ' the customer, key, demo, date and 365-day lines exactly as listed.
    Assert.Equal({"\Main=1", "\License\CustomerNumber=C1", "\License\ActivationID=K1", "\System\IsDemoVersion=1", "\License\CreatedAt=1899-12-31T00-00-00", "\License\TimeBomb=1899-12-31T00-00-00", "\License\ValidDays=365"},
                 Demo(Wizard & "DemoXKYFile=/nowhere/demo.xky", Wizard & "XKYFile=" & Template("\Main=1")))
    ' With no params at all, a file is built from the bundled template: a 30-day validity line,
    ' customer, key, demo flag and the brand ID 12 passed in.
    Assert.Equal({"\License\ValidDays=30", "\License\CustomerNumber=C1", "\License\ActivationID=K1", "\System\IsDemoVersion=1", "\Brand\BrandID=12"}, Demo())
  End Sub

  <Fact>
  Public Sub BuildXmlSoftphoneApi_IsEncryptedWithTheSessionID()
    ' With both flags True the result is encrypted and carries SkipResetSettings="1"; with both
    ' False, the next assertion reads the result as plain XML without that attribute.
    Dim withSkip = HelpersLicensing_2015.BuildXmlSoftphoneApi("session-1", HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, True, True)
    Dim plain = HelpersLicensing_2015.BuildXmlSoftphoneApi("session-1", HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, False, False)

    ' Decrypt mirrors the client: the first 16 bytes of the base64 data are the IV, and the AES
    ' key is the SHA-256 of the session ID. The timestamp uses dashes in its time part.
    Assert.Matches("^<\?xml version=""1.0"" encoding=""utf-8""\?><SoftphoneApi><TimeStamp Value=""\d{4}-\d\d-\d\dT\d\d-\d\d-\d\d"" /><Command Value=""ImportLicense"" SkipResetSettings=""1"" /></SoftphoneApi>$", Decrypt(withSkip, "session-1"))
    ' A different session ID is expected to fail decryption, so the fixture returns "".
    Assert.Equal("", Decrypt(withSkip, "session-2"))
    Assert.EndsWith("<Command Value=""ImportLicense"" /></SoftphoneApi>", plain)
  End Sub

  <Fact>
  Public Sub GetEnumDescription_ShowsTheTextOrTheMemberName()
    ' The "Missing" manager points at the same assembly but has no resources behind it, so every
    ' lookup through it fails and the fallbacks show.
    Dim rm = HelpersObnorelPublic.Resources.GetResourceManager(1033, 1033, "")
    Dim missing As New System.Resources.ResourceManager("Missing", rm.GetType.Assembly)

    ' The _v2 form puts the number and the text in separate spans and escapes apostrophes with a
    ' backslash. When a lookup fails, it shows the number and the member name with its underscores
    ' turned into spaces.
    Assert.Equal("<span>2277</span><span>The scheme\'s brand and the server\'s brand are not the same.</span>", HelpersLicensing_2015.PageTools.GetEnumDescription_v2(rm, Status._2277_SchemeBrandAndServerBrandAreNotThe))
    Assert.Equal("<span>9001</span><span> 9001 RegisterOk</span>", HelpersLicensing_2015.PageTools.GetEnumDescription_v2(missing, Status._9001_RegisterOk))
    ' The older form puts a styled number before the text and falls back to the raw member name.
    Assert.Equal("<span style=""font-style:italic; font-size:80%;"">9001</span> The phone is registered.", HelpersLicensing_2015.PageTools.GetEnumDescription(rm, Status._9001_RegisterOk))
    Assert.Equal("<span style=""font-style:italic; font-size:80%;"">9001</span> _9001_RegisterOk", HelpersLicensing_2015.PageTools.GetEnumDescription(missing, Status._9001_RegisterOk))
  End Sub

  <Fact>
  Public Sub DoResponse_WritesTheStatusTextAsJson()
    ' The response writes into the StringWriter that NewRequest returned, so output holds the JSON
    ' after DoResponse.
    Dim output = NewRequest("")
    HelpersLicensing_2015.Response.DoResponse(Status._2285_LicenseKeyExpired, 1031)

    Dim answer = New JavaScriptSerializer().DeserializeObject(output.ToString)
    ' The status-only overload fills in the error text, number and member name, and leaves
    ' LicenseKey and SoftphoneAPI null.
    Assert.Equal({"The license key has expired.", 2285, "_2285_LicenseKeyExpired", Nothing, Nothing}, {answer("Error"), answer("ResponseStatus"), answer("ResponseStatusString"), answer("LicenseKey"), answer("SoftphoneAPI")})
  End Sub

  <Fact>
  Public Sub DoResponse_WritesTheLicenseFileAndTheImportCommandAsJson()
    Dim output = NewRequest("")
    ' The file bytes 1, 2, 3 come back base64-encoded as "AQID", alongside an empty error and a
    ' SoftphoneAPI command encrypted with session-1.
    HelpersLicensing_2015.Response.DoResponse(Status._9001_RegisterOk, {1, 2, 3}, "session-1", False, "")

    Dim answer = New JavaScriptSerializer().DeserializeObject(output.ToString)
    Assert.Equal({"", 9001, "AQID"}, {answer("Error"), answer("ResponseStatus"), answer("LicenseKey")})
    Assert.EndsWith("<Command Value=""ImportLicense"" /></SoftphoneApi>", Decrypt(answer("SoftphoneAPI"), "session-1"))
  End Sub

End Class
