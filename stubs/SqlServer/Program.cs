// Stand-in for SQL Server, which cannot be had here: speaks enough TDS for SqlClient on
// 127.0.0.1 and hands the storage and the SQL to SQLite. Arguments: port, database file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Data.Sqlite;

var listener = new TcpListener(IPAddress.Loopback, args.Length > 0 ? int.Parse(args[0]) : 1433);
listener.Start();
var file = args.Length > 1 ? args[1] : "forums.db";
while (true) {
  var client = listener.AcceptTcpClient();
  new Thread(() => { try { using var session = new Session(client.GetStream(), file); session.Run(); } catch (IOException) { } finally { client.Close(); } }) { IsBackground = true }.Start();
}

class Session : IDisposable {
  const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
  static readonly byte[] Version = { 15, 0, 7, 0xD0 };
  static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
  static readonly DateTime Epoch = new DateTime(1900, 1, 1);
  readonly Stream net;
  readonly SqliteConnection db;
  readonly MemoryStream output = new MemoryStream();
  readonly BinaryWriter w;

  public Session(Stream net, string file) {
    this.net = net;
    w = new BinaryWriter(output, Encoding.Unicode);
    db = new SqliteConnection("Data Source=" + file);
    db.Open();
    // getdate gives local time as text here, whereas SQL Server returns a datetime; a column goes
    // out as a date only when SQLite's type name for it contains "date".
    db.CreateFunction("getdate", () => DateTime.Now.ToString(DateFormat));
    db.CreateFunction("DATEADD", (string unit, double n, string date) => DateAdd(unit.ToLowerInvariant(), n, DateTime.Parse(date, CultureInfo.InvariantCulture)).ToString(DateFormat));
    Query("CREATE TABLE IF NOT EXISTS procedures (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)", null);
  }

  public void Dispose() => db.Dispose();

  static DateTime DateAdd(string unit, double n, DateTime date) {
    switch (unit) {
      case "year": return date.AddYears((int)n);
      case "month": return date.AddMonths((int)n);
      case "hour": return date.AddHours(n);
      case "minute": return date.AddMinutes(n);
      case "second": return date.AddSeconds(n);
      // Any unit not listed here adds days, where SQL Server applies that unit or rejects the
      // name; hours, minutes and seconds keep a fractional count, which SQL Server truncates.
      default: return date.AddDays(n);
    }
  }

  public void Run() {
    while (true) {
      var (type, msg) = ReadMessage();
      var r = new BinaryReader(new MemoryStream(msg), Encoding.Unicode);
      switch (type) {
        case 0x12: PreLogin(); break;
        case 0x10:
          Token(0xAD, () => { w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar("SqlServer"); w.Write(Version); });
          EnvChange(4, () => BVarChar("4096"), () => BVarChar("4096"));
          EnvChange(7, () => { w.Write((byte)5); w.Write(Collation); }, () => w.Write((byte)0));
          Done(0xFD, 0, 0); break;
        case 0x01:
          r.BaseStream.Position = r.ReadInt32();
          Batch(Encoding.Unicode.GetString(msg, (int)r.BaseStream.Position, msg.Length - (int)r.BaseStream.Position)); break;
        case 0x03: r.BaseStream.Position = r.ReadInt32(); Rpc(r); break;
        case 0x0E: r.BaseStream.Position = r.ReadInt32(); Transaction(r.ReadUInt16()); break;
        case 0x06: Done(0xFD, 0x0020, 0); break;
      }
      Flush();
    }
  }

  (byte, byte[]) ReadMessage() {
    var msg = new MemoryStream();
    byte type, status;
    do {
      var header = ReadExactly(8);
      type = header[0]; status = header[1];
      msg.Write(ReadExactly(((header[2] << 8) | header[3]) - 8));
    } while ((status & 1) == 0);
    return (type, msg.ToArray());
  }

  byte[] ReadExactly(int count) {
    var buffer = new byte[count];
    net.ReadExactly(buffer);
    return buffer;
  }

