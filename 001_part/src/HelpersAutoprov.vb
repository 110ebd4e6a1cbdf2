Imports Mono.Data.Sqlite
Imports HelpersObnorelPublic.XML

Namespace HelpersAutoprov

  Public Class AutoprovConsts

    ''' <summary>
    ''' GetTableName strips the "_VirtualTbl" prefix: _VirtualTblLicensingCodesParams gives
    ''' "LicensingCodesParams", the table name the queries use.
    ''' </summary>
    Public Enum dbTables
      _VirtualTblLicensingCodes
      _VirtualTblLicensingCodesPhoneIDs
      _VirtualTblLicensingCodesParams
    End Enum

  End Class

  Public Class Consts
    Public Shared g_GLOBAL_LOG As Boolean = False
  End Class

  ''' <summary>
  ''' The licensing database: one SQLite file, named by the LicensingDatabase app setting. A file
  ''' without tables gets the schema (schema.sql) first.
  ''' </summary>
  Public Class DB

    ''' <summary>
    ''' Read from the app setting when the class is first used. Program overwrites it before any
    ''' query, and each Open takes whatever value is current at that moment.
    ''' </summary>
    Public Shared FileName As String = Configuration.ConfigurationManager.AppSettings("LicensingDatabase")

    Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
      Return Replace(table.ToString, "_VirtualTbl", "")
    End Function

    ''' <summary>
    ''' Runs sql with values as its parameters @p0, @p1, ...
    ''' </summary>
    Public Shared Function Query(sql As String, ParamArray values() As Object) As DataTable
      ' Each call opens and closes its own connection. Load reads every row before the connection
      ' is disposed, so the returned table stays usable.
      Using connection = Open(), command = NewCommand(connection, sql, values)
        Dim table As New DataTable
        table.Load(command.ExecuteReader)
        Return table
      End Using
    End Function

    Public Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
      Using connection = Open(), command = NewCommand(connection, sql, values)
        ' Returns the number of affected rows; RegPhone and UnregisterPhone use it as their
        ' success test.
        Return command.ExecuteNonQuery
      End Using
    End Function

    ''' <summary>
    ''' Sets item's properties from the row's columns of the same names.
    ''' </summary>
    Public Shared Sub Fill(item As Object, row As DataRow)
      ' Skips columns that have no property of exactly that name (GetProperty is case-sensitive)
      ' and skips NULL values, leaving the item's defaults. This is why RequestUrlParams selects
      ' "IsBrand AS isBrand".
      For Each column As DataColumn In row.Table.Columns
        If item.GetType.GetProperty(column.ColumnName) IsNot Nothing AndAlso IsDBNull(row(column)) = False Then CallByName(item, column.ColumnName, CallType.Let, row(column))
      Next
    End Sub

    Private Shared Function Open() As SqliteConnection
      Dim connection As New SqliteConnection("Data Source=" & FileName)
      connection.Open()
      ' Every connection checks for tables. On a file with none, the embedded schema.sql runs as
      ' one command before the caller's statement does.
      Using command = NewCommand(connection, "SELECT count(*) FROM sqlite_master WHERE type = 'table'", {})
        If CInt(command.ExecuteScalar) = 0 Then
          command.CommandText = New IO.StreamReader(GetType(DB).Assembly.GetManifestResourceStream("schema.sql")).ReadToEnd
          command.ExecuteNonQuery()
        End If
      End Using
      Return connection
    End Function

    Private Shared Function NewCommand(connection As SqliteConnection, sql As String, values() As Object) As SqliteCommand
      Dim command = connection.CreateCommand
      command.CommandText = sql
      For i = 0 To values.Length - 1
        command.Parameters.AddWithValue("@p" & i, values(i))
      Next
      Return command
    End Function

  End Class

  Public Class Queries

    Public Class Licensing

      ''' <summary>
      ''' The scheme's key under which this machine (or its left or previous ID) is registered; "" if none.
      ''' </summary>
      Public Shared Function GetExistingLicenseKey(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As String
        ' LicID <> '' stops an empty left or previous ID from matching rows without an ID. With
        ' several matches, the first row SQLite returns wins.
        Dim rows = DB.Query("SELECT c.LicenseKey FROM LicensingCodes c JOIN LicensingCodesPhoneIDs p ON p.LicenseKey = c.LicenseKey " &
                            "WHERE c.SchemeGUID = @p0 AND p.PhoneStatus = @p4 AND p.LicID <> '' AND p.LicID IN (@p1, @p2, @p3)",
                            schemeGUID, licID, licID_Left, previousLicID, AutoprovLibs.Enums.PhoneStatus._PhoneStatus_0_Registered).Rows
        ' If no registered machine matches, the result is "".
        Return If(rows.Count > 0, rows(0)(0), "")
      End Function

      ''' <summary>
      ''' Whether this machine holds a registered key of the scheme's brand (its \Brand\BrandID).
      ''' </summary>
      Public Shared Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As Boolean
        ' True when any registered row matching one of the IDs belongs to a key whose BrandID
        ' equals this scheme's \Brand\BrandID param. The key's own scheme does not matter.
        Return DB.Query("SELECT 1 FROM LicensingCodes c JOIN LicensingCodesPhoneIDs p ON p.LicenseKey = c.LicenseKey " &
                        "JOIN SchemeParams s ON s.SchemeGUID = @p0 AND s.Name = '\Brand\BrandID' AND s.Value = c.BrandID " &
                        "WHERE p.PhoneStatus = @p4 AND p.LicID <> '' AND p.LicID IN (@p1, @p2, @p3)",
                        schemeGUID, licID, licID_Left, previousLicID, AutoprovLibs.Enums.PhoneStatus._PhoneStatus_0_Registered).Rows.Count > 0
      End Function

    End Class

  End Class

  Public Class Queries2

    Public Class NinjaLicensing

      Public Shared Sub AddLicenseLog(licenseKey As String, licID As String, softwareVersion As String, phoneStatus As AutoprovLibs.Enums.PhoneStatus, regUnregReason As AutoprovLibs.Enums.RegUnregReason, note As String)
        ' Adds one row per call, stamped with the current time.
        DB.Execute("INSERT INTO LicenseLog (LicenseKey, LicID, SoftwareVersion, PhoneStatus, RegUnregReason, Note, CreatedAt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                   licenseKey, licID, softwareVersion, phoneStatus, regUnregReason, note, Date.Now)
      End Sub

    End Class

  End Class

  ''' <summary>
  ''' License file (APR) params: one "name=value" line each.
  ''' </summary>
  Public Class PhoneParams

    Public Class AprParam
      Inherits XmlBuilder.XmlNodeAttribute

      Sub New(name As String, value As String)
        MyBase.New(name, value)
      End Sub
    End Class

    Public Shared Function GetAprParamValue(params As List(Of AprParam), name As String) As String
      ' Returns the first param with that name, or "" when there is none, so a missing param looks
      ' the same as an empty value.
      Dim param = params.Find(Function(x) x.Name = name)
      Return If(param Is Nothing, "", param.Value)
    End Function

    Public Shared Function SerializeAprParams(params As List(Of AprParam)) As String
      ' Puts CRLF between lines with none after the last, the separator GenerateKeyBuffer splits
      ' on.
      Return String.Join(vbCrLf, params.Select(Function(x) x.Name & "=" & x.Value))
    End Function

  End Class

  Public Class Software

    ''' <summary>
    ''' Builds the license wizard config: the license URL of the autoprov URL and scheme, or the
    ''' forced URL list (";" between them). changed tells whether xml was changed.
    ''' </summary>
    Public Shared Sub SetLicenseWizardValues(ByRef changed As Boolean, ByRef xml As String,
                                             withDeregister As Boolean, autoprovURL As String, schemeGUID As String, wizardEnabled As Boolean, useOnlyHttpRequests As Boolean, forceLicenseURLs As Boolean, forceLicenseURLsList As String)
      ' When the wizard is off, both xml and changed keep the values passed in.
      If wizardEnabled = False Then Exit Sub

      ' The forced list is split on ";" as given, empty entries included. Otherwise autoprovURL is
      ' joined without a separator, so "host/" and "S1" give "host/license.aspx?SchemeGUID=S1".
      Dim urls = If(forceLicenseURLs, Split(forceLicenseURLsList, ";"), {autoprovURL & "license.aspx?SchemeGUID=" & schemeGUID})
      Dim doc = XmlBuilder.XmlInitXmlDoc("LicenseWizard")
      XmlBuilder.XmlAppendNode(doc, doc.ChildNodes(1), "Config", {
                               New XmlBuilder.XmlNodeAttribute("UseOnlyHttpRequests", IIf(useOnlyHttpRequests, "1", "0")),
                               New XmlBuilder.XmlNodeAttribute("Deregister", IIf(withDeregister, "1", "0"))}, "")
      For Each url In urls
        XmlBuilder.XmlAppendNode(doc, doc.ChildNodes(1), "URL", New XmlBuilder.XmlNodeAttribute("Value", url), "")
      Next

      ' changed compares the new XML text with the text passed in, so identical settings report
      ' False.
      changed = doc.OuterXml <> xml
      xml = doc.OuterXml
    End Sub

  End Class

  ''' <summary>
  ''' Writes to the trace.
  ''' </summary>
  Public Class Log

    Public Shared Sub WriteLog(source As String, message As String)
      Trace.WriteLine(message, source)
    End Sub

    Public Shared Sub Licensing(message As String, detail As String)
      Trace.WriteLine(message & " " & detail, "Licensing")
    End Sub

  End Class

  Public Class Formatting

    ''' <summary>
    ''' 7 March 2015 14:05:09 gives "2015-03-07T14-05-09".
    ''' </summary>
    Public Shared Function AprDate(value As Date) As String
      Return Format(value, "yyyy-MM-ddTHH-mm-ss")
    End Function

  End Class

  Public Class ServerLicense

    ''' <summary>
    ''' The server licence object kept in Application("AppVarName_License"): declared only.
    ''' </summary>
    Public Class Lic
    End Class

  End Class

End Namespace
