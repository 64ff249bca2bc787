using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Threading;
using PrireVik.Database.SQL_DB_Connector;
using Xunit;

namespace PrireVik.Tests
{
    /// <summary>
    /// clsConnection on the SQL Server stand-in. The tests share one database, conn_tests, built once from
    /// the script below and attached; tests that write to Log use a Who of their own.
    /// </summary>
    [Collection("SQL")]
    public class ConnectionTests
    {
        const string Db = "conn_tests";
        const string Script = @"CREATE TABLE Item (Id INT PRIMARY KEY, Name VARCHAR(20))
GO
INSERT INTO Item VALUES (1, 'bolt'); INSERT INTO Item VALUES (2, 'nut'); INSERT INTO Item VALUES (3, 'gear');
CREATE TABLE Log (Who VARCHAR(20), N INT)
GO
CREATE PROCEDURE ListItems AS SELECT Id, Name FROM Item ORDER BY Id
GO
CREATE PROCEDURE GetItem @Id int AS SELECT Id, Name FROM Item WHERE Id = @Id
GO
CREATE PROCEDURE FindItem @Name varchar(20) AS SELECT Id FROM Item WHERE Name = @Name
GO
CREATE PROCEDURE AddTick AS INSERT INTO Log VALUES ('tick', 1)
GO
CREATE PROCEDURE AddLog @Who varchar(20), @N int = 1, @Total int OUTPUT AS
INSERT INTO Log VALUES (@Who, @N);
SET @Total = (SELECT SUM(N) FROM Log WHERE Who = @Who);
RETURN 7
GO
CREATE PROCEDURE Bump @Who varchar(20) AS UPDATE Log SET N = N + 1 WHERE Who = @Who
GO
";
        /// <summary>
        /// Static, so the build runs once even though xUnit creates a new instance for every test.
        /// The lock keeps constructors running in parallel from building or attaching twice.
        /// </summary>
        static readonly object gate = new object();
        /// <summary>
        /// Holds the fixture root the database was last attached in. A new root, meaning a new
        /// server, triggers a fresh build and attach.
        /// </summary>
        static string attachedIn;
        readonly SqlServerFixture server;
        readonly string s;
        const string Pwd = SqlServerFixture.Password;

        public ConnectionTests(SqlServerFixture server)
        {
            this.server = server;
            s = server.Server;
            lock (gate)
            {
                if (attachedIn == server.Root) return;
                string script = Path.Combine(server.Root, "conn_tests.sql"), mdf = Path.Combine(server.Root, "conn_tests.mdf");
                File.WriteAllText(script, Script);
                var build = server.RunServer($"--build-mdf \"{script}\" \"{mdf}\"");
                build.WaitForExit();
                Assert.Equal(0, build.ExitCode);
                // The attach goes through master because conn_tests does not exist until this
                // statement succeeds. attachedIn is set only afterwards, so a failed attach is
                // retried by the next test.
                Scalar("master", $"EXEC sp_attach_db @dbname = N'{Db}', @filename1 = N'{mdf}'");
                attachedIn = server.Root;
            }
        }

        object Scalar(string db, string sql)
        {
            // Pooling=false means disposing the connection ends its session. Otherwise the
            // helper's own sessions would linger on the server between checks.
            using (var connection = new SqlConnection(server.ConnectionString(db) + ";Pooling=false"))
            {
                connection.Open();
                // ExecuteScalar returns the first column of the first row. For the attach
                // statement the result is ignored.
                return new SqlCommand(sql, connection).ExecuteScalar();
            }
        }

        /// <summary>
        /// The condition is pasted into the SQL as is, so callers pass fixed literals such as "Who
        /// = 'tick'".
        /// </summary>
        int Count(string where) => Convert.ToInt32(Scalar(Db, "SELECT COUNT(*) FROM Log WHERE " + where));

