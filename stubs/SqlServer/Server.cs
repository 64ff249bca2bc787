// Stands in for Microsoft SQL Server (a TDS server) for this project's tests and runs.
// Server state (attached databases, sessions) and one session per client connection.
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

sealed class Db
{
    public string Name, Mdf, Ldf;
    public int Id;
}

static class Srv
{
    public static readonly object Lock = new();
    public static readonly List<Db> Dbs = new();                 // master first
    public static readonly Dictionary<int, Session> Sessions = new();
    public static string Root, DataDir, Password, ListFile;
    public static readonly string ServerName = Environment.MachineName;
    public const string ProductVersion = "15.0.2000.5";
    public static string VersionText => $"Microsoft SQL Server 2019 (RTM) - {ProductVersion} (X64) (stand-in on SQLite {raw.sqlite3_libversion().utf8_to_string()})";

    public static void Init(string root, string password)
    {
        Root = Path.GetFullPath(root); DataDir = Path.Combine(Root, "DATA"); Password = password;
        ListFile = Path.Combine(Root, "databases.txt");
        Directory.CreateDirectory(DataDir);
        var master = new Db { Name = "master", Id = 1, Mdf = Path.Combine(DataDir, "master.mdf"), Ldf = Path.Combine(DataDir, "mastlog.ldf") };
        using (var c = Sql.Open(master.Mdf, create: true)) Procs.EnsureTable(c);
        if (!File.Exists(master.Ldf)) File.Create(master.Ldf).Dispose();
        Dbs.Add(master);
        if (File.Exists(ListFile))
            foreach (var line in File.ReadAllLines(ListFile))
                if (line.Split('\t') is { Length: 4 } f)
                    Dbs.Add(new Db { Name = f[0], Id = int.Parse(f[1]), Mdf = f[2], Ldf = f[3] });
    }

    static void Save() => File.WriteAllLines(ListFile, Dbs.Skip(1).Select(d => $"{d.Name}\t{d.Id}\t{d.Mdf}\t{d.Ldf}"));

    public static Db Find(string name) { lock (Lock) return Dbs.Find(d => d.Name.Equals(name, StringComparison.OrdinalIgnoreCase)); }
    public static Db Find(long id) { lock (Lock) return Dbs.Find(d => d.Id == id); }

    /// <summary>Client paths: "\" becomes "/", a drive letter ("C:") is dropped.</summary>
    public static string MapPath(string p)
    {
        p = p.Trim().Replace('\\', '/');
        if (p.Length >= 2 && char.IsLetter(p[0]) && p[1] == ':') p = p.Substring(2);
        return Path.GetFullPath(p);
    }

    /// <summary>
    /// Each property is a fixed answer rather than one read from the running instance as SQL Server
    /// does: for example, Edition always reports Developer Edition whatever the host, and unknown
    /// names give null.
    /// </summary>
    public static object Property(string name) => name?.ToLowerInvariant() switch
    {
        "instancedefaultdatapath" or "instancedefaultlogpath" => DataDir + "/",
        "servername" or "machinename" or "computernamephysicalnetbios" => ServerName,
        "productversion" => ProductVersion,
        "productlevel" => "RTM",
        "productmajorversion" => "15",
        "edition" => "Developer Edition (64-bit)",
        "engineedition" => 3L,
        "collation" => "SQL_Latin1_General_CP1_CI_AS",
        "isintegratedsecurityonly" => 0L,
        _ => null,
    };

