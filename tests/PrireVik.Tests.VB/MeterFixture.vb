Imports System.IO

''' <summary>
''' Starts the meter stand-in (stubs/meter/meter.py) with its own image on a pseudo-terminal linked as
''' COM&lt;n&gt; in the test host's working directory, where Mono's SerialPort looks for that name. The
''' test host must run with LD_PRELOAD naming stubs/meter/ttyshim.so, which is built here when missing.
''' One stand-in per test, so every test starts from the image's memory.
''' </summary>
Public Class MeterFixture
    Implements IDisposable

    Private Shared mintNextPort As Integer = 1000 + (Process.GetCurrentProcess().Id Mod 800) * 10

    Public ReadOnly Port As Integer
    Private ReadOnly mstrImage As String = Path.GetTempFileName()
    Private ReadOnly mstrLog As String = Path.GetTempFileName()
    Private ReadOnly mobjProcess As Process

    ''' <summary>
    ''' strIdent replaces the image's identification; strArguments go to meter.py as they are.
    ''' </summary>
    Public Sub New(Optional ByVal strArguments As String = "", Optional ByVal strIdent As String = "")
        Dim strMeter = Path.Combine(SqlServerFixture.RepoRoot, "stubs", "meter")
        If Not File.Exists(Path.Combine(strMeter, "ttyshim.so")) Then
            Process.Start(New ProcessStartInfo("gcc", "-shared -fPIC -o ttyshim.so ttyshim.c -ldl") With {.WorkingDirectory = strMeter, .UseShellExecute = False}).WaitForExit()
        End If
        Dim strImage = File.ReadAllText(Path.Combine(strMeter, "meter.img"))
        If strIdent <> "" Then strImage = strImage.Replace("ident: /LGZ5SIM4001.B01", "ident: " & strIdent)
        File.WriteAllText(mstrImage, strImage)
        If Not (Environment.GetEnvironmentVariable("LD_PRELOAD") & "").Contains("ttyshim.so") Then
            Throw New InvalidOperationException("Run the tests with LD_PRELOAD=" & Path.Combine(strMeter, "ttyshim.so"))
        End If
        Do
            Port = Threading.Interlocked.Increment(mintNextPort)
        Loop While File.Exists(PortName)

        Dim objStart As New ProcessStartInfo("/bin/sh", "-c ""exec python3 '" & Path.Combine(strMeter, "meter.py") & "' --port " & PortName & _
            " --dir '" & Environment.CurrentDirectory & "' --image '" & mstrImage & "' --reaction-ms 20 " & strArguments & " 2>'" & mstrLog & "'""")
        objStart.UseShellExecute = False
        mobjProcess = Process.Start(objStart)
        For intTry = 1 To 100
            If File.Exists(PortName) Then Exit For
            Threading.Thread.Sleep(50)
        Next
    End Sub

    Public ReadOnly Property PortName As String
        Get
            Return "COM" & Port
        End Get
    End Property

    ''' <summary>
    ''' What the stand-in has logged so far: every telegram both ways, and its decisions.
    ''' </summary>
    Public ReadOnly Property Text As String
        Get
            Using objReader As New StreamReader(New FileStream(mstrLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Return objReader.ReadToEnd()
            End Using
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mobjProcess.HasExited Then mobjProcess.Kill()
        mobjProcess.WaitForExit()
        If File.Exists(PortName) Then File.Delete(PortName)
        File.Delete(mstrImage)
        File.Delete(mstrLog)
    End Sub

End Class