        /// <summary>Sessions of the given application name, once the count settles at expected (or after 3 s).</summary>
        int Sessions(string app, int expected)
        {
            int n = -1;
            // Makes up to 30 checks 100 ms apart, which is the 3 s limit. If the count never
            // reaches expected, the last count seen is returned, so the failing assertion shows
            // the actual number.
            for (int i = 0; i < 30; i++, Thread.Sleep(100))
                if ((n = Convert.ToInt32(Scalar("master", $"SELECT COUNT(*) FROM sysprocesses WHERE program_name = '{app}'"))) == expected) break;
            return n;
        }

        /// <summary>
        /// The cast to short picks the constructor overload that takes a short.
        /// </summary>
        clsConnection NewConnection() => new clsConnection(s, Db, "sa", Pwd, (short)10);

        /// <summary>
        /// Assert.IsType fails on null as well as on any other exception type. A call that
        /// unexpectedly succeeds therefore fails here rather than with a null reference.
        /// </summary>
        static int Number(Exception e) => Assert.IsType<SqlException>(e).Number;

        /// <summary>
        /// Values go through Convert.ToString, so numeric columns compare as strings. For example,
        /// N = 5 comes back as "5".
        /// </summary>
        static string[] Column(DataTable t, string name) => t.Rows.Cast<DataRow>().Select(r => Convert.ToString(r[name])).ToArray();

        [Fact]
        public void OpensThroughEachConstructorAndCreateConnectionForm()
        {
            // Each line pairs one constructor with one CreateConnection form. Opens requires a
            // null return and then closes the connection.
            Opens(new clsConnection(s, s, Db, "sa", Pwd), c => c.CreateConnection());
            Opens(new clsConnection(s, s, Db, "sa", Pwd, (short)10), c => c.CreateConnection());
            Opens(new clsConnection(s, Db, "sa", Pwd, (short)10), c => c.CreateConnection());
            Opens(new clsConnection(s, Db, "sa", Pwd), c => c.CreateConnection());
            Opens(new clsConnection(), c => c.CreateConnection(s, s, Db, "sa", Pwd));
            Opens(new clsConnection(), c => c.CreateConnection(s, Db, "sa", Pwd));
            Opens(new clsConnection(), c => c.CreateConnection(s, Db, "sa", Pwd, 10));
            Opens(new clsConnection(), c => c.CreateConnection(s, s, Db, "sa", Pwd, false));
            Opens(new clsConnection { ConnectionString = server.ConnectionString(Db) + ";Pooling=false" }, c => c.CreateConnection());
        }

        static void Opens(clsConnection c, Func<clsConnection, Exception> open)
        {
            Assert.Null(open(c));
            c.CloseConnection();
        }

        [Fact]
        public void APasswordWithASemicolonReachesTheServerAsAPassword()
        {
            // The expected 18456 shows the whole "wrong;pass" arrived as a password and was
            // rejected as a login. It was not split into a broken connection-string keyword.
            Assert.Equal(18456, Number(new clsConnection().CreateConnection(s, Db, "sa", "wrong;pass")));
        }

        [Fact]
        public void BadLoginComesBackAsTheReturnedException()
        {
            Assert.Equal(18456, Number(new clsConnection().CreateConnection(s, Db, "sa", "wrong")));
            var ds = new DataSet();
            // A failed login during RunDirectSQL is also returned rather than thrown.
            Assert.Equal(18456, Number(new clsConnection(s, Db, "sa", "wrong", (short)10).RunDirectSQL("SELECT 1", ref ds)));
        }

        [Fact]
        public void RunStoredProcedureFillsADataSetWithAndWithoutParameters()
        {
            var c = NewConnection();
            var ds = new DataSet();
            Assert.Null(c.RunStoredProcedure("ListItems", ref ds));
            // The filled table is looked up by the procedure's name.
            Assert.Equal(new[] { "bolt", "nut", "gear" }, Column(ds.Tables["ListItems"], "Name"));

            ArrayList ps = null;
            // ps starts as null and is passed by ref, so AddParamToCollection is expected to
            // supply the list.
            c.AddParamToCollection(ref ps, "@Id", SqlDbType.Int, 2);
            Assert.Null(c.RunStoredProcedure("GetItem", ref ps, ref ds));
            Assert.Equal(new[] { "nut" }, Column(ds.Tables["GetItem"], "Name"));
        }

