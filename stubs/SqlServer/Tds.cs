// Stands in for Microsoft SQL Server (a TDS server) for this project's tests and runs.
// The TDS 7.4 wire format: packets, the tokens the server sends, the parameter values it reads.
using System.Globalization;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>An error reported to the client as an ERROR token (class 11 and up raises SqlException).</summary>
sealed class SqlErr : Exception
{
    public readonly int Number, Class, State;
    public SqlErr(int number, int cls, string msg, int state = 1) : base(msg) { Number = number; Class = cls; State = state; }
}

/// <summary>Reads and writes TDS messages (a message is one or more 8-byte-header packets).</summary>
sealed class Packets
{
    readonly Stream s;
    public int Size = 4096, Spid;
    public byte Status;                   // status byte of the first packet of the last message read
    public Packets(Stream s) { this.s = s; }

    public byte[] Read(out byte type)
    {
        var ms = new MemoryStream();
        type = 0;
        for (bool first = true; ; first = false)
        {
            var h = new byte[8];
            if (!Fill(h)) return null;
            if (first) { type = h[0]; Status = h[1]; }
            var body = new byte[(h[2] << 8 | h[3]) - 8];
            if (!Fill(body)) return null;
            ms.Write(body);
            if ((h[1] & 1) != 0) return ms.ToArray();
        }
    }

    bool Fill(byte[] b)
    {
        for (int o = 0, n; o < b.Length; o += n)
            if ((n = s.Read(b, o, b.Length - o)) <= 0) return false;
        return true;
    }

    public void Write(byte type, byte[] data)
    {
        int off = 0, id = 1;
        do
        {
            int n = Math.Min(Size - 8, data.Length - off);
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
            p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
            p[4] = (byte)(Spid >> 8); p[5] = (byte)Spid; p[6] = (byte)id++;
            Buffer.BlockCopy(data, off, p, 8, n);
            s.Write(p);
            off += n;
        } while (off < data.Length);
        s.Flush();
    }
}

/// <summary>SQL types the server sends in COLMETADATA and RETURNVALUE.</summary>
enum T { Int, SmallInt, TinyInt, BigInt, Bit, Float, DateTime, NVarChar, NVarCharMax, VarBinary, VarBinaryMax }

