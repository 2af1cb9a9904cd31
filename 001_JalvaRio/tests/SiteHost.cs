/*
 * Test fixture that finds the repository root by walking up from the test binaries until
 * scripts/serve-site.sh appears. It copies the example site to a new temporary folder, adds a
 * File.aspx test page, and starts the script on two free ports. The constructor returns only once
 * the site answers, so each test can call Get at once. Dispose kills the script and deletes the
 * copy, together with any files the tests wrote there.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace JalvaRio.Tests
{
  /// <summary>
  /// A copy of the example site served by scripts/serve-site.sh (nginx and fastcgi-mono-server4)
  /// on free loopback ports, stopped again when disposed.
  /// </summary>
  public class SiteHost : IDisposable
  {
    private readonly Process server;
    public readonly string SiteDir;
    public readonly string BaseUrl;

    public SiteHost()
    {
      string root = AppDomain.CurrentDomain.BaseDirectory;
      // If no parent folder has the script, GetDirectoryName finally gives null and Path.Combine
      // throws.
      while (!File.Exists(Path.Combine(root, "scripts/serve-site.sh")))
        root = Path.GetDirectoryName(root);
      SiteDir = Path.Combine(Path.GetTempPath(), "jalvario-site-" + Guid.NewGuid().ToString("N"));
      CopyDir(Path.Combine(root, "001_JalvaRio/example"), SiteDir);
      // File.aspx sets the control's NewsFile from the file query value, so each test picks which
      // XML file the control reads.
      File.WriteAllText(Path.Combine(SiteDir, "File.aspx"),
        "<%@ Page Language=\"C#\" %><%@ Register Assembly=\"JalvaRio\" Namespace=\"JalvaRio\" TagPrefix=\"jr\" %>" +
        "<script runat=\"server\">protected void Page_Load(object s, EventArgs e) { news.NewsFile = Request.QueryString[\"file\"]; }</script>" +
        "<jr:PageNews ID=\"news\" runat=\"server\" />");
      int port = FreePort(), fcgiPort = FreePort();
      BaseUrl = "http://127.0.0.1:" + port + "/";
      server = Process.Start(new ProcessStartInfo("bash",
        string.Format("\"{0}\" \"{1}\" {2} {3}", Path.Combine(root, "scripts/serve-site.sh"), SiteDir, port, fcgiPort))
        { UseShellExecute = false, RedirectStandardOutput = true });
      // Up to 120 tries half a second apart, about a minute in all.
      for (int i = 0; i < 120; i++)
      {
        // Any HTTP error other than 502 means the site is already up, so it also ends the wait.
        try { Get("Default.aspx"); return; }
        // nginx answers 502 until fastcgi-mono-server4 listens.
        catch (WebException ex) when (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode != HttpStatusCode.BadGateway) { return; }
        catch (WebException) { Thread.Sleep(500); }
      }
      throw new TimeoutException("the site did not start");
    }

    public string Get(string page)
    {
      using (WebClient client = new WebClient())
        return client.DownloadString(BaseUrl + page);
    }

    /// <summary>
    /// Binding port 0 on loopback lets the system pick a free port, which is then released for the
    /// script to take.
    /// </summary>
    private static int FreePort()
    {
      TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
      listener.Start();
      int port = ((IPEndPoint)listener.LocalEndpoint).Port;
      listener.Stop();
      return port;
    }

    private static void CopyDir(string from, string to)
    {
      Directory.CreateDirectory(to);
      foreach (string file in Directory.GetFiles(from))
        File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
      // Folders named obj are skipped at every depth.
      foreach (string dir in Directory.GetDirectories(from))
        if (Path.GetFileName(dir) != "obj")
          CopyDir(dir, Path.Combine(to, Path.GetFileName(dir)));
    }

    public void Dispose()
    {
      // kill sends its default signal to the bash process started above. The wait is capped at ten
      // seconds before the copy is deleted.
      Process.Start("kill", server.Id.ToString()).WaitForExit();
      server.WaitForExit(10000);
      Directory.Delete(SiteDir, true);
    }
  }
}
