using System.Data;
using System.Data.SqlClient;
using System.IO;
using braneto.ErrorHandlerHelper;
using braneto.StoredProcExecution;
using braneto.zalnoRia;
using Xunit;

namespace braneto.Tests
{
  public class DataAccessTests : IClassFixture<StandInServer>
  {
    private readonly StandInServer server;

    public DataAccessTests(StandInServer server)
    {
      this.server = server;
    }

    /// <summary>
    /// Parameters come as flat triples of name, SqlDbType name and value. A count that is not a
    /// multiple of three throws IndexOutOfRangeException. Enum.Parse matches the type name
    /// case-sensitively, so "VarChar" must be spelled as it is in SqlDbType.
    /// </summary>
    private static StoredProcedure Procedure(string name, params string[] nameTypeValue)
    {
      StoredProcedure sp = new StoredProcedure { ProcName = name };
      for (int i = 0; i < nameTypeValue.Length; i += 3)
        sp.SetParam(nameTypeValue[i], (SqlDbType)System.Enum.Parse(typeof(SqlDbType), nameTypeValue[i + 1]), nameTypeValue[i + 2]);
      return sp;
    }

    private static StoredProcedureCollection Collection(params StoredProcedure[] procedures)
    {
      StoredProcedureCollection collection = new StoredProcedureCollection();
      foreach (StoredProcedure sp in procedures)
        collection.add(sp);
      return collection;
    }

    [Fact]
    public void QueryGenericsRunsPlainSql()
    {
      var query = new QueryGenerics.QueryGenerics(server.ConnectionString);
      // CREATE TABLE counts no rows and so gives -1, while the two INSERTs in one batch add up to
      // 2.
      Assert.Equal(-1, query.ExecuteNonQuery("CREATE TABLE Plain (Id INT, Name NVARCHAR(20))"));
      Assert.Equal(2, query.ExecuteNonQuery("INSERT INTO Plain VALUES (1, 'one'); INSERT INTO Plain VALUES (2, 'two')"));

      DataSet dataSet = query.ExecuteQuery("SELECT Id, Name FROM Plain ORDER BY Id; SELECT COUNT(*) FROM Plain");
      Assert.Equal(2, dataSet.Tables.Count);
      Assert.Equal("two", dataSet.Tables[0].Rows[1]["Name"]);
      Assert.Equal(2L, dataSet.Tables[1].Rows[0][0]);
      Assert.Equal("one", query.ExecuteScalar("SELECT Name FROM Plain WHERE Id = 1"));

      // The adapter's SelectCommand gets its text here, and Fill returns the number of rows it
      // loaded.
      SqlDataAdapter adapter = query.SQLDataAdapter();
      adapter.SelectCommand.CommandText = "SELECT Id FROM Plain";
      DataTable table = new DataTable();
      Assert.Equal(2, adapter.Fill(table));

      // QueryGenerics passes failures on as SqlException, unlike Generics below.
      Assert.Throws<SqlException>(() => query.ExecuteNonQuery("INSERT INTO Missing VALUES (1)"));
      Assert.Throws<SqlException>(() => query.ExecuteScalar("SELEC 1"));
    }

