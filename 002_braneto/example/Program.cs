/*
 * Runs each braneto call once against a fresh database. QueryGenerics creates a Customers table
 * and the AddCustomer and FindCustomers procedures. Generics then adds three customers in one call
 * and reads them back, and QueryGenerics reads them again with plain SQL. The steps depend on this
 * order, because the procedures work on the table and the reads expect the three rows. A last
 * statement on a table never created fails, and ErrorLog writes its message to a file in the
 * temporary folder. A database that already has these objects makes the first CREATE throw, and
 * nothing here catches that.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using braneto.ErrorHandlerHelper;
using braneto.StoredProcExecution;
using braneto.zalnoRia;

namespace BranetoExample
{
  /// <summary>
  /// Runs braneto's calls against a SQL Server (or the stand-in in stubs/SqlServer) and prints
  /// what each returned. Usage: BranetoExample.exe CONNECTION_STRING
  /// </summary>
  public static class Program
  {
    public static void Main(string[] args)
    {
      // The connection string is the first argument; without one, args[0] throws.
      var query = new braneto.QueryGenerics.QueryGenerics(args[0]);
      Console.WriteLine("CREATE TABLE: " + query.ExecuteNonQuery(
        "CREATE TABLE Customers (Id INT, Name NVARCHAR(50), Joined DATETIME)"));
      Console.WriteLine("CREATE PROCEDURE AddCustomer: " + query.ExecuteNonQuery(
        "CREATE PROCEDURE AddCustomer @Id INT, @Name NVARCHAR(50), @Joined DATETIME AS " +
        "INSERT INTO Customers (Id, Name, Joined) VALUES (@Id, @Name, @Joined)"));
      Console.WriteLine("CREATE PROCEDURE FindCustomers: " + query.ExecuteNonQuery(
        "CREATE PROCEDURE FindCustomers @FromId INT AS SELECT Id, Name, Joined FROM Customers WHERE Id >= @FromId ORDER BY Id"));

      var generics = new Generics(args[0]);
      var adds = new StoredProcedureCollection();
      adds.add(Customer("1", "Ada", "2024-01-15"));
      adds.add(Customer("2", "Brian", "2024-02-20"));
      adds.add(Customer("3", "Chen", "2024-03-25"));
      // All three AddCustomer calls go in one collection, and the line prints the single result
      // for the whole collection.
      Console.WriteLine("Generics.ExecuteNonQuery (three AddCustomer): " + generics.ExecuteNonQuery(adds));

      var find = new StoredProcedureCollection();
      var fromTwo = new StoredProcedure { ProcName = "FindCustomers" };
      fromTwo.SetParam("@FromId", SqlDbType.Int, "2");
      find.add(fromTwo);
      // FromId 2 selects Brian and Chen. ExecuteScalar on the same call gives the first column of
      // the first row, which is 2.
      Print("Generics.ExecuteQuery (FindCustomers from 2)", generics.ExecuteQuery(find));
      Console.WriteLine("Generics.ExecuteScalar (FindCustomers from 2): " + generics.ExecuteScalar(find));

      Print("QueryGenerics.ExecuteQuery", query.ExecuteQuery("SELECT Id, Name, Joined FROM Customers ORDER BY Id"));
      Console.WriteLine("QueryGenerics.ExecuteScalar (count): " + query.ExecuteScalar("SELECT COUNT(*) FROM Customers"));

      try
      {
        // Orders is never created, so this throws SqlException.
        query.ExecuteNonQuery("DELETE FROM Orders");
      }
      catch (SqlException ex)
      {
        string log = Path.Combine(Path.GetTempPath(), "braneto-example.log");
        // LogWriter appends, so the printed file also holds lines from earlier runs.
        new ErrorLog().LogWriter(log, ex.Message);
        Console.Write("Failed call logged to " + log + ":\n" + File.ReadAllText(log));
      }
    }

    private static StoredProcedure Customer(string id, string name, string joined)
    {
      var sp = new StoredProcedure { ProcName = "AddCustomer" };
      sp.SetParam("@Id", SqlDbType.Int, id);
      sp.SetParam("@Name", SqlDbType.NVarChar, name);
      sp.SetParam("@Joined", SqlDbType.DateTime, joined);
      return sp;
    }

    /// <summary>
    /// Prints every row of every table as its values joined by " | ".
    /// </summary>
    private static void Print(string title, DataSet dataSet)
    {
      Console.WriteLine(title + ":");
      foreach (DataTable table in dataSet.Tables)
        foreach (DataRow row in table.Rows)
          Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
    }
  }
}
