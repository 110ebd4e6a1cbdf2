Imports AutoprovLibs
Imports AutoprovLibs.v1
Imports HelpersAutoprov
Imports Status = AutoprovLibs.Enums.ResponseStatus

''' <summary>
''' Checks how license keys are generated, validated against a scheme or brand, bound to and
''' released from machines, and looked up. Each test starts with NewRequest for a fresh database,
''' inserts keys, phones and schemes through the fixture, and calls DoAction(7) or
''' KeysLicense.Autoprovisioning. Several tests make calls in sequence against one database, so each
''' assertion relies on the rows the earlier calls left behind.
''' </summary>
Public Class LicensingDataTests

  <Fact>
  Public Sub GenerateLicenseKey_GivesAFreshKeyEachCall()
    NewRequest("")
    Dim action As New HelpersLicensing_2015.DoAction(7)
    Dim first = action.GenerateLicenseKey(False, Date.Today, False)

    ' Keys are expected as five dash-separated groups of six uppercase hex digits, and a second
    ' call must give a different key.
    Assert.Matches("^[0-9A-F]{6}(-[0-9A-F]{6}){4}$", first)
    Assert.NotEqual(first, action.GenerateLicenseKey(False, Date.Today, False))
  End Sub

  ''' <summary>
  ''' For a non-brand scheme, a key from scheme S2 is refused unless ParentTagStr names S2. For a
  ''' brand scheme, a test key is refused even when its brand matches. A configured brand ID of "x"
  ''' gives 2171 and "-1" gives 2173. Key brand 13 against brand 12 gives 2277, unless
  ''' AlternativeBrandIDs lists 13 (the entry "x" is tolerated). Zero licenses give 2289 unless
  ''' DontCheckLicenseCount=1.
  ''' </summary>
  <Theory>
  <InlineData(False, "", "S2", 12, False, 2, Status._2151_ActivationCodeBelongsToADifferentApplication)>
  <InlineData(False, "\CompilerValue\License\Wizard\ParentTagStr=S2", "S2", 12, False, 2, Status._9001_RegisterOk)>
  <InlineData(True, "\Brand\BrandID=12", "S2", 12, True, 2, Status._2151_ActivationCodeBelongsToADifferentApplication)>
  <InlineData(True, "\Brand\BrandID=x", "S1", 12, False, 2, Status._2171_ServerErrorTheConfiguredBrandIDNotANumber)>
  <InlineData(True, "\Brand\BrandID=-1", "S1", 12, False, 2, Status._2173_ServerErrorTheConfiguredBrandIDIsZeroOrNegative)>
  <InlineData(True, "\Brand\BrandID=12", "S2", 13, False, 2, Status._2277_SchemeBrandAndServerBrandAreNotThe)>
  <InlineData(True, "\Brand\BrandID=12|\CompilerValue\License\Wizard\AlternativeBrandIDs=15;x;13", "S2", 13, False, 2, Status._9001_RegisterOk)>
  <InlineData(True, "\Brand\BrandID=0", "", 0, False, 2, Status._2279_LicenseKeyNotSet)>
  <InlineData(False, "", "S1", 12, False, 0, Status._2289_NoLicenseLeft)>
  <InlineData(False, "\CompilerValue\DontCheckLicenseCount=1", "S1", 12, False, 0, Status._9001_RegisterOk)>
  Public Sub GenerateKeyAPR_ChecksTheKeyAgainstTheSchemeOrBrand(isBrand As Boolean, schemeParams As String, keyScheme As String, keyBrand As Integer, isTestKey As Boolean, licenses As Integer, expected As Status)
    NewRequest("SchemeGUID=S1&LicID=M1")
    ' The main template is always appended before splitting on "|"; the Where keeps only non-empty
    ' entries, so an empty param string leaves just the template.
    AddScheme("S1", isBrand, Split(schemeParams & "|\CompilerValue\License\Wizard\XKYFile=" & Template("\Main=1"), "|").Where(Function(x) x > "").ToArray)
    ' An empty key scheme inserts no key at all, which produces the 2279 case.
    If keyScheme > "" Then AddKey("K1", keyScheme, keyBrand, licenses, isTestKey:=isTestKey)

    Assert.Equal(expected, Activate.Item1)
  End Sub

  <Fact>
  Public Sub CheckRegisterPhone_RefusesKeysThatDoNotAllowIt()
    NewRequest("")
    ' K1 has a single license, K2 is inactive, and K3's validity ended a day before today.
    AddKey("K1", licenses:=1) : AddKey("K2", isActive:=False) : AddKey("K3", validDays:=-1)
    Dim check = Function(licenseKey As String, customerNumber As String, licID As String) New KeysLicense.Autoprovisioning().CheckRegisterPhone(customerNumber, licenseKey, licID, "", "", False)

    Assert.Equal(Status._2281_LicenseKeyUnknown, check("K9", "C1", "M1"))
    Assert.Equal(Status._2283_LicenseKeyInactive, check("K2", "C1", "M1"))
    Assert.Equal(Status._2285_LicenseKeyExpired, check("K3", "C1", "M1"))
    Assert.Equal(Status._2287_LicenseKeyOfAnotherCustomer, check("K1", "C2", "M1"))
    ' The first registration of M1 uses K1's only license, so repeating it gives 9003 and a second
    ' machine M2 finds no license left.
    Assert.Equal(Status._9001_RegisterOk, check("K1", "C1", "M1"))
    Assert.Equal(Status._9003_PhoneAlreadyRegistered, check("K1", "C1", "M1"))
    Assert.Equal(Status._2289_NoLicenseLeft, check("K1", "C1", "M2"))
  End Sub

  <Fact>
  Public Sub CheckRegisterPhone_MovesThePreviousMachinesRow()
    NewRequest("")
    AddKey("K1", licenses:=1) : AddPhone("K1", "M1")
    Dim autoprovisioning As New KeysLicense.Autoprovisioning

    ' Naming M1 as the earlier machine moves its row to M2 instead of using a second license, so
    ' the key still has exactly one row.
    Assert.Equal(Status._9005_PhoneReregistered, autoprovisioning.CheckRegisterPhone("C1", "K1", "M2", "", "M1", False))
    Assert.Equal("M2", autoprovisioning.GetJugglerKey("K1", "", "", "").PhoneIDs.Single.LicID)
    ' With M2 passed as the fourth argument, registering M3 reports M2 as already registered.
    Assert.Equal(Status._9003_PhoneAlreadyRegistered, autoprovisioning.CheckRegisterPhone("C1", "K1", "M3", "M2", "", False))
  End Sub

  <Fact>
  Public Sub RegisterPhone_BothForms()
    NewRequest("")
    AddKey("K1") : AddKey("K2", validDays:=-1)
    AddPhone("K1", "", Enums.PhoneStatus._PhoneStatus_1_Unregistered, "G1") : AddPhone("K2", "", Enums.PhoneStatus._PhoneStatus_1_Unregistered, "G2")
    Dim action As New HelpersLicensing_2015.DoAction(7)

    ' The key-object form adds a new row for M1 with Initiated 0. The GUID form fills the existing
    ' row G1 with M2 and sets Initiated to 1.
    Assert.True(action.RegisterPhone(action.GetActivationKey("K1", "S1", "", "", ""), "M1"))
    Assert.True(action.RegisterPhone("G1", "K1", "M2", True))
    ' An unknown GUID fails, and so does G2, which belongs to the expired key K2; G2's row keeps
    ' an empty machine and status 1.
    Assert.False(action.RegisterPhone("G9", "K1", "M3", True))
    Assert.False(action.RegisterPhone("G2", "K2", "M4", True))
    Assert.Equal({"K1 M1 0 0", "K1 M2 0 1", "K2  1 0"}, DB.Query("SELECT LicenseKey || ' ' || LicID || ' ' || PhoneStatus || ' ' || Initiated FROM LicensingCodesPhoneIDs ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(x) x(0)))
  End Sub

  <Fact>
  Public Sub UnregisterPhone_BothForms()
    NewRequest("")
    AddKey("K1") : AddPhone("K1", "M1") : AddPhone("K1", "M2")
    Dim action As New HelpersLicensing_2015.DoAction(7)
    Dim key = action.GetActivationKey("K1", "S1", "", "", "")

    ' Both forms mark a row unregistered rather than deleting it, so unregistering M1 again gives
    ' 2291 and both rows remain with status 1.
    Assert.Equal(Status._9007_PhoneUnregistered, action.UnregisterPhone(key, "M1"))
    Assert.Equal(Status._9007_PhoneUnregistered, action.UnregisterPhone("K1", "X", "M2", ""))
    Assert.Equal(Status._2291_PhoneNotRegistered, action.UnregisterPhone(key, "M1"))
    Assert.All(action.GetActivationKey("K1", "S1", "", "", "").PhoneIDs, Sub(x) Assert.Equal(Enums.PhoneStatus._PhoneStatus_1_Unregistered, x.PhoneStatus))
  End Sub

  <Fact>
  Public Sub LookUps_FindTheKeyOfTheMachine()
    NewRequest("")
    AddScheme("S1", True, "\Brand\BrandID=12") : AddScheme("S3", True, "\Brand\BrandID=13")
    AddKey("K1") : AddPhone("K1", "M1") : AddPhone("K1", "M2", Enums.PhoneStatus._PhoneStatus_1_Unregistered)
    DB.Execute("INSERT INTO LicensingCodesParams VALUES ('K1', '\Custom\Color', 'blue')")
    Dim action As New HelpersLicensing_2015.DoAction(7)

    ' The looked-up key carries its customer, its single param and both phone rows, including the
    ' unregistered M2.
    Dim key = action.GetActivationKey("K1", "S1", "M1", "", "")
    Assert.Equal({"K1", "C1", "blue", "2"}, {key.LicenseKey, key.CustomerNumber, key.Params.Single.Value, key.PhoneIDs.Count.ToString})
    ' Scheme S2 has no row, so the lookup returns a key with an empty LicenseKey.
    Assert.Equal("", action.GetActivationKey("K1", "S2", "M1", "", "").LicenseKey)
    Assert.Equal("K1", action.GetExistingLicenseKey("S1", "X", "", "M1"))
    ' M2's row is unregistered, so no key is found for it.
    Assert.Equal("", action.GetExistingLicenseKey("S1", "M2", "", ""))
    ' S1's brand 12 matches K1's brand, while S3's brand 13 does not.
    Assert.True(action.HasBrandLicense("S1", "X", "M1", ""))
    Assert.False(action.HasBrandLicense("S3", "M1", "", ""))
  End Sub

End Class
