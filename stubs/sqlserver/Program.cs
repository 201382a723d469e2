// Stand-in for Microsoft SQL Server, which cannot be had on this machine. It is not the product: it is a
// small TDS 7.4 server on 127.0.0.1:1433 that answers what the product's code sends through
// System.Data.SqlClient (PRELOGIN without encryption, LOGIN7 with SQL or integrated log-ins, SQL batches,
// RPC calls of stored procedures and sp_executesql) and hands the SQL to SQLite (Engine.cs, Server.cs).
//
//   dotnet run --project stubs/sqlserver -- DATA_DIR                 serve the databases in DATA_DIR
//   dotnet run --project stubs/sqlserver -- DATA_DIR --script DB F   run the GO-separated T-SQL file F in DB
//                                                                    (a name, or a path such as c:\sql\x.mdf)
//
// Integrated security: Mono's client sends an NTLM token (SPNEGO-wrapped or bare, made by gss-ntlmssp from
// the NTLM_USER_FILE in stubs/); the stand-in answers with a challenge and accepts the user the client
// names, as a sign-in stand-in would.
using System.Net;
using System.Net.Sockets;
using System.Text;
using SqlServerStandIn;

Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
if (args.Length == 0) { Console.Error.WriteLine("usage: sqlserver DATA_DIR [--script DB FILE]"); return 2; }
var server = new Server(args[0]);
if (args.Length >= 4 && args[1] == "--script") return server.RunScript(args[2], args[3]) == 0 ? 0 : 1;
int port = int.TryParse(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), out var p) ? p : 1433;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {server.DataDir}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() =>
    {
        try { new Connection(server, client).Serve(); }
        catch (Exception e) when (e is IOException or SocketException or EndOfStreamException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { client.Dispose(); }
    });
}

sealed class Connection
{
    readonly Server server;
    readonly NetworkStream net;
    int packetSize = 4096;
    Session session;
    string sspiUser;
    // Chinese_PRC_CI_AS: LCID 0x0804, case-insensitive, accent-sensitive; code page 936 for (var)char values.
    static readonly byte[] Collation = { 0x04, 0x08, 0xD0, 0x00, 0x00 };
    static readonly Encoding Ansi = Encoding.GetEncoding(936);

    public Connection(Server server, TcpClient client) { this.server = server; net = client.GetStream(); }

    (byte type, byte[] data) ReadMessage()
    {
        var ms = new MemoryStream();
        byte type = 0;
        var header = new byte[8];
        while (true)
        {
            net.ReadExactly(header);
            type = header[0];
            int len = (header[2] << 8) | header[3];
            var body = new byte[len - 8];
            net.ReadExactly(body);
            ms.Write(body);
            // A pooled connection handed to a new user asks for a reset: back to the log-in's database.
            if ((header[1] & 0x18) != 0 && session != null) { session.Dispose(); session = new Session(server, session.Login, loginDb); }
            if ((header[1] & 0x01) != 0) break;
        }
        return (type, ms.ToArray());
    }

