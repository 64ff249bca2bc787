Imports System.Data.SqlClient
Imports System.IO
Imports PrireVik.Database.Attach_DB

''' <summary>
''' clsAttachDB on the SQL Server stand-in through the SQL-DMO stand-in. Each test attaches a
''' database of its own beside the fixture's MU_NET, from small files it builds in a folder of its own
''' (where ucLoadDatabase would copy a new database).
''' </summary>
<Collection("SQL")>
Public Class AttachDBTests

    Private ReadOnly mobjServer As SqlServerFixture
    Private ReadOnly mstrNewFolder As String
    Private ReadOnly mstrDataFolder As String

    Public Sub New(ByVal objServer As SqlServerFixture)
        mobjServer = objServer
        ' xUnit builds a new instance per test, so each test gets its own folder under the
        ' fixture's root. The "N" format gives 32 hex digits with no hyphens.
        mstrNewFolder = Path.Combine(objServer.Root, Guid.NewGuid().ToString("N"))
        ' The tests expect InitialiseDatabase to move attached files into this folder and
        ' DatabasePath to report it.
        mstrDataFolder = Path.Combine(objServer.Root, "DATA")
        Directory.CreateDirectory(mstrNewFolder)
    End Sub

    ''' <summary>Builds strName.mdf holding one row strMark, and an empty log, as new files.</summary>
    Private Sub MakeNewFiles(ByVal strName As String, ByVal strMark As String)
        ' Each statement is followed by GO, so the builder runs them as separate batches.
        Dim strScript = Path.Combine(mstrNewFolder, "make.sql")
        File.WriteAllText(strScript, "CREATE TABLE Mark (Text varchar(20))" & vbLf & "GO" & vbLf &
                          "INSERT INTO Mark VALUES ('" & strMark & "')" & vbLf & "GO" & vbLf)
        ' Runs SqlServer.dll under the repository's stubs folder with --build-mdf, passing the
        ' script and the target .mdf. Each path is quoted so that spaces do not split it.
        Dim objStart As New ProcessStartInfo("dotnet", """" & Path.Combine(SqlServerFixture.RepoRoot, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll") &
                                             """ --build-mdf """ & strScript & """ """ & Path.Combine(mstrNewFolder, strName & ".mdf") & """")
        objStart.UseShellExecute = False
        ' Waiting makes sure the .mdf exists before any attach in the calling test.
        Process.Start(objStart).WaitForExit()
        ' The log file is written with zero bytes.
        File.WriteAllText(Path.Combine(mstrNewFolder, strName & "_log.ldf"), "")
    End Sub

    ''' <summary>
    ''' Both the file names the server will use and the new files in the test folder follow one
    ''' pattern: strName.mdf and strName_log.ldf. Passing another password exercises the failure
    ''' path.
    ''' </summary>
    Private Function NewAttach(ByVal strName As String, Optional ByVal strPassword As String = SqlServerFixture.Password) As clsAttachDB
        Dim objAttach As New clsAttachDB
        objAttach.ServerName = mobjServer.Server
        objAttach.DatabaseUsername = "sa"
        objAttach.DatabasePassword = strPassword
        objAttach.DatabaseName = strName
        objAttach.MDFFilename = strName & ".mdf"
        objAttach.LogFile = strName & "_log.ldf"
        objAttach.NewMdf = Path.Combine(mstrNewFolder, strName & ".mdf")
        objAttach.NewLdf = Path.Combine(mstrNewFolder, strName & "_log.ldf")
        Return objAttach
    End Function

    Private Function Execute(ByVal strName As String, ByVal strSql As String, ParamArray arrValues() As Object) As Object
        ' Pooling is off so that closing at the end of Using really ends the server session;
        ' MasterSessionsEnded and the restore test depend on no session lingering.
        Using objConnection As New SqlConnection(mobjServer.ConnectionString(strName) & ";Pooling=false")
            Dim objCommand As New SqlCommand(strSql, objConnection)
            For intValue = 0 To arrValues.Length - 1
                ' Values bind by position as @p0, @p1 and so on. ExecuteScalar returns the first
                ' column of the first row, or Nothing when there are no rows.
                objCommand.Parameters.AddWithValue("@p" & intValue, arrValues(intValue))
            Next
            objConnection.Open()
            Return objCommand.ExecuteScalar()
        End Using
    End Function

    Private Function Mark(ByVal strName As String) As String
        Return CStr(Execute(strName, "SELECT Text FROM Mark"))
    End Function

    ''' <summary>Waits up to a second for the server to hold no session on master but the asking one.</summary>
    Private Function MasterSessionsEnded() As Boolean
        ' SpinUntil polls the count until it is zero or 1000 ms pass, and reports which happened.
        ' @@SPID excludes this query's own session, and db_name(dbid) keeps only sessions whose
        ' current database is master.
        Return Threading.SpinWait.SpinUntil(Function() CInt(Execute("master", "SELECT COUNT(*) FROM sysprocesses WHERE spid <> @@SPID AND db_name(dbid) = 'master'")) = 0, 1000)
    End Function

    <Fact>
    Public Sub InitialiseDatabaseFirstStartMovesTheNewFilesIntoTheDataFolderAndAttaches()
        MakeNewFiles("ATT_FIRST", "first")
        Dim objAttach = NewAttach("ATT_FIRST")
        Dim colActivities As New List(Of String)
        ' Every activity string raised during InitialiseDatabase is added to the list.
        AddHandler objAttach.CurrentActivity, AddressOf colActivities.Add

        Assert.True(objAttach.InitialiseDatabase(), objAttach.ErrorMessage)

        ' The new .mdf being gone shows the files were moved, not copied.
        Assert.False(File.Exists(objAttach.NewMdf))
        Assert.True(File.Exists(Path.Combine(mstrDataFolder, "ATT_FIRST.mdf")))
        Assert.True(File.Exists(Path.Combine(mstrDataFolder, "ATT_FIRST_log.ldf")))
        Assert.Equal("first", Mark("ATT_FIRST"))
        Assert.Contains("Attaching Database", colActivities)
    End Sub

    <Fact>
    Public Sub InitialiseDatabaseSecondStartHasNothingToDo()
        MakeNewFiles("ATT_SECOND", "second")
        Assert.True(NewAttach("ATT_SECOND").InitialiseDatabase())
        ' The snapshot of the data folder after the first start is compared after the second, so
        ' any archive or copy made by the second call would fail the test.
        Dim arrFiles = Directory.GetFiles(mstrDataFolder)

        Dim objAttach = NewAttach("ATT_SECOND")
        Assert.True(objAttach.InitialiseDatabase(), objAttach.ErrorMessage)

        ' Checks that a call with nothing to do still leaves no session open on master.
        Assert.True(MasterSessionsEnded())
        Assert.Equal(arrFiles, Directory.GetFiles(mstrDataFolder))
        Assert.Equal("second", Mark("ATT_SECOND"))
    End Sub

    <Fact>
    Public Sub InitialiseDatabaseWithANewMdfArchivesTheOldFilesAndAttachesTheNewOne()
        MakeNewFiles("ATT_NEW", "old")
        Assert.True(NewAttach("ATT_NEW").InitialiseDatabase())
        ' New files with the same names but a different row now sit in the new folder, as after a
        ' fresh database was copied in.
        MakeNewFiles("ATT_NEW", "new")

        Dim objAttach = NewAttach("ATT_NEW")
        Assert.True(objAttach.InitialiseDatabase(), objAttach.ErrorMessage)

        Assert.Equal("new", Mark("ATT_NEW"))
        Assert.False(File.Exists(objAttach.NewMdf))
        ' Each ? matches one character, so each old file must be renamed once to its own name plus
        ' four characters and four hyphen-separated pairs, then its extension.
        Assert.Single(Directory.GetFiles(mstrDataFolder, "ATT_NEW.mdf????-??-??-??-??.mdf"))
        Assert.Single(Directory.GetFiles(mstrDataFolder, "ATT_NEW_log.ldf????-??-??-??-??.ldf"))
    End Sub

    <Fact>
    Public Sub DatabasePathGivesTheServersDataFolder()
        Dim objAttach = NewAttach("MU_NET")
        Dim strPath As String = ""

        Assert.True(objAttach.DatabasePath(strPath, mobjServer.Server, "sa", SqlServerFixture.Password, "MU_NET"))
        ' TrimEnd drops a trailing separator, whichever kind, before comparing with the folder
        ' path.
        Assert.Equal(mstrDataFolder, strPath.TrimEnd("\"c, "/"c))

        Assert.False(objAttach.DatabasePath(strPath, mobjServer.Server, "sa", "wrong", "MU_NET"))
        Assert.StartsWith("DatabasePath:Error Retrieving Database MU_NET Path", objAttach.ErrorMessage)
        ' objAttach still names MU_NET here, and the overload taking the data folder returns True
        ' for it.
        Assert.True(objAttach.InitialiseDatabase(mstrDataFolder))
    End Sub

    <Fact>
    Public Sub UpdateDatabaseKillsTheDatabasesSessionsAndRestoresFromTheBackup()
        MakeNewFiles("ATT_UPDATE", "backed up")
        Assert.True(NewAttach("ATT_UPDATE").InitialiseDatabase())
        Dim strBackup = Path.Combine(mstrNewFolder, "ATT_UPDATE.bak")
        ' The backup runs from master into the test folder, and the row is then changed so that a
        ' successful restore is visible.
        Execute("master", "BACKUP DATABASE ATT_UPDATE TO DISK = @p0", strBackup)
        Execute("ATT_UPDATE", "UPDATE Mark SET Text = 'changed'")

        ' This session stays open on ATT_UPDATE across UpdateDatabase; afterwards a command on it
        ' must throw, which shows the update ended it.
        Using objSession As New SqlConnection(mobjServer.ConnectionString("ATT_UPDATE") & ";Pooling=false")
            objSession.Open()
            Dim objAttach = NewAttach("ATT_UPDATE")
            Assert.True(objAttach.UpdateDatabase(strBackup), objAttach.ErrorMessage)
            ' ThrowsAny passes for any exception type, derived types included.
            Assert.ThrowsAny(Of Exception)(Function() New SqlCommand("SELECT 1", objSession).ExecuteScalar())
        End Using

        Assert.True(MasterSessionsEnded())
        Assert.Equal("backed up", Mark("ATT_UPDATE"))
    End Sub

    <Fact>
    Public Sub FailuresLeaveTheirErrorMessage()
        ' With a wrong password, the first step fails and its message is left in ErrorMessage.
        Dim objAttach = NewAttach("ATT_FAIL", "wrong")
        Assert.False(objAttach.InitialiseDatabase())
        Assert.StartsWith("StartSQL:Unable To Start SQL Server Running", objAttach.ErrorMessage)

        objAttach = NewAttach("ATT_FAIL")
        ' With the right password but no files built for ATT_FAIL, the move step fails with this
        ' exact message.
        Assert.False(objAttach.InitialiseDatabase())
        Assert.Equal("MoveFile2:Failed To Move Database File", objAttach.ErrorMessage)

        Assert.False(objAttach.UpdateDatabase(Path.Combine(mstrNewFolder, "missing.bak")))
        ' A backup path that does not exist fails, and the message names the file.
        Assert.Contains("missing.bak", objAttach.ErrorMessage)
    End Sub

End Class
