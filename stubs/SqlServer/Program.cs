// Stands in for Microsoft SQL Server (a TDS server) for this project's tests and runs.
//
// Command line
//   dotnet SqlServer.dll --port N --root DIR --password P
//       Listens on 127.0.0.1:N (TDS 7.4, no encryption). The only login is "sa" with password P.
//       DIR/DATA holds master.mdf (always created) and is SERVERPROPERTY('InstanceDefaultDataPath').
//       DIR/databases.txt lists the attached databases (name, dbid, mdf, ldf; tab-separated), so
//       they survive a restart. Every database is one SQLite file (its .mdf); an .ldf is an empty
//       placeholder file, created when missing.
//   dotnet SqlServer.dll --build-mdf SCRIPT.sql OUT.mdf
//       Builds a database file from a script and exits (0 = built; 1 = failed, no file left).
//
// Script format for --build-mdf (database/MU_NET.sql is written in it; keep it exactly so):
//   - Batches are separated by a line holding only GO (any case; blanks around it allowed).
//   - A batch is either one procedure definition
//         CREATE PROC[EDURE] name [(]@p1 type [= default] [OUT[PUT]], @p2 type ...[)] AS <body>
//     (also ALTER PROC[EDURE] to replace, CREATE OR ALTER, DROP PROC[EDURE] name), or plain SQLite
//     statements (CREATE TABLE, INSERT, CREATE INDEX, ...) run as written, one after another.
//   - "--" line comments and /* */ comments are allowed anywhere.
//   - A body is SQLite statements separated by ";" that use the parameters as @Name (bound by name,
//     case-insensitively; a parameter the caller does not send takes its default, else NULL). Each
//     statement that returns columns is one result set; its column types come from the declared
//     column types (INT, SMALLINT, TINYINT, BIGINT, BIT, VARCHAR/NVARCHAR/TEXT, DATETIME, FLOAT...),
//     else from the values. Also allowed in a body: RETURN [expr] (the return status),
//     SET @p = expr (e.g. for OUTPUT parameters), SET <option> (ignored), EXEC proc [args],
//     BEGIN TRAN / COMMIT / ROLLBACK. An outer BEGIN ... END around the whole body is removed.
//   - A procedure is kept inside its database file, in table __procedures(name, params, body).
//
// Paths that arrive from clients: "\" is read as "/", and a drive-letter prefix such as "C:" is
// dropped, so C:\x\DATA\MU_NET.mdf means /x/DATA/MU_NET.mdf; relative paths are taken from the
// stand-in's working directory. sp_attach_single_file_db creates <mdf name in lower case>_log.ldf
// beside the mdf. BACKUP writes a copy of the SQLite file (one backup per file: it overwrites).
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] a)
    {
        SQLitePCL.Batteries_V2.Init();
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        if (a.Length == 3 && a[0] == "--build-mdf") return BuildMdf(a[1], a[2]);
        string port = null, root = null, pwd = null;
        for (int i = 0; i + 1 < a.Length; i += 2)
            switch (a[i])
            {
                case "--port": port = a[i + 1]; break;
                case "--root": root = a[i + 1]; break;
                case "--password": pwd = a[i + 1]; break;
            }
        if (port == null || root == null || pwd == null || !int.TryParse(port, out int p))
        {
            Console.Error.WriteLine("usage: SqlServer --port N --root DIR --password P\n       SqlServer --build-mdf SCRIPT.sql OUT.mdf");
            return 2;
        }
        Srv.Init(root, pwd);
        var l = new TcpListener(IPAddress.Loopback, p);
        l.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{p}, data in {Srv.DataDir}");
        while (true)
        {
            var c = l.AcceptTcpClient();
            c.NoDelay = true;
            new Session(c).Start();
        }
    }

    static int BuildMdf(string script, string output)
    {
        string text = File.ReadAllText(script), outPath = Srv.MapPath(output);
        Directory.CreateDirectory(Path.GetDirectoryName(outPath));
        File.Delete(outPath);
        File.Delete(outPath + "-journal");
        int n = 0;
        using (var c = Sql.Open(outPath, create: true))
        {
            Sql.Exec(c, "PRAGMA synchronous=OFF");
            foreach (var batch in Regex.Split(text, @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                n++;
                try
                {
                    string rest = batch;
                    while (true)
                    {
                        rest = rest.Substring(Engine.Skip(rest, 0));
                        if (rest.Length == 0) break;
                        int used = Procs.Ddl(c, rest);
                        if (used > 0) { rest = rest.Substring(used); continue; }
                        Sql.Exec(c, rest);
                        break;
                    }
                }
                catch (Exception e)
                {
                    Console.Error.WriteLine($"{script}: batch {n}: {e.Message}");
                    n = -1;
                    break;
                }
            }
        }
        if (n >= 0) return 0;
        File.Delete(outPath);
        return 1;
    }
}
