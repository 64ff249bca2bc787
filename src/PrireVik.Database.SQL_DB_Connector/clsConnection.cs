using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Diagnostics;

namespace PrireVik.Database.SQL_DB_Connector
{
    /// <summary>
    /// A class for running stored procedures on SQL SErver database
    /// </summary>
    public class clsConnection
    {
        public clsConnection()
        {
            System.Diagnostics.Trace.WriteLine("public ClsConnection()", "Enter");
            try
            {
                //Set The COmmand and Connection Timeout to their default value
                if (m_intCommandTimeout == 0)
                {
                    //Timeout value in seconds
                    m_intCommandTimeout = 30;
                }

                if (m_intConnectionTimeout == 0)
                {
                    //Timeout value in seconds
                    m_intConnectionTimeout = 30;
                }

                m_objConnection = new SqlConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
            }

            System.Diagnostics.Trace.WriteLine("public clsConnection()", "Exit");
        }
        /// <summary>
        /// The finalizer only drops references and never closes or disposes the connection; call
        /// CloseConnection explicitly.
        /// </summary>
        ~clsConnection()
        {
            //Release the resources
            m_objCommand = null;
            m_objConnection = null;
            m_objTransaction = null;
            m_strDatabaseName = null;
            m_strDatabaseRole = null;
            m_strDatasourceName = null;
            m_strPassword = null;
            m_strServerName = null;
            m_strUsername = null;
        }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Datasource">Indicates the Datasource name associated with the ODBC driver</param>
        /// <param name="Server">SQL Server Machine Name</param>
        /// <param name="Database">SQL Server Database Name</param>
        /// <param name="Username">SQL Server Username</param>
        /// <param name="Password">SQL Server Password</param>
        public clsConnection(string Datasource, string Server, string Database, string Username, string Password)
        {
            // The password is always masked in trace output, but the other connection values are
            // written in full.
            System.Diagnostics.Trace.WriteLine("public clsConnection(Datasource=" + Datasource + ",Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****)", "Enter");
            try
            {
                m_strDatasourceName = Datasource;
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;

                //Set The COmmand and Connection Timeout to their default value
                if (m_intCommandTimeout == 0)
                {
                    //Timeout value in seconds
                    m_intCommandTimeout = 30;
                }

                if (m_intConnectionTimeout == 0)
                {
                    //Timeout value in seconds
                    m_intConnectionTimeout = 30;
                }

                m_objConnection = new SqlConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public clsConnection(Datasource=" + Datasource + ",Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****)", "Exit");
                // Clearing the parameters affects only this method's local copies; the values are
                // already stored in fields.
                Datasource = null;
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }
        }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Datasource">Indicates the Datasource name associated with the ODBC driver</param>
        /// <param name="Server">SQL Server Machine Name</param>
        /// <param name="Database">SQL Server Database Name</param>
        /// <param name="Username">SQL Server Username</param>
        /// <param name="Password">SQL Server Password</param>
        /// <param name="DatabaseRole">Name of SQL Server Role (used to add permissions to what users and groups can do within the SQL Server Database)</param>
        public clsConnection(string Datasource, string Server, string Database, string Username, string Password, string DatabaseRole)
        {
            System.Diagnostics.Trace.WriteLine("public clsConnection(Datasource=" + Datasource + ",Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****,DatabaseRole=" + DatabaseRole + ")", "Enter");
            try
            {
                m_strDatasourceName = Datasource;
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;
                m_strDatabaseRole = DatabaseRole;

                //Set The COmmand and Connection Timeout to their default value
                if (m_intCommandTimeout == 0)
                {
                    //Timeout value in seconds
                    m_intCommandTimeout = 30;
                }

                if (m_intConnectionTimeout == 0)
                {
                    //Timeout value in seconds
                    m_intConnectionTimeout = 30;
                }

                m_objConnection = new SqlConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public clsConnection(Datasource=" + Datasource + ",Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****,DatabaseRole=" + DatabaseRole + ")", "Exit");
                Datasource = null;
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }
        }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Datasource">Indicates the Datasource name associated with the ODBC driver</param>
        /// <param name="Server">SQL Server Machine Name</param>
        /// <param name="Database">SQL Server Database Name</param>
        /// <param name="Username">SQL Server Username</param>
        /// <param name="Password">SQL Server Password</param>
        /// <param name="ConnectionTimeout">Connection Timeout Value (in seconds)</param>
        public clsConnection(string Datasource, string Server, string Database, string Username, string Password, short ConnectionTimeout)
        {
            System.Diagnostics.Trace.WriteLine("public clsConnection(Datasource=" + Datasource + ",Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****,ConnectionTimeout=" + ConnectionTimeout + ")", "Enter");
            try
            {
                m_strDatasourceName = Datasource;
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;
                m_intConnectionTimeout = ConnectionTimeout;
                // In this overload one value sets both the connection and the command timeout.
                m_intCommandTimeout = ConnectionTimeout;
                m_objConnection = new SqlConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public clsConnection(Datasource=" + Datasource + ",Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****,ConnectionTimeout=" + ConnectionTimeout + ")", "Exit");
                Datasource = null;
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }
        }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Server">SQL Server Machine Name</param>
        /// <param name="Database">SQL Server Database Name</param>
        /// <param name="Username">SQL Server Username</param>
        /// <param name="Password">SQL Server Password</param>
        /// <param name="ConnectionTimeout">Connection Timeout Value (in seconds)</param>
        public clsConnection(string Server, string Database, string Username, string Password, short ConnectionTimeout)
        {
            System.Diagnostics.Trace.WriteLine("public clsConnection(Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****,ConnectionTimeout=" + ConnectionTimeout + ")", "Enter");
            try
            {
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;

                if (m_intCommandTimeout == 0)
                    m_intCommandTimeout = 30;

                // Here only the connection timeout comes from the argument; the command timeout
                // gets the 30-second default.
                m_intConnectionTimeout = ConnectionTimeout;
                m_objConnection = new SqlConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public clsConnection(Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****,ConnectionTimeout=" + ConnectionTimeout + ")", "Exit");
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }
        }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Server">SQL Server Machine Name</param>
        /// <param name="Database">SQL Server Database Name</param>
        /// <param name="Username">SQL Server Username</param>
        /// <param name="Password">SQL Server Password</param>
        public clsConnection(string Server, string Database, string Username, string Password)
        {
            System.Diagnostics.Trace.WriteLine("public clsConnection(Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****)", "Enter");
            try
            {
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;

                if (m_intCommandTimeout == 0)
                    m_intCommandTimeout = 30;

                if (m_intConnectionTimeout == 0)
                    m_intConnectionTimeout = 30;

                m_objConnection = new SqlConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public clsConnection(Server=" + Server + ",Database=" + Database + ",Username=" + Username + ",Password=****)", "Exit");
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }
        }