    void Send(byte type, byte[] data)
    {
        int max = packetSize - 8, off = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            var pkt = new byte[n + 8];
            pkt[0] = type;
            pkt[1] = (byte)(off + n >= data.Length ? 1 : 0);
            pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
            // Bytes 4 and 5 of the packet header hold the SPID and stay zero here, whereas SQL
            // Server puts the session's ID there.
            pkt[6] = id++;
            Array.Copy(data, off, pkt, 8, n);
            net.Write(pkt);
            off += n;
        } while (off < data.Length);
    }

    public void Serve()
    {
        while (true)
        {
            var (type, data) = ReadMessage();
            switch (type)
            {
                case 0x12: Send(0x04, PreLoginResponse()); break;
                case 0x10: Login(data); break;
                case 0x11: SspiContinue(data); break;
                case 0x01: Batch(data); break;
                case 0x03: Rpc(data); break;
                // SQL Server stops the running request on an attention and then acknowledges it.
                // Here batches run to the end before the next message is read, so this stub only
                // sends the DONE with the attention bit.
                case 0x06: { var w = new W(); w.Done(0xFD, 0x20, 0); Send(0x04, w.ToArray()); break; }
                // SQL Server acts on a transaction manager request and, for a begin, returns an
                // ENVCHANGE with a transaction descriptor. This stub answers every such request
                // with a bare DONE and does not act on it.
                case 0x0E: { var w = new W(); w.Done(0xFD, 0, 0); Send(0x04, w.ToArray()); break; }
                default: return;
            }
        }
    }

    static byte[] PreLoginResponse()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator.
        var opts = new (byte token, byte[] value)[] {
            (0, new byte[] { 10, 50, 0x06, 0x40, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[4]), (4, new byte[] { 0 }) };
        var head = new MemoryStream(); var body = new MemoryStream();
        int offset = opts.Length * 5 + 1;
        foreach (var (token, value) in opts)
        {
            head.WriteByte(token);
            head.WriteByte((byte)((offset + body.Length) >> 8)); head.WriteByte((byte)(offset + body.Length));
            head.WriteByte((byte)(value.Length >> 8)); head.WriteByte((byte)value.Length);
            body.Write(value);
        }
        head.WriteByte(0xFF);
        head.Write(body.ToArray());
        return head.ToArray();
    }

    static string Utf16(byte[] d, int offPos) =>
        Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, offPos), BitConverter.ToUInt16(d, offPos + 2) * 2);

    string loginDb;

    void Login(byte[] d)
    {
        packetSize = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767);
        string user = Utf16(d, 40);
        var pw = new byte[BitConverter.ToUInt16(d, 46) * 2];
        Array.Copy(d, BitConverter.ToUInt16(d, 44), pw, 0, pw.Length);
        for (int i = 0; i < pw.Length; i++) { int b = pw[i] ^ 0xA5; pw[i] = (byte)(((b & 0x0F) << 4) | (b >> 4)); }
        string password = Encoding.Unicode.GetString(pw);
        loginDb = Utf16(d, 68);
        bool integrated = (d[25] & 0x80) != 0;
        var w = new W();
        try
        {
            if (integrated)
            {
                var token = new byte[BitConverter.ToUInt16(d, 80)];
                Array.Copy(d, BitConverter.ToUInt16(d, 78), token, 0, token.Length);
                var challenge = Ntlm.Challenge(token);
                w.B(0xED); w.U16((ushort)challenge.Length); w.Bytes(challenge);
                Send(0x04, w.ToArray());
                return;
            }
            string db = server.CheckLogin(user, password, loginDb);
            Finish(w, user, db);
        }
        catch (SqlError e) { w.Error(e); w.Done(0xFD, 0x02, 0); }
        Send(0x04, w.ToArray());
    }

    void SspiContinue(byte[] d)
    {
        var w = new W();
        sspiUser = Ntlm.UserOf(d) ?? Environment.UserName;
        try { Finish(w, sspiUser, string.IsNullOrEmpty(loginDb) ? "master" : loginDb); }
        catch (SqlError e) { w.Error(e); w.Done(0xFD, 0x02, 0); }
        Send(0x04, w.ToArray());
    }

    void Finish(W w, string user, string db)
    {
        session = new Session(server, user, db);
        loginDb = db;
        // SQL Server also sends INFO messages on a log-in, such as the one for the change of
        // database context. This stub sends only the ENVCHANGE, collation and LOGINACK tokens.
        w.EnvChange(1, db, "master");
        w.B(0xE3); w.U16(3 + 5); w.B(7); w.B(5); w.Bytes(Collation); w.B(0);
        w.EnvChange(4, packetSize.ToString(), "4096");
        var la = new W();
        la.B(1); la.Bytes(new byte[] { 0x74, 0, 0, 4 }); la.BVarchar("Microsoft SQL Server"); la.Bytes(new byte[] { 10, 50, 6, 0x40 });
        w.B(0xAD); w.U16((ushort)la.Length); w.Bytes(la.ToArray());
        w.Done(0xFD, 0, 0);
    }

    static int SkipHeaders(byte[] d) => d.Length >= 4 && BitConverter.ToInt32(d, 0) is int n && n >= 4 && n < d.Length && n <= 1024 ? n : 0;

    void Batch(byte[] d)
    {
        int off = SkipHeaders(d);
        string sql = Encoding.Unicode.GetString(d, off, d.Length - off);
        var w = new W();
        WriteOutputs(w, session.RunBatch(sql), false);
        w.Done(0xFD, 0, 0);
        Send(0x04, w.ToArray());
    }

    sealed class Param { public string Name; public byte Status; public byte Type; public byte[] TypeInfo; public object Value; public int Scale; public int MaxLen; }

    void Rpc(byte[] d)
    {
        var r = new R(d) { Pos = SkipHeaders(d) };
        var w = new W();
        while (r.Pos < d.Length)
        {
            int nameLen = r.U16();
            // Of the procedures a client can name by number, only ID 10 (sp_executesql) is
            // recognised. Any other, such as sp_prepexec, becomes "?", whereas SQL Server runs it.
            string proc = nameLen == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Utf16(nameLen);
            r.U16(); // option flags
            var ps = new List<Param>();
            while (r.Pos < d.Length && d[r.Pos] != 0x80 && d[r.Pos] != 0xFF)
                ps.Add(ReadParam(r));
            var outs = new List<Output>();
            var outValues = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            long status = 0;
            var byName = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                for (int i = 2; i < ps.Count; i++) byName[ps[i].Name] = ps[i].Value;
                outs = session.RunParameterised(ps[0].Value as string, ps.Count > 1 ? ps[1].Value as string : null, byName, outValues);
            }
            else
            {
                for (int i = 0; i < ps.Count; i++) byName[string.IsNullOrEmpty(ps[i].Name) ? "#" + i : ps[i].Name] = ps[i].Value;
                status = session.CallProc(proc, byName, outs, outValues);
            }
            WriteOutputs(w, outs, true);
            w.B(0x79); w.I32((int)status);
            for (int i = 0; i < ps.Count; i++)
            {
                if ((ps[i].Status & 1) == 0) continue;
                outValues.TryGetValue(ps[i].Name, out var v);
                w.B(0xAC); w.U16((ushort)i); w.BVarchar(ps[i].Name); w.B(1); w.I32(0); w.U16(0);
                w.Bytes(ps[i].TypeInfo);
                WriteValue(w, ps[i], v);
            }
            bool more = r.Pos < d.Length;
            if (more) r.Pos++;
            w.Done(0xFE, (ushort)((more ? 1 : 0) | (outs.Any(o => o is ErrorOut e && e.Error.Class > 10) ? 2 : 0)), 0);
        }
        Send(0x04, w.ToArray());
    }

    void WriteOutputs(W w, List<Output> outs, bool inProc)
    {
        foreach (var o in outs)
        {
            switch (o)
            {
                case ResultSet rs: w.ResultSet(rs); break;
                case Count c: w.Done(inProc ? (byte)0xFF : (byte)0xFD, 0x11, c.Rows, c.Select ? 0xC1 : 0xC5); break;
                case ErrorOut e:
                    w.Error(e.Error);
                    if (e.Error.Class > 10) w.Done(inProc ? (byte)0xFF : (byte)0xFD, 0x03, 0);
                    break;
                case DbChange dc: w.EnvChange(1, dc.New, dc.Old); break;
            }
        }
    }

    // ---------------------------------------------------------------- RPC parameter types
    static Param ReadParam(R r)
    {
        var p = new Param { Name = r.Utf16(r.B()), Status = r.B() };
        int start = r.Pos;
        p.Type = r.B();
        switch (p.Type)
        {
            case 0x30: case 0x32: case 0x34: case 0x38: case 0x3A: case 0x3B: case 0x3C: case 0x3D: case 0x3E: case 0x7A: case 0x7F:
                p.MaxLen = FixedLen(p.Type); break;
            case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F:
                p.MaxLen = r.B(); break;
            case 0x6A: case 0x6C: case 0x37: case 0x3F:
                p.MaxLen = r.B(); r.B(); p.Scale = r.B(); break;
            case 0x28: break;
            case 0x29: case 0x2A: case 0x2B: p.Scale = r.B(); break;
            case 0xA5: case 0xAD: p.MaxLen = r.U16(); break;
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: p.MaxLen = r.U16(); r.Pos += 5; break;
            case 0x23: case 0x63: p.MaxLen = r.I32(); r.Pos += 5; break;
            case 0x22: p.MaxLen = r.I32(); break;
            default: throw new NotSupportedException($"parameter type 0x{p.Type:X2}");
        }
        p.TypeInfo = r.Data[start..r.Pos];
        p.Value = ReadValue(r, p);
        return p;
    }

    static int FixedLen(byte t) => t switch { 0x30 or 0x32 => 1, 0x34 => 2, 0x38 or 0x3A or 0x3B or 0x7A => 4, _ => 8 };

    static readonly DateTime Epoch = new(1900, 1, 1);

    static object ReadValue(R r, Param p)
    {
        byte t = p.Type;
        int len;
        switch (t)
        {
            case 0x30: case 0x32: case 0x34: case 0x38: case 0x3A: case 0x3B: case 0x3C: case 0x3D: case 0x3E: case 0x7A: case 0x7F:
                len = FixedLen(t); break;
            case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                if (p.MaxLen == 0xFFFF)
                {
                    ulong total = r.U64();
                    if (total == ulong.MaxValue) return null;
                    var ms = new MemoryStream();
                    for (int n; (n = r.I32()) != 0;) { ms.Write(r.Data, r.Pos, n); r.Pos += n; }
                    return Decode(t, ms.ToArray());
                }
                len = r.U16(); if (len == 0xFFFF) return null; break;
            case 0x23: case 0x63: case 0x22:
                len = r.I32(); if (len == -1) return null; break;
            default:
                len = r.B(); if (len == 0) return null; break;
        }
        var b = r.Data[r.Pos..(r.Pos + len)];
        r.Pos += len;
        switch (t)
        {
            case 0x30: return (long)b[0];
            case 0x32: case 0x68: return b[0] != 0;
            case 0x34: case 0x38: case 0x7F: case 0x26:
                return len switch { 1 => (long)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
            case 0x3B: case 0x3E: case 0x6D: return len == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
            case 0x3C: case 0x7A: case 0x6E:
                return len == 4 ? BitConverter.ToInt32(b) / 10000m : (((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4)) / 10000m;
            case 0x3A: case 0x3D: case 0x6F:
                return len == 4 ? Epoch.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                                : Epoch.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0));
            case 0x6A: case 0x6C: case 0x37: case 0x3F:
                {
                    var mag = new System.Numerics.BigInteger(b.AsSpan(1), isUnsigned: true);
                    decimal v = (decimal)mag;
                    for (int i = 0; i < p.Scale; i++) v /= 10;
                    return b[0] == 1 ? v : -v;
                }
            case 0x28: return new DateTime(1, 1, 1).AddDays(b[0] | (b[1] << 8) | (b[2] << 16));
            default: return Decode(t, b);
        }
    }

    static object Decode(byte t, byte[] b) => t switch
    {
        0xE7 or 0xEF or 0x63 => Encoding.Unicode.GetString(b),
        0xA7 or 0xAF or 0x23 => Ansi.GetString(b),
        _ => b,
    };

    static void WriteValue(W w, Param p, object v)
    {
        v = v is long or double or string or null ? v : Session.Param(v);
        switch (p.Type)
        {
            case 0x26:
                if (v == null) { w.B(0); return; }
                w.B((byte)p.MaxLen); w.Int(Convert.ToInt64(v), p.MaxLen); return;
            case 0x68:
                if (v == null) { w.B(0); return; }
                w.B(1); w.B((byte)(Convert.ToDouble(v) != 0 ? 1 : 0)); return;
            case 0x6D:
                if (v == null) { w.B(0); return; }
                w.B((byte)p.MaxLen);
                if (p.MaxLen == 4) w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v))); else w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)));
                return;
            case 0x6E:
                if (v == null) { w.B(0); return; }
                w.B(8); w.Money(Convert.ToDecimal(v)); return;
            case 0x6F:
                if (v == null) { w.B(0); return; }
                w.B((byte)p.MaxLen); w.DateTime(Convert.ToDateTime(v, System.Globalization.CultureInfo.InvariantCulture), p.MaxLen); return;
            case 0x6A: case 0x6C:
                {
                    if (v == null) { w.B(0); return; }
                    decimal m = Convert.ToDecimal(v);
                    for (int i = 0; i < p.Scale; i++) m *= 10;
                    m = Math.Round(m);
                    var mag = new byte[p.MaxLen - 1];
                    var bi = System.Numerics.BigInteger.Abs(new System.Numerics.BigInteger(m)).ToByteArray();
                    Array.Copy(bi, mag, Math.Min(bi.Length, mag.Length));
                    w.B((byte)p.MaxLen); w.B((byte)(m < 0 ? 0 : 1)); w.Bytes(mag); return;
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                {
                    bool unicode = p.Type is 0xE7 or 0xEF;
                    byte[] b = v == null ? null : (unicode ? Encoding.Unicode : Ansi).GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                    if (p.MaxLen == 0xFFFF) { w.Plp(b); return; }
                    if (b == null) { w.U16(0xFFFF); return; }
                    if (b.Length > p.MaxLen) b = b[..p.MaxLen];
                    w.U16((ushort)b.Length); w.Bytes(b); return;
                }
            default:
                throw new NotSupportedException($"output parameter type 0x{p.Type:X2}");
        }
    }
}