        [Fact]
        public void RunStoredProcedureGivesASqlDataReaderWithAndWithoutParameters()
        {
            var c = NewConnection();
            SqlDataReader reader = null;
            Assert.Null(c.RunStoredProcedure("ListItems", ref reader));
            Assert.True(reader.Read());
            Assert.Equal("bolt", reader["Name"]);
            reader.Close();

            ArrayList ps = null;
            c.AddParamToCollection(ref ps, "@Name", SqlDbType.VarChar, 20, "gear");
            Assert.Null(c.RunStoredProcedure("FindItem", ref ps, ref reader));
            Assert.True(reader.Read());
            // Assert.Equal compares boxed objects, so the reader must give an int here; a long 3
            // would not be equal.
            Assert.Equal(3, reader["Id"]);
            reader.Close();
            c.CloseConnection();
        }

        [Fact]
        public void RunStoredProcedureGivesASqlDataAdapterWithAndWithoutParameters()
        {
            var c = NewConnection();
            SqlDataAdapter adapter = null;
            var table = new DataTable();
            Assert.Null(c.RunStoredProcedure("ListItems", ref adapter));
            adapter.Fill(table);
            Assert.Equal(3, table.Rows.Count);

            ArrayList ps = null;
            c.AddParamToCollection(ref ps, "@Id", SqlDbType.Int, ParameterDirection.Input, 3);
            Assert.Null(c.RunStoredProcedure("GetItem", ref ps, ref adapter));
            table = new DataTable();
            adapter.Fill(table);
            Assert.Equal(new[] { "gear" }, Column(table, "Name"));
        }

        [Fact]
        public void RunStoredProcedureAsANonQueryWithAndWithoutParametersHandsBackReturnAndOutputValues()
        {
            var c = NewConnection();
            Assert.Null(c.RunStoredProcedure("AddTick"));
            Assert.Equal(1, Count("Who = 'tick'"));

            ArrayList ps = null;
            c.AddParamToCollection(ref ps, "@Who", SqlDbType.VarChar, ParameterDirection.Input, 20, "nonquery");
            // With no Log rows for 'nonquery' before this call, @N = 4 inserted makes @Total =
            // SUM(N) = 4.
            c.AddParamToCollection(ref ps, "@N", SqlDbType.Int, 4, 10, 0);
            c.AddParamToCollection(ref ps, "@Total", SqlDbType.Int, ParameterDirection.Output, DBNull.Value, 10, 0);
            Assert.Null(c.RunStoredProcedure("AddLog", ref ps));
            // The list comes back with the return value first, then the input and output values in
            // order. That gives 7 from RETURN, the Who, @N = 4 and @Total = 4.
            Assert.Equal(new object[] { 7, "nonquery", 4, 4 }, ps.Cast<SqlParameter>().Select(p => p.Value));
        }

        [Fact]
        public void RunStoredProcedureCountsRowsAffected()
        {
            // Seeds two rows with N = 1 and N = 2. Bump raises them to 2 and 3, so 2 rows are
            // affected and both satisfy N > 1.
            Scalar(Db, "INSERT INTO Log VALUES ('bump', 1); INSERT INTO Log VALUES ('bump', 2)");
            var c = NewConnection();
            ArrayList ps = null;
            c.AddParamToCollection(ref ps, "@Who", SqlDbType.VarChar, ParameterDirection.Input, 20, "bump", 0, 0);
            int rows = 0;
            Assert.Null(c.RunStoredProcedure("Bump", ref ps, ref rows));
            Assert.Equal(2, rows);
            Assert.Equal(2, Count("Who = 'bump' AND N > 1"));
        }

