// Stands in for SQL-DMO (SQL Distributed Management Objects, the COM library sqldmo.dll), which cannot
// be had here. Only the types and members that clsAttachDB calls; each does its work by sending
// T-SQL or a system-procedure call to the server through System.Data.SqlClient, values as parameters.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Text;

namespace SQLDMO
{
    /// <summary>The SQLServer object: one connection to a server, opened by Connect or Start.</summary>
    public class SQLServerClass
    {
        SqlConnection mobjConnection;
        readonly StringBuilder mobjMessages = new StringBuilder();

        public Registry Registry { get; } = new Registry();

        public void Connect(string ServerName = null, string Login = null, string Password = null)
        {
            var objBuilder = new SqlConnectionStringBuilder
            {
                DataSource = ServerName ?? "(local)",
                InitialCatalog = "master",
                UserID = Login ?? "sa",
                Password = Password ?? ""
            };
            mobjConnection = new SqlConnection(objBuilder.ConnectionString);
            mobjConnection.InfoMessage += (s, e) => mobjMessages.AppendLine(e.Message);
            mobjConnection.Open();
        }

        /// <summary>Ends the connection and with it the session, as SQL-DMO keeps no pool of connections.</summary>
        public void DisConnect()
        {
            if (mobjConnection == null) return;
            SqlConnection.ClearPool(mobjConnection);
            mobjConnection.Close();
        }

        /// <summary>
        /// There is no service to start: a server that accepts the login counts as running. With
        /// StartMode true the object stays connected, as SQL-DMO does.
        /// </summary>
        public void Start(bool StartMode, string Server = null, string Login = null, string Password = null)
        {
            Connect(Server, Login, Password);
            if (!StartMode)
                mobjConnection.Close();
        }

        /// <summary>Every database on the server, from sysdatabases.</summary>
        public IEnumerable<Database> Databases
        {
            get
            {
                var colDatabases = new List<Database>();
                using (var objReader = Command("SELECT name, filename FROM sysdatabases ORDER BY dbid").ExecuteReader())
                    while (objReader.Read())
                        colDatabases.Add(new Database(objReader.GetString(0), objReader.GetString(1)));
                return colDatabases;
            }
        }

        /// <summary>DataFiles is a multistring: [file][file]... or file,file...</summary>
        public string AttachDB(string DBName, string DataFiles)
        {
            var objCommand = Command("sp_attach_db");
            objCommand.CommandType = CommandType.StoredProcedure;
            objCommand.Parameters.AddWithValue("@dbname", DBName);
            var colFiles = MultiString(DataFiles);
            for (int i = 0; i < colFiles.Count; i++)
                objCommand.Parameters.AddWithValue("@filename" + (i + 1), colFiles[i]);
            return Run(objCommand);
        }

        public string AttachDBWithSingleFile(string DBName, string DataFile)
        {
            var objCommand = Command("sp_attach_single_file_db");
            objCommand.CommandType = CommandType.StoredProcedure;
            objCommand.Parameters.AddWithValue("@dbname", DBName);
            objCommand.Parameters.AddWithValue("@physname", DataFile);
            return Run(objCommand);
        }

        /// <summary>bCheck true updates statistics first, that is sp_detach_db with skipchecks false.</summary>
        public string DetachDB(string DBName, bool bCheck = true)
        {
            var objCommand = Command("sp_detach_db");
            objCommand.CommandType = CommandType.StoredProcedure;
            objCommand.Parameters.AddWithValue("@dbname", DBName);
            objCommand.Parameters.AddWithValue("@skipchecks", bCheck ? "false" : "true");
            return Run(objCommand);
        }

        public QueryResults ExecuteWithResults(string Command, int Length = 0)
        {
            var objResults = new QueryResults();
            using (var objReader = this.Command(Command).ExecuteReader())
                while (objReader.Read())
                {
                    var arrRow = new object[objReader.FieldCount];
                    objReader.GetValues(arrRow);
                    objResults.RowList.Add(arrRow);
                }
            return objResults;
        }