sealed class R
{
    public readonly byte[] Data; public int Pos;
    public R(byte[] d) { Data = d; }
    public byte B() => Data[Pos++];
    public int U16() { int v = BitConverter.ToUInt16(Data, Pos); Pos += 2; return v; }
    public int I32() { int v = BitConverter.ToInt32(Data, Pos); Pos += 4; return v; }
    public ulong U64() { ulong v = BitConverter.ToUInt64(Data, Pos); Pos += 8; return v; }
    public string Utf16(int chars) { string s = Encoding.Unicode.GetString(Data, Pos, chars * 2); Pos += chars * 2; return s; }
}

/// <summary>Token stream writer.</summary>
sealed class W
{
    readonly MemoryStream ms = new();
    static readonly byte[] Collation = { 0x04, 0x08, 0xD0, 0x00, 0x00 };
    public int Length => (int)ms.Length;
    public byte[] ToArray() => ms.ToArray();
    public void B(byte b) => ms.WriteByte(b);
    public void Bytes(byte[] b) => ms.Write(b);
    public void U16(int v) { B((byte)v); B((byte)(v >> 8)); }
    public void I32(int v) => Bytes(BitConverter.GetBytes(v));
    public void Int(long v, int size) => Bytes(BitConverter.GetBytes(v)[..size]);
    public void BVarchar(string s) { B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarchar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string value, string old)
    {
        B(0xE3); U16(3 + 2 * value.Length + 2 * old.Length); B(type); BVarchar(value); BVarchar(old);
    }

