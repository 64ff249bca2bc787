/*
 * Exercises clsAttachDb against the server process started by SqlServerFixture, which every test
 * class in the "SQL" collection shares. Each test builds its own .mdf by writing a small script
 * and running the server with --build-mdf. It then calls InitialiseDatabase or UpdateDatabase and
 * checks the files on disk and the row read back through a query. Execute opens a new unpooled
 * connection on each call, and Mark reads the single row of the Mark table, which shows which
 * file's content is attached. Each test uses its own database name because the server and its DATA
 * folder are shared.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using PrireVik.Database.SMOAttach;
using Xunit;

namespace PrireVik.Tests
{
    /// <summary>
    /// clsAttachDb on the SQL Server stand-in through the SMO stand-in. Each test attaches a database
    /// of its own from small files it builds in a folder of its own (the application's folder).
    /// </summary>
    [Collection("SQL")]
    public class SmoAttachTests
    {
        readonly SqlServerFixture server;
        readonly string appFolder;
        readonly string dataFolder;

        public SmoAttachTests(SqlServerFixture server)
        {
            this.server = server;
            // xUnit makes a new instance for each test, so each test gets its own GUID-named
            // folder under the shared Root.
            appFolder = Path.Combine(server.Root, Guid.NewGuid().ToString("N"));
            // The server's DATA folder under Root, where the tests look for moved .mdf files and
            // rebuilt .ldf files.
            dataFolder = Path.Combine(server.Root, "DATA");
            Directory.CreateDirectory(appFolder);
        }

        /// <summary>Builds an application .mdf holding one row, mark.</summary>
        string MakeMdf(string path, string mark)
        {
            string script = Path.Combine(appFolder, "make.sql");
            // The mark is placed in the script as a string literal, so it must not contain a
            // quote; the GO lines end each batch.
            File.WriteAllText(script, $"CREATE TABLE Mark (Text varchar(20))\nGO\nINSERT INTO Mark VALUES ('{mark}')\nGO\n");
            // WaitForExit makes the file complete before the caller attaches it.
            server.RunServer($"--build-mdf \"{script}\" \"{path}\"").WaitForExit();
            return path;
        }

        /// <summary>
        /// Logs in as sa; a different password makes the login fail, which
        /// FailuresLeaveTheirLastError relies on.
        /// </summary>
        clsAttachDb NewAttach(string db, string mdf, string password = SqlServerFixture.Password) =>
            new clsAttachDb(server.Server, db, "sa", password, mdf);

        object Execute(string db, string sql, params object[] values)
        {
            // Pooling=false makes dispose really close the connection, so no idle session stays
            // open on the database between calls.
            using (var connection = new SqlConnection(server.ConnectionString(db) + ";Pooling=false"))
            {
                var command = new SqlCommand(sql, connection);
                // Values bind in order as @p0, @p1 and so on, matching the parameter names in the
                // tests' SQL.
                for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
                connection.Open();
                // ExecuteScalar returns the first column of the first row; for statements such as
                // BACKUP it only runs them.
                return command.ExecuteScalar();
            }
        }

        string Mark(string db) => (string)Execute(db, "SELECT Text FROM Mark");

        [Fact]
        public void InitialiseDatabaseWhenDetachedMovesTheFileAndAttachesWithTheLogRebuilt()
        {
            // The .mdf is built in the application folder with no log, and the checks below expect
            // it moved into DATA with a <db>_log.ldf created beside it.
            var attach = NewAttach("smo_detached", MakeMdf(Path.Combine(appFolder, "smo_detached.mdf"), "shipped"));

            // LastError is the failure message, so a failed call shows its exception.
            Assert.True(attach.InitialiseDatabase(), attach.LastError?.ToString());

            Assert.False(File.Exists(Path.Combine(appFolder, "smo_detached.mdf")));
            Assert.True(File.Exists(Path.Combine(dataFolder, "smo_detached.mdf")));
            Assert.True(File.Exists(Path.Combine(dataFolder, "smo_detached_log.ldf")));
            Assert.Equal("shipped", Mark("smo_detached"));
        }

        [Fact]
        public void InitialiseDatabaseWhenAttachedWithANewFileBacksUpTheOldFilesAndAttachesTheNewOne()
        {
            string mdf = Path.Combine(appFolder, "smo_swap.mdf");
            // The first call attaches the old file, so the second finds the database already
            // attached and a new file at the same path.
            Assert.True(NewAttach("smo_swap", MakeMdf(mdf, "old")).InitialiseDatabase());
            var attach = NewAttach("smo_swap", MakeMdf(mdf, "new"));

            Assert.True(attach.InitialiseDatabase(), attach.LastError?.ToString());

            Assert.Equal("new", Mark("smo_swap"));
            Assert.False(File.Exists(mdf));
            // Each backup keeps the original name behind a prefix of the form ??-??-???? ??-??-??,
            // and exactly one must exist for the .mdf and one for the .ldf.
            Assert.Single(Directory.GetFiles(dataFolder, "??-??-???? ??-??-?? smo_swap.mdf"));
            Assert.Single(Directory.GetFiles(dataFolder, "??-??-???? ??-??-?? smo_swap_log.ldf"));
        }

        [Fact]
        public void InitialiseDatabaseWithMoveDataFileFalseKeepsTheFilesInTheApplicationsDataFolder()
        {
            Directory.CreateDirectory(Path.Combine(appFolder, "DATA"));
            // The path is given with a backslash as written, while MakeMdf below builds the same
            // file with Path.Combine.
            string mdf = appFolder + @"\MU_NET.MDF";
            var attach = NewAttach("smo_local", mdf);
            // The attach object already exists before the file is made, so construction does not
            // need the file.
            MakeMdf(Path.Combine(appFolder, "MU_NET.MDF"), "old");
            // With MoveDataFile false the file goes to the application's own DATA folder, created
            // above, and not to the server's.
            attach.MoveDataFile = false;
            Assert.True(attach.InitialiseDatabase(), attach.LastError?.ToString());
            // A second file at the same path makes the next call replace the attached one and back
            // up the old one into BACKUP.
            MakeMdf(Path.Combine(appFolder, "MU_NET.MDF"), "new");

            Assert.True(attach.InitialiseDatabase(), attach.LastError?.ToString());

            Assert.Equal("new", Mark("smo_local"));
            Assert.True(File.Exists(Path.Combine(appFolder, "DATA", "MU_NET.MDF")));
            string backup = Assert.Single(Directory.GetFiles(Path.Combine(appFolder, "BACKUP")));
            // Attaching the backup as a separate database proves it holds the old row.
            Execute("master", "EXEC sp_attach_single_file_db @dbname = @p0, @physname = @p1", "smo_local_backup", backup);
            Assert.Equal("old", Mark("smo_local_backup"));
        }

        [Fact]
        public void InitialiseDatabaseWithMoveDataFileFalseMovesAFileOfAnyName()
        {
            Directory.CreateDirectory(Path.Combine(appFolder, "DATA"));
            // Unlike the previous test, the file is not named MU_NET.MDF, and the call must still
            // succeed.
            var attach = NewAttach("smo_named", MakeMdf(Path.Combine(appFolder, "smo_named.mdf"), "named"));
            attach.MoveDataFile = false;
            Assert.True(attach.InitialiseDatabase(), attach.LastError?.ToString());
        }

        [Fact]
        public void InitialiseDatabaseWithMoveDataFileFalseStopsWhenTheOldFileCannotBeBackedUp()
        {
            // DATA already holds an old MU_NET.MDF, so the call has to back it up before it takes
            // the new one.
            MakeMdf(Path.Combine(Directory.CreateDirectory(Path.Combine(appFolder, "DATA")).FullName, "MU_NET.MDF"), "old");
            MakeMdf(Path.Combine(appFolder, "MU_NET.MDF"), "new");
            // A plain file named BACKUP sits where the backup folder would be created, so the
            // backup cannot be made.
            File.WriteAllText(Path.Combine(appFolder, "BACKUP"), "");
            var attach = NewAttach("smo_kept", appFolder + @"\MU_NET.MDF");
            attach.MoveDataFile = false;
            Assert.False(attach.InitialiseDatabase());
            Assert.Equal("Failed to Backup MDF File: DetachedChecks", attach.LastError.Message);
        }

        [Fact]
        public void UpdateDatabaseRestoresTheBackupAndVerifiesIt()
        {
            var attach = NewAttach("smo_update", MakeMdf(Path.Combine(appFolder, "smo_update.mdf"), "backed up"));
            Assert.True(attach.InitialiseDatabase());
            string backup = Path.Combine(appFolder, "smo_update.bak");
            // The backup holds "backed up" and the UPDATE then changes the live row, so reading
            // "backed up" afterwards proves the restore.
            Execute("master", "BACKUP DATABASE smo_update TO DISK = @p0", backup);
            Execute("smo_update", "UPDATE Mark SET Text = 'changed'");

            Assert.True(attach.UpdateDatabase(backup), attach.LastError?.ToString());

            Assert.Equal("backed up", Mark("smo_update"));
        }

        [Fact]
        public void FailuresLeaveTheirLastError()
        {
            // With the wrong password the login itself fails, so LastError is the SqlException.
            var attach = NewAttach("smo_fail", Path.Combine(appFolder, "smo_fail.mdf"), "wrong");
            Assert.False(attach.InitialiseDatabase());
            Assert.IsType<SqlException>(attach.LastError);

            // The password is right this time, but no file was ever built at this path.
            attach = NewAttach("smo_fail", Path.Combine(appFolder, "smo_fail.mdf"));
            Assert.False(attach.InitialiseDatabase());
            Assert.Equal($"The applications mdf file '{Path.Combine(appFolder, "smo_fail.mdf")}' is missing.", attach.LastError.Message);

            Assert.False(attach.UpdateDatabase(Path.Combine(appFolder, "missing.bak")));
            Assert.Contains("missing.bak", attach.LastError.Message);
        }
    }
}
