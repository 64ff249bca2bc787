// Stands in for Microsoft SQL Server (a TDS server) for this project's tests and runs.
// SQLite access: opening database files and running statements one at a time on the raw handle.
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

static class Sql
{
    public static SqliteConnection Open(string path, bool create = false, bool readOnly = false)
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder
        {
            DataSource = path,
            Mode = readOnly ? SqliteOpenMode.ReadOnly : create ? SqliteOpenMode.ReadWriteCreate : SqliteOpenMode.ReadWrite,
            Pooling = false,
        }.ToString());
        c.Open();
        raw.sqlite3_busy_timeout(c.Handle, 10000);
        return c;
    }

    public static SqlErr Error(SqliteConnection c) => new(50000, 16, raw.sqlite3_errmsg(c.Handle).utf8_to_string());

    /// <summary>Prepares the first statement of sql; null when only blanks and comments are left.</summary>
    public static sqlite3_stmt Prepare(SqliteConnection c, string sql, out string tail)
    {
        if (raw.sqlite3_prepare_v2(c.Handle, sql, out var st, out tail) != raw.SQLITE_OK) throw Error(c);
        if (st == null || st.IsInvalid) { st?.Dispose(); return null; }
        return st;
    }

    /// <summary>Binds the parameters the statement uses (@name, :name, $name) from p; others stay NULL.</summary>
    public static void Bind(sqlite3_stmt st, IDictionary<string, object> p)
    {
        for (int i = 1, n = raw.sqlite3_bind_parameter_count(st); i <= n; i++)
        {
            string name = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
            if (p != null && name is { Length: > 1 } && p.TryGetValue(name.Substring(1), out var v)) BindValue(st, i, v);
        }
    }

    static void BindValue(sqlite3_stmt st, int i, object v)
    {
        switch (v)
        {
            case null: case DBNull: raw.sqlite3_bind_null(st, i); break;
            case long or int or short or byte or sbyte or bool: raw.sqlite3_bind_int64(st, i, Conv.ToLong(v)); break;
            case double or float: raw.sqlite3_bind_double(st, i, Conv.ToDouble(v)); break;
            case byte[] b: raw.sqlite3_bind_blob(st, i, b); break;
            default: raw.sqlite3_bind_text(st, i, Conv.ToStr(v)); break;
        }
    }

    /// <summary>Steps once: true for a row, false when done; throws on an error.</summary>
    public static bool Step(SqliteConnection c, sqlite3_stmt st)
    {
        int rc = raw.sqlite3_step(st);
        if (rc == raw.SQLITE_ROW) return true;
        if (rc == raw.SQLITE_DONE) return false;
        throw Error(c);
    }

    public static object Col(sqlite3_stmt st, int i) => raw.sqlite3_column_type(st, i) switch
    {
        raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, i),
        raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, i),
        raw.SQLITE_TEXT => raw.sqlite3_column_text(st, i).utf8_to_string(),
        raw.SQLITE_BLOB => raw.sqlite3_column_blob(st, i).ToArray(),
        _ => null,
    };

    /// <summary>Runs every statement of sql; returns the rows of the last one that returned columns.</summary>
    public static List<object[]> Rows(SqliteConnection c, string sql, IDictionary<string, object> p = null)
    {
        var rows = new List<object[]>();
        for (var st = Prepare(c, sql, out sql); st != null; st = Prepare(c, sql, out sql))
            using (st)
            {
                Bind(st, p);
                int n = raw.sqlite3_column_count(st);
                if (n > 0) rows = new List<object[]>();
                while (Step(c, st))
                {
                    var r = new object[n];
                    for (int i = 0; i < n; i++) r[i] = Col(st, i);
                    rows.Add(r);
                }
            }
        return rows;
    }

    public static void Exec(SqliteConnection c, string sql, IDictionary<string, object> p = null) => Rows(c, sql, p);

    public static Dictionary<string, object> P(params object[] kv)
    {
        var d = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        for (int i = 0; i + 1 < kv.Length; i += 2) d[(string)kv[i]] = kv[i + 1];
        return d;
    }

    /// <summary>True when the file starts with the SQLite header (the check for an .mdf or a backup).</summary>
    public static bool IsSqlite(string path)
    {
        try
        {
            using var f = File.OpenRead(path);
            var h = new byte[16];
            return f.Read(h, 0, 16) == 16 && System.Text.Encoding.ASCII.GetString(h) == "SQLite format 3\0";
        }
        catch (IOException) { return false; }
        catch (UnauthorizedAccessException) { return false; }
    }

    /// <summary>A consistent copy of a database file through SQLite's backup API; returns the page count.</summary>
    public static long Copy(string from, string to)
    {
        using var src = Open(from, readOnly: true);
        using var dst = Open(to, create: true);
        src.BackupDatabase(dst);
        return (long)Rows(dst, "PRAGMA page_count")[0][0];
    }
}
