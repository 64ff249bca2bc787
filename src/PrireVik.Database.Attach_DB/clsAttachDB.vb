' Attaches a SQL Server database through the SQLDMO COM library. It starts the server, learns a
' data directory, and then attaches the files, replaces an already attached copy, or restores a
' backup over it. The public properties hold connection details and file names that the private
' steps read, so they must be set before the parameterless InitialiseDatabase is called. That
' method runs StartSQL, DatabasePath and DatabaseFound, then DetachDB and CopyFileAndAttachDB,
' which chains MoveFile and AttachDB. A failing step returns False and leaves a step-prefixed text
' in ErrorMessage; the server steps each open and close their own connection.
Imports System.IO
Imports SQLDMO

Public Class clsAttachDB

    ''' <summary>
    ''' Raised with a readable description before the detach, existence check, path lookup, file
    ''' move and attach steps, so a caller can show progress.
    ''' </summary>
    Public Event CurrentActivity(ByVal strActivity As String)

    ''' <summary>
    ''' Joins a step prefix to the exception text in the error messages below.
    ''' </summary>
    Private CRLF As String = Environment.NewLine
    Private mstrUserName As String
    Private mstrPassword As String
    Private mstrServerName As String
    Private mblnDatabaseFound As Boolean
    Private mstrDatabaseName As String
    Private mstrInstanceName As String
    Private mstrLogFile As String
    ''' <summary>
    ''' Directory that holds the data and log files; constructFilename builds full paths from it,
    ''' and DatabasePath overwrites it during InitialiseDatabase.
    ''' </summary>
    Private mstrSQLPath As String
    Private mstrMDFFileName As String
    ''' <summary>
    ''' Full path of an incoming data file; its existence decides whether an attached database gets
    ''' replaced, and MoveFile moves it rather than copying it.
    ''' </summary>
    Private mstrNewMDF As String
    Private mstrNewLDF As String
    ''' <summary>
    ''' Set by whichever step fails, with that step's name as a prefix; only the parameterless
    ''' InitialiseDatabase clears it first.
    ''' </summary>
    Private mstrErrorMessage As String

    Public Property NewMdf() As String
        Get
            Return mstrNewMDF
        End Get
        Set(ByVal value As String)
            mstrNewMDF = value
        End Set
    End Property

    Public Property NewLdf() As String
        Get
            Return mstrNewLDF
        End Get
        Set(ByVal value As String)
            mstrNewLDF = value
        End Set
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
    End Property

    Public Property DatabaseUsername() As String
        Get
            Return mstrUserName
        End Get
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    Public Property DatabasePassword() As String
        Get
            Return mstrPassword
        End Get
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public Property DatabaseName() As String
        Get
            Return mstrDatabaseName
        End Get
        Set(ByVal Value As String)
            mstrDatabaseName = Value
        End Set
    End Property

    Public Property InstanceName() As String
        Get
            Return mstrInstanceName
        End Get
        Set(ByVal Value As String)
            mstrInstanceName = Value
        End Set
    End Property

    Public Property ServerName() As String
        Get
            Return mstrServerName
        End Get
        Set(ByVal Value As String)
            mstrServerName = Value
        End Set
    End Property

    Public Property LogFile() As String
        Get
            Return mstrLogFile
        End Get
        Set(ByVal Value As String)
            mstrLogFile = Value
        End Set
    End Property

    Public Property SQLPath() As String
        Get
            Return mstrSQLPath
        End Get
        Set(ByVal Value As String)
            mstrSQLPath = Value
        End Set
    End Property

    Public Property MDFFilename() As String
        Get
            Return mstrMDFFileName
        End Get
        Set(ByVal Value As String)
            mstrMDFFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Only records a non-empty path, returning False for an empty string; the parameterless
    ''' overload replaces this value when DatabasePath succeeds.
    ''' </summary>
    Public Function InitialiseDatabase(ByVal strSqlPath As String) As Boolean
        If strSqlPath <> "" Then
            mstrSQLPath = strSqlPath
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The server must be running before any connection, and the data path must be known before
    ''' file names are built. The three outcomes are: not attached, so move and attach; attached
    ''' with no new MDF, so leave it and return True; attached with a new MDF, so detach, then move
    ''' and attach.
    ''' </summary>
    Public Function InitialiseDatabase() As Boolean
        mstrErrorMessage = ""

        If Not StartSQL() Then
            Return False
        End If

        If Not DatabasePath(mstrSQLPath, mstrServerName, mstrUserName, mstrPassword, mstrDatabaseName) Then
            Return False
        End If

        ' DatabaseFound also returns False when its check throws, so a connection error falls into
        ' the copy-and-attach branch too.
        If Not DatabaseFound() Then
            'If not then copy file and attach db
            Return (CopyFileAndAttachDB())
        Else
            If Not File.Exists(mstrNewMDF) Then
                Return True
            Else
                ' AndAlso skips the move and attach when the detach fails, leaving the attached
                ' database in place.
                Return (DetachDB() AndAlso CopyFileAndAttachDB())
            End If

        End If

    End Function

    ''' <summary>
    ''' Restores a backup file over the named database. Every session using it is killed first,
    ''' because replacing a database in use fails; this path does not clear ErrorMessage beforehand.
    ''' </summary>
    Public Function UpdateDatabase(ByVal strFileName As String) As Boolean

        Dim SQLServer As New SQLDMO.SQLServerClass
        Dim theLogin As New SQLDMO.LoginClass
        Dim theRestoreSQL As New SQLDMO.RestoreClass
        Dim theQuery As SQLDMO.QueryResults
        Dim i As Integer
        Try
            SQLServer.Connect(mstrServerName, mstrUserName, mstrPassword)
            ' Single quotes are doubled so the name stays a valid SQL literal; GetColumnLong(i, 1)
            ' reads the spid of row i, and rows are numbered from 1.
            theQuery = SQLServer.ExecuteWithResults("Select spid from sysprocesses where db_name(dbid) = '" & Replace(mstrDatabaseName, "'", "''") & "'")
            For i = 1 To theQuery.Rows
                SQLServer.KillProcess(theQuery.GetColumnLong(i, 1))
            Next
            theRestoreSQL = New SQLDMO.RestoreClass
            With theRestoreSQL
                .Database = mstrDatabaseName
                .Files = strFileName
                ' LastRestore marks this as the final restore in the sequence, and ReplaceDatabase
                ' lets it overwrite the existing database.
                .LastRestore = True
                .ReplaceDatabase = True
                .SQLRestore(SQLServer)
            End With
            theRestoreSQL = Nothing
            Return True
        Catch ex As Exception
            mstrErrorMessage = ex.Message
            Return False
        Finally
            SQLServer.DisConnect()
        End Try
    End Function


    ''' <summary>
    ''' Detaching releases the files so MoveFile can rename and replace them on disk.
    ''' </summary>
    Private Function DetachDB() As Boolean
        Dim SQLServer As SQLDMO.SQLServerClass
        RaiseEvent CurrentActivity("Detaching " & mstrDatabaseName & " Database")

        Try
            SQLServer = New SQLDMO.SQLServerClass
            SQLServer.Connect(mstrServerName, mstrUserName, mstrPassword)
            SQLServer.DetachDB(mstrDatabaseName)
            Return True
        Catch ex As Exception
            Console.WriteLine("DetachDB:" & ex.Message)
            mstrErrorMessage = "DetachDB:" & ex.Message
            Return False
        Finally
            If SQLServer IsNot Nothing Then SQLServer.DisConnect()
            SQLServer = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Starts the server and sets it to start automatically. Both the COM error code tested below
    ''' and the "already running" message text count as success, so a server that is already up
    ''' passes this step.
    ''' </summary>
    Private Function StartSQL() As Boolean
        Dim SQLServer As SQLDMO.SQLServerClass
        Try
            Try
                SQLServer = New SQLDMO.SQLServerClass
                With SQLServer
                    .Start(True, mstrServerName, mstrUserName, mstrPassword)
                    .Registry.AutostartServer = True
                End With
                Return True

            Catch exSqlNotStarted As System.Runtime.InteropServices.COMException

                If exSqlNotStarted.ErrorCode = -2147023840 Then Return True

                mstrErrorMessage = "StartSQL:Unable To Start SQL Server Running" & CRLF & _
                                   exSqlNotStarted.Message
                Return False

            Catch ex As Exception
                Console.WriteLine("StartSQL:" & ex.Message)
                If ex.Message.Contains("An instance of the service is already running.") Then
                    Return True
                End If
                Console.WriteLine(ex.Message)

                mstrErrorMessage = "StartSQL:Unable To Start SQL Server Running" & CRLF & _
                                   ex.Message
                Return False
            End Try
        Finally
            If SQLServer IsNot Nothing Then SQLServer.DisConnect()
            SQLServer = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Compares the target name with each database name on the server. It returns False both when
    ''' the name is absent and when the check throws, and only ErrorMessage tells the two apart.
    ''' Returning inside the loop still runs Finally, so the connection is closed.
    ''' </summary>
    Private Function DatabaseFound() As Boolean
        Dim SQLServer As SQLDMO.SQLServerClass
        Dim db As SQLDMO.Database
        RaiseEvent CurrentActivity("Checking If Database Already Exists")
        Try
            SQLServer = New SQLDMO.SQLServerClass
            SQLServer.Connect(mstrServerName, mstrUserName, mstrPassword)
            For Each db In SQLServer.Databases
                Console.WriteLine(db.Name)
                If mstrDatabaseName = db.Name Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception
            mstrErrorMessage = "DatabaseFound:Error Checking If Database " & mstrDatabaseName & " Is Attached" & _
            CRLF & ex.Message
            Console.WriteLine("Database Found " + mstrErrorMessage)
            Return False
        Finally
            If SQLServer IsNot Nothing Then SQLServer.DisConnect()
            SQLServer = Nothing
            db = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes back, by reference, the PrimaryFilePath of the first listed database whose name
    ''' differs from strDatabaseName. For example, if the server lists master then MyDb and the
    ''' target is MyDb, master's path is used. It returns False, leaving strDBPath unchanged, when
    ''' no other database is listed.
    ''' </summary>
    Public Function DatabasePath(ByRef strDBPath As String, ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, _
     ByVal strDatabaseName As String) As Boolean

        Dim SQLServer As SQLDMO.SQLServerClass
        Dim db As SQLDMO.Database

        RaiseEvent CurrentActivity("Retrieving Database Path")
        Try
            SQLServer = New SQLDMO.SQLServerClass
            SQLServer.Connect(strServerName, strUserName, strPassword)

            For Each db In SQLServer.Databases
                Console.WriteLine("Databasepath: " + db.Name + CRLF)
                If strDatabaseName <> db.Name Then
                    Console.WriteLine(db.PrimaryFilePath)
                    strDBPath = db.PrimaryFilePath
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception
            mstrErrorMessage = "DatabasePath:Error Retrieving Database " & strDatabaseName & " Path" & _
            CRLF & ex.Message
            Console.WriteLine("Database Path " & mstrErrorMessage)
            Return False
        Finally
            If SQLServer IsNot Nothing Then SQLServer.DisConnect()
            SQLServer = Nothing
            db = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ensures the data directory exists, then moves the new data file, and the log file if
    ''' present, into it. Files already there under the target names are first renamed with a
    ''' timestamp suffix so they are kept.
    ''' </summary>
    Private Function MoveFile() As Boolean
        Dim strDBPath As String
        Dim strSQLLogPath As String

        RaiseEvent CurrentActivity("Copying Database To SQL Directory")

        Try
            If Not My.Computer.FileSystem.DirectoryExists(mstrSQLPath) Then
                My.Computer.FileSystem.CreateDirectory(mstrSQLPath)
            End If
        Catch ex As Exception
            mstrErrorMessage = "MoveFile0:Failed To Check Existance Of Destination Path Of The Database" & _
                                CRLF & ex.Message
            Return False
        End Try

        Try
            strDBPath = constructFilename(mstrMDFFileName, ".mdf")
            strSQLLogPath = constructFilename(mstrLogFile, ".ldf")


            ' Without a new MDF on disk this fails, so the not-attached branch of
            ' InitialiseDatabase also needs NewMdf to point at an existing file.
            If File.Exists(mstrNewMDF) Then

                Try
                    ' One stamp serves both renames, so a kept data and log pair share the same
                    ' suffix; RenameFile takes a bare new name, so it stays in the same directory.
                    Dim curDateTimeString As String = Format(Now, "yyyy-MM-dd-HH-mm")
                    If File.Exists(strDBPath) Then
                        My.Computer.FileSystem.RenameFile(strDBPath, mstrMDFFileName & curDateTimeString & ".mdf")
                    End If

                    File.Move(mstrNewMDF, strDBPath)

                    If File.Exists(strSQLLogPath) Then
                        My.Computer.FileSystem.RenameFile(strSQLLogPath, mstrLogFile & curDateTimeString & ".ldf")
                    End If

                    ' The log is optional. If it is missing, the old log has already been renamed
                    ' away, so AttachDB finds no log and uses the single-file form.
                    If File.Exists(mstrNewLDF) Then
                        File.Move(mstrNewLDF, strSQLLogPath)
                    End If
                    Return True
                Catch ex As Exception
                    mstrErrorMessage = "MoveFile1:Failed To Move Database File" & _
                                        CRLF & ex.Message
                    Return False
                End Try

            Else
                mstrErrorMessage = "MoveFile2:Failed To Move Database File"
                Return False
            End If
        Catch ex As Exception
            mstrErrorMessage = "MoveFile3:Failed To Move Database File" & _
                                CRLF & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a backslash only when the directory lacks one, and appends the extension unless the
    ''' name already ends with it in any case. "C:\Data" with "App" gives "C:\Data\App.mdf";
    ''' "C:\Data\" with "App.MDF" gives "C:\Data\App.MDF". If building fails, it returns an empty
    ''' string.
    ''' </summary>
    Private Function constructFilename(ByVal strFileName As String,
                                       ByVal strExtension As String) As String
        Try
            Dim constructName As String

            If mstrSQLPath.EndsWith("\") Then
                constructName = mstrSQLPath & strFileName
            Else
                constructName = mstrSQLPath & "\" & strFileName
            End If

            If Not constructName.ToLower.EndsWith(strExtension.ToLower) Then
                constructName = constructName & strExtension
            End If
            Return constructName

        Catch ex As Exception
            mstrErrorMessage = "ConstructFileName:Unable To Construct Database Path" &
                    CRLF & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uses the bracketed two-file form when a log exists, otherwise the single-file form. Success
    ''' is judged by a fresh DatabaseFound check, not by the returned string, which is only logged
    ''' and added to the error text.
    ''' </summary>
    Private Function AttachDB() As Boolean

        Dim SqlServer As New SQLDMO.SQLServerClass
        Dim strAttachReturn As String
        Dim dbPath As String = constructFilename(mstrMDFFileName, ".mdf")
        Dim DbLogPath As String = constructFilename(mstrLogFile, ".ldf")

        RaiseEvent CurrentActivity("Attaching Database")
        Try
            SqlServer.Connect(mstrServerName, mstrUserName, mstrPassword)

            If File.Exists(DbLogPath) Then
                'You are going to specify the logfile separetly if it exists
                strAttachReturn = SqlServer.AttachDB(mstrDatabaseName, "[" & dbPath & "]" & _
                                                                        "[" & DbLogPath & "]")
            Else
                'But only want to specify the database file if the Log doesn't exist.
                '(hopefully the system will automatically attach the log file)
                strAttachReturn = SqlServer.AttachDBWithSingleFile(mstrDatabaseName, dbPath)
            End If

            ' In VB, comparing a String with Nothing treats Nothing as empty, so an empty return
            ' is not logged either.
            If strAttachReturn <> Nothing Then
                Console.WriteLine("strAttachReturn:" + strAttachReturn)
            End If

            ' DatabaseFound raises its own activity event and, if it throws, leaves its own error
            ' text, which the message below then replaces.
            If DatabaseFound() Then
                Return True
            Else
                mstrErrorMessage = "AttachDB:Database " & mstrDatabaseName & " not attached " & _
                CRLF & strAttachReturn
                Return False
            End If

        Catch ex As Exception
            Console.Write(ex.Message)
            mstrErrorMessage = "AttachDB:Failed To Attach The Database" &
                               CRLF & ex.Message
            Return False
        Finally
            SqlServer.DisConnect()
            SqlServer = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The attach runs only after the move succeeds; an exception here returns False without
    ''' setting ErrorMessage.
    ''' </summary>
    Private Function CopyFileAndAttachDB() As Boolean

        'We want to copy all the relevent files (mdf and ldf) and then attach
        'then and check each stage
        Try
            If MoveFile() Then
                Return (AttachDB())
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
