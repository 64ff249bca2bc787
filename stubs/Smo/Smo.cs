// Stands in for SQL Server Management Objects (Microsoft.SqlServer.Smo and Microsoft.SqlServer.ConnectionInfo),
// whose .NET Framework build does not run under Mono. Only the types and members that clsAttachDb calls;
// each does its work by sending T-SQL or a system-procedure call to the server through
// System.Data.SqlClient, values as parameters.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;

namespace Microsoft.SqlServer.Management.Common
{
    /// <summary>
    /// SQL login to a server. The connection is opened for each command and closed after it, as SMO does
    /// with a pooled connection.
    /// </summary>
    public class ServerConnection
    {
        readonly string mstrConnectionString;
        SqlConnection mobjConnection;

        public ServerConnection(string serverInstance, string userName, string password)
        {
            mstrConnectionString = new SqlConnectionStringBuilder
            {
                DataSource = serverInstance,
                InitialCatalog = "master",
                UserID = userName,
                Password = password
            }.ConnectionString;
        }

        public bool LoginSecure { get; set; }

        public bool IsOpen => mobjConnection != null && mobjConnection.State == ConnectionState.Open;

        public void Disconnect()
        {
            mobjConnection?.Close();
        }

        internal T Execute<T>(SqlCommand objCommand, Func<SqlCommand, T> fnRun)
        {
            var objBuilder = new SqlConnectionStringBuilder(mstrConnectionString) { IntegratedSecurity = LoginSecure };
            mobjConnection = new SqlConnection(objBuilder.ConnectionString);
            try
            {
                mobjConnection.Open();
                objCommand.Connection = mobjConnection;
                return fnRun(objCommand);
            }
            finally
            {
                Disconnect();
            }
        }

        internal void Execute(SqlCommand objCommand) => Execute(objCommand, c => c.ExecuteNonQuery());

        internal List<object[]> Rows(string strQuery, params SqlParameter[] arrParameters)
        {
            var objCommand = new SqlCommand(strQuery);
            objCommand.Parameters.AddRange(arrParameters);
            return Execute(objCommand, c =>
            {
                var colRows = new List<object[]>();
                using (var objReader = c.ExecuteReader())
                    while (objReader.Read())
                    {
                        var arrRow = new object[objReader.FieldCount];
                        objReader.GetValues(arrRow);
                        colRows.Add(arrRow);
                    }
                return colRows;
            });
        }
    }
}

namespace Microsoft.SqlServer.Management.Smo
{
    using Microsoft.SqlServer.Management.Common;

    public enum AttachOptions { RebuildLog }

    public enum DeviceType { File }

    public enum RestoreActionType { Database }

    public class Server
    {
        public Server(ServerConnection serverConnection)
        {
            ConnectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext { get; }

        /// <summary>Every database on the server, from sysdatabases.</summary>
        public IEnumerable<Database> Databases
        {
            get
            {
                var colDatabases = new List<Database>();
                foreach (var arrRow in ConnectionContext.Rows("SELECT name FROM sysdatabases ORDER BY dbid"))
                    colDatabases.Add(new Database((string)arrRow[0]));
                return colDatabases;
            }
        }

        /// <summary>The folder that holds the server's DATA folder, where master's file lies.</summary>
        public string InstallDataDirectory
        {
            get
            {
                string strFile = (string)ConnectionContext.Rows("SELECT filename FROM sysdatabases WHERE name = @name",
                    new SqlParameter("@name", "master"))[0][0];
                string strData = strFile.Substring(0, strFile.LastIndexOfAny(new[] { '\\', '/' }));
                return strData.Substring(0, strData.LastIndexOfAny(new[] { '\\', '/' }));
            }
        }

        /// <summary>
        /// RebuildLog (the only option here) attaches the primary file alone and the server makes a new log.
        /// The owner is the attaching login (clsAttachDb names sa, the login it attaches with), so no owner change
        /// is sent.
        /// </summary>
        public void AttachDatabase(string name, StringCollection files, string owner, AttachOptions attachOptions)
        {
            var objCommand = new SqlCommand("sp_attach_single_file_db") { CommandType = CommandType.StoredProcedure };
            objCommand.Parameters.AddWithValue("@dbname", name);
            objCommand.Parameters.AddWithValue("@physname", files[0]);
            ConnectionContext.Execute(objCommand);
        }

        public void DetachDatabase(string databaseName, bool updateStatistics)
        {
            var objCommand = new SqlCommand("sp_detach_db") { CommandType = CommandType.StoredProcedure };
            objCommand.Parameters.AddWithValue("@dbname", databaseName);
            objCommand.Parameters.AddWithValue("@skipchecks", updateStatistics ? "false" : "true");
            ConnectionContext.Execute(objCommand);
        }
    }

    public class Database
    {
        internal Database(string strName)
        {
            Name = strName;
        }

        public string Name { get; }
    }

    /// <summary>Backup files by name; DeviceType.File is the only kind.</summary>
    public class BackupDeviceList : List<string>
    {
        public void AddDevice(string name, DeviceType deviceType) => Add(name);
    }

    public class Restore
    {
        public BackupDeviceList Devices { get; } = new BackupDeviceList();
        public string Database { get; set; }
        public RestoreActionType Action { get; set; }
        public bool NoRecovery { get; set; }
        /// <summary>Kept only: the stand-in raises no progress events.</summary>
        public int PercentCompleteNotification { get; set; }
        public bool ReplaceDatabase { get; set; }

        public void SqlRestore(Server srv)
        {
            var objCommand = Command("RESTORE DATABASE @database FROM ");
            objCommand.Parameters.AddWithValue("@database", Database);
            var colOptions = new List<string>();
            if (ReplaceDatabase) colOptions.Add("REPLACE");
            if (NoRecovery) colOptions.Add("NORECOVERY");
            if (colOptions.Count > 0) objCommand.CommandText += " WITH " + string.Join(", ", colOptions);
            srv.ConnectionContext.Execute(objCommand);
        }

        /// <summary>Checks that the backup set can be read; a failure gives false and its message.</summary>
        public bool SqlVerify(Server srv, out string errorMessage)
        {
            errorMessage = "";
            try
            {
                srv.ConnectionContext.Execute(Command("RESTORE VERIFYONLY FROM "));
                return true;
            }
            catch (SqlException ex)
            {
                errorMessage = ex.Message;
                return false;
            }
        }

        SqlCommand Command(string strStart)
        {
            var objCommand = new SqlCommand(strStart);
            for (int i = 0; i < Devices.Count; i++)
            {
                objCommand.CommandText += (i > 0 ? ", " : "") + "DISK = @device" + i;
                objCommand.Parameters.AddWithValue("@device" + i, Devices[i]);
            }
            return objCommand;
        }
    }
}
