// A stand-in for SQL Server, for running braneto against it on this machine: a TDS 7.4 server on
// 127.0.0.1 that answers System.Data.SqlClient and hands all SQL work to SQLite.
// Usage: SqlServerStandIn PORT [DATABASE_FILE]   (no file: one database in memory)
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
  public static class Program
  {
    public static void Main(string[] args)
    {
      SqliteConnection database = new SqliteConnection("Data Source=" + (args.Length > 1 ? args[1] : ":memory:"));
      database.Open();
      SqlEngine engine = new SqlEngine(database.Handle);
      TcpListener listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
      listener.Start();
      Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + args[0]);
      while (true)
      {
        TcpClient client = listener.AcceptTcpClient();
        new Thread(() => new TdsSession(client, engine).Run()) { IsBackground = true }.Start();
      }
    }
  }
}
