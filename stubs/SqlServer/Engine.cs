// Stands in for Microsoft SQL Server (a TDS server) for this project's tests and runs.
// Running SQL batches and RPC requests: the few T-SQL statements the stand-in knows itself
// (USE, SET, EXEC, KILL, BACKUP, RESTORE, BEGIN TRAN/COMMIT/ROLLBACK, RETURN, CREATE/ALTER/DROP
// PROCEDURE), system procedures, stored procedures, and everything else handed to SQLite.
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

/// <summary>The state of one batch or procedure run: its variables and parameters (names without @).</summary>
sealed class Ctx
{
    public readonly Dictionary<string, object> P = new(StringComparer.OrdinalIgnoreCase);
    public bool InProc, Returned;
    public string Proc = "";
    public int Return;
}

static class Engine
{
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant;
    static readonly HashSet<string> Own = new(StringComparer.OrdinalIgnoreCase)
        { "USE", "SET", "KILL", "BACKUP", "RESTORE", "EXEC", "EXECUTE", "BEGIN", "END", "COMMIT", "ROLLBACK", "RETURN" };
    static readonly Regex SysRef = new(@"\b(sysdatabases|sysprocesses|sys_databases)\b", I);
    static readonly Regex SysName = new(@"\b(?:master\s*\.\s*(?:dbo|sys)?\s*\.\s*|(?:dbo|sys)\s*\.\s*)(sysdatabases|sysprocesses)\b", I);
    static readonly Regex SysDatabases = new(@"\b(?:master\s*\.\s*)?sys\s*\.\s*databases\b", I);
    static readonly Regex AtAt = new(@"@@(\w+)", I);

    // ---- text scanning -------------------------------------------------------------------------

    /// <summary>Skips blanks, comments and ";" from i.</summary>
    public static int Skip(string s, int i)
    {
        while (i < s.Length)
        {
            if (char.IsWhiteSpace(s[i]) || s[i] == ';') i++;
            else if (s[i] == '-' && i + 1 < s.Length && s[i + 1] == '-') { int e = s.IndexOf('\n', i); i = e < 0 ? s.Length : e + 1; }
            else if (s[i] == '/' && i + 1 < s.Length && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? s.Length : e + 2; }
            else break;
        }
        return i;
    }

    static string Word(string s, int i)
    {
        int e = i;
        while (e < s.Length && (char.IsLetterOrDigit(s[e]) || s[e] == '_')) e++;
        return s.Substring(i, e - i);
    }

    /// <summary>End of a statement of the stand-in's own: ";" or the end of the line, outside quotes and parentheses.</summary>
    public static int StmtEnd(string s, int i)
    {
        int depth = 0;
        for (; i < s.Length; i++)
        {
            char c = s[i];
            if (c == '\'' || c == '"' || c == '[')
            {
                char close = c == '[' ? ']' : c;
                for (i++; i < s.Length && !(s[i] == close && !(i + 1 < s.Length && s[i + 1] == close && close != ']')); i++)
                    if (s[i] == close) i++;
            }
            else if (c == '(') depth++;
            else if (c == ')') depth--;
            else if (c == ';' || (c == '\n' && depth <= 0)) break;
        }
        return Math.Min(i, s.Length);
    }

    /// <summary>Splits on a separator outside quotes and parentheses.</summary>
    public static List<string> SplitTop(string s, char sep)
    {
        var parts = new List<string>();
        int depth = 0, start = 0;
        bool q = false;
        for (int i = 0; i < s.Length; i++)
        {
            char c = s[i];
            if (c == '\'') q = !q;
            else if (q) continue;
            else if (c == '(') depth++;
            else if (c == ')') depth--;
            else if (c == sep && depth == 0) { parts.Add(s.Substring(start, i - start)); start = i + 1; }
        }
        parts.Add(s.Substring(start));
        return parts;
    }

    /// <summary>[dbo].[name], dbo.name, master..name: the last part, without brackets.</summary>
    public static string NormName(string n) => n.Split('.', StringSplitOptions.RemoveEmptyEntries).Last().Trim().Trim('[', ']', '"').Trim();

    static string Quote(string v) => "'" + v.Replace("'", "''") + "'";

