Imports HelpersAutoprov
Imports HelpersObnorelPublic.XML

Namespace AutoprovLibs

  Public Class Enums

    ''' <summary>
    ''' Each member's value is its number; its Description names the resource that holds its text.
    ''' </summary>
    Public Enum ResponseStatus
      <ComponentModel.Description("license_ENUMSTR_2151")> _2151_ActivationCodeBelongsToADifferentApplication = 2151
      <ComponentModel.Description("license_ENUMSTR_2171")> _2171_ServerErrorTheConfiguredBrandIDNotANumber = 2171
      <ComponentModel.Description("license_ENUMSTR_2173")> _2173_ServerErrorTheConfiguredBrandIDIsZeroOrNegative = 2173
      <ComponentModel.Description("license_ENUMSTR_2277")> _2277_SchemeBrandAndServerBrandAreNotThe = 2277
      <ComponentModel.Description("license_ENUMSTR_2279")> _2279_LicenseKeyNotSet = 2279
      <ComponentModel.Description("license_ENUMSTR_2281")> _2281_LicenseKeyUnknown = 2281
      <ComponentModel.Description("license_ENUMSTR_2283")> _2283_LicenseKeyInactive = 2283
      <ComponentModel.Description("license_ENUMSTR_2285")> _2285_LicenseKeyExpired = 2285
      <ComponentModel.Description("license_ENUMSTR_2287")> _2287_LicenseKeyOfAnotherCustomer = 2287
      <ComponentModel.Description("license_ENUMSTR_2289")> _2289_NoLicenseLeft = 2289
      <ComponentModel.Description("license_ENUMSTR_2291")> _2291_PhoneNotRegistered = 2291
      <ComponentModel.Description("license_ENUMSTR_2313")> _2313_CannotGenerateTheAPRFile = 2313
      <ComponentModel.Description("license_ENUMSTR_9001")> _9001_RegisterOk = 9001
      <ComponentModel.Description("license_ENUMSTR_9003")> _9003_PhoneAlreadyRegistered = 9003
      <ComponentModel.Description("license_ENUMSTR_9005")> _9005_PhoneReregistered = 9005
      <ComponentModel.Description("license_ENUMSTR_9007")> _9007_PhoneUnregistered = 9007
    End Enum

    ''' <summary>
    ''' RegUnregReason is passed into queries as a parameter value, for example by AddLicenseLog for
    ''' its RegUnregReason column.
    ''' </summary>
    Public Enum RegUnregReason
      _RegUnregReason_0_Activation = 0
      _RegUnregReason_1_Deactivation = 1
    End Enum

    ''' <summary>
    ''' PhoneStatus is the state of one phone ID row. Every lookup of registered machines filters on
    ''' 0 (Registered). Unregistering sets the row to 1 instead of deleting it.
    ''' </summary>
    Public Enum PhoneStatus
      _PhoneStatus_0_Registered = 0
      _PhoneStatus_1_Unregistered = 1
    End Enum

  End Class

  Namespace v2.Structures.DB

    ''' <summary>
    ''' A row of the license codes table.
    ''' </summary>
    Public Class ninja_keys_license_codes
      ''' <summary>
      ''' A LicenseKey of "" means "no such key": GetJugglerKey returns a fresh object when its
      ''' query finds nothing, and CheckRegisterPhone tests for "". These string defaults matter
      ''' because DB.Fill skips NULL columns, so the defaults stay in place.
      ''' </summary>
      Public Property LicenseKey As String = ""
      Public Property CustomerNumber As String = ""
      Public Property Firstname As String = ""
      Public Property Lastname As String = ""
      Public Property Company As String = ""
      Public Property SchemeGUID As String = ""
      ''' <summary>
      ''' HasBrandLicense compares BrandID with the scheme's \Brand\BrandID param.
      ''' </summary>
      Public Property BrandID As Integer
      Public Property ShopArticleGUID As String = ""
      Public Property IsTestKey As Boolean
      Public Property IsActive As Boolean
      Public Property LicenseDate As Date
      ''' <summary>
      ''' CheckRegisterPhone and the by-GUID RegPhone both compare ValidUntil with the current time,
      ''' so a key whose moment has already passed counts as expired.
      ''' </summary>
      Public Property ValidUntil As Date
      Public Property InvoiceNumber As String = ""
    End Class

    ''' <summary>
    ''' A row of the phone IDs table: one machine ID under a license key.
    ''' </summary>
    Public Class ninja_keys_license_codes_phoneids
      ''' <summary>
      ''' PhoneIdGUID identifies the row, and LicID is the machine ID. Every query for registered
      ''' machines also requires LicID to be non-empty.
      ''' </summary>
      Public Property PhoneIdGUID As String = ""
      Public Property LicenseKey As String = ""
      Public Property LicID As String = ""
      Public Property PhoneStatus As Enums.PhoneStatus
    End Class

  End Namespace

  Namespace v1

    Public Class KeysLicense

      ''' <summary>
      ''' pSeed goes into every key hash. pTableLicenseCodes is concatenated into the uniqueness
      ''' query as a table name, not passed as a parameter.
      ''' </summary>
      Private pSeed As String
      Private pTableLicenseCodes As String

      Sub New(trialDays As Integer, seed As String, tableLicenseCodes As String, tableLicenseCodesPhoneIds As String, tableLicenseCodesParams As String)
        pSeed = seed
        pTableLicenseCodes = tableLicenseCodes
      End Sub

      ''' <summary>
      ''' A fresh key from the seed and the key date, not yet in the codes table.
      ''' </summary>
      Public Function GenerateLicenseKey(isJuggler As Boolean, keyDate As Date, isTrialKey As Boolean) As String
        ' Loops until it finds a key that is not yet in the table. Each round hashes a new GUID,
        ' so rounds give different keys even with the same seed and date.
        Do
          ' The hash input joins the seed, the key date in round-trip "o" format, both flags and a
          ' fresh GUID with "|". SHA-256 yields 32 bytes, of which the next line uses the first
          ' 15.
          Dim hash = Security.Cryptography.SHA256.Create.ComputeHash(Text.Encoding.UTF8.GetBytes(String.Join("|", pSeed, keyDate.ToString("o"), isJuggler, isTrialKey, Guid.NewGuid)))
          ' Makes five groups of three bytes (0-2, 3-5, ... 12-14). BitConverter writes each group
          ' as "AB-CD-EF", and removing the dashes gives six hex digits. The result is 5 × 6
          ' digits plus 4 joining dashes, 34 characters in all.
          Dim key = String.Join("-", From i In Enumerable.Range(0, 5) Select BitConverter.ToString(hash, i * 3, 3).Replace("-", ""))
          ' A key already present in the table simply causes another round.
          If DB.Query("SELECT 1 FROM " & pTableLicenseCodes & " WHERE LicenseKey = @p0", key).Rows.Count = 0 Then Return key
        Loop
      End Function

      Public Class Autoprovisioning

        ''' <summary>
        ''' A JugglerKey is the key row plus its params and all of its phone rows, as GetJugglerKey
        ''' loads them.
        ''' </summary>
        Public Class JugglerKey
          Inherits v2.Structures.DB.ninja_keys_license_codes

          Public Property Params As New List(Of PhoneParams.AprParam)
          Public Property PhoneIDs As New List(Of JugglerKeyPhoneID)
          ''' <summary>
          ''' CheckRegisterPhone refuses a new machine once the registered rows reach
          ''' LicenseCounterOrig. DB.Fill sets it only from a column of that exact name; without one
          ''' it stays 0.
          ''' </summary>
          Public Property LicenseCounterOrig As Integer

          Public Class JugglerKeyPhoneID
            Inherits v2.Structures.DB.ninja_keys_license_codes_phoneids
          End Class

        End Class

        ''' <summary>
        ''' Looks up by key alone: it passes "" for scheme and customer, which the query treats as
        ''' "any".
        ''' </summary>
        Public Function GetJugglerKey(licenseKey As String, licId As String, licId_Left As String, previousLicId As String) As JugglerKey
          Return GetJugglerKey(licenseKey, "", "", licId, licId_Left, previousLicId)
        End Function

        ''' <summary>
        ''' The key row with its params and phone IDs; an empty key (LicenseKey "") when the key is
        ''' unknown or not of the given scheme or customer ("" matches any).
        ''' </summary>
        Public Function GetJugglerKey(licenseKey As String, schemeGUID As String, customerNumber As String, licId As String, licId_Left As String, previousLicId As String) As JugglerKey
          Dim key As New JugglerKey
          ' "@pN IN ('', column)" makes an empty argument match every row and a non-empty one only
          ' equal values. For example, schemeGUID "" with customerNumber "C1" finds the key under
          ' any scheme but only for customer C1.
          Dim rows = DB.Query("SELECT * FROM LicensingCodes WHERE LicenseKey = @p0 AND @p1 IN ('', SchemeGUID) AND @p2 IN ('', CustomerNumber)", licenseKey, schemeGUID, customerNumber).Rows
          ' An unknown key returns the empty JugglerKey, not Nothing, so callers test LicenseKey =
          ' "".
          If rows.Count = 0 Then Return key

          ' Only the first matching row is used. Params and phones below are loaded by the
          ' licenseKey argument.
          DB.Fill(key, rows(0))
          For Each row As DataRow In DB.Query("SELECT Name, Value FROM LicensingCodesParams WHERE LicenseKey = @p0", licenseKey).Rows
            key.Params.Add(New PhoneParams.AprParam(row("Name"), row("Value")))
          Next
          ' Loads all phone rows, unregistered ones included; callers filter on PhoneStatus.
          For Each row As DataRow In DB.Query("SELECT * FROM LicensingCodesPhoneIDs WHERE LicenseKey = @p0", licenseKey).Rows
            Dim phone As New JugglerKey.JugglerKeyPhoneID : DB.Fill(phone, row) : key.PhoneIDs.Add(phone)
          Next
          Return key
        End Function

        ''' <summary>
        ''' Checks the key and registers the machine: 9001 for a new machine, 9003 for one already
        ''' registered, 9005 when the previous machine's row moves to this one; else why not.
        ''' </summary>
        Public Function CheckRegisterPhone(customerNumber As String, licenseKey As String, licID As String, licID_Left As String, previousLicID As String, dontCheckLicenseCount As Boolean) As Enums.ResponseStatus
          ' The order of the checks decides which failure is reported: unknown, inactive, expired,
          ' then another customer. For example, a key that is both inactive and expired gives
          ' 2283.
          Dim key = GetJugglerKey(licenseKey, licID, licID_Left, previousLicID)
          If key.LicenseKey = "" Then Return Enums.ResponseStatus._2281_LicenseKeyUnknown
          If key.IsActive = False Then Return Enums.ResponseStatus._2283_LicenseKeyInactive
          If key.ValidUntil < Date.Now Then Return Enums.ResponseStatus._2285_LicenseKeyExpired
          ' Compared exactly, so a customerNumber of "" passes only for keys whose CustomerNumber
          ' is "".
          If key.CustomerNumber <> customerNumber Then Return Enums.ResponseStatus._2287_LicenseKeyOfAnotherCustomer

          ' Only rows in the Registered state with a non-empty LicID count, both for matching the
          ' machine and for the licence count.
          Dim registered = key.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus._PhoneStatus_0_Registered AndAlso x.LicID > "")
          ' A machine already registered under its ID or its left ID writes nothing and does not
          ' take a second seat.
          If registered.Exists(Function(x) x.LicID = licID OrElse x.LicID = licID_Left) Then Return Enums.ResponseStatus._9003_PhoneAlreadyRegistered

          ' A previousLicID of "" never matches, because every row in registered has a non-empty
          ' LicID.
          Dim previous = registered.Find(Function(x) x.LicID = previousLicID)
          If previous IsNot Nothing Then
            ' Moves the seat to this machine: the previous machine's row takes the new ID. The
            ' number of registered rows stays the same, so the licence count is not checked.
            DB.Execute("UPDATE LicensingCodesPhoneIDs SET LicID = @p0 WHERE PhoneIdGUID = @p1", licID, previous.PhoneIdGUID)
            Return Enums.ResponseStatus._9005_PhoneReregistered
          End If

          ' For example, with LicenseCounterOrig 5 and 5 registered rows, a sixth machine gets
          ' 2289. dontCheckLicenseCount skips only this check.
          If dontCheckLicenseCount = False AndAlso registered.Count >= key.LicenseCounterOrig Then Return Enums.ResponseStatus._2289_NoLicenseLeft

          ' Adds a new row with a fresh GUID in the Registered state.
          DB.Execute("INSERT INTO LicensingCodesPhoneIDs (PhoneIdGUID, LicenseKey, LicID, PhoneStatus) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid.ToString, licenseKey, licID, Enums.PhoneStatus._PhoneStatus_0_Registered)
          Return Enums.ResponseStatus._9001_RegisterOk
        End Function

        ''' <summary>
        ''' True for the three outcomes that leave the machine registered (new, already there,
        ''' moved). Any failure gives False, and the specific reason is not returned.
        ''' </summary>
        Public Function RegPhone(activationKey As JugglerKey, licID As String, licID_Left As String, previousLicID As String) As Boolean
          Dim status = CheckRegisterPhone(activationKey.CustomerNumber, activationKey.LicenseKey, licID, licID_Left, previousLicID, False)
          Return status = Enums.ResponseStatus._9001_RegisterOk OrElse status = Enums.ResponseStatus._9003_PhoneAlreadyRegistered OrElse status = Enums.ResponseStatus._9005_PhoneReregistered
        End Function

        ''' <summary>
        ''' Registers the machine under the phone row with that GUID, if its key is active and valid.
        ''' </summary>
        Public Function RegPhone(phoneIdGUID As String, licenseKey As String, licID As String, setInitiated As Boolean) As Boolean
          ' The row must match both GUID and key, and the key must be active and valid at call
          ' time. "Initiated OR @p4" keeps Initiated set once it is set. Returns whether a row
          ' changed, so an unknown GUID, a wrong key and an expired key all give False.
          Return DB.Execute("UPDATE LicensingCodesPhoneIDs SET LicID = @p2, PhoneStatus = @p3, Initiated = (Initiated OR @p4) WHERE PhoneIdGUID = @p0 AND LicenseKey = @p1 AND LicenseKey IN (SELECT LicenseKey FROM LicensingCodes WHERE IsActive AND ValidUntil > @p5)",
                            phoneIdGUID, licenseKey, licID, Enums.PhoneStatus._PhoneStatus_0_Registered, setInitiated, Date.Now) > 0
        End Function

        Public Function UnregisterPhone(activationKey As JugglerKey, licID As String) As Enums.ResponseStatus
          ' Matches only the machine ID; the left and previous IDs are passed as "".
          Return UnregisterPhone(activationKey.LicenseKey, licID, "", "")
        End Function

        Public Function UnregisterPhone(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As Enums.ResponseStatus
          ' Unregisters every registered row of the key whose LicID equals any of the three IDs.
          ' LicID <> '' keeps "" arguments from matching rows without an ID. Rows already
          ' unregistered are not touched, so a second call returns 2291.
          If DB.Execute("UPDATE LicensingCodesPhoneIDs SET PhoneStatus = @p4 WHERE LicenseKey = @p0 AND PhoneStatus = @p5 AND LicID <> '' AND LicID IN (@p1, @p2, @p3)",
                        licenseKey, licID, licID_Left, previousLicID, Enums.PhoneStatus._PhoneStatus_1_Unregistered, Enums.PhoneStatus._PhoneStatus_0_Registered) = 0 Then
            Return Enums.ResponseStatus._2291_PhoneNotRegistered
          End If
          Return Enums.ResponseStatus._9007_PhoneUnregistered
        End Function

      End Class

    End Class

  End Namespace

  Namespace v2017.Cloud

    ''' <summary>
    ''' InitResponseLicense copies each of these properties onto a License by reflection, so adding
    ''' one here also adds it to the answer.
    ''' </summary>
    Public Class IncomingParams

      Public Class Licensing
        Public Property BrandID As Integer
        Public Property CustomerNumber As String
        Public Property LCID As Integer
        Public Property LicenseKey As String
        Public Property MachineID As String
        Public Property PrevMachineID As String
        Public Property ParentWindow As Integer
        Public Property SchemeGUID As String
        Public Property SessionID As String
      End Class

    End Class

    Public Class Response_Licensing

      ''' <summary>
      ''' The license answer: the incoming params and what the server knows of the license.
      ''' </summary>
      Public Class License
        Inherits IncomingParams.Licensing

        Public Enum ActionType
          Register
          Unregister
          LicenseCheck
        End Enum

        ''' <summary>
        ''' BuildXML turns each property here, and each one inherited from IncomingParams.Licensing,
        ''' into an attribute of the License element named after the property. Renaming a property
        ''' changes the answer's XML.
        ''' </summary>
        Public Property Registered As Boolean
        Public Property IsTrial As Boolean
        Public Property IsActive As Boolean
        Public Property LicenseDate As Date
        Public Property TrialRequestedOn As Date
        Public Property ValidUntil As Date
        ''' <summary>
        ''' SetExpiryDays derives ExpiryDays from ValidUntil.
        ''' </summary>
        Public Property ExpiryDays As Integer
        Public Property InvoiceNumber As String
        Public Property NumberOfLicenses As Integer
        Public Property RegisteredPhones As Integer
        Public Property ActionRegistrationSuccess As Boolean
        Public Property ActionUnregistrationSuccess As Boolean
        Public Property ActionLicenseCheckSuccess As Boolean
        Public Property SDKLicensedFunctionality As String
      End Class

    End Class

    ''' <summary>
    ''' BuildXML writes these members by their ToString names: as the root element and as the Type
    ''' and LicenseLevel attributes. Renaming a member changes the XML.
    ''' </summary>
    Public Class Enums

      Public Enum RequestType
        LicensingInfo
      End Enum

      Public Enum LicenseLevelOfProduct
        _AutoDetect
      End Enum

      Public Enum XmlOutputFormat
        Xml3SoftClient
      End Enum

    End Class

    Public Class Tools

      ''' <summary>
      ''' Copies, by reflection, every public property IncomingParams.Licensing declares or
      ''' inherits, value for value. License's own properties stay at their defaults.
      ''' </summary>
      Public Shared Function InitResponseLicense(incoming As IncomingParams.Licensing) As Response_Licensing.License
        Dim license As New Response_Licensing.License
        For Each prop In GetType(IncomingParams.Licensing).GetProperties
          prop.SetValue(license, prop.GetValue(incoming))
        Next
        Return license
      End Function

      ''' <summary>
      ''' Days left until ValidUntil, 0 once past.
      ''' </summary>
      Public Shared Sub SetExpiryDays(license As Response_Licensing.License)
        ' Counts in date parts only, so the time of day does not matter. For example, a ValidUntil
        ' three days ago gives -3, which is clamped to 0; ten days ahead gives 10.
        license.ExpiryDays = Math.Max(0, (license.ValidUntil.Date - Date.Today).Days)
      End Sub

      ''' <summary>
      ''' The functionality that libParams names (";" between them) when licensed, else Basic only.
      ''' </summary>
      Public Shared Function GetSDKFunctionality(libParams As String, unlicensed As Boolean, isInBasicMode As Boolean) As String
        ' Either flag overrides libParams: an unlicensed call with "Video;Chat" still gives
        ' "Basic".
        If unlicensed = True OrElse isInBasicMode = True Then Return "Basic"
        Return libParams
      End Function

      ''' <summary>
      ''' The license answer as the soft client's XML: the request, then the license's values.
      ''' </summary>
      Public Shared Function BuildXML(writeLog As Boolean, xmlDoc As System.Xml.XmlDocument, requestType As Enums.RequestType, requestData As String, license As Response_Licensing.License,
                                      forceShowLicensingWindow As Boolean, licenseLevel As Enums.LicenseLevelOfProduct, outputFormat As Enums.XmlOutputFormat) As String

        ' A document passed in must have its root element at ChildNodes(1), with the declaration
        ' first, as XmlInitXmlDoc builds it.
        If xmlDoc Is Nothing Then xmlDoc = XmlBuilder.XmlInitXmlDoc(outputFormat.ToString)
        ' XmlAppendNode adds requestData as the Request element's text only when it is non-empty.
        XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "Request", {
                                 New XmlBuilder.XmlNodeAttribute("Type", requestType.ToString),
                                 New XmlBuilder.XmlNodeAttribute("ForceShowLicensingWindow", IIf(forceShowLicensingWindow, "1", "0")),
                                 New XmlBuilder.XmlNodeAttribute("LicenseLevel", licenseLevel.ToString)}, requestData)
        ' Every public property of the License, inherited ones included, becomes an attribute.
        ' Dates go through AprDate, so the default date gives "0001-01-01T00-00-00". Other values
        ' go through Convert.ToString, so Booleans read "True" or "False" and Nothing gives "".
        XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "License",
                                 (From prop In license.GetType.GetProperties Let value = prop.GetValue(license)
                                  Select attribute = New XmlBuilder.XmlNodeAttribute(prop.Name, If(TypeOf value Is Date, Formatting.AprDate(value), Convert.ToString(value)))), "")

        If writeLog = True Then Log.WriteLog("Cloud.Tools.BuildXML()", xmlDoc.OuterXml)
        Return xmlDoc.OuterXml
      End Function

    End Class

  End Namespace

End Namespace
