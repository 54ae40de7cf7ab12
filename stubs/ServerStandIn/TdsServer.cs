// Part of the SQL Server stand-in (see Program.cs): speaks just enough TDS 7.x for
// System.Data.SqlClient on loopback (login without encryption, SQL batches, sp_executesql,
// transactions, result sets and errors) and hands the SQL to SqlEngine.
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

class TdsServer
{
    readonly TcpListener listener;
    readonly string dataDir;

    public TdsServer(int port, string dataDir)
    {
        listener = new TcpListener(IPAddress.Loopback, port);
        this.dataDir = dataDir;
    }

    public void Start()
    {
        listener.Start();
        new Thread(() =>
        {
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => new TdsSession(client, dataDir).Run()) { IsBackground = true }.Start();
            }
        }) { IsBackground = true }.Start();
    }
}

class TdsSession
{
    const int PacketSize = 4096;
    static long nextTransaction;

    readonly TcpClient client;
    readonly Stream stream;
    readonly string dataDir;
    SqlEngine engine;
    bool inTransaction;
    long transactionId;

    public TdsSession(TcpClient client, string dataDir)
    {
        this.client = client;
        stream = client.GetStream();
        this.dataDir = dataDir;
    }

    public void Run()
    {
        try
        {
            while (ReadMessage(out var type, out var reset, out var payload))
            {
                // A reset here only rolls back an open transaction and turns FMTONLY and
                // NO_BROWSETABLE off. SQL Server's reset also drops temporary tables and restores
                // the other SET options.
                if (reset) Reset();
                switch (type)
                {
                    case 0x12: Send(PreloginResponse()); break;
                    case 0x10: Login(payload); break;
                    case 0x01: Batch(payload); break;
                    case 0x03: Rpc(payload); break;
                    case 0x0E: TransactionRequest(payload); break;
                    case 0x06: var w = new TdsWriter(); w.Done(0xFD, 0x20, 0, 0); Send(w); break;
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            if (engine != null) { Reset(); engine.Dispose(); }
            client.Close();
        }
    }

    bool ReadMessage(out byte type, out bool reset, out byte[] payload)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        type = 0; reset = false; payload = null;
        bool first = true;
        while (true)
        {
            if (!ReadExactly(header)) return false;
            if (first) { type = header[0]; reset = (header[1] & 0x08) != 0; first = false; }
            var data = new byte[((header[2] << 8) | header[3]) - 8];
            if (!ReadExactly(data)) return false;
            body.Write(data);
            if ((header[1] & 0x01) != 0) break;
        }
        payload = body.ToArray();
        return true;
    }

    bool ReadExactly(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = stream.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    void Send(TdsWriter w) => Send(w.ToArray());

    void Send(byte[] data)
    {
        int offset = 0; byte id = 1;
        do
        {
            int len = Math.Min(PacketSize - 8, data.Length - offset);
            bool last = offset + len >= data.Length;
            var packet = new byte[len + 8];
            packet[0] = 0x04; packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((len + 8) >> 8); packet[3] = (byte)(len + 8);
            packet[6] = id++;
            Array.Copy(data, offset, packet, 8, len);
            stream.Write(packet);
            offset += len;
        } while (offset < data.Length);
        stream.Flush();
    }

    /// <summary>
    /// Encryption is answered as not supported, so clients must connect with Encrypt=false. SQL
    /// Server can encrypt the session.
    /// </summary>
    static byte[] PreloginResponse()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        byte[][] options = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        var ms = new MemoryStream();
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            ms.Write(new[] { (byte)i, (byte)(offset >> 8), (byte)offset, (byte)0, (byte)options[i].Length });
            offset += options[i].Length;
        }
        ms.WriteByte(0xFF);
        foreach (var o in options) ms.Write(o);
        return ms.ToArray();
    }

    /// <summary>
    /// Only the TDS version and the database name are read from the login. Any user name and
    /// password are accepted, unlike SQL Server. With no database given, master is used, where SQL
    /// Server uses the login's default database.
    /// </summary>
    void Login(byte[] p)
    {
        uint version = BitConverter.ToUInt32(p, 4);
        int ib = BitConverter.ToUInt16(p, 68), cch = BitConverter.ToUInt16(p, 70);
        string catalog = cch > 0 ? Encoding.Unicode.GetString(p, ib, cch * 2) : "master";
        engine = new SqlEngine(dataDir, catalog);
        var w = new TdsWriter();
        w.EnvChange(1, Encoding.Unicode.GetBytes(catalog), Encoding.Unicode.GetBytes("master"), true);
        w.EnvChange(7, TdsWriter.Collation, Array.Empty<byte>(), false);
        // The packet size is always 4096, whatever the client asks for. SQL Server honours the
        // size the client requests.
        w.EnvChange(4, Encoding.Unicode.GetBytes(PacketSize.ToString()), Encoding.Unicode.GetBytes(PacketSize.ToString()), true);
        var name = Encoding.Unicode.GetBytes("SQL Server stand-in");
        w.Byte(0xAD); w.UShort(1 + 4 + 1 + name.Length + 4); w.Byte(1);
        w.Bytes(new[] { (byte)(version >> 24), (byte)(version >> 16), (byte)(version >> 8), (byte)version });
        w.Byte((byte)(name.Length / 2)); w.Bytes(name); w.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        w.Done(0xFD, 0, 0, 0);
        Send(w);
    }