        #region Environment variables
        //Class variable declares...
        private SqlConnection m_objConnection;
        private string m_strDatabaseName;
        private string m_strUsername;
        private string m_strPassword;
        private string m_strDatasourceName;
        private string m_strServerName;
        private string m_strDatabaseRole;
        private int m_intConnectionTimeout;
        private int m_intCommandTimeout;
        private bool m_blnWindowsAuthentication;
        private bool m_blnConnectionPooling;
        /// <summary>
        /// When this is false, each Run method closes the connection when it finishes, except the
        /// reader-returning overloads, and the next call reopens it through CheckConnection.
        /// </summary>
        private bool m_blnRemainConnected = false;

        private SqlTransaction m_objTransaction;
        private SqlCommand m_objCommand;
        #endregion

        #region Accsessors
        /// <summary>
        /// Gets or Sets the name of the database on the SQL Server
        /// </summary>
        public string DatabaseName
        {
            set
            {
                m_strDatabaseName = value;
            }
            get
            {
                return m_strDatabaseName;
            }
        }
        /// <summary>
        /// Gets or Sets the username for connection on the SQL Server
        /// </summary>
        public string Username
        {
            set
            {
                m_strUsername = value;
            }
            get
            {
                return m_strUsername;
            }
        }
        /// <summary>
        /// Gets or Sets the password for connection on the SQL Server
        /// </summary>
        public string Password
        {
            set
            {
                m_strPassword = value;
            }
            get
            {
                return m_strPassword;
            }
        }
        /// <summary>
        /// Gets or Sets the Datasource name associated with the ODBC driver
        /// </summary>
        public string DatasourceName
        {
            set
            {
                m_strDatasourceName = value;
            }
            get
            {
                return m_strDatasourceName;
            }
        }
        /// <summary>
        /// Gets or Sets the Server name
        /// </summary>
        public string ServerName
        {
            set
            {
                m_strServerName = value;
            }
            get
            {
                return m_strServerName;
            }
        }
        /// <summary>
        /// Gets or Sets the database role assigned
        /// </summary>
        public string DatabaseRole
        {
            set
            {
                m_strDatabaseRole = value;
            }
            get
            {
                return m_strDatabaseRole;
            }
        }
        /// <summary>
        /// Gets or Sets the ConnectionTimeout of the Connection object
        /// </summary>
        public int ConnectionTimeout
        {
            // Setting ConnectionTimeout also overwrites CommandTimeout, so set CommandTimeout
            // after it if the two should differ.
            set
            {
                m_intConnectionTimeout = value;
                m_intCommandTimeout = value;
            }
            get
            {
                return m_intConnectionTimeout;
            }
        }
        /// <summary>
        /// Gets or Sets the CommandTimeout of the Command Object
        /// </summary>
        public int CommandTimeout
        {
            set
            {
                m_intCommandTimeout = value;
            }
            get
            {
                return m_intCommandTimeout;
            }
        }
        public bool WindowsAuthentication
        {
            set
            {
                m_blnWindowsAuthentication = value;
            }
            get
            {
                return m_blnWindowsAuthentication;
            }
        }
        public bool ConnectionPooling
        {
            set
            {
                m_blnConnectionPooling = value;
            }
            get
            {
                return m_blnConnectionPooling;
            }
        }
        public bool RemainConnected
        {
            get
            {
                return m_blnRemainConnected;
            }

            set
            {
                m_blnRemainConnected = value;
            }
        }
        /// <summary>
        /// A non-empty value here takes precedence over every individual connection field in
        /// CreateConnection.
        /// </summary>
        private string m_strConnectionString;
        public string ConnectionString
        {
            get
            {
                return m_strConnectionString;
            }

            set
            {
                m_strConnectionString = value;
            }
        }
        #endregion

        #region Server Connection Management Methods
        /// <summary>
        /// Creats and Opens the connection to the SQL Server based on the connection parameters passed
        /// </summary>
        /// <param name="Datasource">Name of the Datasource </param>
        /// <param name="Server">Name of the SQL Server</param>
        /// <param name="Database">Name of the SQL Server Database</param>
        /// <param name="Username">Username to access the SQL Server and Database</param>
        /// <param name="Password">Password to access the SQL Server and Database</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception CreateConnection(string Datasource, string Server, string Database, string Username, string Password)
        {
            System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Datasource=" + Datasource + ",Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****)", "Enter");
            Exception objError = null;
            try
            {
                m_strDatasourceName = Datasource;
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;
                // The new values are stored before connecting, so they remain in the fields even
                // if the connection fails.
                objError = CreateConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
                objError = ex;
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Datasource=" + Datasource + ",Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****)", "Exit");
                Datasource = null;
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }

            return objError;
        }
        /// <summary>
        /// Creats and Opens the connection to the SQL Server based on the connection parameters passed
        /// </summary>
        /// <param name="Server">Name of the SQL Server</param> 
        /// <param name="Database">Name of the SQL Server Database</param>
        /// <param name="Username">Username to access the SQL Server and Database</param>
        /// <param name="Password">Password to access the SQL Server and Database</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception CreateConnection(string Server, string Database, string Username, string Password)
        {
            System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****)", "Enter");
            Exception objError;

            try
            {
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;
                objError = CreateConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
                objError = ex;
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****)", "Exit");
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }

            return objError;
        }
        /// <summary>
        /// Creats and Opens the connection to the SQL Server based on the connection parameters passed
        /// </summary>
        /// <param name="Server">Name of the SQL Server</param>
        /// <param name="Database">Name of the SQL Server Database</param>
        /// <param name="Username">Username to access the SQL Server and Database</param>
        /// <param name="Password">Password to access the SQL Server and Database</param>
        /// <param name="Timeout">Connection Timeout</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception CreateConnection(string Server, string Database, string Username, string Password, Int32 Timeout)
        {
            System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Server= " + Server + ", Database= " + Database + ", Username= " + Username + ", Password=****, Timeout=" + Timeout.ToString() + ")", "Enter");
            Exception objError;

            try
            {
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;
                // Both timeouts take the same value in this overload.
                m_intCommandTimeout = Timeout;
                m_intConnectionTimeout = Timeout;
                objError = CreateConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
                objError = ex;
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****)", "Exit");
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }

            return objError;
        }
        /// <summary>
        /// Creats and Opens the connection to the SQL Server based on the connection parameters passed
        /// </summary>
        /// <param name="Datasource">Name of the Datasource</param>
        /// <param name="Server">Name of the SQL Server</param>
        /// <param name="Database">Name of the SQL Server Database</param>
        /// <param name="Username">Username to access the SQL Server and Database</param>
        /// <param name="Password">Password to access the SQL Server and Database</param>
        /// <param name="WindowsAuthentication">True if Windows Authentication should be used, False otherwise</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception CreateConnection(string Datasource, string Server, string Database, string Username, string Password, bool WindowsAuthentication)
        {
            System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Datasource=" + Datasource + ",Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****,WindowsAuthentication=" + WindowsAuthentication + ")", "Enter");
            Exception objError = null;

            try
            {
                m_strDatasourceName = Datasource;
                m_strServerName = Server;
                m_strDatabaseName = Database;
                m_strUsername = Username;
                m_strPassword = Password;
                m_blnWindowsAuthentication = WindowsAuthentication;
                objError = CreateConnection();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
                objError = ex;
            }
            finally
            {
                System.Diagnostics.Trace.WriteLine("public Exception CreateConnection(Datasource=" + Datasource + ",Server=" + Server + ",Databas" + Database + ",Username=" + Username + ",Password=****,WindowsAuthentication=" + WindowsAuthentication + ")", "Exit");
                Datasource = null;
                Server = null;
                Database = null;
                Username = null;
                Password = null;
            }

            return objError;
        }
        /// <summary>
        /// Creates and Opens the connection to the SQL Server based on the Class variables stored
        /// </summary>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception CreateConnection()
        {
            System.Diagnostics.Trace.WriteLine("public Exception CreateConnection()", "Enter");
            SqlCommand tmpCommand = null;

            // The previous SqlConnection is closed and dropped, so every call here or through
            // CheckConnection creates a fresh connection object.
            if (m_objConnection != null)
                m_objConnection.Close();
            m_objConnection = null;

            try
            {
                m_objConnection = new SqlConnection();

                if (string.IsNullOrEmpty(ConnectionString))
                {
                    m_objConnection.ConnectionString = new SqlConnectionStringBuilder { { "Data source", m_strDatasourceName }, { "Server", m_strServerName }, { "Database", m_strDatabaseName }, { "User ID", m_strUsername }, { "Password", m_strPassword }, { "Connection Timeout", m_intConnectionTimeout }, { "Trusted_Connection", m_blnWindowsAuthentication }, { "Pooling", m_blnConnectionPooling } }.ConnectionString;
                }
                else
                {
                    m_objConnection.ConnectionString = ConnectionString;
                }

               
                //Open connection
                m_objConnection.Open();

                // A non-empty DatabaseRole is executed as a text command right after opening. Its
                // failure is returned as the error even though the connection itself is already open.
                if (!string.IsNullOrEmpty(m_strDatabaseRole))
                {
                    tmpCommand = new SqlCommand(m_strDatabaseRole);
                    tmpCommand.Connection = m_objConnection;
                    tmpCommand.ExecuteNonQuery();
                    tmpCommand = null;
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex);
                // The error is returned rather than thrown, so callers must check for a non-null
                // result. In that case the Exit trace is skipped.
                return ex;
            }
            finally
            {
                tmpCommand = null;
            }

            System.Diagnostics.Trace.WriteLine("public Exception CreateConnection()", "Exit");
            return null;
        }
        /// <summary>
        /// Runs a stored procedure and returns the results in a dataset object
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="Parameters">Array containing the Input & Output stored procedure parameters</param>
        /// <param name="objDataSet">Dataset object containing the resulting set of data</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName, ref ArrayList Parameters, ref DataSet objDataSet)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "DataSet objDataSet=" + objDataSet + ")", "Enter");

            m_objCommand = null;
            m_objCommand = new SqlCommand();

            SqlDataAdapter objDataAdapter = null;

            Exception objError = null;

            // The caller's DataSet is always replaced with a new one, even when the call fails.
            objDataSet = null;
            objDataSet = new DataSet();
            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();


                if (objError == null)
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);

                    //Add the parameters to the command object
                    AddParametersToCommandObject(ref m_objCommand, Parameters);

                    //Create and run the COmmand object
                    objDataAdapter = new SqlDataAdapter(m_objCommand);
                    // The filled table takes the procedure name as its table name, so callers look
                    // it up by that name in the returned DataSet.
                    objDataAdapter.Fill(objDataSet, ProcedureName);

                    //Retrieve the return parameters (outputs)
                    RetrieveParametersFromCommandObject(m_objCommand, ref Parameters);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;
                objDataAdapter = null;

                if (m_blnRemainConnected == false)
                {
                    CloseConnection();
                }
                System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "DataSet objDataSet=" + objDataSet + ")", "Exit");
                ProcedureName = null;
            }

            return objError;
        }
        /// <summary>
        /// Runs the Stored Procedure passed with the specified results
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="objDataSet">Dataset object containing the resulting set of data</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName, ref DataSet objDataSet)
        {
            System.Diagnostics.Trace.WriteLine("Public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ref DataSet objDataSet=" + objDataSet + ")", "Enter");
            m_objCommand = null;

            m_objCommand = new SqlCommand();

            SqlDataAdapter objDataAdapter = null;
            Exception objError = null;

            objDataSet = null;
            objDataSet = new DataSet();
            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();

                if (objError != null)
                {
                    // If the connection cannot be opened, the caller receives a null DataSet
                    // instead of an empty one. The overload that takes parameters returns an empty
                    // DataSet in the same case.
                    objDataSet = null;
                    System.Diagnostics.Trace.WriteLine(objError);
                }
                else
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);

                    objDataAdapter = new SqlDataAdapter(m_objCommand);
                    objDataAdapter.Fill(objDataSet, ProcedureName);
                }

            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;
                objDataAdapter = null;
                if (m_blnRemainConnected == false)
                {
                    CloseConnection();
                }
                System.Diagnostics.Trace.WriteLine("Public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ref DataSet objDataSet=" + objDataSet + ")", "Exit");
                ProcedureName = null;
            }
            return objError;
        }
        /// <summary>
        /// Runs a stored procedure and returns the results in a dataadapter object
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="Parameters">Array containing the Input & Output stored procedure parameters</param>
        /// <param name="objDataAdapter">Dataset object containing the resulting set of data</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName, ref ArrayList Parameters, ref SqlDataAdapter objDataAdapter)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "DataSet objDataAdapter=" + objDataAdapter + ")", "Enter");

            m_objCommand = null;
            m_objCommand = new SqlCommand();

            Exception objError = null;

            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();


                if (objError == null)
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);

                    //Add the parameters to the command object
                    AddParametersToCommandObject(ref m_objCommand, Parameters);

                    //Create and run the COmmand object
                    objDataAdapter = new SqlDataAdapter(m_objCommand);

                    //Retrieve the return parameters (outputs)
                    RetrieveParametersFromCommandObject(m_objCommand, ref Parameters);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;

                if (m_blnRemainConnected == false)
                {
                    CloseConnection();
                }
                System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "DataSet objDataAdapter=" + objDataAdapter + ")", "Exit");
                ProcedureName = null;
            }

            return objError;
        }
        /// <summary>
        /// Runs the Stored Procedure passed with the specified results
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="objDataAdapter">Dataset object containing the resulting set of data</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName, ref SqlDataAdapter objDataAdapter)
        {
            System.Diagnostics.Trace.WriteLine("Public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ref DataSet objDataAdapter=" + objDataAdapter + ")", "Enter");
            m_objCommand = null;

            m_objCommand = new SqlCommand();

            Exception objError = null;

            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();

                if (objError != null)
                {
                    System.Diagnostics.Trace.WriteLine(objError);
                }
                else
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);

                    // Only the adapter is built here; nothing runs, and when RemainConnected is
                    // false the connection is closed in finally before the caller uses it.
                    objDataAdapter = new SqlDataAdapter(m_objCommand);
                }

            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;
                System.Diagnostics.Trace.WriteLine("Public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ref DataSet objDataAdapter=" + objDataAdapter + ")", "Exit");
                ProcedureName = null;
                if (m_blnRemainConnected == false)
                {
                    CloseConnection();
                }
            }

            return objError;
        }
        /// <summary>
        /// Runs a stored procedure and returns the results in a SQLDataReader object
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="DataReader">DataReader object containing the resulting set of data</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName, ref SqlDataReader DataReader)
        {
            System.Diagnostics.Trace.WriteLine("Public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",SqlDataReader DataReader=" + DataReader + ")", "Enter");
            m_objCommand = null;

            m_objCommand = new SqlCommand();

            Exception objError = null;

            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();

                if (objError != null)
                {
                    DataReader = null;
                    System.Diagnostics.Trace.WriteLine(objError);
                }
                else
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);
                    // CommandBehavior.CloseConnection makes closing the reader close the shared
                    // connection. The connection is not closed here, even when RemainConnected is
                    // false, because the reader still needs it open.
                    DataReader = m_objCommand.ExecuteReader(CommandBehavior.CloseConnection);
                }

            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;
                System.Diagnostics.Trace.WriteLine("Public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",SqlDataReader DataReader=" + DataReader + ")", "Exit");
                ProcedureName = null;
            }

            return objError;
        }
        /// <summary>
        /// Runs a stored procedure and returns the results in a SQLDataReader object
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="Parameters">Array containing the Input & Output stored procedure parameters</param>
        /// <param name="DataReader">DataReader object containing the resulting set of data</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName, ref ArrayList Parameters, ref SqlDataReader DataReader)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "SqlDataReader DataReader=" + DataReader + ")", "Enter");

            m_objCommand = null;
            m_objCommand = new SqlCommand();

            Exception objError = null;

            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();


                if (objError == null)
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);

                    //Add the parameters to the command object
                    AddParametersToCommandObject(ref m_objCommand, Parameters);

                    //Create and run the COmmand object
                    // With RemainConnected false, closing the reader closes the connection.
                    DataReader = m_objCommand.ExecuteReader(m_blnRemainConnected ? CommandBehavior.Default : CommandBehavior.CloseConnection);


                    //Retrieve the return parameters (outputs)
                    RetrieveParametersFromCommandObject(m_objCommand, ref Parameters);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;

                System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "SqlDataReader DataReader=" + DataReader + ")", "Exit");
                ProcedureName = null;
            }

            return objError;
        }
        /// <summary>
        /// Runs a stored procedure without parameters that does not return any type of result
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunStoredProcedure(string ProcedureName)
        {
            ArrayList objAL = null;
            Exception objEx = null;
            try
            {
                objAL = new ArrayList();
                objEx = RunStoredProcedure(ProcedureName, ref objAL);
            }
            catch (Exception ex)
            {
                objEx = ex;
                System.Diagnostics.Trace.WriteLine(ex);
            }
            finally
            {

                objAL = null;

                ProcedureName = null;
            }

            return objEx;
        }
        /// <summary>
        /// Runs a stored procedure that does not return any type of result (e.g. a dataset or datareader)
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Proecdure Name</param>
        /// <param name="Parameters">Array containing the Input & Output stored procedure parameters</param>
        /// <returns></returns>
        public Exception RunStoredProcedure(string ProcedureName, ref ArrayList Parameters)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + ")", "Enter");
            m_objCommand = null;
            m_objCommand = new SqlCommand();

            Exception objError;

            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();

                if (objError == null)
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);
                    AddParametersToCommandObject(ref m_objCommand, Parameters);
                    m_objCommand.ExecuteNonQuery();

                    RetrieveParametersFromCommandObject(m_objCommand, ref Parameters);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;

                if (m_blnRemainConnected == false)
                    CloseConnection();

                System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + ")", "Exit");
                ProcedureName = null;
            }

            return objError;
        }
        /// <summary>
        /// Runs a Stored Procedure that has a single return value result
        /// </summary>
        /// <param name="ProcedureName">SQL Server Stored Procedure Name</param>
        /// <param name="Parameters">Array containing thr Input & Output parameters</param>
        /// <param name="RowsAffected">Returns the number of affected rows</param>
        /// <returns>Exception. Error message if an error occured</returns>        
        public Exception RunStoredProcedure(string ProcedureName, ref ArrayList Parameters, ref int RowsAffected)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "ref int RowsAffected=" + RowsAffected + ")", "Enter");
            m_objCommand = null;
            m_objCommand = new SqlCommand();

            Exception objError;

            try
            {
                //Check the connection state and create a new one if needed
                objError = CheckConnection();

                if (objError == null)
                {
                    //Create and run the COmmand object
                    CreateCommandObject(ref m_objCommand, ProcedureName);
                    AddParametersToCommandObject(ref m_objCommand, Parameters);
                    // For a stored procedure this count covers all statements in it, or -1 when
                    // SET NOCOUNT ON is in effect.
                    RowsAffected = m_objCommand.ExecuteNonQuery();

                    RetrieveParametersFromCommandObject(m_objCommand, ref Parameters);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                m_objCommand = null;
                if (m_blnRemainConnected == false)
                    CloseConnection();

                System.Diagnostics.Trace.WriteLine("public Exception RunStoredProcedure(string ProcedureName=" + ProcedureName + ",ArrayList Parameters=" + Parameters + "ref int RowsAffected=" + RowsAffected + ")", "Exit");
                ProcedureName = null;
            }

            return objError;
        }
        /// <summary>
        /// Runs an SQL DML statement that does not return results
        /// </summary>
        /// <param name="strSQLCommand">The SQL DML statement to execute</param>
        /// <returns></returns>
        public Exception RunDirectSQL(string strSQLCommand)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ")", "Enter");

            // The affected-row count is discarded.
            Int32 tmpInt = 0;
            Exception Error = RunDirectSQL(strSQLCommand, ref tmpInt);

            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ")", "Exit");

            strSQLCommand = null;

            return Error;
        }
        /// <summary>
        /// Runs an SQL DML statement that changes the state params of the database and 
        /// finds out how many rows that affected in the database
        /// </summary>
        /// <param name="strSQLCommand">The SQL DML statement to execute</param>
        /// <param name="RowsAffected">The number of aggected database rows</param>
        /// <returns></returns>
        public Exception RunDirectSQL(string strSQLCommand, ref Int32 RowsAffected)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ",ref int RowsAffected=" + RowsAffected + ")", "Enter");

            Exception Error;
            SqlCommand objCommandSQL;

            try
            {
                Error = CheckConnection();
                if (Error == null)
                {
                    objCommandSQL = new SqlCommand(strSQLCommand, m_objConnection);
                    objCommandSQL.Transaction = m_objTransaction;
                    RowsAffected = objCommandSQL.ExecuteNonQuery();
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                if (m_blnRemainConnected == false)
                    CloseConnection();
                strSQLCommand = null;
            }

            // strSQLCommand was already cleared in finally, so this trace shows an empty command.
            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ",ref int RowsAffected=" + RowsAffected + ")", "Exit");

            return Error;
        }
        /// <summary>
        /// Runs an SQL DDL statement against the database
        /// </summary>
        /// <param name="strSQLCommand">The SQL DDL statement that returns one or more records after execution</param>
        /// <param name="dsResults">Returned DataSet of results</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunDirectSQL(string strSQLCommand, ref DataSet dsResults)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ",ref DataSet dsResults=" + dsResults + ")", "Enter");

            Exception Error;
            SqlDataAdapter objDataAdapter;

            try
            {
                Error = CheckConnection();
                if (Error == null)
                {
                    objDataAdapter = new SqlDataAdapter(strSQLCommand, m_objConnection);
                    objDataAdapter.SelectCommand.Transaction = m_objTransaction;
                    // dsResults is not created here, so it must be a non-null DataSet; a null one
                    // makes Fill throw, and the exception is returned.
                    objDataAdapter.Fill(dsResults);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                return exc;
            }
            finally
            {
                objDataAdapter = null;
                if (m_blnRemainConnected == false)
                    CloseConnection();
                strSQLCommand = null;
            }

            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ",ref DataSet dsResults=" + dsResults + ")", "Exit");

            return Error;
        }
        /// <summary>
        /// Runs an SQL DML statement against the database
        /// </summary>
        /// <param name="strSQLCommand">The SQL statement to execute.</param>
        /// <param name="objDataReader">The results of the SQL execution.</param>
        /// <returns>Exception. Error message if an error occured</returns>
        public Exception RunDirectSQL(string strSQLCommand, ref SqlDataReader objDataReader)
        {
            System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ",ref DataReader objDataReader=" + objDataReader + ")", "Enter");

            Exception Error;
            SqlCommand objCommandSQL;

            try
            {
                Error = CheckConnection();
                if (Error == null)
                {
                    objCommandSQL = new SqlCommand(strSQLCommand, m_objConnection);
                    objCommandSQL.Transaction = m_objTransaction;
                    // The connection is left open for the returned reader; when RemainConnected is
                    // false, closing the reader closes it.
                    objDataReader = objCommandSQL.ExecuteReader(m_blnRemainConnected ? CommandBehavior.Default : CommandBehavior.CloseConnection);
                }
            }
            catch (Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc);
                // Unlike the other overloads, this one stores the exception and still runs the
                // exit trace before returning.
                Error = exc;
            }
            finally
            {
                objCommandSQL = null;
                System.Diagnostics.Trace.WriteLine("public Exception RunDirectSQL(string strSQLCommand=" + strSQLCommand + ",ref DataReader objDataReader=" + objDataReader + ")", "Exit");
                strSQLCommand = null;
            }

            return Error;
        }
        /// <summary>
        /// You would use this method to make sure the connection is still open
        /// </summary>
        /// <returns>True if Open, False otherwise</returns>
        private bool ConnectionOpen()
        {
            if (m_objConnection == null) return false;
            if (m_objConnection.State != ConnectionState.Open) return false;
            // This repeats the previous check in reverse and always returns true when reached.
            if (m_objConnection.State == ConnectionState.Open) return true;
            return false;
        }



        #endregion

        #region Transaction Methods
        //Start Database transaction methods...
        /// <summary>
        /// Starts a new Database transaction
        /// </summary>
        public Exception BeginTransaction()
        {
            // A transaction can only start on a connection that is already open, so call
            // CreateConnection first and set RemainConnected to true. Otherwise the Run methods
            // close the connection after each call.
            if (ConnectionOpen())
                m_objTransaction = m_objConnection.BeginTransaction();
            else
                return new Exception("The connection is not active so the transaction could not be initiated");

            return null;
        }
        /// <summary>
        /// Starts a new Database transaction
        /// </summary>
        /// <param name="isoLevel">Isoloation Level</param>
        /// <param name="strTransactionName">Database Transaction Name</param>
        public Exception BeginTransaction(IsolationLevel isoLevel, string strTransactionName)
        {
            if (ConnectionOpen())
                m_objTransaction = m_objConnection.BeginTransaction(isoLevel, strTransactionName);
            else
                return new Exception("The connection is not active so the transaction could not be initiated");

            return null;
        }
        /// <summary>
        /// Starts a new Database transaction
        /// </summary>
        /// <param name="isoLevel">Isolation Level</param>
        public Exception BeginTransaction(IsolationLevel isoLevel)
        {
            if (ConnectionOpen())
                m_objTransaction = m_objConnection.BeginTransaction(isoLevel);
            else
                return new Exception("The connection is not active so the transaction could not be initiated");

            return null;
        }
        /// <summary>
        /// Starts a new Database transaction
        /// </summary>
        /// <param name="strTransactionName">Database Transaction Name</param>
        public Exception BeginTransaction(string strTransactionName)
        {
            if (ConnectionOpen())
                m_objTransaction = m_objConnection.BeginTransaction(strTransactionName);
            else
                return new Exception("The connection is not active so the transaction could not be initiated");

            return null;
        }
        /// <summary>
        /// Commits the current pending transaction
        /// </summary>
        public void CommitTransaction()
        {
            if (m_objTransaction != null)
            {
                // The transaction reference is kept after commit; calling Commit or Rollback again
                // on it throws.
                m_objTransaction.Commit();
            }
        }
        /// <summary>
        /// Rolls back the current pending transaction
        /// </summary>
        public void RollbackTransaction()
        {
            if (m_objTransaction != null)
            {
                m_objTransaction.Rollback();
            }
        }
        /// <summary>
        /// Rolls back the current pending transaction
        /// </summary>
        /// <param name="strTransactionName">Database Transaction Name</param>
        public void RollbackTransaction(string strTransactionName)
        {
            if (m_objTransaction != null)
            {
                m_objTransaction.Rollback(strTransactionName);
            }
        }
        #endregion

        #region Command Parameters Methods

        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// Note the decimal precision size must be larger than or equal to the Scale size
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param>
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterDirection">Parameter is Input, Output,InputOutput or ReturnValue type</param>
        /// <param name="ParameterSize">Length Of the Parameter</param>
        /// <param name="ParameterValue">Its value</param>
        /// <param name="Precision">Decimal precision size</param>
        /// <param name="ParameterScale">Scale number</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, ParameterDirection ParameterDirection, int ParameterSize, Object ParameterValue, byte Precision, byte ParameterScale)
        {
            System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",short ParameterSize=" + ParameterSize + ",object ParameterValue=" + ParameterValue + ",byte Precision=" + Precision + ",byte ParameterScale=" + ParameterScale + ")", "Enter");
            SqlParameter objParam = new SqlParameter();

            try
            {
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection;

                //Set the Parameter Precision
                objParam.Precision = Precision;

                //Set the Parameter Scale
                objParam.Scale = ParameterScale;

                //Set the ParameterSize of the collection object
                objParam.Size = ParameterSize;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",short ParameterSize=" + ParameterSize + ",object ParameterValue=" + ParameterValue + ",byte Precision=" + Precision + ",byte ParameterScale=" + ParameterScale + ")", "Exit");
            }
            catch (Exception ex)
            {
                // Errors are only traced, never reported to the caller, so a failed parameter is
                // silently left out of the collection.
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param> 
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterDirection">Parameter is Input, Output,InputOutput or ReturnValue type</param>
        /// <param name="ParameterValue">Value of the Parameter</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, ParameterDirection ParameterDirection, Object ParameterValue)
        {
            System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",object ParameterValue=" + ParameterValue + ")", "Enter");

            SqlParameter objParam;
            try
            {
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                objParam = new SqlParameter();
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;

                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",object ParameterValue=" + ParameterValue + ")", "Exit");
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param> 
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterDirection">Parameter is Input, Output,InputOutput or ReturnValue type</param>
        /// <param name="ParameterSize">Length Of the Parameter</param>
        /// <param name="ParameterValue">Value of the Parameter</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, ParameterDirection ParameterDirection, Int32 ParameterSize, Object ParameterValue)
        {
            System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",short ParameterSize=" + ParameterSize + ",object ParameterValue=" + ParameterValue + ")", "Enter");
            SqlParameter objParam;

            try
            {
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                objParam = new SqlParameter();
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Set the Size of the Parameter
                objParam.Size = ParameterSize;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",short ParameterSize=" + ParameterSize + ",object ParameterValue=" + ParameterValue + ")", "Exit");

            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param> 
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterDirection">Parameter is Input, Output,InputOutput or ReturnValue type</param>
        /// <param name="ParameterValue">Value of the Parameter</param>
        /// <param name="Precision">Decimal precision size</param>
        /// <param name="ParameterScale">Scale number</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, ParameterDirection ParameterDirection, Object ParameterValue, byte Precision, byte ParameterScale)
        {
            System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",object ParameterValue=" + ParameterValue + ",byte Precision=" + Precision + ",byte ParameterScale=" + ParameterScale + ")", "Enter");
            SqlParameter objParam;
            try
            {
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                objParam = new SqlParameter();
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection;

                //Set the Parameter Precision
                objParam.Precision = Precision;

                //Set the Parameter Scale
                objParam.Scale = ParameterScale;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",ParameterDirection ParameterDirection=" + ParameterDirection + ",object ParameterValue=" + ParameterValue + ",byte Precision=" + Precision + ",byte ParameterScale=" + ParameterScale + ")", "Exit");
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param> 
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterValue">Value of the Parameter</param>
        /// <param name="Precision">Decimal precision size</param>
        /// <param name="ParameterScale">Scale number</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, Object ParameterValue, byte Precision, byte ParameterScale)
        {
            System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",object ParameterValue=" + ParameterValue + ",byte Precision=" + Precision + ",byte ParameterScale=" + ParameterScale + ")", "Enter");
            SqlParameter objParam;
            try
            {
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                objParam = new SqlParameter();
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection.Input;

                //Set the Parameter Precision
                objParam.Precision = Precision;

                //Set the Parameter Scale
                objParam.Scale = ParameterScale;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",object ParameterValue=" + ParameterValue + ",byte Precision=" + Precision + ",byte ParameterScale=" + ParameterScale + ")", "Exit");
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param> 
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterSize">Length Of the Parameter</param>
        /// <param name="ParameterValue">Value of the Parameter</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, Int32 ParameterSize, Object ParameterValue)
        {
            SqlParameter objParam;
            try
            {
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",short ParameterSize = " + ParameterSize + ",object ParameterValue=" + ParameterValue + ")", "Enter");
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                objParam = new SqlParameter();
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection.Input;

                //Set the Parameter Size
                objParam.Size = ParameterSize;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",short ParameterSize = " + ParameterSize + ",object ParameterValue=" + ParameterValue + ")", "Exit");
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        /// <summary>
        /// Adds a Parameter to the collection
        /// </summary>
        /// <remarks>
        /// The collection can then be passed to the stored procedure <see cref="object">
        /// a command object</see> to construct the stored procedures parameters.
        /// </remarks>
        /// <param name="colParams">Collection of parameters</param> 
        /// <param name="ParameterName">Name of the parameter</param>
        /// <param name="ParameterType">Its data type </param>
        /// <param name="ParameterValue">Value of the Parameter</param>
        /// <seealso cref="ParameterType"/>
        /// <seealso cref="ParameterDirection"/>
        /// <seealso cref="System.Collections.ArrayList"/>
        public void AddParamToCollection(ref ArrayList colParams, string ParameterName, SqlDbType ParameterType, Object ParameterValue)
        {
            SqlParameter objParam;
            try
            {
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",object ParameterValue=" + ParameterValue + ")", "Enter");
                //Create the collection object if it was not previously created
                if (colParams == null)
                {
                    colParams = new ArrayList();
                }
                objParam = new SqlParameter();
                //Set the ParameterName of the collection object
                objParam.ParameterName = ParameterName;

                //Set the ParameterType collection object
                objParam.SqlDbType = ParameterType;

                //Set the ParameterDirection of the collection object
                objParam.Direction = ParameterDirection.Input;

                //Set the Value of the Parameter
                objParam.Value = ParameterValue;

                //Add to the collection array
                colParams.Add(objParam);
                objParam = null;
                System.Diagnostics.Trace.WriteLine("public void AddParamToCollection(ArrayList colParams=" + colParams + ",string ParameterName=" + ParameterName + ",SqlDbType ParameterType=" + ParameterType + ",object ParameterValue=" + ParameterValue + ")", "Exit");

            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message, "Add Params");
            }
            finally
            {
                objParam = null;
                ParameterValue = null;
                ParameterName = null;
            }
        }
        #endregion

        #region Command Support Methods
        //===================================
        // This step is where the script setups up all the Command parameters and property info
        //===================================

        /// <summary>
        /// Creates a command object to run the SQL Server Stored Procedure
        /// </summary>
        /// <param name="CommandObject">Reference to the command object that will be created</param>
        /// <param name="ProcedureName">Name of the SQL server Stored Procedure to run</param>
        private void CreateCommandObject(ref SqlCommand CommandObject, string ProcedureName)
        {
            // The command must already exist; this method only configures it.
            System.Diagnostics.Trace.WriteLine("private void CreateCommandObject(SqlCOmmand CommandObject=" + CommandObject + ",string ProcedureName=" + ProcedureName + ")", "Enter");
            CommandObject.CommandText = ProcedureName;
            CommandObject.CommandType = CommandType.StoredProcedure;
            // A CommandTimeout of 0 means no time limit in SqlClient. The five-argument
            // constructors leave m_intConnectionTimeout at its given value, and 0 is written
            // into the connection string as an unlimited connect wait.
            CommandObject.CommandTimeout = m_intCommandTimeout;
            CommandObject.Connection = m_objConnection;

            // Commands join the open transaction only when one exists. After Commit or Rollback
            // the field still holds the finished transaction, so later commands are attached to
            // it.
            if (m_objTransaction != null)
                CommandObject.Transaction = m_objTransaction;

            System.Diagnostics.Trace.WriteLine("private void CreateCommandObject(SqlCOmmand CommandObject=" + CommandObject + ",string ProcedureName=" + ProcedureName + ")", "Exit");
            ProcedureName = null;
        }
        /// <summary>
        /// Associates the specified parameters to the SQL Command object
        /// </summary>
        /// <param name="CommandObject">Reference to the SQl Command object to associate the specified parameters with </param>
        /// <param name="Parameters">Collection of the input & output parameters to associate with the Command object</param> 
        private void AddParametersToCommandObject(ref SqlCommand CommandObject, ArrayList Parameters)
        {
            SqlParameter objParamRet;
            try
            {
                System.Diagnostics.Trace.WriteLine("private void AddParametersToCommandObject(SqlCommand CommandObject=" + CommandObject + ",ArrayList Parameters=" + Parameters + ")", "Enter");
                // A "Return_Value" parameter of type Int is always added first, so the list handed
                // back by RetrieveParametersFromCommandObject starts with the procedure's return
                // code and the caller's parameters shift up by one index. A caller parameter with
                // that same name would make the procedure call fail.
                objParamRet = CommandObject.Parameters.Add("Return_Value", SqlDbType.Int);
                objParamRet.Direction = ParameterDirection.ReturnValue;

                for (int i = 0; i < Parameters.Count; i++)
                {
                    // The same SqlParameter objects the caller built are attached to this command.
                    // A parameter can belong to only one collection, so reusing the caller's list
                    // for a second call throws. The exception is traced in the catch below and
                    // passed on, so the Run method returns it and the procedure does not run.
                    CommandObject.Parameters.Add(Parameters[i]);
                }
                System.Diagnostics.Trace.WriteLine("private void AddParametersToCommandObject(SqlCommand CommandObject=" + CommandObject + ",ArrayList Parameters=" + Parameters + ")", "Exit");
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message, "Add Params");
                throw;
            }
            finally
            {
                objParamRet = null;
                Parameters = null;
            }
        }
        /// <summary>
        /// Retrieves the return parameters associated with the specified command object
        /// </summary>
        /// <param name="CommandObject">Reference to a SQL Command object used to update the parameter collection</param>
        /// <param name="Parameters">Reference to the array list containing the collection of updated parameters</param>
        private void RetrieveParametersFromCommandObject(SqlCommand CommandObject, ref ArrayList Parameters)
        {
            // The caller's list is replaced, not updated: after the call it holds every command
            // parameter, including Return_Value at index 0, carrying its post-execution value.
            Parameters = null;
            Parameters = new ArrayList();
            try
            {
                System.Diagnostics.Trace.WriteLine("private void RetrieveParametersFromCommandObject(SqlCommand CommandObject=" + CommandObject + ",ArrayList Parameters=" + Parameters + ")", "Enter");
                for (int i = 0; i < CommandObject.Parameters.Count; i++)
                {
                    Parameters.Add(CommandObject.Parameters[i]);
                }
                System.Diagnostics.Trace.WriteLine("private void RetrieveParametersFromCommandObject(SqlCommand CommandObject=" + CommandObject + ",ArrayList Parameters=" + Parameters + ")", "Exit");
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message, "Add Params");
            }
        }
        #endregion

        #region Private Support Methods
        //===================================
        // This procedure is used to make sure the connection is still open
        //===================================
        /// <summary>
        /// Checks the connection state and will restore it if necessary
        /// </summary>
        /// <returns>Exception. Error message if an error occured</returns>
        private Exception CheckConnection()
        {
            System.Diagnostics.Trace.WriteLine("private Exception CheckConnection()", "Enter");
            // A connection that is not Open, including Broken or Connecting, is rebuilt from
            // scratch by CreateConnection. That means an existing transaction on the old
            // connection is no longer attached to the new one. This line also throws if
            // m_objConnection is null, which can happen after CreateConnection fails while
            // building the connection string.
            if (m_objConnection.State != ConnectionState.Open)
            {
                System.Diagnostics.Trace.WriteLine("private Exception CheckConnection()", "Exit");
                return CreateConnection();
            }

            try
            {
                // ChangeDatabase on an open connection re-selects the configured database, in case
                // an earlier command switched it.
                m_objConnection.ChangeDatabase(m_strDatabaseName);
            }
            catch (Exception ex)
            {
                // A connection is rebuilt only if ChangeDatabase left it closed; otherwise its
                // failure, such as a wrong database name, is returned.
                if (m_objConnection.State != ConnectionState.Open)
                {
                    return CreateConnection();
                }
                return ex;
            }
            System.Diagnostics.Trace.WriteLine("private Exception CheckConnection()", "Exit");
            return null;
        }
        #endregion

        public void CloseConnection()
        {
            System.Diagnostics.Trace.WriteLine("public void CloseConnection()", "Enter");
            m_objCommand = null;
            // This throws if m_objConnection is null, for example after CreateConnection failed
            // before creating the connection. It is also reached from the finally blocks of the
            // Run methods, where such an exception replaces the returned error.
            m_objConnection.Close();
            System.Diagnostics.Trace.WriteLine("public void CloseConnection()", "Exit");
        }
    }
}