    /// <summary>N'text' becomes 'text' (outside string literals).</summary>
    static string DropN(string t)
    {
        var b = new System.Text.StringBuilder(t.Length);
        bool q = false;
        for (int i = 0; i < t.Length; i++)
        {
            if (t[i] == '\'') q = !q;
            else if (!q && (t[i] == 'N' || t[i] == 'n') && i + 1 < t.Length && t[i + 1] == '\'' && (i == 0 || !char.IsLetterOrDigit(t[i - 1]) && t[i - 1] != '_')) continue;
            b.Append(t[i]);
        }
        return b.ToString();
    }

    /// <summary>T-SQL that SQLite lacks: N'text', master..sysprocesses, sys.databases, @@SPID, @@VERSION...</summary>
    static string Rewrite(Session s, string t)
    {
        if (t.Contains("N'") || t.Contains("n'")) t = DropN(t);
        if (t.IndexOf("sys", StringComparison.OrdinalIgnoreCase) >= 0)
            t = SysDatabases.Replace(SysName.Replace(t, "$1"), "sys_databases");
        if (t.Contains("@@"))
            t = AtAt.Replace(t, m => m.Groups[1].Value.ToUpperInvariant() switch
            {
                "VERSION" => Quote(Srv.VersionText),
                "SPID" => s.Spid.ToString(),
                "SERVERNAME" => Quote(Srv.ServerName),
                "IDENTITY" => "last_insert_rowid()",
                "ROWCOUNT" => "changes()",
                "TRANCOUNT" => "trancount()",
                _ => m.Value,
            });
        return t;
    }

    // ---- requests ------------------------------------------------------------------------------

    public static void Batch(Session s, string text) => Run(s, text, new Ctx());

    public static void Rpc(Session s, byte[] d, int p)
    {
        while (p < d.Length)
        {
            int n = d[p] | d[p + 1] << 8; p += 2;
            string name;
            if (n == 0xFFFF)
            {
                int id = d[p] | d[p + 1] << 8; p += 2;
                name = id == 10 ? "sp_executesql" : throw new SqlErr(2812, 16, $"Could not find stored procedure with ProcID {id} (only 10, sp_executesql, is known).");
            }
            else { name = System.Text.Encoding.Unicode.GetString(d, p, n * 2); p += n * 2; }
            p += 2;   // option flags
            var args = new List<Param>();
            while (p < d.Length && d[p] != 0xFF && d[p] != 0xFE) args.Add(Param.Read(d, ref p));
            if (p < d.Length) p++;
            Call(s, name, args);
        }
    }

    /// <summary>Runs statements; on an error writes ERROR and DONE(error) and returns false.</summary>
    static bool Run(Session s, string text, Ctx cx)
    {
        string rest = text;
        try
        {
            while (!cx.Returned)
            {
                rest = rest.Substring(Skip(rest, 0));
                if (rest.Length == 0) break;
                int used = Procs.Ddl(s.Conn(s.Cur), rest);
                if (used > 0) { rest = rest.Substring(used); continue; }
                string w = Word(rest, 0);
                if (Own.Contains(w) && !(w.Equals("ROLLBACK", StringComparison.OrdinalIgnoreCase) && Regex.IsMatch(rest, @"^ROLLBACK\s+(TRANSACTION\s+|TRAN\s+)?TO\b", I)))
                {
                    if (w.Equals("END", StringComparison.OrdinalIgnoreCase)
                        || (w.Equals("BEGIN", StringComparison.OrdinalIgnoreCase) && !Regex.IsMatch(rest, @"^BEGIN(\s+(TRAN|TRANSACTION|DEFERRED|IMMEDIATE|EXCLUSIVE)\b|\s*(;|$|\r?\n))", I)))
                    {
                        rest = rest.Substring(w.Length);   // a T-SQL block's BEGIN / END
                        continue;
                    }
                    int e = StmtEnd(rest, 0);
                    Own1(s, Rewrite(s, rest.Substring(0, e)).Trim(), w.ToUpperInvariant(), cx);
                    rest = rest.Substring(e);
                    continue;
                }
                rest = Sqlite(s, Rewrite(s, rest), cx);
            }
            return true;
        }
        catch (Exception e)
        {
            // The first error ends the whole batch or body here. SQL Server goes on with the next
            // statement after many statement-level errors, such as a constraint violation.
            var err = e as SqlErr ?? new SqlErr(50000, 16, e.Message);
            s.Out.Error(err, cx.Proc);
            s.Out.Done(cx.InProc ? Tok.DONEINPROC : Tok.DONE, 2, 0, 0);
            return false;
        }
    }