    void Reset()
    {
        if (inTransaction) { try { engine.Run("ROLLBACK"); } catch (SqliteException) { } inTransaction = false; }
        engine.FmtOnly = engine.Browse = false;
    }

    static int SkipAllHeaders(byte[] p) => (int)BitConverter.ToUInt32(p, 0);

    void Batch(byte[] p)
    {
        int start = SkipAllHeaders(p);
        Respond(Encoding.Unicode.GetString(p, start, p.Length - start), new Dictionary<string, object>(), false);
    }

    void Rpc(byte[] p)
    {
        var r = new TdsReader(p, SkipAllHeaders(p));
        int nameLen = r.UShort();
        string proc = nameLen == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "?") : r.Chars(nameLen);
        r.UShort();
        var values = new List<(string Name, object Value)>();
        // Only sp_executesql is run. SQL Server runs any stored procedure.
        string refused = proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) ? null : "Only sp_executesql is served by the stand-in: " + proc;
        try
        {
            while (!r.End)
            {
                string name = r.Chars(r.Byte());
                r.Byte();
                values.Add((name, r.TypedValue()));
            }
        }
        catch (InvalidOperationException e) { refused = e.Message; }
        if (refused != null)
        {
            var w = new TdsWriter(); w.Error(refused); w.Done(0xFE, 0x02, 0, 0); Send(w);
            return;
        }
        // The first two values are the statement and its parameter declarations, and the
        // declarations are ignored. Parameters keep the types they arrived with, whereas SQL
        // Server converts them to the declared types.
        var parameters = values.Skip(2).ToDictionary(v => v.Name, v => v.Value, StringComparer.OrdinalIgnoreCase);
        Respond((string)values[0].Value, parameters, true);
    }

    void Respond(string sql, IDictionary<string, object> parameters, bool rpc)
    {
        var w = new TdsWriter();
        byte doneToken = rpc ? (byte)0xFF : (byte)0xFD;
        int lastDone = -1;
        bool failed = false, fmtOnly = engine.FmtOnly, browse = engine.Browse;
        try
        {
            engine.Execute(sql, parameters, result =>
            {
                // Built apart, so that a value that cannot be sent leaves no half-written token.
                var part = new TdsWriter();
                int done;
                if (result.IsSelect)
                {
                    part.ColMetadata(result.Columns);
                    if (engine.Browse) part.BrowseInfo(result.Columns);
                    foreach (var row in result.Rows) part.Row(result.Columns, row);
                    done = part.Done(doneToken, 0x11, 0xC1, result.Rows.Count);
                }
                else
                {
                    done = result.RecordsAffected >= 0 ? part.Done(doneToken, 0x11, 0xC3, result.RecordsAffected) : part.Done(doneToken, 0x01, 0, 0);
                }
                lastDone = w.Length + done;
                w.Bytes(part.ToArray());
            });
        }
        catch (Exception e) when (e is SqliteException || e is InvalidOperationException || e is FormatException || e is OverflowException)
        {
            // The first failing statement ends the batch here. On SQL Server many errors, such as
            // a unique key violation, end only that statement, and the batch goes on.
            w.Error(e.Message);
            failed = true;
        }
        if (rpc)
        {
            // SET options made inside sp_executesql end with it, as on SQL Server.
            engine.FmtOnly = fmtOnly; engine.Browse = browse;
            w.Byte(0x79); w.Int(failed ? 1 : 0);
            w.Done(0xFE, failed ? 0x02 : 0, 0, 0);
        }
        else if (failed || lastDone < 0) w.Done(0xFD, failed ? 0x02 : 0, 0, 0);
        else w.ClearMore(lastDone);
        Send(w);
    }

    void TransactionRequest(byte[] p)
    {
        // Only begin (5), commit (7) and rollback (8) act. Other requests, such as a save point,
        // get a plain DONE, and the isolation level asked for at begin is ignored.
        int request = BitConverter.ToUInt16(p, SkipAllHeaders(p));
        var w = new TdsWriter();
        try
        {
            var descriptor = BitConverter.GetBytes(transactionId);
            switch (request)
            {
                case 5:
                    engine.Run("BEGIN");
                    inTransaction = true;
                    transactionId = Interlocked.Increment(ref nextTransaction);
                    w.EnvChange(8, BitConverter.GetBytes(transactionId), Array.Empty<byte>(), false);
                    break;
                case 7:
                case 8:
                    inTransaction = false;
                    engine.Run(request == 7 ? "COMMIT" : "ROLLBACK");
                    w.EnvChange((byte)(request == 7 ? 9 : 10), Array.Empty<byte>(), descriptor, false);
                    break;
            }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (SqliteException e)
        {
            w.Error(e.Message);
            w.Done(0xFD, 0x02, 0, 0);
        }
        Send(w);
    }
}