    public void Done(byte token, ushort status, long rows, int command = 0)
    {
        B(token); U16(status); U16(command); Bytes(BitConverter.GetBytes(rows));
    }

    public void Error(SqlError e)
    {
        var w = new W();
        w.I32(e.Number); w.B(e.State); w.B(e.Class); w.UsVarchar(e.Message); w.BVarchar("localhost"); w.BVarchar(""); w.I32(1);
        B(e.Class > 10 ? (byte)0xAA : (byte)0xAB); U16(w.Length); Bytes(w.ToArray());
    }

    public void Money(decimal m)
    {
        long v = (long)Math.Round(m * 10000);
        I32((int)(v >> 32)); I32((int)(v & 0xFFFFFFFF));
    }

    static readonly DateTime Epoch = new(1900, 1, 1);

    public void DateTime(DateTime d, int size)
    {
        var span = d - Epoch;
        if (size == 4) { U16(span.Days); U16((int)(span.TotalMinutes - span.Days * 1440)); return; }
        I32(span.Days);
        I32((int)Math.Round((span - TimeSpan.FromDays(span.Days)).TotalMilliseconds * 0.3));
    }

    public void Plp(byte[] b)
    {
        if (b == null) { Bytes(BitConverter.GetBytes(ulong.MaxValue)); return; }
        Bytes(BitConverter.GetBytes((ulong)b.Length));
        if (b.Length > 0) { I32(b.Length); Bytes(b); }
        I32(0);
    }