    /// <summary>One statement handed to SQLite; returns the text after it.</summary>
    static string Sqlite(Session s, string rest, Ctx cx)
    {
        var c = s.Conn(s.Cur);
        if (SysRef.IsMatch(rest)) Refresh(s, c);
        var st = Sql.Prepare(c, rest, out string tail);
        if (st == null) return "";
        using (st)
        {
            Sql.Bind(st, cx.P);
            byte done = cx.InProc ? Tok.DONEINPROC : Tok.DONE;
            int n = raw.sqlite3_column_count(st);
            if (n > 0) { ResultSet(s, c, st, n, done); return tail; }
            while (Sql.Step(c, st)) { }
            string w = Word(rest, Skip(rest, 0)).ToUpperInvariant();
            int cmd = w switch { "INSERT" or "REPLACE" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, "WITH" => 0xC5, _ => 0 };
            if (cmd != 0) s.Out.Done(done, 0x10, cmd, raw.sqlite3_changes(c.Handle));
        }
        return tail;
    }

    static void ResultSet(Session s, SqliteConnection c, sqlite3_stmt st, int n, byte done)
    {
        var names = new string[n];
        var decl = new string[n];
        for (int i = 0; i < n; i++)
        {
            names[i] = raw.sqlite3_column_name(st, i).utf8_to_string();
            decl[i] = raw.sqlite3_column_decltype(st, i).utf8_to_string();
        }
        var rows = new List<object[]>();
        while (Sql.Step(c, st))
        {
            var r = new object[n];
            for (int i = 0; i < n; i++) r[i] = Sql.Col(st, i);
            rows.Add(r);
        }
        var types = new T[n];
        for (int i = 0; i < n; i++) types[i] = Choose(decl[i], rows, i);
        s.Out.ColMeta(names, types);
        foreach (var r in rows)
        {
            for (int i = 0; i < n; i++)
                if (types[i] == T.DateTime && r[i] != null) r[i] = Conv.ToDate(r[i]);
            s.Out.Row(types, r);
        }
        s.Out.Done(done, 0x10, 0xC1, rows.Count);
    }

    /// <summary>The SQL type of a result column: from its declared type when every value fits, else from the values.</summary>
    static T Choose(string decl, List<object[]> rows, int col)
    {
        var vals = rows.Select(r => r[col]).Where(v => v != null).ToList();
        string d = (decl ?? "").ToUpperInvariant();
        T? t = d.Contains("BIGINT") ? T.BigInt : d.Contains("SMALLINT") ? T.SmallInt : d.Contains("TINYINT") ? T.TinyInt
            : d.Contains("BIT") || d.Contains("BOOL") ? T.Bit : d.Contains("INT") ? T.Int
            : d.Contains("CHAR") || d.Contains("TEXT") || d.Contains("CLOB") ? T.NVarChar
            : d.Contains("DATE") || d.Contains("TIME") ? T.DateTime
            : d.Contains("REAL") || d.Contains("FLOA") || d.Contains("DOUB") || d.Contains("DEC") || d.Contains("NUMERIC") || d.Contains("MONEY") ? T.Float
            : d.Contains("BLOB") || d.Contains("BINARY") || d.Contains("IMAGE") ? T.VarBinary : null;
        bool fits = t switch
        {
            T.BigInt or T.SmallInt or T.TinyInt or T.Int => vals.All(v => v is long),
            T.Bit => vals.All(v => v is long l && (l == 0 || l == 1)),
            T.DateTime => vals.All(v => Conv.TryDate(v, out _)),
            T.Float => vals.All(v => v is long or double),
            T.VarBinary => vals.All(v => v is byte[]),
            _ => true,
        };
        // SQL Server reports the column's own type, whatever the rows hold. Here the type is taken
        // from the fetched values when no declared type fits them. So an expression column can
        // come back as int, float or nvarchar depending on the data, and nvarchar with no rows.
        if (t == null || !fits)
            t = vals.Count == 0 ? T.NVarChar : vals.All(v => v is long) ? T.Int : vals.All(v => v is long or double) ? T.Float
              : vals.All(v => v is byte[]) ? T.VarBinary : T.NVarChar;
        if (t is T.TinyInt or T.SmallInt or T.Int)
        {
            long min = vals.Count == 0 ? 0 : vals.Min(v => (long)v), max = vals.Count == 0 ? 0 : vals.Max(v => (long)v);
            if (t == T.TinyInt && (min < 0 || max > 255)) t = T.SmallInt;
            if (t == T.SmallInt && (min < short.MinValue || max > short.MaxValue)) t = T.Int;
            if (t == T.Int && (min < int.MinValue || max > int.MaxValue)) t = T.BigInt;
        }
        if (t == T.NVarChar && vals.Any(v => Conv.ToStr(v).Length > 4000)) t = T.NVarCharMax;
        if (t == T.VarBinary && vals.Any(v => ((byte[])v).Length > 8000)) t = T.VarBinaryMax;
        return t.Value;
    }

