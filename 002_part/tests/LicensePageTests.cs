/*
 * Starts the site with a bash script on a free loopback port, then checks over HTTP that the old
 * license page answers with a 302 redirect to the new path and keeps its query string.
 */
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

public class LicensePageTests
{
    static HttpWebResponse Get(string url)
    {
        var request = (HttpWebRequest)WebRequest.Create(url);
        // Redirects are not followed, so the 302 and its Location header stay visible to the
        // asserts.
        request.AllowAutoRedirect = false;
        // GetResponse throws on error statuses, so the catch returns the carried response instead,
        // which is null when nothing answered.
        try { return (HttpWebResponse)request.GetResponse(); }
        catch (WebException e) { return (HttpWebResponse)e.Response; }
    }

    [Fact]
    public void OldLicensingUrl_RedirectsToTheNewOneWithItsQuery()
    {
        // Port 0 lets the OS pick a free port, and stopping the listener frees it for the site to
        // bind.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        var start = new ProcessStartInfo("bash", Path.GetFullPath("../../../../start")) { UseShellExecute = false };
        start.EnvironmentVariables["PORT"] = port.ToString();
        var site = Process.Start(start);
        try
        {
            HttpWebResponse response = null;
            // Polls once a second, up to 60 times, while there is no response or a 502, to wait
            // for the site to start.
            for (int i = 0; i < 60 && (response == null || response.StatusCode == HttpStatusCode.BadGateway); i++, Thread.Sleep(1000))
                response = Get("http://127.0.0.1:" + port + "/license.aspx?x=1&y=2");

            Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            Assert.Equal("/cisco-v2/license.aspx?x=1&y=2", response.Headers["Location"]);
            Assert.Equal("/cisco-v2/license.aspx", Get("http://127.0.0.1:" + port + "/license.aspx").Headers["Location"]);
        }
        finally
        {
            // Runs kill on the bash process id and waits for it to exit.
            Process.Start("kill", site.Id.ToString()).WaitForExit();
        }
    }
}
