// A stand-in for SQL Server: one client connection, spoken in TDS 7.4 (MS-TDS) without TLS.
// PRELOGIN, LOGIN7, SQL batches and RPC by procedure name are answered; results go back as
// COLMETADATA, ROW, DONE, DONEINPROC and DONEPROC tokens, failures as ERROR tokens.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn
{
  public class TdsSession
  {
    private const byte SqlBatch = 0x01, Rpc = 0x03, Reply = 0x04, Login7 = 0x10, PreLogin = 0x12;
    private const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10;
    private const ushort SelectCommand = 0xC1;
    // LCID 0x0409 with case, accent-kana-width insensitivity, sort id 52: SQL_Latin1_General_CP1_CI_AS.
    private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    private static readonly DateTime BaseDate = new DateTime(1900, 1, 1);

    private readonly TcpClient client;
    private readonly NetworkStream stream;
    private readonly SqlEngine engine;

    public TdsSession(TcpClient client, SqlEngine engine)
    {
      this.client = client;
      this.stream = client.GetStream();
      this.engine = engine;
    }

    public void Run()
    {
      using (client)
      {
        try
        {
          byte type;
          byte[] message;
          while ((message = ReadMessage(out type)) != null)
            Answer(type, message);
        }
        catch (IOException) { }
      }
    }

    private void Answer(byte type, byte[] message)
    {
      MemoryStream reply = new MemoryStream();
      BinaryWriter w = new BinaryWriter(reply, Encoding.Unicode);
      switch (type)
      {
        case PreLogin:
          // VERSION, ENCRYPTION (not supported, so no TLS), INSTOPT, THREADID, MARS, terminator.
          w.Write(new byte[] { 0x00, 0, 26, 0, 6, 0x01, 0, 32, 0, 1, 0x02, 0, 33, 0, 1, 0x03, 0, 34, 0, 0, 0x04, 0, 34, 0, 1, 0xFF,
            15, 0, 0x07, 0xD0, 0, 0, 0x02, 0x00, 0x00 });
          break;
        // Any login is accepted without checking the user or password, unlike SQL Server.
        case Login7:
          w.Write((byte)0xE3);
          w.Write((ushort)8);
          w.Write((byte)7);
          w.Write((byte)Collation.Length);
          w.Write(Collation);
          w.Write((byte)0);
          string program = "SQL Server stand-in";
          w.Write((byte)0xAD);
          w.Write((ushort)(1 + 4 + 1 + program.Length * 2 + 4));
          w.Write((byte)1);
          w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
          WriteBVarChar(w, program);
          w.Write(new byte[] { 15, 0, 0, 0 });
          WriteDone(w, 0xFD, 0, 0, 0);
          break;
        case SqlBatch:
          RunAndWrite(w, false, results => engine.RunBatch(Encoding.Unicode.GetString(message, AllHeadersLength(message),
            message.Length - AllHeadersLength(message)), results));
          break;
        case Rpc:
          BinaryReader r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
          r.BaseStream.Position = AllHeadersLength(message);
          string name = new string(r.ReadChars(r.ReadUInt16()));
          r.ReadUInt16();
          Dictionary<string, object> parameters = new Dictionary<string, object>();
          while (r.BaseStream.Position < message.Length)
          {
            string parameter = new string(r.ReadChars(r.ReadByte()));
            // The parameter status byte is read and ignored, so output parameters never come back
            // as they would from SQL Server.
            r.ReadByte();
            parameters[parameter] = ReadValue(r);
          }
          RunAndWrite(w, true, results => engine.RunProcedure(name, parameters, results));
          break;
        default:
          return;
      }
      WriteMessage(reply.ToArray());
    }

    private static int AllHeadersLength(byte[] message)
    {
      return BitConverter.ToInt32(message, 0);
    }

    private static void RunAndWrite(BinaryWriter w, bool inProcedure, Action<List<StatementResult>> run)
    {
      List<StatementResult> results = new List<StatementResult>();
      string error = null;
      int number = 0;
      try
      {
        run(results);
      }
      catch (SqlException ex)
      {
        error = ex.Message;
        number = ex.Number;
      }
      byte statementDone = inProcedure ? (byte)0xFF : (byte)0xFD;
      foreach (StatementResult result in results)
      {
        if (result.Names != null)
        {
          WriteColumns(w, result);
          WriteDone(w, statementDone, DoneMore | DoneCount, SelectCommand, result.Rows.Count);
        }
        else
          WriteDone(w, statementDone, (ushort)(DoneMore | (result.ChangesRows ? DoneCount : 0)), 0, result.Changes);
      }
      if (error != null)
      {
        w.Write((byte)0xAA);
        w.Write((ushort)(4 + 1 + 1 + 2 + error.Length * 2 + 1 + 1 + 4));
        w.Write(number);
        w.Write((byte)1);
        w.Write((byte)16);
        w.Write((ushort)error.Length);
        w.Write(error.ToCharArray());
        w.Write((byte)0);
        w.Write((byte)0);
        w.Write(1);
      }
      if (inProcedure)
      {
        w.Write((byte)0x79);
        w.Write(error == null ? 0 : -1);
      }
      WriteDone(w, inProcedure ? (byte)0xFE : (byte)0xFD, error == null ? (ushort)0 : DoneError, 0, 0);
    }

    /// <summary>COLMETADATA and one ROW a row: integers, reals, dates and text by declared type or value.</summary>
    private static void WriteColumns(BinaryWriter w, StatementResult result)
    {
      int count = result.Names.Length;
      char[] kinds = new char[count];
      w.Write((byte)0x81);
      w.Write((ushort)count);
      for (int i = 0; i < count; i++)
      {
        // Column types come from SQLite's declared type, unlike SQL Server. A VARCHAR(20) column
        // returns as nvarchar(max) and a DECIMAL as float. COUNT(*), which has no declared type,
        // returns as bigint, where SQL Server gives int.
        kinds[i] = Kind(result.DeclaredTypes[i], result.Rows.Find(row => row[i] != null)?[i]);
        w.Write(0);
        w.Write((ushort)0x0001);
        switch (kinds[i])
        {
          case 'i': w.Write(new byte[] { 0x26, 4 }); break;
          case 'l': w.Write(new byte[] { 0x26, 8 }); break;
          case 'b': w.Write(new byte[] { 0x68, 1 }); break;
          case 'f': w.Write(new byte[] { 0x6D, 8 }); break;
          case 'd': w.Write(new byte[] { 0x6F, 8 }); break;
          default: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); break;
        }
        WriteBVarChar(w, result.Names[i]);
      }
      foreach (object[] row in result.Rows)
      {
        w.Write((byte)0xD1);
        for (int i = 0; i < count; i++)
        {
          object value = row[i];
          if (value == null)
          {
            if (kinds[i] == 's')
              w.Write(ulong.MaxValue);
            else
              w.Write((byte)0);
            continue;
          }
          switch (kinds[i])
          {
            case 'i': w.Write((byte)4); w.Write(Convert.ToInt32(value)); break;
            case 'l': w.Write((byte)8); w.Write(Convert.ToInt64(value)); break;
            case 'b': w.Write((byte)1); w.Write(Convert.ToBoolean(value)); break;
            case 'f': w.Write((byte)8); w.Write(Convert.ToDouble(value)); break;
            case 'd':
              DateTime date = Convert.ToDateTime(value);
              w.Write((byte)8);
              w.Write((date.Date - BaseDate).Days);
              w.Write((uint)Math.Round((date - date.Date).TotalMilliseconds * 0.3));
              break;
            default:
              byte[] text = Encoding.Unicode.GetBytes(Convert.ToString(value));
              w.Write((ulong)text.Length);
              if (text.Length > 0)
              {
                w.Write(text.Length);
                w.Write(text);
              }
              w.Write(0);
              break;
          }
        }
      }
    }

    private static char Kind(string declared, object sample)
    {
      string type = declared.ToUpperInvariant();
      if (type.Contains("CHAR") || type.Contains("TEXT") || type.Contains("CLOB"))
        return 's';
      if (type.Contains("DATE") || type.Contains("TIME"))
        return 'd';
      if (type == "BIT")
        return 'b';
      if (type == "INT")
        return 'i';
      if (type.Contains("INT"))
        return 'l';
      if (type.Contains("REAL") || type.Contains("FLOA") || type.Contains("DOUB") || type.Contains("DEC") || type.Contains("NUM"))
        return 'f';
      return sample is long ? 'l' : sample is double ? 'f' : 's';
    }

    /// <summary>An RPC parameter's TYPE_INFO and value, for the types SqlClient sends.</summary>
    private static object ReadValue(BinaryReader r)
    {
      byte type = r.ReadByte();
      switch (type)
      {
        case 0x26: // INTN
        case 0x68: // BITN
        case 0x6D: // FLTN
        case 0x6F: // DATETIMN
          r.ReadByte();
          int length = r.ReadByte();
          if (length == 0)
            return null;
          if (type == 0x6D)
            return length == 4 ? r.ReadSingle() : r.ReadDouble();
          if (type == 0x6F)
            return length == 4 ? BaseDate.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
              : BaseDate.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3));
          return length == 1 ? r.ReadByte() : length == 2 ? r.ReadInt16() : length == 4 ? r.ReadInt32() : r.ReadInt64();
        case 0xE7: // NVARCHAR
        case 0xEF: // NCHAR
        case 0xA7: // VARCHAR
        case 0xAF: // CHAR
          ushort max = r.ReadUInt16();
          r.ReadBytes(5);
          byte[] data;
          if (max == 0xFFFF)
          {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue)
              return null;
            MemoryStream chunks = new MemoryStream();
            for (int chunk = r.ReadInt32(); chunk > 0; chunk = r.ReadInt32())
              chunks.Write(r.ReadBytes(chunk), 0, chunk);
            data = chunks.ToArray();
          }
          else
          {
            ushort size = r.ReadUInt16();
            if (size == 0xFFFF)
              return null;
            data = r.ReadBytes(size);
          }
          return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
        default:
          // Parameters of other types, such as decimal or datetime2, are refused here, though SQL
          // Server accepts them.
          throw new SqlException(8016, "The stand-in takes no parameter of TDS type 0x" + type.ToString("X2") + ".");
      }
    }

    private static void WriteBVarChar(BinaryWriter w, string text)
    {
      w.Write((byte)text.Length);
      w.Write(text.ToCharArray());
    }

    private static void WriteDone(BinaryWriter w, byte token, ushort status, ushort command, long count)
    {
      w.Write(token);
      w.Write(status);
      w.Write(command);
      w.Write(count);
    }

    /// <summary>One message: packets up to their EOM status bit, headers taken off.</summary>
    private byte[] ReadMessage(out byte type)
    {
      MemoryStream message = new MemoryStream();
      byte[] header = new byte[8];
      type = 0;
      while (true)
      {
        if (!ReadFully(header))
          return null;
        type = header[0];
        byte[] payload = new byte[(header[2] << 8 | header[3]) - 8];
        if (!ReadFully(payload))
          return null;
        message.Write(payload, 0, payload.Length);
        if ((header[1] & 0x01) != 0)
          return message.ToArray();
      }
    }

    private bool ReadFully(byte[] buffer)
    {
      for (int read = 0, n; read < buffer.Length; read += n)
        if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0)
          return false;
      return true;
    }

    /// <summary>A reply in packets of at most 4096 bytes, the last one marked EOM.</summary>
    private void WriteMessage(byte[] data)
    {
      // Replies always use 4096-byte packets, while SQL Server uses the packet size agreed at
      // login.
      const int room = 4096 - 8;
      byte packetId = 1;
      int offset = 0;
      do
      {
        int size = Math.Min(room, data.Length - offset);
        bool last = offset + size == data.Length;
        int length = size + 8;
        stream.Write(new byte[] { Reply, (byte)(last ? 1 : 0), (byte)(length >> 8), (byte)length, 0, 0, packetId++, 0 }, 0, 8);
        stream.Write(data, offset, size);
        offset += size;
      } while (offset < data.Length);
    }
  }
}
