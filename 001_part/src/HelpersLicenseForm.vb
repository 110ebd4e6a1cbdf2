Imports System.Web
Imports HelpersAutoprov

Public Class HelpersLicenseForm

  ''' <summary>
  ''' RequestUrlParams parses this from the query string by name: "TfrmLicenseSplash" gives 1.
  ''' </summary>
  Public Enum ParentWindow
    TfrmLicenseSplash = 1
    TfrmSettingsEditor = 2
  End Enum

  Public Enum SoftphoneApiResponses
    ImportLicense
  End Enum

  Public Class SchemeInfo
    Public Property GUID As String = ""
    Public Property isBrand As Boolean
  End Class

  ''' <summary>
  ''' The licensing request's query string (parameters named as the members; SchemeGUID,
  ''' ParentWindow), with the scheme and its params from the database. An unknown scheme is empty.
  ''' </summary>
  Public Class RequestUrlParams

    Public Property Window As ParentWindow
    Public Property scheme As New SchemeInfo
    Public Property schemeParams As New List(Of PhoneParams.AprParam)
    Public Property LicID As String
    Public Property LicID_Left As String
    Public Property PreviousLicID As String
    Public Property SoftwareVersion As String
    Public Property SessionID As String
    Public Property libParams As String
    Public Property cloudRequestData As String
    Public Property UriReplaced As String

    Sub New(request As HttpRequest, lcid As Integer)
      For Each name In {"LicID", "LicID_Left", "PreviousLicID", "SoftwareVersion", "SessionID", "libParams", "cloudRequestData", "UriReplaced"}
        ' Appending "" turns a missing parameter (Nothing) into "", so each listed property ends
        ' up a string. CallByName sets them by name, so the list must match the property names.
        CallByName(Me, name, CallType.Let, request.QueryString(name) & "")
      Next
      ' A missing or unknown value leaves Window at 0, which no member names.
      [Enum].TryParse(request.QueryString("ParentWindow"), Window)

      Dim rows = DB.Query("SELECT GUID, IsBrand AS isBrand FROM Schemes WHERE GUID = @p0", request.QueryString("SchemeGUID") & "").Rows
      ' For an unknown or missing SchemeGUID, scheme keeps GUID "" and schemeParams stays empty.
      If rows.Count = 0 Then Exit Sub
      DB.Fill(scheme, rows(0))
      For Each row As DataRow In DB.Query("SELECT Name, Value FROM SchemeParams WHERE SchemeGUID = @p0", scheme.GUID).Rows
        schemeParams.Add(New PhoneParams.AprParam(row("Name"), row("Value")))
      Next
    End Sub

  End Class

End Class