        [Fact]
        public void RunDirectSqlInItsFourForms()
        {
            var c = NewConnection();
            Assert.Null(c.RunDirectSQL("INSERT INTO Log VALUES ('direct', 1)"));
            int rows = 0;
            Assert.Null(c.RunDirectSQL("UPDATE Log SET N = 5 WHERE Who = 'direct'", ref rows));
            Assert.Equal(1, rows);
            var ds = new DataSet();
            Assert.Null(c.RunDirectSQL("SELECT N FROM Log WHERE Who = 'direct'", ref ds));
            Assert.Equal(new[] { "5" }, Column(ds.Tables[0], "N"));
            SqlDataReader reader = null;
            Assert.Null(c.RunDirectSQL("SELECT Name FROM Item WHERE Id = 1", ref reader));
            Assert.True(reader.Read());
            Assert.Equal("bolt", reader.GetString(0));
            reader.Close();
            c.CloseConnection();
        }

        [Fact]
        public void RollbackTransactionUndoesAndCommitTransactionKeeps()
        {
            var c = NewConnection();
            // Keeping the connection open lets BeginTransaction, the procedure call and the commit
            // or rollback share one connection and one transaction.
            c.RemainConnected = true;
            Assert.Null(c.CreateConnection());
            foreach (var who in new[] { "undone", "kept" })
            {
                // A fresh list is built on every pass. Passing a list a second time is returned as
                // an error, as the reuse test shows.
                ArrayList ps = null;
                c.AddParamToCollection(ref ps, "@Who", SqlDbType.VarChar, 20, who);
                Assert.Null(c.BeginTransaction());
                Assert.Null(c.RunStoredProcedure("AddLog", ref ps));
                if (who == "undone") c.RollbackTransaction(); else c.CommitTransaction();
            }
            var ds = new DataSet();
            // A call after the commit proves the kept connection is still usable once its
            // transactions have ended.
            Assert.Null(c.RunStoredProcedure("ListItems", ref ds));
            c.CloseConnection();
            // Counted on a separate connection after closing, so only what was committed is seen.
            Assert.Equal(0, Count("Who = 'undone'"));
            Assert.Equal(1, Count("Who = 'kept'"));
        }

        [Fact]
        public void RollbackTransactionUndoesADirectSqlInsertThatTheTransactionSees()
        {
            var c = NewConnection();
            c.RemainConnected = true;
            Assert.Null(c.CreateConnection());
            Assert.Null(c.BeginTransaction());
            Assert.Null(c.RunDirectSQL("INSERT INTO Log VALUES ('direct undone', 1)"));
            var ds = new DataSet();
            Assert.Null(c.RunDirectSQL("SELECT N FROM Log WHERE Who = 'direct undone'", ref ds));
            // The insert is visible inside the transaction before the rollback removes it.
            Assert.Equal(new[] { "1" }, Column(ds.Tables[0], "N"));
            c.RollbackTransaction();
            c.CloseConnection();
            Assert.Equal(0, Count("Who = 'direct undone'"));
        }

        [Fact]
        public void DatabaseRoleCommandRunsAfterOpeningAndItsFailureIsReturned()
        {
            // The last string is the database role command, run right after opening. The 'role'
            // row counted below proves it ran.
            var c = new clsConnection(s, s, Db, "sa", Pwd, "INSERT INTO Log VALUES ('role', 1)");
            Assert.Null(c.CreateConnection());
            c.CloseConnection();
            Assert.Equal(1, Count("Who = 'role'"));
            // The failing role command's error comes back from CreateConnection itself.
            Assert.Equal(2812, Number(new clsConnection(s, s, Db, "sa", Pwd, "EXEC NoSuchRole").CreateConnection()));
        }

        [Fact]
        public void AnEmptyDatabaseRoleRunsNothing()
        {
            Assert.Null(new clsConnection(s, s, Db, "sa", Pwd, "").CreateConnection());
        }

        [Fact]
        public void RemainConnectedFalseClosesAfterEachCall()
        {
            // A unique Application Name lets Sessions count only this test's sessions.
            // Pooling=false makes a close end the session at once.
            var c = new clsConnection { ConnectionString = server.ConnectionString(Db) + ";Pooling=false;Application Name=conn_closing" };
            var ds = new DataSet();
            Assert.Null(c.RunStoredProcedure("ListItems", ref ds));
            Assert.Equal(0, Sessions("conn_closing", 0));
            Assert.Null(c.RunDirectSQL("SELECT 1", ref ds));
            Assert.Equal(0, Sessions("conn_closing", 0));
        }

