// Stands in for Microsoft SQL Server (a TDS server) for this project's tests and runs.
// Stored procedures, kept inside each database file in table __procedures(name, params, body).
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>A declared parameter: @Name type [= default] [OUTPUT].</summary>
sealed class Decl
{
    public string Name, Type;
    public object Default;
    public bool Output;
}

static class Procs
{
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant;
    const string Ident = @"(?:\[[^\]]+\]|[\w#]+)";
    static readonly Regex DefineRx = new($@"^(CREATE\s+OR\s+ALTER|CREATE|ALTER)\s+PROC(?:EDURE)?\s+({Ident}(?:\s*\.\s*{Ident}?)*)(.*)$", I);
    static readonly Regex DropRx = new(@"^DROP\s+PROC(?:EDURE)?\s+(IF\s+EXISTS\s+)?", I);
    static readonly Regex DeclRx = new(@"^@(\w+)\s+(?:AS\s+)?([\w\.\[\]]+(?:\s*\(\s*(?:\d+|max)\s*(?:,\s*\d+\s*)?\))?)(?:\s*=\s*(.+?))?(?:\s+(OUT|OUTPUT))?(?:\s+READONLY)?$", I);

    public static void EnsureTable(SqliteConnection c) =>
        Sql.Exec(c, "CREATE TABLE IF NOT EXISTS __procedures(name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, params TEXT NOT NULL, body TEXT NOT NULL)");

    public static (string Params, string Body)? Get(SqliteConnection c, string name)
    {
        if (Sql.Rows(c, "SELECT 1 FROM sqlite_master WHERE type = 'table' AND name = '__procedures'").Count == 0) return null;
        var r = Sql.Rows(c, "SELECT params, body FROM __procedures WHERE name = @n", Sql.P("n", name));
        return r.Count == 0 ? null : ((string)r[0][0], (string)r[0][1]);
    }

    /// <summary>CREATE/ALTER/DROP PROCEDURE at the start of text: does it and returns the length used, else 0.</summary>
    public static int Ddl(SqliteConnection c, string text)
    {
        var m = DefineRx.Match(text);
        if (m.Success)
        {
            string name = Engine.NormName(m.Groups[2].Value), after = m.Groups[3].Value, kind = m.Groups[1].Value.ToUpperInvariant();
            int at = FindAs(after);
            if (at < 0) throw new SqlErr(156, 15, $"Incorrect syntax: AS expected in the definition of procedure '{name}'.");
            string prm = Regex.Replace(after.Substring(0, at).Trim(), @"\bWITH\s+\w+(\s*,\s*\w+)*$", "", I).Trim();
            if (prm.StartsWith('(') && prm.EndsWith(')')) prm = prm[1..^1];
            // Parameter declarations are only checked for shape, and a type name is never looked
            // up, so an unknown type is accepted here, whereas SQL Server rejects the definition.
            ParseDecls(prm);
            string body = after.Substring(at + 2).Trim();
            var blk = Regex.Match(body, @"^BEGIN\b(?!\s+(TRAN|TRANSACTION)\b)(.*)\bEND[\s;]*$", I);
            if (blk.Success) body = blk.Groups[2].Value.Trim();
            EnsureTable(c);
            bool exists = Get(c, name) != null;
            if (kind == "CREATE" && exists) throw new SqlErr(2714, 16, $"There is already an object named '{name}' in the database.");
            if (kind == "ALTER" && !exists) throw new SqlErr(208, 16, $"Invalid object name '{name}'.");
            // The body is stored as text without being parsed, so a syntax error in it shows only
            // when the procedure runs, while SQL Server rejects such a definition at CREATE or
            // ALTER time.
            Sql.Exec(c, "INSERT OR REPLACE INTO __procedures(name, params, body) VALUES(@n, @p, @b)", Sql.P("n", name, "p", prm, "b", body));
            return text.Length;
        }
        var d = DropRx.Match(text);
        if (!d.Success) return 0;
        int end = Engine.StmtEnd(text, d.Length);
        foreach (var n in text.Substring(d.Length, end - d.Length).Split(','))
        {
            string name = Engine.NormName(n);
            if (Get(c, name) == null)
            {
                if (d.Groups[1].Success) continue;
                throw new SqlErr(3701, 11, $"Cannot drop the procedure '{name}', because it does not exist or you do not have permission.");
            }
            Sql.Exec(c, "DELETE FROM __procedures WHERE name = @n", Sql.P("n", name));
        }
        return end;
    }

    /// <summary>Position of the keyword AS that ends the parameter list (outside quotes and parentheses), or -1.</summary>
    static int FindAs(string s)
    {
        int depth = 0;
        for (int i = 0; i < s.Length; i++)
        {
            char ch = s[i];
            if (ch == '\'') { i = s.IndexOf('\'', i + 1); if (i < 0) return -1; }
            else if (ch == '(') depth++;
            else if (ch == ')') depth--;
            else if (depth == 0 && (ch == 'A' || ch == 'a') && i + 1 < s.Length && (s[i + 1] == 'S' || s[i + 1] == 's')
                     && (i == 0 || !IsWord(s[i - 1])) && (i + 2 >= s.Length || !IsWord(s[i + 2]))
                     && !Regex.IsMatch(s.Substring(0, i), @"@\w+\s+$"))   // "@p AS type" is not the end
                return i;
        }
        return -1;
    }

    static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#';

    /// <summary>"@a int = 5, @b nvarchar(50) OUTPUT" (procedure parameters or sp_executesql declarations).</summary>
    public static List<Decl> ParseDecls(string text)
    {
        var list = new List<Decl>();
        foreach (var part in Engine.SplitTop(text, ','))
        {
            string p = part.Trim();
            if (p == "") continue;
            var m = DeclRx.Match(p);
            if (!m.Success) throw new SqlErr(102, 15, $"Incorrect syntax near '{p}'.");
            list.Add(new Decl { Name = m.Groups[1].Value, Type = m.Groups[2].Value, Default = Literal(m.Groups[3].Success ? m.Groups[3].Value : null), Output = m.Groups[4].Success });
        }
        return list;
    }

    static object Literal(string t)
    {
        t = t?.Trim();
        if (t == null || t.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return null;
        var q = Regex.Match(t, @"^N?'(.*)'$", I);
        if (q.Success) return q.Groups[1].Value.Replace("''", "'");
        if (long.TryParse(t, NumberStyles.Integer, CultureInfo.InvariantCulture, out long l)) return l;
        if (double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out double d)) return d;
        return t;
    }
}
