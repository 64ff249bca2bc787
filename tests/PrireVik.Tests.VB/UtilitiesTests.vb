Imports System.IO
Imports System.Windows.Forms
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Usercontrol_Base
Imports PrireVik.MUT.UserControl_Utilities

''' <summary>
''' The utility screens (013) hosted in a window as the program hosts them: the report of the seed's
''' SIM4 meter (view, RTF save, print to the cups-pdf stand-in) and the load-database screen. The
''' screens' own dialogs are answered the way a user answers them.
''' </summary>
<Collection("SQL")>
Public Class UtilitiesTests
    Implements IDisposable

    Private ReadOnly mobjFixture As SqlServerFixture
    Private ReadOnly mstrFolder As String = Path.Combine(Path.GetTempPath(), "mut-utilities-" & Guid.NewGuid().ToString("N"))
    Private mfrmHost As Form
    Private ReadOnly mlstMessages As New List(Of String)

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
        Directory.CreateDirectory(mstrFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mfrmHost IsNot Nothing Then mfrmHost.Dispose()
        Directory.Delete(mstrFolder, True)
    End Sub

    ''' <summary>
    ''' Shows the screen in the main window's panel, its messages collected.
    ''' </summary>
    Private Function Host(Of T As ucBase)(ByVal ucScreen As T, ByVal objData As clsData) As T
        AddHandler ucScreen.ShowMessage, Sub(strMessage) mlstMessages.Add(strMessage)
        mfrmHost = ScreenHost.Host(objData, ucScreen)
        Application.DoEvents()
        Return ucScreen
    End Function

    Private Function Report() As ucReport
        Dim objData = MeterModelTests.LoggedOnData(mobjFixture)
        Assert.True(MeterModelTests.LoadMeter(objData, "0541", "0003"), objData.CurrentError)
        Return Host(New ucReport, objData)
    End Function

    ''' <summary>
    ''' Answers the next modal dialog: types strFileName into a file dialog's name box (when given)
    ''' and presses its accept button.
    ''' </summary>
    Private Shared Sub AnswerDialog(ByVal strFileName As String)
        Dim tmrDialog As New Timer With {.Interval = 200}
        AddHandler tmrDialog.Tick,
            Sub()
                Dim frmDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If frmDialog Is Nothing Then Exit Sub
                tmrDialog.Stop()
                If strFileName IsNot Nothing Then
                    AllControls(frmDialog).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = strFileName
                End If
                frmDialog.AcceptButton.PerformClick()
            End Sub
        tmrDialog.Start()
    End Sub

    Private Shared Function AllControls(ByVal ctlParent As Control) As IEnumerable(Of Control)
        Return ctlParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Opens the load-database screen and picks strFile in its file dialog.
    ''' </summary>
    Private Function PickDatabaseFile(ByVal strFile As String) As ucLoadDatabase
        Dim ucScreen = Host(New ucLoadDatabase, MeterModelTests.LoggedOnData(mobjFixture))
        File.WriteAllText(strFile, "mdf")
        AnswerDialog(strFile)
        Find(Of Button)(ucScreen, "btnOpenFileDialog").PerformClick()
        Return ucScreen
    End Function

    <Fact>
    Public Sub ReportShowsTheMetersIdentityDescriptionsAndSettings()
        Dim strText = Find(Of RichTextBox)(Report(), "rtfReport").Text

        Assert.Contains("Meter: SxM4x0xSIM4 twin-relay(SIM4-AB)-B01", strText)
        Assert.Contains("Hardware Description" & vbLf & vbTab & "SIM4 single-phase meter core" & vbLf & vbTab & "Optical port" & vbLf & vbTab & "Disconnect relay", strText)
        Assert.Contains("Software Description" & vbLf & vbTab & "Maximum Demand" & vbLf & vbTab & "kVArh", strText)
        Assert.Contains(vbTab & "Scheme ID: 1" & vbLf & vbTab & "Reverse Power Level(Active Only kWh): 10", strText)
        Assert.Contains(vbTab & "Energy Channel CH1: Enabled" & vbLf & vbTab & "Energy Channel CH2: Enabled", strText)
        Assert.Contains("Maximum Demand" & vbLf & vbTab & "MD Period: 15", strText)
        Assert.Contains(vbTab & "DST End Month: 10", strText)
    End Sub

    ''' <summary>
    ''' The operator's language is de-DE: Meter > Interrogate in the main window, then Tools > Report.
    ''' </summary>
    <Fact>
    Public Sub ReportHeadingsAreInTheUsersLanguageAfterInterrogate()
        Using objMeter As New MeterFixture
            Dim objData = LogOn(mobjFixture, "operator", "operator")
            objData.User.UserOptions.CommPort = objMeter.Port
            MUT.mdlMain.mobjData = objData
            mfrmHost = New MUT.frmMain
            mfrmHost.Show()
            Dim fnAnswered = AnswerMessageBox("OK")
            ClickMenu("Meter", "Interrogate")
            Assert.False(fnAnswered())
            ClickMenu("Tools", "Report")
        End Using

        Dim strText = Find(Of RichTextBox)(mfrmHost, "rtfReport").Text
        Assert.Contains(vbLf & "Maximalleistung" & vbLf & vbTab, strText)
    End Sub

    Private Sub ClickMenu(ByVal strMenu As String, ByVal strItem As String)
        Dim mnuMenu = mfrmHost.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).First(Function(m) m.Text.Replace("&", "") = strMenu)
        mnuMenu.DropDownItems.Cast(Of ToolStripItem).First(Function(m) m.Text.Replace("&", "") = strItem).PerformClick()
    End Sub

    <Fact>
    Public Sub SaveWritesAnRtfFileThatOpensWithTheSameText()
        Dim ucScreen = Report()
        Dim strFile = Path.Combine(mstrFolder, "report.rtf")

        AnswerDialog(strFile)
        ucScreen.tsMain.Items("tsbSave").PerformClick()

        Using rtfOpened As New RichTextBox
            rtfOpened.LoadFile(strFile)
            ' Mono's RTF writer ends the file with one more paragraph mark.
            Assert.Equal(Find(Of RichTextBox)(ucScreen, "rtfReport").Text.TrimEnd(), rtfOpened.Text.TrimEnd())
        End Using
        Assert.StartsWith("{\rtf1", File.ReadAllText(strFile))
        Assert.Contains("Save Complete", mlstMessages)
    End Sub

    ''' <summary>
    ''' Needs the printer stand-in running (stubs/printer/start.sh): the PDF lands in ~/PDF.
    ''' </summary>
    <Fact>
    Public Sub PrintSendsTheReportToThePrinter()
        Dim ucScreen = Report()
        Dim strPdfFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim astrBefore = If(Directory.Exists(strPdfFolder), Directory.GetFiles(strPdfFolder), {})

        AnswerDialog(Nothing)
        ucScreen.tsMain.Items("tsbPrint").PerformClick()

        Assert.Equal({"Starting Print Job", "Report Successfully Printed"}, mlstMessages)
        Dim strPdf As String = Nothing
        For intTry = 1 To 100
            strPdf = If(Directory.Exists(strPdfFolder), Directory.GetFiles(strPdfFolder).Except(astrBefore).FirstOrDefault(), Nothing)
            If strPdf IsNot Nothing AndAlso File.ReadAllText(strPdf).Contains("%%EOF") Then Exit For
            Threading.Thread.Sleep(300)
        Next
        Assert.NotNull(strPdf)
        Assert.Contains("/Type/Page/", File.ReadAllText(strPdf).Replace(" ", ""))
        File.Delete(strPdf)
    End Sub

    <Fact>
    Public Sub AFileWithAnotherNameIsRefused()
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "OTHER.mdf"))

        Assert.Equal({"Wrong Database File Selected. Please Reselect"}, mlstMessages)
        Assert.False(Find(Of Button)(ucScreen, "btnLoad").Enabled)
    End Sub

    <Fact>
    Public Sub AMissingLogFileBesideTheDatabaseIsReported()
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "MU_NET.mdf"))

        Find(Of Button)(ucScreen, "btnLoad").PerformClick()

        Assert.Equal({"Failed to Locate the LDF Log File. Please Ensure the MDF and LDF Files Are Located In the Same Directory"}, mlstMessages)
    End Sub

    <Fact>
    Public Sub TheDatabaseAndLogFilesAreCopiedBesideTheProgramsFolder()
        File.WriteAllText(Path.Combine(mstrFolder, "MU_NET_log.ldf"), "ldf")
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "MU_NET.mdf"))
        Dim strTarget = Path.GetDirectoryName(Path.GetDirectoryName(GetType(ucLoadDatabase).Assembly.Location))

        Find(Of Button)(ucScreen, "btnLoad").PerformClick()

        Assert.Equal({"Database Files Moved. Please Restart Application For Changes To Take Effect."}, mlstMessages)
        Assert.Equal("mdf", File.ReadAllText(Path.Combine(strTarget, "MU_NET.mdf")))
        Assert.Equal("ldf", File.ReadAllText(Path.Combine(strTarget, "MU_NET_log.ldf")))
        File.Delete(Path.Combine(strTarget, "MU_NET.mdf"))
        File.Delete(Path.Combine(strTarget, "MU_NET_log.ldf"))
        Assert.False(Find(Of Button)(ucScreen, "btnLoad").Enabled)
    End Sub

End Class