    [Fact]
    public void GenericsRunsStoredProcedures()
    {
      var query = new QueryGenerics.QueryGenerics(server.ConnectionString);
      query.ExecuteNonQuery("CREATE TABLE People (Id INT, Name VARCHAR(20), Born DATETIME)");
      query.ExecuteNonQuery("CREATE PROCEDURE AddPerson @Id INT, @Name VARCHAR(20), @Born DATETIME AS INSERT INTO People VALUES (@Id, @Name, @Born)");
      query.ExecuteNonQuery("CREATE PROCEDURE RenamePerson @Id INT, @Name NVARCHAR(20) AS UPDATE People SET Name = @Name WHERE Id = @Id");
      query.ExecuteNonQuery("CREATE PROCEDURE FindPeople @FromId INT AS SELECT Id, Name, Born FROM People WHERE Id >= @FromId ORDER BY Id");
      var generics = new Generics(server.ConnectionString);

      Assert.True(generics.ExecuteNonQuery(Collection(
        Procedure("AddPerson", "@Id", "Int", "1", "@Name", "VarChar", "Ann", "@Born", "DateTime", "1990-04-05"),
        Procedure("AddPerson", "@Id", "Int", "2", "@Name", "VarChar", "Bob", "@Born", "DateTime", "1985-11-30 10:20:30"))));
      // Renaming Id 9 changes no row and gives false. A procedure that does not exist also gives
      // false, with no exception.
      Assert.True(generics.ExecuteNonQuery(Collection(Procedure("RenamePerson", "@Id", "Int", "2", "@Name", "NVarChar", "Bobby"))));
      Assert.False(generics.ExecuteNonQuery(Collection(Procedure("RenamePerson", "@Id", "Int", "9", "@Name", "NVarChar", "Nobody"))));
      Assert.False(generics.ExecuteNonQuery(Collection(Procedure("NoSuchProcedure"))));

      DataSet dataSet = generics.ExecuteQuery(Collection(Procedure("FindPeople", "@FromId", "Int", "1")));
      DataTable people = dataSet.Tables[0];
      Assert.Equal(2, people.Rows.Count);
      // Id, declared INT, comes back as an int, and Born keeps its time of day to the second.
      Assert.Equal(1, people.Rows[0]["Id"]);
      Assert.Equal("Bobby", people.Rows[1]["Name"]);
      Assert.Equal(new System.DateTime(1985, 11, 30, 10, 20, 30), people.Rows[1]["Born"]);

      // ExecuteScalar gives the first column of the first row, here Id 2.
      Assert.Equal(2, generics.ExecuteScalar(Collection(Procedure("FindPeople", "@FromId", "Int", "2"))));
      // One failing procedure in the collection makes the whole scalar call give null, even though
      // the first one ran.
      Assert.Null(generics.ExecuteScalar(Collection(Procedure("FindPeople", "@FromId", "Int", "2"), Procedure("NoSuchProcedure"))));

      // With one pooled connection, a scalar call must give it back for the next caller.
      string onePooled = server.ConnectionString + ";Max Pool Size=1;Connect Timeout=3";
      // With Max Pool Size=1, a connection kept by this call would make the next open wait and
      // fail after the 3-second timeout. KeepAlive keeps scalar reachable until then, so its
      // collection cannot be what frees the connection.
      var scalar = new Generics(onePooled);
      Assert.Equal(2, scalar.ExecuteScalar(Collection(Procedure("FindPeople", "@FromId", "Int", "2"))));
      Assert.Equal(2L, new QueryGenerics.QueryGenerics(onePooled).ExecuteScalar("SELECT COUNT(*) FROM People"));
      System.GC.KeepAlive(scalar);
    }

    [Fact]
    public void StoredProcedureCollectionRemoveIgnoresAnIndexOutOfRange()
    {
      StoredProcedureCollection collection = Collection(Procedure("First"), Procedure("Second"));
      // Indexes 2 and -1 lie outside the two items and are ignored; removing index 0 moves Second
      // to the front.
      collection.Remove(2);
      collection.Remove(-1);
      Assert.Equal(2, collection.Count);
      collection.Remove(0);
      Assert.Equal("Second", collection.Item(0).ProcName);
    }

    [Fact]
    public void ErrorLogAppendsOneLinePerCall()
    {
      // GetTempFileName creates the file empty, so the lines from the two calls are all it holds.
      string path = Path.GetTempFileName();
      ErrorLog log = new ErrorLog();
      log.LogWriter(path, "first");
      log.LogWriter(path, "second");
      string[] lines = File.ReadAllLines(path);
      File.Delete(path);
      Assert.Equal(2, lines.Length);
      // The line holds a date and a time, an AM or PM where the culture shows one, then " ==> "
      // and the message.
      Assert.Matches(@"^\S+ \S+( [AP]M)? ==> first$", lines[0]);
      Assert.EndsWith(" ==> second", lines[1]);
    }
  }
}
