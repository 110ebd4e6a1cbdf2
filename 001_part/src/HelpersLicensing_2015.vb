' Builds license buffers for softphone activation from template files plus serialized parameter
' lists, and wraps the results and status codes in JSON replies. DoAction.GenerateKeyAPR reads the
' current HTTP request's scheme parameters and loads the activation key. It then checks that the
' key belongs to this scheme or brand, registers the machine, writes a license log entry, and
' calls GenarateAPR for the bytes. The Response methods return either that buffer as base64, or a
' licensing XML document, together with a SoftphoneApi command built by BuildXmlSoftphoneApi.
' DoAction and Response depend on HttpContext.Current, so they can only run inside a request.
Imports System.Web
Imports AutoprovLibs
Imports AutoprovLibs.v1.KeysLicense
Imports HelpersAutoprov
Imports HelpersObnorelPublic

Public Class HelpersLicensing_2015

  ''' <summary>
  ''' Reads the wizard template settings first and then rebinds schemeParams to a new list, so the
  ''' caller's list is never changed. The default template is XKYFile. A test key switches to
  ''' TrialPeriodXKYFile when that is set. Otherwise the first enabled alternative whose GUID list
  ''' contains the key's ShopArticleGUID wins. On an early exit, APR is left as the caller passed
  ''' it.
  ''' </summary>
  Private Shared Sub GenarateAPR(
                      ByVal schemeParams As List(Of PhoneParams.AprParam), ByVal activationKey As Autoprovisioning.JugglerKey, ByVal licenseDate As Date, ByVal enableP2PEncryption As Boolean,
                      ByRef APR() As Byte,
                      ByRef [error] As String)

    Dim xkyFile$ = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\XKYFile")
    Dim TrialPeriodXKYFile$ = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\TrialPeriodXKYFile")
    Dim alternativeXKY1Enabled As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1Enabled") = "1"
    Dim alternativeXKY1File = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1File")
    ' The setting is a semicolon list matched exactly by Array.IndexOf; for example "A;B" becomes
    ' {"A","B"}, and a key whose ShopArticleGUID is "B" selects alternative 1.
    Dim alternativeXKY1GUIDs = Split(PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1GUIDS"), ";")
    Dim alternativeXKY2Enabled As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2Enabled") = "1"
    Dim alternativeXKY2File = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2File")
    Dim alternativeXKY2GUIDs = Split(PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2GUIDS"), ";")

    ' From here on, only the license fields below and the key's own Params are serialized; none of
    ' the incoming scheme parameters are passed on.
    schemeParams = New List(Of PhoneParams.AprParam)
    schemeParams.Add(New PhoneParams.AprParam("\System\IsDemoVersion", "0"))
    schemeParams.Add(New PhoneParams.AprParam("\License\ActivationID", activationKey.LicenseKey))
    ' The time part uses hyphens rather than colons, so 14:05:09 is written as "T14-05-09".
    schemeParams.Add(New PhoneParams.AprParam("\License\CreatedAt", Format(licenseDate, "yyyy-MM-ddTHH-mm-ss")))
    ' TimeBomb comes from the key's ValidUntil through a cast to the database row type, while
    ' ValidDays is always a fixed 365.
    schemeParams.Add(New PhoneParams.AprParam("\License\TimeBomb", Format(CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).ValidUntil, "yyyy-MM-ddTHH-mm-ss")))
    schemeParams.Add(New PhoneParams.AprParam("\License\ValidDays", 365))
    schemeParams.Add(New PhoneParams.AprParam("\License\FirstName", activationKey.Firstname))
    schemeParams.Add(New PhoneParams.AprParam("\License\LastName", activationKey.Lastname))
    schemeParams.Add(New PhoneParams.AprParam("\License\CompanyName", activationKey.Company))
    schemeParams.Add(New PhoneParams.AprParam("\License\CustomerNumber", activationKey.CustomerNumber))
    If enableP2PEncryption = True Then schemeParams.Add(New PhoneParams.AprParam("\P2PEncryption\Enabled", "1"))

    ' The key's own parameters are appended after the fixed license entries, in the order the key
    ' lists them.
    For Each prm In activationKey.Params : schemeParams.Add(New PhoneParams.AprParam(prm.Name, prm.Value)) : Next

    Dim params$ = PhoneParams.SerializeAprParams(schemeParams)

    ' A test key takes precedence over both alternatives, even when its article GUID is listed. If
    ' no trial template is configured, the default XKYFile stays in use.
    If CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsTestKey = True Then
      If TrialPeriodXKYFile > "" Then
        xkyFile = TrialPeriodXKYFile
      End If

    ElseIf alternativeXKY1Enabled = True AndAlso Array.IndexOf(alternativeXKY1GUIDs, activationKey.ShopArticleGUID) > -1 Then
      xkyFile = alternativeXKY1File

    ElseIf alternativeXKY2Enabled = True AndAlso Array.IndexOf(alternativeXKY2GUIDs, activationKey.ShopArticleGUID) > -1 Then
      xkyFile = alternativeXKY2File

    End If

    ' This runs after selection, so an enabled alternative with an empty path ends here with an
    ' error instead of falling back to the default template.
    If xkyFile = "" Then
      [error] = "APR template path is empty"
      Log.WriteLog("License.aspx().GenarateAPR()", [error])
      Exit Sub
    End If
    If HelpersObnorelPublic.InOut.FileIsAccessible(xkyFile) = False Then
      [error] = "APR template is not accessible"
      Log.WriteLog("License.aspx().GenarateAPR()", [error] & ", path: " & xkyFile)
      Exit Sub
    End If

    ' The caller treats a non-empty [error] or an empty buffer as failure and maps both to status
    ' 2313.
    APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, xkyFile, params, "")

  End Sub

  ''' <summary>
  ''' Tries up to three templates in turn and moves to the next only while APR is still Nothing or
  ''' empty. The order is DemoXKYFile with the base list, then XKYFile with demo flags and
  ''' placeholder dates, then App_Data\xwcg_demo.apr with the demo flag and BrandID. prmList only
  ''' grows, so a later attempt also carries the entries added by an earlier one. Each fallback
  ''' tests APR itself, so a buffer that is non-empty on entry skips them.
  ''' </summary>
  Public Shared Sub GenarateDemoAPR(
                      ByVal physicalApplicationPath As String, ByVal customerNumber As String, ByVal licenseKey As String, ByVal brandID As Integer, ByVal schemeGUID As String, ByVal autoprovURL As String, ByVal schemeParams As List(Of PhoneParams.AprParam),
                      ByRef APR() As Byte,
                      ByRef [error] As String)

    Dim xkyFile$ = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\XKYFile")
    Dim demoXKyFile$ = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\DemoXKYFile")
    ' The path is built by plain concatenation, so physicalApplicationPath needs a trailing
    ' separator; "C:\site\" gives "C:\site\App_Data\xwcg_demo.apr".
    Dim demoXKyFileFromFolder$ = String.Format("{0}App_Data\xwcg_demo.apr", physicalApplicationPath)

    Dim params$ : Dim prmList = New List(Of PhoneParams.AprParam)

    ' The Wizard2 entries are added only when this compiler flag is exactly "1"; any other value
    ' leaves them out entirely.
    Dim writeLicenseURLsWithLicDeregister As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\WriteLicenseURLswithLicDeregister") = "1"
    If writeLicenseURLsWithLicDeregister = True Then
      Dim licWizEnabled As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\Enabled") = "1"
      Dim useOnlyHttpRequests As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\UseOnlyHttpRequests") = "1"
      Dim forceLicenseURLs As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\ForceLicenseURLs") = "1"
      Dim forceLicenseURLsList As String = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\ForceLicenseURLsList")

      Dim wasChangedLicWizXML As Boolean = False
      Dim licWizXml As String = ""
      ' Fills wasChangedLicWizXML and licWizXml by reference from the scheme's wizard flags, URL
      ' list, autoprov URL and scheme GUID.
      Software.SetLicenseWizardValues(
                                wasChangedLicWizXML, licWizXml,
                                True, autoprovURL, schemeGUID, licWizEnabled, useOnlyHttpRequests, forceLicenseURLs, forceLicenseURLsList)

      ' Wizard2\Enabled is 1 only when the wizard XML was reported as changed, but Config is added
      ' either way, even if it is empty.
      prmList.Add(New PhoneParams.AprParam("\License\Wizard2\Enabled", IIf(wasChangedLicWizXML = True, 1, 0)))

      prmList.Add(New PhoneParams.AprParam("\License\Wizard2\Config", licWizXml))
    End If

    ' In VB a Nothing string compares as empty, so these tests add each value only when it is
    ' present and non-empty.
    If customerNumber > "" Then prmList.Add(New PhoneParams.AprParam("\License\CustomerNumber", customerNumber))
    If licenseKey > "" Then prmList.Add(New PhoneParams.AprParam("\License\ActivationID", licenseKey))

    If demoXKyFile > "" AndAlso HelpersObnorelPublic.InOut.FileIsAccessible(demoXKyFile) Then
      params = PhoneParams.SerializeAprParams(prmList)
      APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, demoXKyFile, params, "")
    End If

    If APR Is Nothing OrElse APR.Length = 0 Then
      If xkyFile > "" AndAlso HelpersObnorelPublic.InOut.FileIsAccessible(xkyFile) Then
        ' This fallback marks the license as demo and uses a fixed placeholder timestamp for both
        ' CreatedAt and TimeBomb, with 365 ValidDays.
        prmList.Add(New PhoneParams.AprParam("\System\IsDemoVersion", "1"))
        prmList.Add(New PhoneParams.AprParam("\License\CreatedAt", "1899-12-31T00-00-00"))
        prmList.Add(New PhoneParams.AprParam("\License\TimeBomb", "1899-12-31T00-00-00"))
        prmList.Add(New PhoneParams.AprParam("\License\ValidDays", 365))
        params = PhoneParams.SerializeAprParams(prmList)
        APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, xkyFile, params, "")
      End If
    End If

    ' Reached only when both earlier attempts left APR empty; it adds the demo flag and the
    ' BrandID on top of whatever prmList already holds.
    If APR Is Nothing OrElse APR.Length = 0 Then
      If demoXKyFileFromFolder > "" AndAlso HelpersObnorelPublic.InOut.FileIsAccessible(demoXKyFileFromFolder) Then
        prmList.Add(New PhoneParams.AprParam("\System\IsDemoVersion", "1"))
        prmList.Add(New PhoneParams.AprParam("\Brand\BrandID", brandID))
        params = PhoneParams.SerializeAprParams(prmList)
        APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, demoXKyFileFromFolder, params, "")
      End If
    End If

  End Sub

  ''' <summary>
  ''' Builds a SoftphoneApi XML document with two children: a TimeStamp holding the current UTC time
  ''' in AprDate format, and a Command whose Value is the enum member name. SkipResetSettings="1" is
  ''' added only when requested. Both nodes are appended under ChildNodes(1) of the document
  ''' returned by XmlInitXmlDoc.
  ''' </summary>
  Public Shared Function BuildXmlSoftphoneApi(
          ByVal sessionID As String, ByVal responseType As HelpersLicenseForm.SoftphoneApiResponses, ByVal encrypt As Boolean, ByVal skipResetSettings As Boolean
        ) As String

    Dim spXml = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("SoftphoneApi") 'XmlDocument
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(spXml, spXml.ChildNodes(1), "TimeStamp", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", HelpersAutoprov.Formatting.AprDate(Date.UtcNow)), "")

    Dim xmlnA = New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
    xmlnA.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", [System].Enum.GetName(GetType(HelpersLicenseForm.SoftphoneApiResponses), responseType)))
    If skipResetSettings = True Then xmlnA.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("SkipResetSettings", "1"))
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(spXml, spXml.ChildNodes(1), "Command", xmlnA, "")

    Dim spXmlS$ = spXml.OuterXml
    ' The serialized XML is encrypted with the session ID as the key; both callers in this class
    ' pass True, so their replies always carry the encrypted form.
    If encrypt = True Then spXmlS = HelpersNinjaTools.EncryptString(spXmlS, sessionID)

    BuildXmlSoftphoneApi = spXmlS

  End Function

  ''' <summary>
  ''' Structures
  ''' </summary>
  Public Class structures

    ''' <summary>
    ''' Handler Request
    ''' </summary>
    Public Class HandlerRequest

      ''' <summary>
      ''' Request data for a phone registration: the license key GUID, customer number, key and the
      ''' reason code.
      ''' </summary>
      Public Class RegisterPhone
        Public Property LicenseKeyGUID() As String
        Public Property CustomerNumber() As String
        Public Property LicenseKey() As String
        Public Property RegUnregReason() As Enums.RegUnregReason
      End Class

    End Class

    ''' <summary>
    ''' Handler Response
    ''' </summary>
    Public Class HandlerResponse

      ''' <summary>
      ''' JSON reply body. LicenseKey holds the base64 license buffer in one DoResponse path and the
      ''' licensing XML in the other, and SoftphoneAPI holds the encrypted command.
      ''' </summary>
      Public Class ResponseSoftphoneAPI
        Public Property [Error]() As String
        Public Property ResponseStatus() As Enums.ResponseStatus
        Public Property ResponseStatusString() As String
        Public Property LicenseKey() As String
        Public Property SoftphoneAPI() As String
        Public Property UriReplaced() As String
      End Class

    End Class

  End Class

  ''' <summary>
  ''' Instance wrapper around KeysLicense and its Autoprovisioning helper. Its field initializers
  ''' read the current HTTP application state and resolve table names, so each instance is tied to a
  ''' live request.
  ''' </summary>
  Public Class DoAction

    Dim TrialDays As Integer = 7

    Private pXLicense As ServerLicense.Lic = HttpContext.Current.Application("AppVarName_License")

    ''' <summary>
    ''' The three physical table names are resolved from virtual table constants once per instance
    ''' and handed to the KeysLicense constructor below.
    ''' </summary>
    Dim dbTable_LicenseCodes As String = DB.GetTableName(AutoprovConsts.dbTables._VirtualTblLicensingCodes)
    Dim dbTable_LicenseCodesPhoneIds As String = DB.GetTableName(AutoprovConsts.dbTables._VirtualTblLicensingCodesPhoneIDs)
    Dim dbTable_licenseCodesParams As String = DB.GetTableName(AutoprovConsts.dbTables._VirtualTblLicensingCodesParams)

    Private pHelpersKeysLicense As New AutoprovLibs.v1.KeysLicense(TrialDays, "LICENSE_KEY_SEED", dbTable_LicenseCodes, dbTable_LicenseCodesPhoneIds, dbTable_licenseCodesParams)
    Private pHelpersKeysLicenseAutoprovisioning As New AutoprovLibs.v1.KeysLicense.Autoprovisioning

    Sub New(ByVal _trialDays As Integer)
      TrialDays = _trialDays
    End Sub

    Public Function GenerateLicenseKey(isJuggler As Boolean, keyDate As Date, isTrialKey As Boolean) As String

      GenerateLicenseKey = pHelpersKeysLicense.GenerateLicenseKey(isJuggler, keyDate, isTrialKey)

    End Function

    ''' <summary>
    ''' Both RegisterPhone overloads delegate directly; this one passes empty strings for the
    ''' helper's last two arguments.
    ''' </summary>
    Public Function RegisterPhone(activationKey As Autoprovisioning.JugglerKey, licID As String) As Boolean

      RegisterPhone = pHelpersKeysLicenseAutoprovisioning.RegPhone(activationKey, licID, "", "")

    End Function

    Public Function RegisterPhone(phoneIdGUID As String, licenseKey As String, licID As String, setInitiated As Boolean) As Boolean

      RegisterPhone = pHelpersKeysLicenseAutoprovisioning.RegPhone(phoneIdGUID, licenseKey, licID, setInitiated)

    End Function

    Public Function UnregisterPhone(activationKey As Autoprovisioning.JugglerKey, licID As String) As Enums.ResponseStatus

      UnregisterPhone = pHelpersKeysLicenseAutoprovisioning.UnregisterPhone(activationKey, licID)

    End Function

    ''' <summary>
    ''' Machine identity is passed as three values (current, left-hand and previous IDs) to every
    ''' lookup in this class, so they all match a machine the same way.
    ''' </summary>
    Public Function UnregisterPhone(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As Enums.ResponseStatus

      UnregisterPhone = pHelpersKeysLicenseAutoprovisioning.UnregisterPhone(licenseKey, licID, licID_Left, previousLicID)

    End Function

    ''' <summary>
    ''' Delegates to the shared query layer and does not use the KeysLicense instances.
    ''' </summary>
    Public Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As Boolean

      HasBrandLicense = Queries.Licensing.HasBrandLicense(schemeGUID, licID, licID_Left, previousLicID)

    End Function

    Public Function GetExistingLicenseKey(schemeGUID As String, licID As String, licID_Left As String, previousLidID As String) As String

      GetExistingLicenseKey = Queries.Licensing.GetExistingLicenseKey(schemeGUID, licID, licID_Left, previousLidID)

    End Function

    Public Function GetActivationKey(licenseKey As String, schemeGUID As String, licId As String, licId_Left As String, previousLicId As String) As Autoprovisioning.JugglerKey

      GetActivationKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(licenseKey, schemeGUID, "", licId, licId_Left, previousLicId)

    End Function

    ''' <summary>
    ''' Validates that the key belongs to the requesting scheme or brand, then checks or performs
    ''' the machine registration. Only on success does it log and build the license buffer.
    ''' responseStatus is set on every exit path, and APR is filled only after a registration result
    ''' of 9001, 9003 or 9005. The request parameters are parsed with LCID 1033.
    ''' </summary>
    Public Sub GenerateKeyAPR(
                              licenseKey$, licenseDate As Date, regUnregReason As Enums.RegUnregReason, enableP2PEncryption As Boolean, licId$, licId_Left$, previousLicId$,
                              ByRef responseStatus As Enums.ResponseStatus, ByRef APR() As Byte, ByRef [error] As String
                              )
      Dim rUrlParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)
      Dim schemeParams As List(Of PhoneParams.AprParam) = rUrlParams.schemeParams

      Dim activationKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(licenseKey, licId, licId_Left, previousLicId)

      ' Test keys and non-brand schemes are matched by SchemeGUID, against either the request's
      ' scheme GUID or the ParentTagStr wizard setting. Keys for brand schemes are matched by
      ' BrandID instead. Or does not short-circuit, so both casts are always evaluated.
      If CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsTestKey = True Or rUrlParams.scheme.isBrand = False Then
        'checking if the SchemeGUID is ok
        If CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).SchemeGUID <> rUrlParams.scheme.GUID And CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).SchemeGUID <> PhoneParams.GetAprParamValue(rUrlParams.schemeParams, "\CompilerValue\License\Wizard\ParentTagStr") Then
          responseStatus = Enums.ResponseStatus._2151_ActivationCodeBelongsToADifferentApplication
          Exit Sub
        End If
      Else
        'checking if BrandID is ok
        Dim brandID = -1
        Dim brandIDStr = PhoneParams.GetAprParamValue(rUrlParams.schemeParams, "\Brand\BrandID")
        ' A non-numeric configured BrandID stops with 2171. The check below rejects only negative
        ' values, so 0 passes on to the comparison.
        If IsNumeric(brandIDStr) Then
          brandID = CInt(brandIDStr)
        Else
          responseStatus = Enums.ResponseStatus._2171_ServerErrorTheConfiguredBrandIDNotANumber
          Exit Sub
        End If
        If brandID < 0 Then
          responseStatus = Enums.ResponseStatus._2173_ServerErrorTheConfiguredBrandIDIsZeroOrNegative
          Exit Sub
        End If

        ' Builds the accepted brand list from the configured ID and every numeric entry of the
        ' semicolon list; brand 12 with "30;x;31" accepts {12, 30, 31}.
        Dim alternativeBrandIDs() As String = Split(PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeBrandIDs"), ";")
        Dim alternativeBrandIDsFinal As New ArrayList : alternativeBrandIDsFinal.Add(brandID)

        For Each altID In alternativeBrandIDs
          If IsNumeric(altID) Then alternativeBrandIDsFinal.Add(CInt(altID))
        Next

        If alternativeBrandIDsFinal.Contains(CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).BrandID) = False Then
          responseStatus = Enums.ResponseStatus._2277_SchemeBrandAndServerBrandAreNotThe
          Exit Sub
        End If
      End If

      ' A key row without a LicenseKey ends with 2279 and never reaches registration.
      If CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).LicenseKey = "" Then
        responseStatus = Enums.ResponseStatus._2279_LicenseKeyNotSet

      Else
        Dim dontCheckLicenseCount As Boolean = PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\DontCheckLicenseCount") = "1"

        ' CheckRegisterPhone uses the machine IDs from the request, not the licId arguments used
        ' to load the key, and skips the license count check when DontCheckLicenseCount is "1".
        responseStatus = pHelpersKeysLicenseAutoprovisioning.CheckRegisterPhone(CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).CustomerNumber, CType(activationKey, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).LicenseKey, rUrlParams.LicID, rUrlParams.LicID_Left, rUrlParams.PreviousLicID, dontCheckLicenseCount)
        If responseStatus = Enums.ResponseStatus._9001_RegisterOk Or
           responseStatus = Enums.ResponseStatus._9003_PhoneAlreadyRegistered Or
           responseStatus = Enums.ResponseStatus._9005_PhoneReregistered Then

          Dim licenseLogNote As New Text.StringBuilder
          ' The log note is always empty here because nothing is appended to the builder.
          Queries2.NinjaLicensing.AddLicenseLog(activationKey.LicenseKey, rUrlParams.LicID, rUrlParams.SoftwareVersion, Enums.PhoneStatus._PhoneStatus_0_Registered, regUnregReason, licenseLogNote.ToString)

          ' Passes the request's scheme list, the same object as schemeParams above; GenarateAPR
          ' reads the template settings from it.
          GenarateAPR(rUrlParams.schemeParams, activationKey, licenseDate, enableP2PEncryption, APR, [error])

          ' Any failure reported by GenarateAPR replaces the successful registration status with
          ' 2313, even though the registration itself stays in place.
          If [error] > "" Or APR Is Nothing OrElse APR.Length = 0 Then
            responseStatus = Enums.ResponseStatus._2313_CannotGenerateTheAPRFile ' ninja tools error
          End If
        End If

      End If

    End Sub

  End Class

  Public Class PageTools

    ''' <summary>
    ''' Uses the member's DescriptionAttribute text as a resource key and falls back to the enum
    ''' name when the lookup is empty or starts with "(NOT FOUND!)". It escapes quotes for use
    ''' inside a script string and turns underscores into spaces. If _2279_LicenseKeyNotSet has
    ''' value 2279 and no description, the output is "&lt;span&gt;2279&lt;/span&gt;&lt;span&gt; 2279
    ''' LicenseKeyNotSet&lt;/span&gt;".
    ''' </summary>
    Public Shared Function GetEnumDescription_v2(rm As System.Resources.ResourceManager, ByVal responseStatus As Enums.ResponseStatus) As String

      Dim value As String = responseStatus.ToString
      ' GetField looks up the member by name, so responseStatus must be a defined member; an
      ' undefined value has no field to read attributes from.
      Dim fieldInfo As Reflection.FieldInfo = responseStatus.GetType.GetField(responseStatus.ToString)
      Dim _Attributes() As System.ComponentModel.DescriptionAttribute = CType(fieldInfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())

      If _Attributes.Length > 0 Then
        value = HelpersObnorelPublic.Resources.GetString(rm, False, _Attributes(0).Description)
        If value = "" OrElse value.StartsWith("(NOT FOUND!)") Then value = responseStatus.ToString
      End If

      value = Replace(value, "'", "\'")
      value = Replace(value, """", "\""")
      value = Replace(value, "_", " ")

      value = String.Format("<span>{0}</span><span>{1}</span>", CInt(responseStatus), value)

      Return value

    End Function

    ''' <summary>
    ''' Same lookup and quote escaping as GetEnumDescription_v2, but it keeps underscores and
    ''' renders the code in a smaller italic span followed by a space and the text.
    ''' </summary>
    Public Shared Function GetEnumDescription(rm As System.Resources.ResourceManager, ByVal responseStatus As Enums.ResponseStatus) As String

      Dim value As String = responseStatus.ToString
      Dim fieldInfo As Reflection.FieldInfo = responseStatus.GetType.GetField(responseStatus.ToString)
      Dim _Attributes() As System.ComponentModel.DescriptionAttribute = CType(fieldInfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())

      If _Attributes.Length > 0 Then
        value = HelpersObnorelPublic.Resources.GetString(rm, False, _Attributes(0).Description)
        If value = "" OrElse value.StartsWith("(NOT FOUND!)") Then value = responseStatus.ToString
      End If

      value = Replace(value, "'", "\'")
      value = Replace(value, """", "\""")

      value = String.Format("<span style=""font-style:italic; font-size:80%;"">{0}</span> {1}", CInt(responseStatus), value)

      Return value

    End Function

  End Class

  Public Class Response

    ''' <summary>
    ''' The reply text is looked up by the numeric status from the "license_ENUMSTR" resources for
    ''' the given lcid. It is then sent as the error text with no license buffer.
    ''' </summary>
    Public Shared Sub DoResponse(ByVal responseStatus As Enums.ResponseStatus, lcid As Integer)

      Dim description$ = [Enum].GetName(GetType(Enums.ResponseStatus), responseStatus)
      description = Replace(description, "_", " ")

      Dim rm = HelpersObnorelPublic.Resources.GetResourceManager(1033, lcid, "")
      description = HelpersObnorelPublic.Resources.GetString(rm, "license_ENUMSTR", "", CInt(responseStatus), False)

      DoResponse(responseStatus, Nothing, 0, False, description)

    End Sub

    ''' <summary>
    ''' When a buffer is present, it is returned as base64 with an encrypted ImportLicense command
    ''' and its size is logged. Without one, LicenseKey and SoftphoneAPI stay Nothing and only the
    ''' status and error are serialized.
    ''' </summary>
    Public Shared Sub DoResponse(ByVal responseStatus As Enums.ResponseStatus, APR() As Byte, sessionID$, skipResetSettings As Boolean, [error] As String)

      Dim response As New structures.HandlerResponse.ResponseSoftphoneAPI
      response.Error = [error]
      response.ResponseStatus = responseStatus
      response.ResponseStatusString = [Enum].GetName(GetType(Enums.ResponseStatus), responseStatus)

      If APR IsNot Nothing AndAlso APR.Length > 0 Then
        response.LicenseKey = Convert.ToBase64String(APR)
        response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(sessionID, HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, True, skipResetSettings)
        Log.Licensing("APR length: " & HelpersObnorelPublic.Common.GetFileSize(APR.Length, False), "")
      End If

      HelpersObnorelPublic.json.ResponseJSonObject(response)

    End Sub

    ''' <summary>
    ''' Fills the cloud licensing input with fixed LCID 1031 and the request's machine IDs, then
    ''' initializes the license response. The key's details are copied only when registered is True,
    ''' and the matching action flag is set. The result is serialized to XML in LicenseKey, next to
    ''' an encrypted ImportLicense command.
    ''' </summary>
    Public Shared Function GetResponseSoftphoneAPI(
                            ByVal responseStatus As Enums.ResponseStatus, pRequest As HelpersLicenseForm.RequestUrlParams, isInBasicMode As Boolean, softphoneLicense As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, actionType As AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType,
                            registered As Boolean, forceShowLicensingWindow As Boolean, [error] As String) As structures.HandlerResponse.ResponseSoftphoneAPI

      Dim st As New AutoprovLibs.v2017.Cloud.IncomingParams.Licensing()
      st.BrandID = softphoneLicense.BrandID
      st.CustomerNumber = softphoneLicense.CustomerNumber
      st.LCID = 1031
      st.LicenseKey = softphoneLicense.LicenseKey
      st.MachineID = pRequest.LicID
      st.PrevMachineID = pRequest.PreviousLicID
      st.ParentWindow = CType(pRequest.Window, Integer)
      st.SchemeGUID = softphoneLicense.SchemeGUID
      st.SessionID = pRequest.SessionID

      Dim lps = AutoprovLibs.v2017.Cloud.Tools.InitResponseLicense(st)

      With lps
        If registered = True Then
          .CustomerNumber = softphoneLicense.CustomerNumber
          .LicenseKey = softphoneLicense.LicenseKey
          .IsTrial = CType(softphoneLicense, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsTestKey
          .IsActive = CType(softphoneLicense, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsActive
          .ValidUntil = CType(softphoneLicense, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).ValidUntil
          .InvoiceNumber = softphoneLicense.InvoiceNumber
          ' IIf evaluates both branches; an unset LicenseDate is replaced by the fixed placeholder
          ' date.
          .LicenseDate = IIf(softphoneLicense.LicenseDate = Nothing, New Date(1899, 12, 31), softphoneLicense.LicenseDate)
          .LicenseKey = softphoneLicense.LicenseKey
          .TrialRequestedOn = IIf(CType(softphoneLicense, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).IsTestKey = True, CType(softphoneLicense, AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes).LicenseDate, New Date(1899, 12, 31))
        End If
        ' Only Register, Unregister and LicenseCheck set a success flag; any other action type
        ' leaves all three unset.
        Select Case actionType
          Case AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Register : .ActionRegistrationSuccess = True
          Case AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Unregister : .ActionUnregistrationSuccess = True
          Case AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.LicenseCheck : .ActionLicenseCheckSuccess = True
        End Select
      End With

      ' Runs after the key fields are copied in, so a registered license already has its
      ' ValidUntil set when expiry days are computed.
      AutoprovLibs.v2017.Cloud.Tools.SetExpiryDays(lps)

      ' Only phones whose status is Registered are counted, while NumberOfLicenses reports the
      ' key's original counter, not the number remaining.
      Dim registeredPhones = softphoneLicense.PhoneIDs.FindAll(Function(x As Autoprovisioning.JugglerKey.JugglerKeyPhoneID) x.PhoneStatus = Enums.PhoneStatus._PhoneStatus_0_Registered)
      lps.NumberOfLicenses = softphoneLicense.LicenseCounterOrig
      lps.RegisteredPhones = registeredPhones.Count
      lps.Registered = registered

      ' An unregistered request asks for the SDK functionality in its unlicensed form, further
      ' shaped by basic mode.
      lps.SDKLicensedFunctionality = AutoprovLibs.v2017.Cloud.Tools.GetSDKFunctionality(pRequest.libParams, registered = False, isInBasicMode)

      ' When the request came from the license splash window, the command carries
      ' SkipResetSettings="1".
      Dim isOpendByPage = pRequest.Window = HelpersLicenseForm.ParentWindow.TfrmLicenseSplash

      Dim response As New structures.HandlerResponse.ResponseSoftphoneAPI
      response.Error = [error]
      response.ResponseStatus = responseStatus
      response.ResponseStatusString = [Enum].GetName(GetType(Enums.ResponseStatus), responseStatus)
      response.LicenseKey = AutoprovLibs.v2017.Cloud.Tools.BuildXML(Consts.g_GLOBAL_LOG, Nothing, AutoprovLibs.v2017.Cloud.Enums.RequestType.LicensingInfo, pRequest.cloudRequestData, lps, forceShowLicensingWindow, AutoprovLibs.v2017.Cloud.Enums.LicenseLevelOfProduct._AutoDetect, AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat.Xml3SoftClient)
      response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, True, isOpendByPage)
      response.UriReplaced = pRequest.UriReplaced

      Return response

    End Function

    ''' <summary>
    ''' Builds the reply with GetResponseSoftphoneAPI and writes it as JSON to the current response.
    ''' </summary>
    Public Shared Sub DoResponse(
                        ByVal responseStatus As Enums.ResponseStatus, pRequest As HelpersLicenseForm.RequestUrlParams, isInBasicMode As Boolean, softphoneLicense As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, actionType As AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType,
                        registered As Boolean, forceShowLicensingWindow As Boolean, [error] As String)

      Dim response = HelpersLicensing_2015.Response.GetResponseSoftphoneAPI(responseStatus, pRequest, isInBasicMode, softphoneLicense, actionType, registered, forceShowLicensingWindow, [error])

      HelpersObnorelPublic.json.ResponseJSonObject(response)

    End Sub

  End Class

End Class