class TdsReader
{
    readonly byte[] p;
    int pos;
    public TdsReader(byte[] p, int pos) { this.p = p; this.pos = pos; }
    public bool End => pos >= p.Length;
    public byte Byte() => p[pos++];
    public int UShort() { int v = BitConverter.ToUInt16(p, pos); pos += 2; return v; }
    public int Int() { int v = BitConverter.ToInt32(p, pos); pos += 4; return v; }
    public byte[] Take(int n) { var b = p[pos..(pos + n)]; pos += n; return b; }
    public string Chars(int n) => Encoding.Unicode.GetString(Take(n * 2));

    /// <summary>A parameter's TYPE_INFO and value, as a .NET value (null for NULL).</summary>
    public object TypedValue()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F:
            {
                Byte();
                int len = Byte();
                if (len == 0) return null;
                var b = Take(len);
                return type switch
                {
                    0x26 => len switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                    0x68 => b[0] != 0,
                    0x6D => len == 4 ? (double)BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                    _ => len == 4
                        ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                };
            }
            case 0x6A: case 0x6C:
            {
                Byte(); Byte(); int scale = Byte();
                int len = Byte();
                if (len == 0) return null;
                bool positive = Byte() == 1;
                var m = new byte[16];
                Array.Copy(Take(len - 1), m, len - 1);
                return new decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), !positive, (byte)scale);
            }
            case 0xE7: case 0xA7:
            {
                int max = UShort();
                Take(5);
                byte[] data;
                if (max == 0xFFFF)
                {
                    ulong total = BitConverter.ToUInt64(Take(8));
                    if (total == ulong.MaxValue) return null;
                    var ms = new MemoryStream();
                    for (int chunk = Int(); chunk > 0; chunk = Int()) ms.Write(Take(chunk));
                    data = ms.ToArray();
                }
                else
                {
                    int len = UShort();
                    if (len == 0xFFFF) return null;
                    data = Take(len);
                }
                // The collation skipped above is not used, and varchar is always read as Latin-1.
                // SQL Server decodes varchar by the collation's code page.
                return type == 0xE7 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
            }
            default:
                throw new InvalidOperationException("TDS type 0x" + type.ToString("X2") + " is not served by the stand-in");
        }
    }
}