/// <summary>Builds the token stream of one response.</summary>
sealed class Tok
{
    /// <summary>
    /// Every character column is described with this one collation. A real SQL Server sends each
    /// column's own collation.
    /// </summary>
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };   // SQL_Latin1_General_CP1_CI_AS
    public const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
    readonly MemoryStream m = new();
    long lastDone = -1;

    void B(int b) => m.WriteByte((byte)b);
    void U16(int v) { B(v); B(v >> 8); }
    void I32(int v) => m.Write(BitConverter.GetBytes(v));
    void I64(long v) => m.Write(BitConverter.GetBytes(v));
    void Raw(byte[] b) => m.Write(b);
    void BVar(string s) { s ??= ""; if (s.Length > 255) s = s.Substring(0, 255); B(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
    void UsVar(string s) { U16(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
    long Begin() { long p = m.Position; U16(0); return p; }
    void End(long p) { long cur = m.Position; m.Position = p; U16((int)(cur - p - 2)); m.Position = cur; }

    public void EnvStr(int type, string nv, string ov) { B(0xE3); var p = Begin(); B(type); BVar(nv); BVar(ov); End(p); }
    public void EnvBytes(int type, byte[] nv, byte[] ov) { B(0xE3); var p = Begin(); B(type); B(nv.Length); Raw(nv); B(ov.Length); Raw(ov); End(p); }

    public void Msg(bool error, int number, int state, int cls, string text, string proc)
    {
        B(error ? 0xAA : 0xAB); var p = Begin();
        // The line number is always written as 1. SQL Server reports the line of the batch or
        // procedure where the message arose.
        I32(number); B(state); B(cls); UsVar(text); BVar(Srv.ServerName); BVar(proc); I32(1);
        End(p);
    }
    public void Error(SqlErr e, string proc) => Msg(true, e.Number, e.State, e.Class, e.Message, proc);
    public void Info(int number, string text) => Msg(false, number, 1, 0, text, "");

    public void LoginAck()
    {
        B(0xAD); var p = Begin();
        // The same product version is always reported, unlike a real server, which reports its own
        // build.
        B(1); Raw(new byte[] { 0x74, 0, 0, 4 }); BVar("Microsoft SQL Server"); Raw(new byte[] { 15, 0, 0x07, 0xD0 });
        End(p);
    }

    /// <summary>Every DONE is written with DONE_MORE; Finish clears it on the last one.</summary>
    public void Done(byte token, int status, int cmd, long count)
    {
        B(token); lastDone = m.Position; U16(status | 1); U16(cmd); I64(count);
    }

    public byte[] Finish()
    {
        if (lastDone < 0 || lastDone != m.Length - 12) Done(DONE, 0, 0, 0);
        var b = m.ToArray();
        b[lastDone] &= 0xFE;
        return b;
    }

    public void ReturnStatus(int v) { B(0x79); I32(v); }

    public void ColMeta(string[] names, T[] types)
    {
        B(0x81); U16(names.Length);
        // Every column is sent with user type 0 and the nullable flag. SQL Server sends each
        // column's actual nullability and other flags.
        for (int i = 0; i < names.Length; i++) { I32(0); U16(1); TypeInfo(types[i]); BVar(names[i]); }
    }

    public void Row(T[] types, object[] values)
    {
        B(0xD1);
        for (int i = 0; i < types.Length; i++) Value(types[i], values[i]);
    }

    public void ReturnValue(int ordinal, string name, T t, object v)
    {
        B(0xAC); U16(ordinal); BVar(name); B(1); I32(0); U16(1); TypeInfo(t); Value(t, v);
    }

    void TypeInfo(T t)
    {
        switch (t)
        {
            case T.Int: B(0x26); B(4); break;
            case T.SmallInt: B(0x26); B(2); break;
            case T.TinyInt: B(0x26); B(1); break;
            case T.BigInt: B(0x26); B(8); break;
            case T.Bit: B(0x68); B(1); break;
            case T.Float: B(0x6D); B(8); break;
            case T.DateTime: B(0x6F); B(8); break;
            case T.NVarChar: B(0xE7); U16(8000); Raw(Collation); break;
            case T.NVarCharMax: B(0xE7); U16(0xFFFF); Raw(Collation); break;
            case T.VarBinary: B(0xA5); U16(8000); break;
            default: B(0xA5); U16(0xFFFF); break;
        }
    }

    void Value(T t, object v)
    {
        bool nul = v == null || v is DBNull;
        switch (t)
        {
            case T.Int: case T.SmallInt: case T.TinyInt: case T.BigInt:
                int len = t == T.Int ? 4 : t == T.SmallInt ? 2 : t == T.TinyInt ? 1 : 8;
                if (nul) { B(0); break; }
                B(len); long x = Conv.ToLong(v);
                for (int i = 0; i < len; i++) B((int)(x >> (8 * i)));
                break;
            case T.Bit: if (nul) B(0); else { B(1); B(Conv.ToLong(v) != 0 ? 1 : 0); } break;
            case T.Float: if (nul) B(0); else { B(8); Raw(BitConverter.GetBytes(Conv.ToDouble(v))); } break;
            case T.DateTime:
                if (nul) { B(0); break; }
                var dt = Conv.ToDate(v);
                int days = (dt.Date - new DateTime(1900, 1, 1)).Days;
                long ticks = (long)Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3);
                if (ticks >= 25920000) { days++; ticks = 0; }
                B(8); I32(days); I32((int)ticks);
                break;
            case T.NVarChar: case T.VarBinary:
                if (nul) { U16(0xFFFF); break; }
                var b = t == T.VarBinary ? (byte[])v : Encoding.Unicode.GetBytes(Conv.ToStr(v));
                U16(b.Length); Raw(b);
                break;
            default:   // PLP (max types)
                if (nul) { I64(-1); break; }
                var d = t == T.VarBinaryMax ? (byte[])v : Encoding.Unicode.GetBytes(Conv.ToStr(v));
                I64(d.Length);
                if (d.Length > 0) { I32(d.Length); Raw(d); }
                I32(0);
                break;
        }
    }

    /// <summary>The PRELOGIN reply: version 15.0.2000, ENCRYPT_NOT_SUP, no instance, no MARS.</summary>
    public static byte[] Prelogin()
    {
        var opts = new (byte, byte[])[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[0]), (4, new byte[] { 0 }) };
        var h = new MemoryStream(); var d = new MemoryStream();
        int off = opts.Length * 5 + 1;
        foreach (var (tok, data) in opts)
        {
            h.WriteByte(tok); h.WriteByte((byte)(off >> 8)); h.WriteByte((byte)off);
            h.WriteByte(0); h.WriteByte((byte)data.Length);
            d.Write(data); off += data.Length;
        }
        h.WriteByte(0xFF); h.Write(d.ToArray());
        return h.ToArray();
    }
}

/// <summary>One RPC parameter as received: name (with @, or empty), by-reference flag, TDS type, value.</summary>
sealed class Param
{
    public string Name = "";
    public bool ByRef;
    public byte Type;
    public int MaxLen;
    public object Value;
    public string Bare => Name.TrimStart('@');

    public static Param Read(byte[] d, ref int p)
    {
        var r = new Param();
        int n = d[p++];
        r.Name = Encoding.Unicode.GetString(d, p, n * 2); p += n * 2;
        r.ByRef = (d[p++] & 1) != 0;
        r.Value = ReadValue(d, ref p, out r.Type, out r.MaxLen);
        return r;
    }

    static int U16(byte[] d, ref int p) { int v = d[p] | d[p + 1] << 8; p += 2; return v; }

    static object ReadValue(byte[] d, ref int p, out byte t, out int maxLen)
    {
        t = d[p++]; maxLen = 0;
        switch (t)
        {
            case 0x1F: return null;
            case 0x30: case 0x32: return Fixed(t == 0x30 ? 0x26 : 0x68, d, ref p, maxLen = 1);
            case 0x34: return Fixed(0x26, d, ref p, maxLen = 2);
            case 0x38: return Fixed(0x26, d, ref p, maxLen = 4);
            case 0x7F: return Fixed(0x26, d, ref p, maxLen = 8);
            case 0x3B: return Fixed(0x6D, d, ref p, maxLen = 4);
            case 0x3E: return Fixed(0x6D, d, ref p, maxLen = 8);
            case 0x3D: return Fixed(0x6F, d, ref p, maxLen = 8);
            case 0x3A: return Fixed(0x6F, d, ref p, maxLen = 4);
            case 0x3C: return Fixed(0x6E, d, ref p, maxLen = 8);
            case 0x7A: return Fixed(0x6E, d, ref p, maxLen = 4);
            case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6E: case 0x24:
                {
                    maxLen = d[p++]; int n = d[p++];
                    return n == 0 ? null : Fixed(t, d, ref p, n);
                }
            case 0x6A: case 0x6C:
                {
                    maxLen = d[p++]; p++; int scale = d[p++], n = d[p++];
                    if (n == 0) return null;
                    var mag = new BigInteger(new ReadOnlySpan<byte>(d, p + 1, n - 1), isUnsigned: true);
                    // DECIMAL and NUMERIC values become a double, so digits beyond double
                    // precision are lost. SQL Server keeps them exact.
                    double v = (double)mag / Math.Pow(10, scale) * (d[p] == 1 ? 1 : -1);
                    p += n;
                    return v;
                }
            case 0x28: case 0x29: case 0x2A: case 0x2B:
                {
                    int scale = t == 0x28 ? 0 : d[p++], n = d[p++];
                    if (n == 0) return null;
                    int timeLen = t == 0x28 ? 0 : t == 0x29 ? n : t == 0x2A ? n - 3 : n - 5;
                    long units = 0;
                    for (int i = timeLen - 1; i >= 0; i--) units = units << 8 | d[p + i];
                    var time = TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - scale));
                    p += timeLen;
                    if (t == 0x29) return time.ToString("c", CultureInfo.InvariantCulture);
                    var dt = new DateTime(1, 1, 1).AddDays(d[p] | d[p + 1] << 8 | d[p + 2] << 16).Add(time);
                    p += 3;
                    if (t == 0x2B) { dt = dt.AddMinutes((short)(d[p] | d[p + 1] << 8)); p += 2; }
                    return dt;
                }
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD:
                {
                    maxLen = U16(d, ref p);
                    bool bin = t == 0xA5 || t == 0xAD;
                    if (!bin) p += 5;
                    byte[] b;
                    if (maxLen == 0xFFFF) b = Plp(d, ref p);
                    else { int n = U16(d, ref p); if (n == 0xFFFF) b = null; else { b = d[p..(p + n)]; p += n; } }
                    if (b == null || bin) return b;
                    // VARCHAR and CHAR bytes are always decoded as code page 1252, and the
                    // collation sent with them is skipped. SQL Server decodes by that collation's
                    // code page.
                    return t == 0xE7 || t == 0xEF ? Encoding.Unicode.GetString(b) : Encoding.GetEncoding(1252).GetString(b);
                }
            case 0x23: case 0x63: case 0x22:
                {
                    maxLen = BitConverter.ToInt32(d, p); p += 4;
                    if (t != 0x22) p += 5;
                    int n = BitConverter.ToInt32(d, p); p += 4;
                    if (n < 0) return null;
                    var b = d[p..(p + n)]; p += n;
                    return t == 0x22 ? b : t == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.GetEncoding(1252).GetString(b);
                }
            default:
                // Types not listed, such as table-valued parameters or sql_variant, are rejected
                // with error 8016. SQL Server accepts them as RPC parameters.
                throw new SqlErr(8016, 16, $"The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type 0x{t:X2} is not supported by this server.");
        }
    }

    static byte[] Plp(byte[] d, ref int p)
    {
        ulong total = BitConverter.ToUInt64(d, p); p += 8;
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (int n; (n = BitConverter.ToInt32(d, p)) != 0; p += n) { p += 4; ms.Write(d, p, n); }
        p += 4;
        return ms.ToArray();
    }

    /// <summary>A fixed-size value of the nullable type family fam (INTN, BITN, FLTN, DATETIMN, MONEYN, GUID).</summary>
    static object Fixed(int fam, byte[] d, ref int p, int n)
    {
        int o = p; p += n;
        switch (fam)
        {
            case 0x26: return n == 1 ? d[o] : n == 2 ? BitConverter.ToInt16(d, o) : n == 4 ? BitConverter.ToInt32(d, o) : BitConverter.ToInt64(d, o);
            case 0x68: return d[o] != 0 ? 1L : 0L;
            case 0x6D: return n == 4 ? BitConverter.ToSingle(d, o) : BitConverter.ToDouble(d, o);
            // MONEY and SMALLMONEY become a double. SQL Server keeps them as exact fixed-point
            // values.
            case 0x6E: return n == 4 ? BitConverter.ToInt32(d, o) / 10000.0 : ((long)BitConverter.ToInt32(d, o) << 32 | BitConverter.ToUInt32(d, o + 4)) / 10000.0;
            case 0x6F:
                return n == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, o)).AddMinutes(BitConverter.ToUInt16(d, o + 2))
                              : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, o)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, o + 4) / 0.3));
            default: return new Guid(new ReadOnlySpan<byte>(d, o, 16)).ToString().ToUpperInvariant();
        }
    }

    /// <summary>The type to send back an OUTPUT value in, following the type the client sent.</summary>
    public T OutType(object v)
    {
        switch (Type)
        {
            case 0x26: case 0x30: case 0x34: case 0x38: case 0x7F:
                return MaxLen == 1 ? T.TinyInt : MaxLen == 2 ? T.SmallInt : MaxLen == 8 ? T.BigInt : T.Int;
            case 0x68: case 0x32: return T.Bit;
            // Real, money and decimal OUTPUT values are all sent back as FLOAT. SQL Server returns
            // each one in its declared type.
            case 0x6D: case 0x3B: case 0x3E: case 0x6E: case 0x3C: case 0x7A: case 0x6A: case 0x6C: return T.Float;
            case 0x6F: case 0x3D: case 0x3A: case 0x28: case 0x2A: case 0x2B: return T.DateTime;
            case 0xA5: case 0xAD: case 0x22: return MaxLen == 0xFFFF || v is byte[] { Length: > 8000 } ? T.VarBinaryMax : T.VarBinary;
            default: return MaxLen == 0xFFFF || Conv.ToStr(v)?.Length > 4000 ? T.NVarCharMax : T.NVarChar;
        }
    }
}