  void Flush() {
    var data = output.ToArray();
    output.SetLength(0);
    for (int offset = 0, id = 1; offset < data.Length; id++) {
      int size = Math.Min(4088, data.Length - offset);
      net.Write(new byte[] { 4, (byte)(offset + size >= data.Length ? 1 : 0), (byte)((size + 8) >> 8), (byte)(size + 8), 0, 0, (byte)id, 0 });
      net.Write(data, offset, size);
      offset += size;
    }
  }

  void PreLogin() {
    byte[] options = { 0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, 0xFF };
    w.Write(options); w.Write(Version); w.Write((ushort)0); w.Write((byte)2); w.Write((byte)0); w.Write(0); w.Write((byte)0);
  }

  void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

  void Token(byte token, Action body) {
    var start = output.Position;
    w.Write(token); w.Write((ushort)0); body();
    var end = output.Position;
    output.Position = start + 1; w.Write((ushort)(end - start - 3)); output.Position = end;
  }

  void EnvChange(byte type, Action newValue, Action oldValue) => Token(0xE3, () => { w.Write(type); newValue(); oldValue(); });

  void Done(byte token, ushort status, long count) { w.Write(token); w.Write(status); w.Write((ushort)0xC1); w.Write(count); }

  void Transaction(ushort request) {
    byte[] descriptor = { 1, 0, 0, 0, 0, 0, 0, 0 };
    Action empty = () => w.Write((byte)0), value = () => { w.Write((byte)8); w.Write(descriptor); };
    switch (request) {
      case 5: Query("BEGIN", null); EnvChange(8, value, empty); break;
      case 7: Query("COMMIT", null); EnvChange(9, empty, value); break;
      case 8: Query("ROLLBACK", null); EnvChange(10, empty, value); break;
    }
    Done(0xFD, 0, 0);
  }