class TdsWriter
{
    readonly MemoryStream ms = new();
    public byte[] ToArray() => ms.ToArray();
    public int Length => (int)ms.Length;
    public void Byte(byte b) => ms.WriteByte(b);
    public void Bytes(byte[] b) => ms.Write(b);
    public void UShort(int v) => Bytes(BitConverter.GetBytes((ushort)v));
    public void Int(int v) => Bytes(BitConverter.GetBytes(v));
    public void BVarChar(string s) { Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { UShort(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    /// <summary>Writes a DONE-family token and returns the position of its status.</summary>
    public int Done(byte token, int status, int curCmd, long rows)
    {
        Byte(token);
        int at = (int)ms.Position;
        UShort(status); UShort(curCmd); Bytes(BitConverter.GetBytes(rows));
        return at;
    }

    public void ClearMore(int at)
    {
        var buffer = ms.GetBuffer();
        buffer[at] &= 0xFE;
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue, bool chars)
    {
        Byte(0xE3); UShort(3 + newValue.Length + oldValue.Length); Byte(type);
        Byte((byte)(chars ? newValue.Length / 2 : newValue.Length)); Bytes(newValue);
        Byte((byte)(chars ? oldValue.Length / 2 : oldValue.Length)); Bytes(oldValue);
    }

    public void Error(string message)
    {
        var server = "stand-in";
        Byte(0xAA);
        UShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4);
        // Every error has number 50000, whatever went wrong. SqlException.Number therefore never
        // carries the number SQL Server would send.
        Int(50000); Byte(1); Byte(16);
        UsVarChar(message); BVarChar(server); BVarChar(""); Int(1);
    }

    public void ColMetadata(List<Column> columns)
    {
        Byte(0x81); UShort(columns.Count);
        foreach (var c in columns)
        {
            Int(0);
            // Key columns are sent as NOT NULL, which the client reads as fixed-length types.
            UShort(c.IsKey ? 0x08 : 0x09);
            switch (c.Type)
            {
                case ColType.Int: if (c.IsKey) Byte(0x38); else { Byte(0x26); Byte(4); } break;
                case ColType.BigInt: if (c.IsKey) Byte(0x7F); else { Byte(0x26); Byte(8); } break;
                case ColType.Bit: if (c.IsKey) Byte(0x32); else { Byte(0x68); Byte(1); } break;
                case ColType.Float: if (c.IsKey) Byte(0x3E); else { Byte(0x6D); Byte(8); } break;
                // Decimals always report precision 38, and text and binary are always sent as
                // (max) types. SQL Server reports each column's declared precision and length.
                case ColType.Decimal: Byte(0x6A); Byte(17); Byte(38); Byte((byte)c.Scale); break;
                case ColType.DateTime: if (c.IsKey) Byte(0x3D); else { Byte(0x6F); Byte(8); } break;
                case ColType.NVarChar: Byte(0xE7); UShort(0xFFFF); Bytes(Collation); break;
                case ColType.VarBinary: Byte(0xA5); UShort(0xFFFF); break;
            }
            BVarChar(c.Name);
        }
    }

    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    /// <summary>TABNAME and COLINFO: the base tables and which columns are their keys.</summary>
    public void BrowseInfo(List<Column> columns)
    {
        var tables = columns.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct().ToList();
        var names = new TdsWriter();
        foreach (var t in tables) { names.Byte(1); names.UsVarChar(t); }
        var tableBytes = names.ToArray();
        Byte(0xA4); UShort(tableBytes.Length); Bytes(tableBytes);
        var info = new TdsWriter();
        for (int i = 0; i < columns.Count; i++)
        {
            var c = columns[i];
            int table = c.BaseTable == null ? 0 : tables.IndexOf(c.BaseTable) + 1;
            bool renamed = c.BaseColumn != null && c.BaseColumn != c.Name;
            info.Byte((byte)(i + 1)); info.Byte((byte)table);
            info.Byte((byte)((table == 0 ? 0x04 : 0) | (c.IsKey ? 0x08 : 0) | (renamed ? 0x20 : 0)));
            if (renamed) info.BVarChar(c.BaseColumn);
        }
        var infoBytes = info.ToArray();
        Byte(0xA5); UShort(infoBytes.Length); Bytes(infoBytes);
    }

    public void Row(List<Column> columns, object[] row)
    {
        Byte(0xD1);
        for (int i = 0; i < columns.Count; i++)
        {
            var v = row[i];
            var type = columns[i].Type;
            bool isNull = v == null || v == DBNull.Value;
            if (type == ColType.NVarChar || type == ColType.VarBinary)
            {
                if (isNull) { Bytes(BitConverter.GetBytes(ulong.MaxValue)); continue; }
                var data = type == ColType.VarBinary && v is byte[] b ? b
                    : Encoding.Unicode.GetBytes(v is byte[] raw ? Convert.ToHexString(raw) : Convert.ToString(v, CultureInfo.InvariantCulture));
                Bytes(BitConverter.GetBytes((ulong)data.Length));
                if (data.Length > 0) { Int(data.Length); Bytes(data); }
                Int(0);
                continue;
            }
            if (isNull) { Byte(0); continue; }
            void Length(byte n) { if (!columns[i].IsKey) Byte(n); }
            switch (type)
            {
                case ColType.Int: Length(4); Int(Convert.ToInt32(v, CultureInfo.InvariantCulture)); break;
                case ColType.BigInt: Length(8); Bytes(BitConverter.GetBytes(Convert.ToInt64(v, CultureInfo.InvariantCulture))); break;
                case ColType.Bit: Length(1); Byte((byte)(Convert.ToInt64(v, CultureInfo.InvariantCulture) != 0 ? 1 : 0)); break;
                case ColType.Float: Length(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture))); break;
                case ColType.Decimal:
                {
                    var d = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), columns[i].Scale);
                    var mantissa = decimal.Truncate(Math.Abs(d) * (decimal)Math.Pow(10, columns[i].Scale));
                    var bits = decimal.GetBits(mantissa);
                    Byte(17); Byte((byte)(d < 0 ? 0 : 1));
                    Int(bits[0]); Int(bits[1]); Int(bits[2]); Int(0);
                    break;
                }
                case ColType.DateTime:
                {
                    var t = v is string s ? DateTime.Parse(s, CultureInfo.InvariantCulture) : Convert.ToDateTime(v, CultureInfo.InvariantCulture);
                    var days = (t.Date - new DateTime(1900, 1, 1)).Days;
                    var ticks = (long)Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3);
                    Length(8); Int(days); Int((int)ticks);
                    break;
                }
            }
        }
    }
}
