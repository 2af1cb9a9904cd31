// A stand-in for SQL Server: runs the SQL of batches and kept procedures in SQLite, one statement
// at a time, and keeps CREATE PROCEDURE bodies by name.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using SQLitePCL;

namespace SqlServerStandIn
{
  /// <summary>What one statement gave: its columns and rows, or the rows it changed.</summary>
  public class StatementResult
  {
    public string[] Names;
    public string[] DeclaredTypes;
    public List<object[]> Rows = new List<object[]>();
    public bool ChangesRows;
    public long Changes;
  }

  public class SqlException : Exception
  {
    public readonly int Number;
    public SqlException(int number, string message) : base(message) { Number = number; }
  }

  public class SqlEngine
  {
    private static readonly Regex CreateProcedure = new Regex(
      @"^\s*CREATE\s+PROC(?:EDURE)?\s+(\S+)(.*?)\bAS\b(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
    private readonly sqlite3 db;
    private readonly Dictionary<string, string> procedures = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

    public SqlEngine(sqlite3 db)
    {
      this.db = db;
    }

    /// <summary>A SQL batch: CREATE PROCEDURE is kept, anything else runs in SQLite.</summary>
    public void RunBatch(string sql, List<StatementResult> results)
    {
      Match create = CreateProcedure.Match(sql);
      lock (this)
      {
        if (create.Success)
          procedures[Name(create.Groups[1].Value)] = create.Groups[3].Value;
        else
          Run(sql, new Dictionary<string, object>(), results);
      }
    }

    /// <summary>An RPC: the kept body runs with the call's parameters bound by name.</summary>
    public void RunProcedure(string name, Dictionary<string, object> parameters, List<StatementResult> results)
    {
      lock (this)
      {
        string body;
        if (!procedures.TryGetValue(Name(name), out body))
          throw new SqlException(2812, "Could not find stored procedure '" + name + "'.");
        Run(body, parameters, results);
      }
    }

    private static string Name(string name)
    {
      string[] parts = name.Split('.');
      return parts[parts.Length - 1].Trim('[', ']');
    }

    private void Run(string sql, Dictionary<string, object> parameters, List<StatementResult> results)
    {
      while (sql.Trim().Length > 0)
      {
        sqlite3_stmt stmt;
        string tail;
        if (raw.sqlite3_prepare_v2(db, sql, out stmt, out tail) != raw.SQLITE_OK)
          throw Error();
        sql = tail;
        if (stmt.IsInvalid)
          continue;
        using (stmt)
        {
          for (int i = 1; i <= raw.sqlite3_bind_parameter_count(stmt); i++)
          {
            object value;
            // A parameter the call leaves out is bound as NULL here, while SQL Server refuses a
            // call that misses a parameter with no default.
            parameters.TryGetValue(raw.sqlite3_bind_parameter_name(stmt, i).utf8_to_string(), out value);
            Bind(stmt, i, value);
          }
          StatementResult result = new StatementResult();
          int count = raw.sqlite3_column_count(stmt);
          long before = raw.sqlite3_total_changes(db);
          int rc;
          while ((rc = raw.sqlite3_step(stmt)) == raw.SQLITE_ROW)
          {
            object[] row = new object[count];
            for (int i = 0; i < count; i++)
              row[i] = Value(stmt, i);
            result.Rows.Add(row);
          }
          if (rc != raw.SQLITE_DONE)
            throw Error();
          if (count > 0)
          {
            result.Names = new string[count];
            result.DeclaredTypes = new string[count];
            for (int i = 0; i < count; i++)
            {
              result.Names[i] = raw.sqlite3_column_name(stmt, i).utf8_to_string();
              result.DeclaredTypes[i] = raw.sqlite3_column_decltype(stmt, i).utf8_to_string() ?? string.Empty;
            }
          }
          result.ChangesRows = raw.sqlite3_stmt_readonly(stmt) == 0
            && Regex.IsMatch(raw.sqlite3_sql(stmt).utf8_to_string(), @"^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase);
          result.Changes = raw.sqlite3_total_changes(db) - before;
          results.Add(result);
        }
      }
    }

    private static void Bind(sqlite3_stmt stmt, int index, object value)
    {
      if (value == null)
        raw.sqlite3_bind_null(stmt, index);
      else if (value is long)
        raw.sqlite3_bind_int64(stmt, index, (long)value);
      else if (value is double)
        raw.sqlite3_bind_double(stmt, index, (double)value);
      else if (value is DateTime)
        raw.sqlite3_bind_text(stmt, index, ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss.fff"));
      else
        raw.sqlite3_bind_text(stmt, index, value.ToString());
    }

    private static object Value(sqlite3_stmt stmt, int i)
    {
      switch (raw.sqlite3_column_type(stmt, i))
      {
        case raw.SQLITE_INTEGER: return raw.sqlite3_column_int64(stmt, i);
        case raw.SQLITE_FLOAT: return raw.sqlite3_column_double(stmt, i);
        case raw.SQLITE_NULL: return null;
        default: return raw.sqlite3_column_text(stmt, i).utf8_to_string();
      }
    }

    private SqlException Error()
    {
      // Every SQLite failure carries number 50000, while SQL Server gives each kind of error its
      // own number.
      return new SqlException(50000, raw.sqlite3_errmsg(db).utf8_to_string());
    }
  }
}