    /// <summary>COLMETADATA and ROWs, typed by the columns' declared T-SQL types.</summary>
    public void ResultSet(ResultSet rs)
    {
        B(0x81); U16(rs.Columns.Count);
        var kinds = new string[rs.Columns.Count];
        for (int i = 0; i < rs.Columns.Count; i++)
        {
            var c = rs.Columns[i];
            string t = c.Type ?? "";
            int p = t.IndexOf('(');
            string bt = (p < 0 ? t : t[..p]).Trim();
            I32(0); U16(0x0001 | 0x0008);
            switch (bt)
            {
                case "integer": case "bigint": kinds[i] = "i8"; B(0x26); B(8); break;
                case "int": kinds[i] = "i4"; B(0x26); B(4); break;
                case "smallint": kinds[i] = "i2"; B(0x26); B(2); break;
                case "tinyint": kinds[i] = "i1"; B(0x26); B(1); break;
                case "bit": kinds[i] = "bit"; B(0x68); B(1); break;
                case "real": kinds[i] = "f4"; B(0x6D); B(4); break;
                // Declared decimal and numeric columns go out as 8-byte float, so the client reads
                // a double where SQL Server would send DECIMALN with its precision and scale.
                case "float": case "decimal": case "numeric": kinds[i] = "f8"; B(0x6D); B(8); break;
                case "money": case "smallmoney": kinds[i] = "money"; B(0x6E); B(8); break;
                case "datetime": kinds[i] = "dt"; B(0x6F); B(8); break;
                case "smalldatetime": kinds[i] = "sdt"; B(0x6F); B(4); break;
                case "varbinary": case "binary": case "image": kinds[i] = "bin"; B(0xA5); U16(0xFFFF); break;
                // Any other declared type, including char, varchar, date, datetime2 and an empty
                // or unknown type, goes out as nvarchar(max) in PLP form with the fixed collation.
                // SQL Server sends each column's own type instead.
                default: kinds[i] = "str"; B(0xE7); U16(0xFFFF); Bytes(Collation); break;
            }
            BVarchar(c.Name);
        }
        foreach (var row in rs.Rows)
        {
            B(0xD1);
            for (int i = 0; i < row.Length; i++)
            {
                object v = row[i];
                if (v == null && kinds[i] is not ("str" or "bin")) { B(0); continue; }
                var inv = System.Globalization.CultureInfo.InvariantCulture;
                switch (kinds[i])
                {
                    case "i8": B(8); Int(Convert.ToInt64(v, inv), 8); break;
                    case "i4": B(4); Int(Convert.ToInt64(v, inv), 4); break;
                    case "i2": B(2); Int(Convert.ToInt64(v, inv), 2); break;
                    case "i1": B(1); Int(Convert.ToInt64(v, inv), 1); break;
                    case "bit": B(1); B((byte)(v is string s ? (s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) ? 1 : 0) : Convert.ToDouble(v, inv) != 0 ? 1 : 0)); break;
                    case "f4": B(4); Bytes(BitConverter.GetBytes(Convert.ToSingle(v, inv))); break;
                    case "f8": B(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v, inv))); break;
                    case "money": B(8); Money(Convert.ToDecimal(v, inv)); break;
                    case "dt": B(8); DateTime(Convert.ToDateTime(v, inv), 8); break;
                    case "sdt": B(4); DateTime(Convert.ToDateTime(v, inv), 4); break;
                    case "bin": Plp(v as byte[] ?? (v == null ? null : Encoding.UTF8.GetBytes(Convert.ToString(v, inv)))); break;
                    default: Plp(v == null ? null : Encoding.Unicode.GetBytes(Convert.ToString(v, inv))); break;
                }
            }
        }
    }
}
