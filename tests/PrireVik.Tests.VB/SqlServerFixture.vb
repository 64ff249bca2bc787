Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' Mono's Windows Forms takes one UI thread, and clsFlagBase pumps Application.DoEvents: run the tests one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free local port with a fresh data folder,
''' builds MU_NET.mdf from database/MU_NET.sql and attaches it. One server for all tests of the
''' "SQL" collection.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public Const Password As String = "MutTest1"
    Public Const Database As String = "MU_NET"
    ''' <summary>
    ''' Root is a new GUID-named folder under the temp path for each fixture instance, so test runs
    ''' never share data files; it holds the built MU_NET.mdf and the server's data, and Dispose
    ''' deletes it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "mut-sql-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Only the long-running server started with --port is kept here; the --build-mdf run is waited
    ''' on and then dropped.
    ''' </summary>
    Private ReadOnly mobjProcess As Process

    ''' <summary>
    ''' RepoRoot climbs from the folder of the test binaries through each parent until one holds
    ''' PrireVik.sln, so the stub server and the database script are found wherever the tests run
    ''' from.
    ''' </summary>
    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim strDir = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(strDir, "PrireVik.sln"))
                ' TrimEnd removes a trailing "/" first, because GetDirectoryName of a path ending
                ' in a separator gives back that same folder and the loop would never climb.
                strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
            Loop
            Return strDir
        End Get
    End Property

    Public ReadOnly Property Server As String
        Get
            ' SqlClient reads "host,port" in Data Source as a TCP address with that port.
            Return "127.0.0.1," & Port
        End Get
    End Property

    Public Sub New()
        Dim strServer = Path.Combine(RepoRoot, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll")
        ' Port 0 makes the OS pick a free loopback port; the listener is stopped at once so the
        ' server process can bind that port.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Port = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        Directory.CreateDirectory(Root)
        ' WaitForExit makes sure MU_NET.mdf is fully built in Root before the server starts and
        ' sp_attach_db points at it.
        RunServer(strServer, "--build-mdf """ & Path.Combine(RepoRoot, "database", "MU_NET.sql") & """ """ & Path.Combine(Root, "MU_NET.mdf") & """").WaitForExit()
        mobjProcess = RunServer(strServer, "--port " & Port & " --root """ & Root & """ --password " & Password)
        ' Polls up to 100 times with 100 ms pauses, about ten seconds, until a TCP connect
        ' succeeds. If none does, the loop just ends and the attach below fails.
        For intTry = 1 To 100
            Try
                Using objClient As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' The attach runs against master, because MU_NET cannot be opened by name until it has
        ' been attached.
        Using objCommand As New SqlCommand("sp_attach_db", New SqlConnection(ConnectionString("master")))
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.Parameters.AddWithValue("@dbname", Database)
            objCommand.Parameters.AddWithValue("@filename1", Path.Combine(Root, "MU_NET.mdf"))
            objCommand.Connection.Open()
            objCommand.ExecuteNonQuery()
            objCommand.Connection.Close()
        End Using
    End Sub

    Public Function ConnectionString(Optional ByVal strDatabase As String = Database) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & strDatabase & ";User ID=sa;Password=" & Password
    End Function

    Private Shared Function RunServer(ByVal strServer As String, ByVal strArguments As String) As Process
        Dim objStart As New ProcessStartInfo("dotnet", """" & strServer & """ " & strArguments)
        objStart.UseShellExecute = False
        Return Process.Start(objStart)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections are closed before the server is killed and Root is deleted, so no
        ' open connection outlives the server.
        SqlConnection.ClearAllPools()
        If Not mobjProcess.HasExited Then mobjProcess.Kill()
        mobjProcess.WaitForExit()
        Directory.Delete(Root, True)
    End Sub

End Class

<CollectionDefinition("SQL")>
Public Class SqlCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