        /// <summary>KILL takes no variable in T-SQL; the process id is an integer.</summary>
        public void KillProcess(int ProcessID)
        {
            Command("KILL " + ProcessID.ToString(CultureInfo.InvariantCulture)).ExecuteNonQuery();
        }

        internal SqlCommand Command(string strText)
        {
            if (mobjConnection == null || mobjConnection.State != ConnectionState.Open)
                throw new InvalidOperationException("[SQL-DMO]This object is not connected to a SQL Server.");
            return new SqlCommand(strText, mobjConnection);
        }

        /// <summary>Runs the command and gives the server's messages, as SQL-DMO's string results do.</summary>
        internal string Run(SqlCommand objCommand)
        {
            mobjMessages.Clear();
            objCommand.ExecuteNonQuery();
            return mobjMessages.ToString();
        }

        internal static List<string> MultiString(string strValue)
        {
            var colItems = new List<string>();
            int i = 0;
            while (i < strValue.Length)
            {
                if (strValue[i] == ',' || char.IsWhiteSpace(strValue[i])) { i++; continue; }
                var objItem = new StringBuilder();
                if (strValue[i] == '[')
                {
                    for (i++; i < strValue.Length; i++)
                    {
                        if (strValue[i] == ']' && (i + 1 == strValue.Length || strValue[i + 1] != ']')) break;
                        if (strValue[i] == ']') i++;
                        objItem.Append(strValue[i]);
                    }
                    i++;
                }
                else
                    for (; i < strValue.Length && strValue[i] != ','; i++)
                        objItem.Append(strValue[i]);
                colItems.Add(objItem.ToString());
            }
            return colItems;
        }
    }

    /// <summary>Only the setting clsAttachDB makes; there is no service whose start mode it could change.</summary>
    public class Registry
    {
        public bool AutostartServer { get; set; }
    }

    public class Database
    {
        internal Database(string strName, string strFileName)
        {
            Name = strName;
            // The folder of the primary file, as the server names it.
            PrimaryFilePath = strFileName.Substring(0, Math.Max(0, strFileName.LastIndexOfAny(new[] { '\\', '/' })));
        }

        public string Name { get; }
        public string PrimaryFilePath { get; }
    }

    /// <summary>Rows and columns are numbered from 1.</summary>
    public class QueryResults
    {
        internal readonly List<object[]> RowList = new List<object[]>();

        public int Rows => RowList.Count;

        public int GetColumnLong(int Row, int Column) => Convert.ToInt32(RowList[Row - 1][Column - 1]);
    }

    /// <summary>clsAttachDB creates one and uses none of its members.</summary>
    public class LoginClass
    {
    }

    public class RestoreClass
    {
        public string Database { get; set; }
        /// <summary>A multistring of backup files.</summary>
        public string Files { get; set; }
        /// <summary>False leaves the database restoring (NORECOVERY).</summary>
        public bool LastRestore { get; set; } = true;
        public bool ReplaceDatabase { get; set; }

        public void SQLRestore(SQLServerClass ServerObject)
        {
            var objCommand = ServerObject.Command("");
            objCommand.Parameters.AddWithValue("@database", Database);
            var colDisks = new List<string>();
            var colFiles = SQLServerClass.MultiString(Files);
            for (int i = 0; i < colFiles.Count; i++)
            {
                colDisks.Add("DISK = @file" + i);
                objCommand.Parameters.AddWithValue("@file" + i, colFiles[i]);
            }
            var colOptions = new List<string>();
            if (ReplaceDatabase) colOptions.Add("REPLACE");
            if (!LastRestore) colOptions.Add("NORECOVERY");
            objCommand.CommandText = "RESTORE DATABASE @database FROM " + string.Join(", ", colDisks) +
                (colOptions.Count > 0 ? " WITH " + string.Join(", ", colOptions) : "");
            ServerObject.Run(objCommand);
        }
    }
}
