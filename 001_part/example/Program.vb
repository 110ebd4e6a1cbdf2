Imports System.Web

''' <summary>
''' Does the host's part for HelpersLicensing_2015: the request from the command line, then the
''' licensing page's activation, answered as JSON on standard output.
''' Example.exe database-file query-string license-key
''' </summary>
Module Program

  Sub Main(args() As String)
    HelpersAutoprov.DB.FileName = args(0)
    AppDomain.CurrentDomain.SetData(".appPath", Environment.CurrentDirectory)
    AppDomain.CurrentDomain.SetData(".appVPath", "/")
    HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/license.aspx", args(1)), New HttpResponse(Console.Out))

    Dim request As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)
    Dim status As AutoprovLibs.Enums.ResponseStatus, apr() As Byte = Nothing, [error] = ""
    Call New HelpersLicensing_2015.DoAction(7).GenerateKeyAPR(args(2), Date.Now, AutoprovLibs.Enums.RegUnregReason._RegUnregReason_0_Activation, False,
                                                              request.LicID, request.LicID_Left, request.PreviousLicID, status, apr, [error])
    HelpersLicensing_2015.Response.DoResponse(status, apr, request.SessionID, False, [error])
    Console.WriteLine()
  End Sub

End Module