    /// <summary>sp_attach_db / sp_attach_single_file_db / RESTORE of a new database.</summary>
    public static void Attach(string name, string mdfArg, string ldfArg)
    {
        if (string.IsNullOrWhiteSpace(name)) throw new SqlErr(15010, 16, "The database name must be given.");
        string mdf = MapPath(mdfArg);
        if (!File.Exists(mdf))
            throw new SqlErr(5120, 16, $"Unable to open the physical file \"{mdfArg}\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
        if (!Sql.IsSqlite(mdf))
            throw new SqlErr(5172, 16, $"The header for file '{mdfArg}' is not a valid database file header.");
        string ldf = ldfArg != null ? MapPath(ldfArg)
            : Path.Combine(Path.GetDirectoryName(mdf), Path.GetFileNameWithoutExtension(mdf).ToLowerInvariant() + "_log.ldf");
        lock (Lock)
        {
            if (Find(name) != null) throw new SqlErr(1801, 16, $"Database '{name}' already exists. Choose a different database name.");
            if (Dbs.Exists(d => d.Mdf == mdf))
                throw new SqlErr(5120, 16, $"Unable to open the physical file \"{mdfArg}\". Operating system error 32: \"32(The process cannot access the file because it is being used by another process.)\".");
            if (!File.Exists(ldf)) File.Create(ldf).Dispose();
            Dbs.Add(new Db { Name = name, Id = Math.Max(4, Dbs.Max(d => d.Id)) + 1, Mdf = mdf, Ldf = ldf });
            Save();
        }
    }

    /// <summary>Refuses when a session other than self (or self, when noSelf) is using db.</summary>
    public static void CheckUnused(Db db, Session self, bool noSelf, string what)
    {
        lock (Lock)
        {
            if (noSelf && self.Cur == db)
                throw new SqlErr(3102, 16, $"{what} cannot process database '{db.Name}' because it is in use by this session. It is recommended that the master database be used when performing this operation.");
            // A closed connection's session ends on its own thread: give such sessions about a second to go.
            for (int i = 0; i < 20 && Sessions.Values.Any(s => s != self && s.Cur == db); i++) Monitor.Wait(Lock, 50);
            if (Sessions.Values.Any(s => s != self && s.Cur == db))
                throw what == "RESTORE" ? new SqlErr(3101, 16, "Exclusive access could not be obtained because the database is in use.")
                                        : new SqlErr(3703, 16, $"Cannot detach the database '{db.Name}' because it is currently in use.");
            foreach (var s in Sessions.Values) s.Forget(db);
        }
    }

    public static void Detach(Session self, string name)
    {
        var db = Find(name ?? "");
        if (db == null) throw new SqlErr(15010, 16, $"The database '{name}' does not exist. Supply a valid database name. To see available databases, use sys.databases.");
        if (db.Id == 1) throw new SqlErr(3703, 16, "Cannot detach the master database.");
        lock (Lock)
        {
            CheckUnused(db, self, false, "DETACH");
            Dbs.Remove(db);
            Save();
        }
    }
}

sealed class Session
{
    public int Spid;
    public Db Cur, Initial;
    public string Login = "", Host = "", App = "";
    public DateTime LoginTime = DateTime.Now;
    public Tok Out;
    public int TxDepth;
    readonly TcpClient tcp;
    readonly Packets io;
    readonly Dictionary<string, SqliteConnection> conns = new(StringComparer.OrdinalIgnoreCase);
    SqliteConnection txConn;
    long txId;
    static long txCounter;
    Thread thread;

    public Session(TcpClient c) { tcp = c; io = new Packets(c.GetStream()); }

    public void Start()
    {
        lock (Srv.Lock)
        {
            Spid = 51;
            while (Srv.Sessions.ContainsKey(Spid)) Spid++;
            Srv.Sessions[Spid] = this;
        }
        io.Spid = Spid;
        thread = new Thread(Run) { IsBackground = true, Name = "spid " + Spid };
        thread.Start();
    }

    void Run()
    {
        try { if (Handshake()) Loop(); }
        catch (Exception e) when (e is IOException or ObjectDisposedException or SocketException) { }
        catch (Exception e) { Console.Error.WriteLine($"spid {Spid}: {e}"); }
        finally
        {
            lock (Srv.Lock) if (Srv.Sessions.GetValueOrDefault(Spid) == this) Srv.Sessions.Remove(Spid);
            try { if (TxDepth > 0 && raw.sqlite3_get_autocommit(txConn.Handle) == 0) Sql.Exec(txConn, "ROLLBACK"); } catch (Exception) { }
            lock (Srv.Lock) { foreach (var c in conns.Values) c.Dispose(); conns.Clear(); }
            tcp.Close();
        }
    }

    static string Str(byte[] d, int at) => Encoding.Unicode.GetString(d, d[at] | d[at + 1] << 8, (d[at + 2] | d[at + 3] << 8) * 2);

    bool Handshake()
    {
        var d = io.Read(out byte type);
        if (d != null && type == 0x12) { io.Write(4, Tok.Prelogin()); d = io.Read(out type); }
        if (d == null || type != 0x10) return false;
        int pwOff = d[44] | d[45] << 8, pwLen = (d[46] | d[47] << 8) * 2;
        var pw = new byte[pwLen];
        for (int i = 0; i < pwLen; i++) { int b = d[pwOff + i] ^ 0xA5; pw[i] = (byte)((b << 4 | b >> 4) & 0xFF); }
        Host = Str(d, 36); Login = Str(d, 40); App = Str(d, 48);
        string dbName = Str(d, 68);
        var t = new Tok();
        Db db = dbName == "" ? Srv.Dbs[0] : Srv.Find(dbName);
        bool ok = Login.Equals("sa", StringComparison.OrdinalIgnoreCase) && Encoding.Unicode.GetString(pw) == Srv.Password;
        if (ok && db == null) t.Msg(true, 4060, 1, 11, $"Cannot open database \"{dbName}\" requested by the login. The login failed.", "");
        if (!ok || db == null)
        {
            t.Msg(true, 18456, 1, 14, $"Login failed for user '{Login}'.", "");
            t.Done(Tok.DONE, 2, 0, 0);
            io.Write(4, t.Finish());
            return false;
        }
        Cur = Initial = db;
        LoginTime = DateTime.Now;
        int size = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767);
        t.EnvStr(1, db.Name, "master");
        t.EnvBytes(7, Tok.Collation, Array.Empty<byte>());
        t.EnvStr(4, size.ToString(), "4096");
        t.LoginAck();
        t.Done(Tok.DONE, 0, 0, 0);
        io.Write(4, t.Finish());
        io.Size = size;
        return true;
    }