    /// <summary>Fills this connection's temp tables sysdatabases, sys_databases and sysprocesses from live state.</summary>
    static void Refresh(Session s, SqliteConnection c)
    {
        Sql.Exec(c, @"CREATE TEMP TABLE IF NOT EXISTS sysdatabases(name NVARCHAR(128), dbid SMALLINT, crdate DATETIME, filename NVARCHAR(260));
            CREATE TEMP TABLE IF NOT EXISTS sys_databases(name NVARCHAR(128), database_id INT, create_date DATETIME, state_desc NVARCHAR(60));
            CREATE TEMP TABLE IF NOT EXISTS sysprocesses(spid SMALLINT, dbid SMALLINT, loginame NVARCHAR(128), hostname NVARCHAR(128),
                program_name NVARCHAR(128), status NVARCHAR(30), cmd NVARCHAR(32), login_time DATETIME);
            DELETE FROM temp.sysdatabases; DELETE FROM temp.sys_databases; DELETE FROM temp.sysprocesses;");
        List<Db> dbs;
        List<Session> ss;
        lock (Srv.Lock) { dbs = Srv.Dbs.ToList(); ss = Srv.Sessions.Values.Where(x => x.Cur != null).OrderBy(x => x.Spid).ToList(); }
        foreach (var d in dbs)
        {
            // crdate is the data file's creation time, or the current time when the file is
            // missing. SQL Server gives the date the database was created.
            var p = Sql.P("n", d.Name, "i", (long)d.Id, "c", Conv.DateStr(File.Exists(d.Mdf) ? File.GetCreationTime(d.Mdf) : DateTime.Now), "f", d.Mdf);
            Sql.Exec(c, "INSERT INTO temp.sysdatabases VALUES(@n, @i, @c, @f); INSERT INTO temp.sys_databases VALUES(@n, @i, @c, 'ONLINE')", p);
        }
        foreach (var x in ss)
            Sql.Exec(c, "INSERT INTO temp.sysprocesses VALUES(@s, @d, @l, @h, @a, @st, @cmd, @t)",
                Sql.P("s", (long)x.Spid, "d", (long)x.Cur.Id, "l", x.Login, "h", x.Host, "a", x.App, "st", x == s ? "runnable" : "sleeping",
                      "cmd", x == s ? "SELECT" : "AWAITING COMMAND", "t", Conv.DateStr(x.LoginTime)));
    }

    static object Eval(Session s, string expr, Ctx cx)
    {
        var rows = Sql.Rows(s.Conn(s.Cur), "SELECT " + expr, cx.P);
        return rows.Count > 0 ? rows[0][0] : null;
    }

    static readonly Regex UseRx = new(@"^USE\s+(\[[^\]]+\]|""[^""]+""|\S+)\s*$", I);
    static readonly Regex SetVarRx = new(@"^SET\s+@(\w+)\s*=\s*(.+)$", I);
    static readonly Regex ExecRx = new(@"^EXEC(?:UTE)?\s+(?:@(\w+)\s*=\s*)?((?:\[[^\]]+\]|[\w#]+)(?:\s*\.\s*(?:\[[^\]]+\]|[\w#]*))*)\s*(.*)$", I);
    static readonly Regex ArgRx = new(@"^@(\w+)\s*=\s*(.*?)(\s+OUT(?:PUT)?)?$", I);
    static readonly Regex BackupRx = new(@"^BACKUP\s+DATABASE\s+(\[[^\]]+\]|\w+)\s+TO\s+DISK\s*=\s*N?'((?:[^']|'')*)'", I);
    static readonly Regex RestoreRx = new(@"^RESTORE\s+DATABASE\s+(\[[^\]]+\]|\w+)\s+FROM\s+DISK\s*=\s*N?'((?:[^']|'')*)'", I);
    static readonly Regex VerifyRx = new(@"^RESTORE\s+VERIFYONLY\s+FROM\s+DISK\s*=\s*N?'((?:[^']|'')*)'", I);

    /// <summary>A statement of the stand-in's own.</summary>
    static void Own1(Session s, string st, string w, Ctx cx)
    {
        Match m;
        switch (w)
        {
            case "USE":
                if (!(m = UseRx.Match(st)).Success) throw new SqlErr(102, 15, "Incorrect syntax near 'USE'.");
                string name = m.Groups[1].Value.Trim('[', ']', '"');
                var db = Srv.Find(name) ?? throw new SqlErr(911, 16, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
                s.Conn(db);
                var old = s.Cur; s.Cur = db;
                s.Out.EnvStr(1, db.Name, old.Name);
                break;
            case "SET":
                if ((m = SetVarRx.Match(st)).Success) cx.P[m.Groups[1].Value] = Eval(s, m.Groups[2].Value, cx);
                break;   // SET options are accepted and ignored
            case "KILL":
                if (!int.TryParse(st.Substring(4).Trim(), out int spid)) throw new SqlErr(102, 15, $"Incorrect syntax near '{st.Substring(4).Trim()}'.");
                if (spid == s.Spid) throw new SqlErr(6104, 16, "Cannot use KILL to kill your own process.");
                Session victim;
                lock (Srv.Lock) victim = Srv.Sessions.GetValueOrDefault(spid);
                if (victim == null) throw new SqlErr(6106, 16, $"Process ID {spid} is not an active process ID.");
                victim.Kill();
                break;
            case "BACKUP": Backup(s, Vars(st, cx)); break;
            case "RESTORE": Restore(s, Vars(st, cx)); break;
            case "EXEC": case "EXECUTE": Exec(s, st, cx); break;
            case "BEGIN": s.Begin(); break;
            case "COMMIT": s.Commit(); break;
            case "ROLLBACK": s.Rollback(); break;
            case "RETURN":
                string e = st.Substring(6).Trim();
                cx.Return = e == "" ? 0 : (int)Conv.ToLong(Eval(s, e, cx) ?? 0L);
                cx.Returned = true;
                break;
        }
    }

    /// <summary>BACKUP/RESTORE take variables for the database name and the device, bound from the parameters.</summary>
    static string Vars(string st, Ctx cx)
    {
        st = Regex.Replace(st, @"(DATABASE\s+)@(\w+)", m => m.Groups[1].Value + "[" + cx.P.GetValueOrDefault(m.Groups[2].Value) + "]", I);
        return Regex.Replace(st, @"(DISK\s*=\s*)@(\w+)", m => m.Groups[1].Value + "'" + Convert.ToString(cx.P.GetValueOrDefault(m.Groups[2].Value)).Replace("'", "''") + "'", I);
    }

    static void Backup(Session s, string st)
    {
        var m = BackupRx.Match(st);
        if (!m.Success) throw new SqlErr(102, 15, "Incorrect syntax: BACKUP DATABASE name TO DISK = 'path' is expected.");
        string name = m.Groups[1].Value.Trim('[', ']'), file = m.Groups[2].Value.Replace("''", "'"), path = Srv.MapPath(file);
        var db = Srv.Find(name) ?? throw new SqlErr(911, 16, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
        if (!Directory.Exists(Path.GetDirectoryName(path)))
            throw new SqlErr(3201, 16, $"Cannot open backup device '{file}'. Operating system error 3(The system cannot find the path specified.).");
        // Any existing file is replaced by a copy of the SQLite data file. SQL Server's default
        // BACKUP (NOINIT) appends a new backup set to an existing media file in its own format.
        File.Delete(path);
        long pages = Sql.Copy(db.Mdf, path);
        s.Out.Info(3014, $"BACKUP DATABASE successfully processed {pages} pages.");
    }

    static string CheckBackup(string file)
    {
        string path = Srv.MapPath(file);
        if (!File.Exists(path))
            throw new SqlErr(3201, 16, $"Cannot open backup device '{file}'. Operating system error 2(The system cannot find the file specified.).");
        // Verification only asks whether the file is a readable SQLite database that passes
        // quick_check. SQL Server instead reads its own backup media format.
        bool ok = Sql.IsSqlite(path);
        if (ok)
            try { using var c = Sql.Open(path, readOnly: true); ok = (string)Sql.Rows(c, "PRAGMA quick_check")[0][0] == "ok"; }
            catch (Exception) { ok = false; }
        if (!ok) throw new SqlErr(3241, 16, $"The media family on device '{file}' is incorrectly formed. SQL Server cannot process this media family.");
        return path;
    }

    static void Restore(Session s, string st)
    {
        var v = VerifyRx.Match(st);
        if (v.Success)
        {
            CheckBackup(v.Groups[1].Value.Replace("''", "'"));
            s.Out.Info(3262, "The backup set on file 1 is valid.");
            return;
        }
        // The regex matches only up to the device path, so any WITH clause is ignored. REPLACE,
        // NORECOVERY and MOVE change nothing here; in SQL Server, NORECOVERY leaves the database
        // restoring.
        var m = RestoreRx.Match(st);
        if (!m.Success) throw new SqlErr(102, 15, "Incorrect syntax: RESTORE DATABASE name FROM DISK = 'path' [WITH ...] or RESTORE VERIFYONLY FROM DISK = 'path' is expected.");
        string name = m.Groups[1].Value.Trim('[', ']'), path = CheckBackup(m.Groups[2].Value.Replace("''", "'"));
        long pages;
        lock (Srv.Lock)
        {
            var db = Srv.Find(name);
            if (db != null)
            {
                Srv.CheckUnused(db, s, true, "RESTORE");
                pages = Sql.Copy(path, db.Mdf);
            }
            else
            {
                // A new database gets name.mdf in the data folder. SQL Server restores to the
                // physical file paths recorded in the backup unless MOVE names others.
                string mdf = Path.Combine(Srv.DataDir, name + ".mdf");
                pages = Sql.Copy(path, mdf);
                Srv.Attach(name, mdf, Path.Combine(Srv.DataDir, name + "_log.ldf"));
            }
        }
        s.Out.Info(3014, $"RESTORE DATABASE successfully processed {pages} pages.");
    }

    /// <summary>EXEC proc [@p =] value [OUTPUT], ... inside a batch or body; values are SQLite expressions.</summary>
    static void Exec(Session s, string st, Ctx cx)
    {
        var m = ExecRx.Match(st);
        if (!m.Success) throw new SqlErr(102, 15, $"Incorrect syntax near '{st}'.");
        var args = new List<Param>();
        foreach (var part in SplitTop(m.Groups[3].Value, ','))
        {
            string a = part.Trim();
            if (a == "") continue;
            var am = ArgRx.Match(a);
            string expr = am.Success ? am.Groups[2].Value.Trim() : Regex.Replace(a, @"\s+OUT(PUT)?$", "", I);
            if (expr.Equals("DEFAULT", StringComparison.OrdinalIgnoreCase)) continue;
            object val = Regex.IsMatch(expr, @"^[A-Za-z_]\w*$") && !expr.Equals("NULL", StringComparison.OrdinalIgnoreCase) ? expr : Eval(s, expr, cx);
            args.Add(new Param { Name = am.Success ? "@" + am.Groups[1].Value : "", Value = val, Type = 0xE7 });
        }
        int status = Call(s, m.Groups[2].Value, args, cx.InProc ? cx.Proc : null);
        if (m.Groups[1].Success) cx.P[m.Groups[1].Value] = (long)status;
    }

    static Param Arg(List<Param> args, string name, int pos)
    {
        var a = args.Find(x => x.Bare.Equals(name, StringComparison.OrdinalIgnoreCase));
        return a ?? (pos < args.Count && args[pos].Bare == "" ? args[pos] : null);
    }

    /// <summary>One procedure call (RPC or EXEC): results, RETURNSTATUS, RETURNVALUEs, DONEPROC. Returns the status.</summary>
    static int Call(Session s, string rawName, List<Param> args, string caller = null)
    {
        string name = NormName(rawName);
        var cx = new Ctx { InProc = true, Proc = name };
        bool ok;
        var decls = new List<Decl>();
        try
        {
            switch (name.ToLowerInvariant())
            {
                case "sp_executesql":
                    string sql = Conv.ToStr(args.ElementAtOrDefault(0)?.Value) ?? "";
                    bool hasDecls = args.Count > 1 && args[1].Bare is "" or "params";
                    decls = Procs.ParseDecls(hasDecls ? Conv.ToStr(args[1].Value) ?? "" : "");
                    Bind(cx, decls, args.Skip(hasDecls ? 2 : 1).ToList(), name);
                    ok = Run(s, sql, cx);
                    break;
                case "sp_attach_db":
                    // Only @filename1 and @filename2 (or the first two positional arguments after
                    // the name) are read. Later files are ignored, where SQL Server's sp_attach_db
                    // takes up to sixteen.
                    Srv.Attach(Conv.ToStr(Arg(args, "dbname", 0)?.Value), Conv.ToStr(Arg(args, "filename1", 1)?.Value)
                        ?? throw new SqlErr(201, 16, "Procedure or function 'sp_attach_db' expects parameter '@filename1', which was not supplied."),
                        Conv.ToStr(Arg(args, "filename2", 2)?.Value));
                    ok = true;
                    break;
                case "sp_attach_single_file_db":
                    Srv.Attach(Conv.ToStr(Arg(args, "dbname", 0)?.Value), Conv.ToStr(Arg(args, "physname", 1)?.Value)
                        ?? throw new SqlErr(201, 16, "Procedure or function 'sp_attach_single_file_db' expects parameter '@physname', which was not supplied."), null);
                    ok = true;
                    break;
                case "sp_detach_db":
                    // Only @dbname is read, so @skipchecks is ignored. SQL Server runs UPDATE
                    // STATISTICS before detaching unless skipchecks is true.
                    Srv.Detach(s, Conv.ToStr(Arg(args, "dbname", 0)?.Value));
                    ok = true;
                    break;
                default:
                    var def = Procs.Get(s.Conn(s.Cur), name) ?? throw new SqlErr(2812, 16, $"Could not find stored procedure '{rawName}'.");
                    decls = Procs.ParseDecls(def.Params);
                    Bind(cx, decls, args, name);
                    ok = Run(s, def.Body, cx);
                    break;
            }
        }
        catch (Exception e)
        {
            s.Out.Error(e as SqlErr ?? new SqlErr(50000, 16, e.Message), caller ?? name);
            ok = false;
        }
        if (ok)
        {
            s.Out.ReturnStatus(cx.Return);
            for (int i = 0; i < args.Count; i++)
                if (args[i].ByRef)
                {
                    var d = decls.Find(x => x.Name.Equals(args[i].Bare, StringComparison.OrdinalIgnoreCase));
                    object v = d != null && cx.P.TryGetValue(d.Name, out var pv) ? pv : args[i].Value;
                    var t = args[i].OutType(v);
                    try { if (v != null && t == T.DateTime) v = Conv.ToDate(v); s.Out.ReturnValue(i, args[i].Name, t, v); }
                    catch (Exception) { s.Out.ReturnValue(i, args[i].Name, t, null); }
                }
        }
        s.Out.Done(Tok.DONEPROC, ok ? 0 : 2, 0, 0);
        return cx.Return;
    }

    /// <summary>Binds call arguments to declared parameters (named or by position); the rest take their defaults.</summary>
    static void Bind(Ctx cx, List<Decl> decls, List<Param> args, string proc)
    {
        int pos = 0;
        foreach (var a in args)
        {
            Decl d;
            if (a.Bare == "")
                d = pos < decls.Count ? decls[pos++] : throw new SqlErr(8144, 16, $"Procedure or function {proc} has too many arguments specified.");
            else
                d = decls.Find(x => x.Name.Equals(a.Bare, StringComparison.OrdinalIgnoreCase))
                    ?? throw new SqlErr(8145, 16, $"{a.Name} is not a parameter for procedure {proc}.");
            cx.P[d.Name] = Conv.Coerce(a.Value, d.Type);
        }
        foreach (var d in decls)
            if (!cx.P.ContainsKey(d.Name)) cx.P[d.Name] = Conv.Coerce(d.Default, d.Type);
    }
}