  static string Rewrite(string sql) {
    sql = Regex.Replace(sql, @"\bdbo\.", "", RegexOptions.IgnoreCase);
    sql = Regex.Replace(sql, @"#(\w+)", "temp.$1");
    sql = Regex.Replace(sql, @"\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "INTEGER", RegexOptions.IgnoreCase);
    // SELECT alias = expression loses its alias here, so the column takes SQLite's name for the
    // expression rather than the alias SQL Server would give it.
    sql = Regex.Replace(sql, @"\bSELECT\s+\w+\s*=\s*", "SELECT ", RegexOptions.IgnoreCase);
    return Regex.Replace(sql, @"\bDATEADD\s*\(\s*(\w+)\s*,", "DATEADD('$1',", RegexOptions.IgnoreCase);
  }

  void Batch(string sql) {
    sql = Rewrite(sql);
    // CREATE PROCEDURE only stores the parameter text and the body; nothing in the body is checked
    // until a call runs it through SQLite, while SQL Server parses the body at creation.
    var proc = Regex.Match(sql, @"^\s*CREATE\s+PROC(?:EDURE)?\s+(\w+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline | RegexOptions.IgnoreCase);
    Reply(0xFD, 0xFD, () => proc.Success
      ? Query("INSERT INTO procedures VALUES (@name, @params, @body)", new Dictionary<string, object> { ["@name"] = proc.Groups[1].Value, ["@params"] = proc.Groups[2].Value, ["@body"] = proc.Groups[3].Value })
      : Query(sql, null));
  }

  void Rpc(BinaryReader r) {
    int length = r.ReadUInt16();
    var name = new string(r.ReadChars(length));
    r.ReadUInt16();
    var sent = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    while (r.BaseStream.Position < r.BaseStream.Length) {
      var parameter = new string(r.ReadChars(r.ReadByte()));
      r.ReadByte();
      sent[parameter] = ReadValue(r);
    }
    Reply(0xFF, 0xFE, () => {
      var found = Query("SELECT params, body FROM procedures WHERE name = @name", new Dictionary<string, object> { ["@name"] = name.Substring(name.LastIndexOf('.') + 1) });
      if (found[0].Rows.Count == 0) throw new ServerError(2812, "Could not find stored procedure '" + name + "'.");
      var values = new Dictionary<string, object>();
      var declared = Regex.Matches((string)found[0].Rows[0][0], @"@(\w+)\s+\w+(?:\s*\([^)]*\))?(?:\s*=\s*('[^']*'|[\w.-]+))?");
      for (int i = 0; i < declared.Count; i++) {
        var key = "@" + declared[i].Groups[1].Value;
        // A parameter left out of the call gets its declared default, or DBNull when there is
        // none, where SQL Server refuses the call. Undeclared sent parameters are ignored, and
        // @ParameterN matches the Nth declared parameter.
        values[key] = sent.TryGetValue(key, out var v) || sent.TryGetValue("@Parameter" + (i + 1), out v) ? v : Literal(declared[i].Groups[2].Value);
      }
      var body = Regex.Replace((string)found[0].Rows[0][1], @"\bEXEC\s*\(\s*(@\w+)\s*\)", m => values[m.Groups[1].Value].ToString(), RegexOptions.IgnoreCase);
      return Query(Rewrite(body), values);
    });
  }

  static object Literal(string text) {
    if (text == "" || text.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return DBNull.Value;
    if (text.StartsWith("'")) return text.Trim('\'');
    return long.TryParse(text, out var n) ? n : double.Parse(text, CultureInfo.InvariantCulture);
  }

  object ReadValue(BinaryReader r) {
    byte type = r.ReadByte();
    switch (type) {
      case 0x30: return (long)r.ReadByte();
      case 0x34: return (long)r.ReadInt16();
      case 0x38: return (long)r.ReadInt32();
      case 0x7F: return r.ReadInt64();
      case 0x32: return (long)r.ReadByte();
      case 0x3E: return r.ReadDouble();
      case 0x3D: return ReadDate(r);
      case 0xE7: case 0xEF: case 0xA5: {
        r.ReadUInt16();
        if (type != 0xA5) r.ReadBytes(5);
        int length = r.ReadUInt16();
        if (length == 0xFFFF) return DBNull.Value;
        var bytes = r.ReadBytes(length);
        return type == 0xA5 ? bytes : Encoding.Unicode.GetString(bytes);
      }
      default: {
        r.ReadByte();
        int length = r.ReadByte();
        if (length == 0) return DBNull.Value;
        if (type == 0x6F) return ReadDate(r);
        if (type == 0x6D) return length == 4 ? r.ReadSingle() : r.ReadDouble();
        return length == 1 ? r.ReadByte() : length == 2 ? r.ReadInt16() : length == 4 ? r.ReadInt32() : (object)r.ReadInt64();
      }
    }
  }

  static string ReadDate(BinaryReader r) => Epoch.AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3.0).ToString(DateFormat);

  class ServerError : Exception {
    public readonly int Number;
    public ServerError(int number, string message) : base(message) { Number = number; }
  }

  class ResultSet {
    public string[] Names, Types;
    public List<object[]> Rows = new List<object[]>();
  }

  List<ResultSet> Query(string sql, Dictionary<string, object> parameters) {
    using var cmd = db.CreateCommand();
    cmd.CommandText = sql;
    if (parameters != null) foreach (var p in parameters) cmd.Parameters.AddWithValue(p.Key, p.Value ?? DBNull.Value);
    var sets = new List<ResultSet>();
    using var reader = cmd.ExecuteReader();
    do {
      if (reader.FieldCount == 0) continue;
      var set = new ResultSet { Names = new string[reader.FieldCount], Types = new string[reader.FieldCount] };
      for (int i = 0; i < reader.FieldCount; i++) set.Names[i] = reader.GetName(i);
      while (reader.Read()) {
        var row = new object[reader.FieldCount];
        reader.GetValues(row);
        for (int i = 0; i < row.Length; i++) if (set.Types[i] == null && row[i] != DBNull.Value) set.Types[i] = reader.GetDataTypeName(i).ToLowerInvariant();
        set.Rows.Add(row);
      }
      sets.Add(set);
    } while (reader.NextResult());
    return sets;
  }

  void Reply(byte statementDone, byte lastDone, Func<List<ResultSet>> run) {
    try {
      foreach (var set in run()) { ResultSetTokens(set); Done(statementDone, 0x0011, set.Rows.Count); }
      Done(lastDone, 0, 0);
    } catch (Exception e) when (e is SqliteException || e is ServerError) {
      Token(0xAA, () => {
        // Every SQLite error goes out as number 50000 with severity 16, not the number SQL Server
        // gives for that failure.
        w.Write(e is ServerError s ? s.Number : 50000); w.Write((byte)1); w.Write((byte)16);
        w.Write((ushort)e.Message.Length); w.Write(Encoding.Unicode.GetBytes(e.Message)); BVarChar("SqlServer"); BVarChar(""); w.Write(1);
      });
      Done(lastDone, 0x0002, 0);
    }
  }

  static char Kind(string type, IEnumerable<object> values) {
    // Column types come from SQLite's type name at the first non-null value, not a declared type,
    // so an all-null column goes out as a string and integers widen only when a value overflows
    // int.
    if (type == null) return 's';
    if (type.Contains("bit")) return 'b';
    if (type.Contains("date")) return 'd';
    if (type.Contains("int")) return values.Any(v => v is long n && n != (int)n) ? 'l' : 'i';
    if (type.Contains("float") || type.Contains("real") || type.Contains("double")) return 'f';
    if (type.Contains("binary") || type.Contains("blob")) return 'x';
    return 's';
  }

  void ResultSetTokens(ResultSet set) {
    var kinds = set.Types.Select((t, i) => Kind(t, set.Rows.Select(row => row[i]))).ToArray();
    w.Write((byte)0x81); w.Write((ushort)kinds.Length);
    for (int i = 0; i < kinds.Length; i++) {
      w.Write(0); w.Write((ushort)1);
      switch (kinds[i]) {
        case 'i': w.Write(new byte[] { 0x26, 4 }); break;
        case 'l': w.Write(new byte[] { 0x26, 8 }); break;
        case 'b': w.Write(new byte[] { 0x68, 1 }); break;
        case 'f': w.Write(new byte[] { 0x6D, 8 }); break;
        case 'd': w.Write(new byte[] { 0x6F, 8 }); break;
        case 'x': w.Write((byte)0xA5); w.Write((ushort)8000); break;
        default: w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(Collation); break;
      }
      BVarChar(set.Names[i]);
    }
    foreach (var row in set.Rows) {
      w.Write((byte)0xD1);
      for (int i = 0; i < kinds.Length; i++) {
        var v = row[i];
        if (v == DBNull.Value) { w.Write(kinds[i] == 's' || kinds[i] == 'x' ? new byte[] { 0xFF, 0xFF } : new byte[] { 0 }); continue; }
        switch (kinds[i]) {
          case 'i': w.Write((byte)4); w.Write(Convert.ToInt32(v)); break;
          case 'l': w.Write((byte)8); w.Write(Convert.ToInt64(v)); break;
          case 'b': w.Write((byte)1); w.Write((byte)(Convert.ToInt64(v) != 0 ? 1 : 0)); break;
          case 'f': w.Write((byte)8); w.Write(Convert.ToDouble(v)); break;
          case 'd': {
            var date = DateTime.Parse(v.ToString(), CultureInfo.InvariantCulture);
            w.Write((byte)8); w.Write((int)(date.Date - Epoch).TotalDays); w.Write((uint)Math.Round(date.TimeOfDay.TotalMilliseconds * 3 / 10));
            break;
          }
          case 'x': w.Write((ushort)((byte[])v).Length); w.Write((byte[])v); break;
          default: { var bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)); w.Write((ushort)bytes.Length); w.Write(bytes); break; }
        }
      }
    }
  }
}
