Imports System.Web

Namespace HelpersObnorelPublic

  Public Class InOut

    ''' <summary>
    ''' Any exception counts as not accessible, for example a missing file, no read rights or a
    ''' lock.
    ''' </summary>
    Public Shared Function FileIsAccessible(path As String) As Boolean
      Try
        IO.File.OpenRead(path).Close()
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

  End Class

  Public Class Common

    ''' <summary>
    ''' A readable size: 1536 gives "1.5 KB" (1000 a step when decimalUnits).
    ''' </summary>
    Public Shared Function GetFileSize(size As Double, decimalUnits As Boolean) As String
      Dim units = {"Bytes", "KB", "MB", "GB", "TB"}
      Dim unitSize = If(decimalUnits, 1000, 1024)
      Dim i = 0
      ' Stops at TB, so 2048 TB in binary units stays "2048 TB". For example, 1,500,000 with
      ' decimalUnits gives 1500 KB and then "1.5 MB".
      Do While size >= unitSize AndAlso i < units.Length - 1
        size /= unitSize : i += 1
      Loop
      ' Uses the invariant culture with up to two decimals. For example, 1000 gives "1000 Bytes"
      ' in binary units and "1 KB" in decimal units.
      Return size.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture) & " " & units(i)
    End Function

  End Class

  ''' <summary>
  ''' The status texts: Strings.resx, in English.
  ''' </summary>
  Public Class Resources

    Public Shared Function GetResourceManager(defaultLcid As Integer, lcid As Integer, name As String) As System.Resources.ResourceManager
      ' Changes the current thread's UI culture as a side effect; an lcid of 0 or less falls back
      ' to defaultLcid.
      Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(If(lcid > 0, lcid, defaultLcid))
      ' A name of "" or Nothing selects "Strings".
      Return New System.Resources.ResourceManager(If(name > "", name, "Strings"), GetType(Resources).Assembly)
    End Function

    ''' <summary>
    ''' The text of key, or "(NOT FOUND!) key" when the resources lack it.
    ''' </summary>
    Public Shared Function GetString(rm As System.Resources.ResourceManager, htmlEncode As Boolean, key As String) As String
      Dim value As String = Nothing
      Try
        ' Swallows any exception from the lookup and treats the key as missing.
        value = rm.GetString(key)
      Catch ex As Exception
      End Try
      If value Is Nothing Then Return "(NOT FOUND!) " & key
      Return If(htmlEncode, HttpUtility.HtmlEncode(value), value)
    End Function

    ''' <summary>
    ''' The text of name_id, or defaultValue when the resources lack it.
    ''' </summary>
    Public Shared Function GetString(rm As System.Resources.ResourceManager, name As String, defaultValue As String, id As Integer, htmlEncode As Boolean) As String
      Dim value = GetString(rm, htmlEncode, name & "_" & id)
      ' Relies on the marker prefix. For example, name "license" with id 2281 looks up
      ' "license_2281". A text that itself starts with "(NOT FOUND!)" also yields defaultValue.
      Return If(value.StartsWith("(NOT FOUND!)"), defaultValue, value)
    End Function

  End Class

  Public Class json

    Public Shared Sub ResponseJSonObject(value As Object)
      ' Needs HttpContext.Current to be set; Program sets one that writes to the console.
      HttpContext.Current.Response.ContentType = "application/json"
      HttpContext.Current.Response.Write(New Script.Serialization.JavaScriptSerializer().Serialize(value))
    End Sub

  End Class

  Namespace XML

    Public Class XmlBuilder

      Public Class XmlNodeAttribute
        Public Property Name As String
        Public Property Value As String

        Sub New(name As String, value As String)
          Me.Name = name
          Me.Value = value
        End Sub
      End Class

      ''' <summary>
      ''' A document whose first child is the declaration and second the root element.
      ''' </summary>
      Public Shared Function XmlInitXmlDoc(rootName As String) As System.Xml.XmlDocument
        Dim doc As New System.Xml.XmlDocument
        ' The declaration comes first and the root second, so callers reach the root as
        ' ChildNodes(1).
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
        doc.AppendChild(doc.CreateElement(rootName))
        Return doc
      End Function

      Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attribute As XmlNodeAttribute, text As String) As System.Xml.XmlElement
        Return XmlAppendNode(doc, parent, name, {attribute}, text)
      End Function

      Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attributes As IEnumerable(Of XmlNodeAttribute), text As String) As System.Xml.XmlElement
        Dim node = doc.CreateElement(name)
        For Each attribute In attributes
          ' If the same attribute name appears twice, the last value wins.
          node.SetAttribute(attribute.Name, attribute.Value)
        Next
        ' Empty or Nothing text adds no text node.
        If text > "" Then node.InnerText = text
        parent.AppendChild(node)
        Return node
      End Function

    End Class

  End Namespace

End Namespace
