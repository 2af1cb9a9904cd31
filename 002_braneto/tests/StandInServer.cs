/*
 * Test fixture that finds the built SqlServerStandIn.dll below stubs/SqlServer/bin, starts it with
 * dotnet on a free loopback port, and waits until that port accepts TCP connections. Its database
 * lives only in memory, so killing the process in Dispose drops every table the tests made.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace braneto.Tests
{
  /// <summary>The SQL Server stand-in of stubs/SqlServer on a free loopback port, with an in-memory database.</summary>
  public class StandInServer : IDisposable
  {
    private readonly Process server;
    public readonly string ConnectionString;

    public StandInServer()
    {
      string root = AppDomain.CurrentDomain.BaseDirectory;
      while (!Directory.Exists(Path.Combine(root, "stubs/SqlServer/bin")))
        root = Path.GetDirectoryName(root);
      // When several builds exist, the first match in any subfolder is used.
      string dll = Directory.GetFiles(Path.Combine(root, "stubs/SqlServer/bin"), "SqlServerStandIn.dll", SearchOption.AllDirectories)[0];
      TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
      listener.Start();
      int port = ((IPEndPoint)listener.LocalEndpoint).Port;
      listener.Stop();
      server = Process.Start(new ProcessStartInfo("dotnet", "\"" + dll + "\" " + port) { UseShellExecute = false, RedirectStandardOutput = true });
      ConnectionString = "Server=127.0.0.1," + port + ";User ID=test;Password=test;Encrypt=false";
      // Up to 100 tries 200 ms apart, about 20 seconds in all.
      for (int i = 0; i < 100; i++)
      {
        try { new TcpClient("127.0.0.1", port).Close(); return; }
        catch (SocketException) { Thread.Sleep(200); }
      }
      throw new TimeoutException("the stand-in did not start");
    }

    public void Dispose()
    {
      server.Kill();
      server.WaitForExit();
    }
  }
}