        [Fact]
        public void RemainConnectedFalseClosesAfterAFailedFill()
        {
            var c = new clsConnection { ConnectionString = server.ConnectionString(Db) + ";Pooling=false;Application Name=conn_failing" };
            var ds = new DataSet();
            // A failing fill must still close the connection; the session count below checks this.
            Assert.Equal(2812, Number(c.RunStoredProcedure("NoSuchProc", ref ds)));
            Assert.Equal(0, Sessions("conn_failing", 0));
        }

        [Fact]
        public void RemainConnectedFalseClosesWithTheReaderOfAProcedureWithParameters()
        {
            var c = new clsConnection { ConnectionString = server.ConnectionString(Db) + ";Pooling=false;Application Name=conn_reader" };
            ArrayList ps = null;
            c.AddParamToCollection(ref ps, "@Id", SqlDbType.Int, 1);
            SqlDataReader reader = null;
            Assert.Null(c.RunStoredProcedure("GetItem", ref ps, ref reader));
            // Closing only the reader is expected to end the session, since the test never calls
            // CloseConnection.
            reader.Close();
            Assert.Equal(0, Sessions("conn_reader", 0));
        }

        [Fact]
        public void CreateConnectionAgainEndsTheOldConnection()
        {
            var c = new clsConnection { ConnectionString = server.ConnectionString(Db) + ";Pooling=false;Application Name=conn_again" };
            Assert.Null(c.CreateConnection());
            Assert.Null(c.CreateConnection());
            // One session after two CreateConnection calls shows the first connection was ended,
            // not left open.
            Assert.Equal(1, Sessions("conn_again", 1));
            c.CloseConnection();
        }

        [Fact]
        public void AWrongDatabaseNameOnAnOpenConnectionIsReturned()
        {
            var c = NewConnection();
            c.RemainConnected = true;
            Assert.Null(c.CreateConnection());
            // The database name is changed while the connection is open. Only a non-null result is
            // asserted.
            c.DatabaseName = "NoSuchDb";
            var ds = new DataSet();
            Assert.NotNull(c.RunStoredProcedure("ListItems", ref ds));
            c.CloseConnection();
        }

        [Fact]
        public void ReusingTheReturnedParameterListIsReturnedAsAnError()
        {
            var c = NewConnection();
            ArrayList ps = null;
            c.AddParamToCollection(ref ps, "@Who", SqlDbType.VarChar, 20, "reused");
            Assert.Null(c.RunStoredProcedure("AddLog", ref ps));
            // The list returned from the first call is passed again, and the second call is
            // expected to return, not throw, an ArgumentException.
            Assert.IsType<ArgumentException>(c.RunStoredProcedure("AddLog", ref ps));
        }

        [Fact]
        public void CloseConnectionEndsAConnectionKeptOpen()
        {
            var c = new clsConnection { ConnectionString = server.ConnectionString(Db) + ";Pooling=false;Application Name=conn_kept", RemainConnected = true };
            var ds = new DataSet();
            Assert.Null(c.RunStoredProcedure("ListItems", ref ds));
            // With RemainConnected the session stays open after the call, until CloseConnection
            // ends it.
            Assert.Equal(1, Sessions("conn_kept", 1));
            c.CloseConnection();
            Assert.Equal(0, Sessions("conn_kept", 0));
        }

        [Fact]
        public void UnknownProcedureAndSqlErrorComeBackAsTheReturnedException()
        {
            var c = NewConnection();
            Assert.Equal(2812, Number(c.RunStoredProcedure("NoSuchProc")));
            var e = Assert.IsType<SqlException>(c.RunDirectSQL("SELECT * FROM NoSuchTable"));
            // The returned error's message names the missing table.
            Assert.Contains("NoSuchTable", e.Errors[0].Message);
        }
    }
}