    void Loop()
    {
        while (true)
        {
            var d = io.Read(out byte type);
            if (d == null) return;
            Out = new Tok();
            // A reset request here only rolls back an open transaction (unless the
            // skip-transaction bit 0x10 is set) and returns to the login database, while SQL
            // Server's connection reset also clears other session state, such as temporary tables
            // and SET options.
            if ((io.Status & 0x18) != 0)
            {
                if ((io.Status & 0x10) == 0 && TxDepth > 0) Rollback(quiet: true);
                Cur = Initial;
                Out.EnvBytes(18, Array.Empty<byte>(), Array.Empty<byte>());
            }
            int h = type is 1 or 3 or 14 && d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0;   // ALL_HEADERS
            try
            {
                switch (type)
                {
                    case 1: Engine.Batch(this, Encoding.Unicode.GetString(d, h, d.Length - h)); break;
                    case 3: Engine.Rpc(this, d, h); break;
                    case 14: TransactionManager(d, h); break;
                    // An attention message is answered with a DONE carrying the attention flag and
                    // nothing is cancelled, because requests are handled one at a time on this
                    // thread and the previous one has already finished by the time this is read.
                    case 6: Out.Done(Tok.DONE, 0x20, 0, 0); break;
                    default: throw new SqlErr(50000, 20, $"TDS packet type {type} is not supported.");
                }
            }
            catch (Exception e) when (e is not IOException)
            {
                Out.Error(e as SqlErr ?? new SqlErr(50000, 16, e.Message), "");
                Out.Done(Tok.DONE, 2, 0, 0);
            }
            io.Write(4, Out.Finish());
        }
    }

    void TransactionManager(byte[] d, int p)
    {
        switch (d[p] | d[p + 1] << 8)
        {
            case 5: Begin(); break;
            case 7: Commit(); break;
            case 8: Rollback(); break;
            default: throw new SqlErr(50000, 16, "Only TM_BEGIN_XACT, TM_COMMIT_XACT and TM_ROLLBACK_XACT are supported.");
        }
        Out.Done(Tok.DONE, 0, 0, 0);
    }

    public void Begin()
    {
        if (TxDepth++ > 0) return;
        // The transaction covers only this session's connection to the database that is current at
        // BEGIN, so work in other databases meanwhile commits on its own, unlike SQL Server, where
        // one transaction spans every database it touches.
        txConn = Conn(Cur);
        Sql.Exec(txConn, "BEGIN");
        txId = Interlocked.Increment(ref txCounter);
        Out.EnvBytes(8, BitConverter.GetBytes(txId), Array.Empty<byte>());
    }

    public void Commit()
    {
        if (TxDepth == 0) throw new SqlErr(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--TxDepth > 0) return;
        try { if (raw.sqlite3_get_autocommit(txConn.Handle) == 0) Sql.Exec(txConn, "COMMIT"); }
        catch (SqlErr) { TxDepth = 1; throw; }
        Out.EnvBytes(9, Array.Empty<byte>(), BitConverter.GetBytes(txId));
        txConn = null;
    }

    public void Rollback(bool quiet = false)
    {
        if (TxDepth == 0) throw new SqlErr(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        TxDepth = 0;
        if (raw.sqlite3_get_autocommit(txConn.Handle) == 0) Sql.Exec(txConn, "ROLLBACK");
        if (!quiet) Out.EnvBytes(10, Array.Empty<byte>(), BitConverter.GetBytes(txId));
        txConn = null;
    }

    /// <summary>This session's SQLite connection to db (opened on first use, kept until the session ends).</summary>
    public SqliteConnection Conn(Db db)
    {
        lock (Srv.Lock) if (conns.TryGetValue(db.Name, out var c)) return c;
        SqliteConnection n;
        try { n = Sql.Open(db.Mdf); }
        catch (SqliteException) { throw new SqlErr(945, 14, $"Database '{db.Name}' cannot be opened due to inaccessible files or insufficient memory or disk space."); }
        n.CreateFunction("db_name", () => Cur.Name);
        n.CreateFunction("db_name", (object id) => id == null ? null : Srv.Find(Conv.ToLong(id))?.Name);
        n.CreateFunction("db_id", () => (long)Cur.Id);
        n.CreateFunction("db_id", (string name) => (long?)Srv.Find(name ?? "")?.Id);
        n.CreateFunction("serverproperty", (string name) => Srv.Property(name));
        n.CreateFunction("trancount", () => (long)TxDepth);
        lock (Srv.Lock) conns[db.Name] = n;
        return n;
    }

    /// <summary>Closes this session's connection to db (before a restore or detach replaces or releases the file).</summary>
    public void Forget(Db db)
    {
        if (txConn != null && conns.GetValueOrDefault(db.Name) == txConn) return;
        if (conns.Remove(db.Name, out var c)) c.Dispose();
    }

    /// <summary>KILL: ends the session's connection and waits (briefly) for it to let go of its files.</summary>
    public void Kill()
    {
        lock (Srv.Lock) Srv.Sessions.Remove(Spid);
        try { tcp.Client.Shutdown(SocketShutdown.Both); } catch (Exception) { }
        tcp.Close();
        thread.Join(3000);
    }
}