/// <summary>Value conversions between SQLite storage classes and the SQL types sent.</summary>
static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static long ToLong(object v) => v switch
    {
        long l => l, bool b => b ? 1 : 0, double d => (long)d, string s => long.Parse(s.Trim(), Inv),
        _ => Convert.ToInt64(v, Inv),
    };
    public static double ToDouble(object v) => v is string s ? double.Parse(s.Trim(), Inv) : Convert.ToDouble(v, Inv);

    public static string ToStr(object v) => v switch
    {
        null or DBNull => null,
        string s => s,
        double d => d.ToString("R", Inv),
        float f => f.ToString("R", Inv),
        DateTime t => DateStr(t),
        byte[] b => "0x" + Convert.ToHexString(b),
        bool b => b ? "1" : "0",
        _ => Convert.ToString(v, Inv),
    };

    /// <summary>Dates are stored as SQLite text: yyyy-MM-dd HH:mm:ss[.fff].</summary>
    public static string DateStr(DateTime t) => t.ToString(t.Millisecond == 0 ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm:ss.fff", Inv);

    public static bool TryDate(object v, out DateTime t)
    {
        t = default;
        if (v is DateTime d) t = d;
        else if (!(v is string s && DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out t))) return false;
        return t.Year >= 1753;
    }
    public static DateTime ToDate(object v) => TryDate(v, out var t) ? t : throw new FormatException($"'{v}' is not a date.");

    /// <summary>Converts a received parameter value to the procedure's declared parameter type.</summary>
    public static object Coerce(object v, string type)
    {
        if (v == null) return null;
        string t = type.ToUpperInvariant();
        try
        {
            if (t.Contains("BIT")) return ToLong(v is string s && bool.TryParse(s, out var b) ? b : v) != 0 ? 1L : 0L;
            if (t.Contains("INT")) return ToLong(v);
            if (t.Contains("REAL") || t.Contains("FLOAT") || t.Contains("DEC") || t.Contains("NUMERIC") || t.Contains("MONEY")) return ToDouble(v);
            if (t.Contains("CHAR") || t.Contains("TEXT")) return ToStr(v);
            if (t.Contains("DATE") || t.Contains("TIME")) return v is DateTime d ? DateStr(d) : v;
        }
        catch (FormatException) { throw new SqlErr(8114, 16, $"Error converting data type to {type}."); }
        return v is DateTime dt ? DateStr(dt) : v is bool bo ? (bo ? 1L : 0L) : v;
    }
}
