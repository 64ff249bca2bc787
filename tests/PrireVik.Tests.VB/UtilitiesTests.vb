Imports System.IO
Imports System.Windows.Forms
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Usercontrol_Base
Imports PrireVik.MUT.UserControl_Utilities

''' <summary>
''' The utility screens hosted in a window as the program hosts them: the report of the seed's
''' SIM4 meter (view, RTF save, print to the cups-pdf stand-in) and the load-database screen. The
''' screens' own dialogs are answered the way a user answers them.
''' </summary>
<Collection("SQL")>
Public Class UtilitiesTests
    Implements IDisposable

    Private ReadOnly mobjFixture As SqlServerFixture
    ''' <summary>
    ''' The GUID in "N" format is 32 hex digits without hyphens, so each instance gets its own
    ''' folder and files written by different tests never clash.
    ''' </summary>
    Private ReadOnly mstrFolder As String = Path.Combine(Path.GetTempPath(), "mut-utilities-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This holds the window of the current test, set by Host or by the main-window test, and is
    ''' disposed in Dispose.
    ''' </summary>
    Private mfrmHost As Form
    ''' <summary>
    ''' Asserts compare the whole list, so any unexpected extra message fails a test.
    ''' </summary>
    Private ReadOnly mlstMessages As New List(Of String)

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
        ' The folder is created per instance, so each test starts with an empty one.
        Directory.CreateDirectory(mstrFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' mfrmHost is Nothing when a test never showed a window.
        If mfrmHost IsNot Nothing Then mfrmHost.Dispose()
        ' The recursive delete removes every file the test wrote into the folder.
        Directory.Delete(mstrFolder, True)
    End Sub

    ''' <summary>
    ''' Shows the screen in the main window's panel, its messages collected.
    ''' </summary>
    Private Function Host(Of T As ucBase)(ByVal ucScreen As T, ByVal objData As clsData) As T
        ' The handler is attached before hosting, so messages raised while the screen loads are
        ' caught too; the startup-file test depends on this.
        AddHandler ucScreen.ShowMessage, Sub(strMessage) mlstMessages.Add(strMessage)
        mfrmHost = ScreenHost.Host(objData, ucScreen)
        ' Processes queued window messages so the screen has finished showing before the test
        ' inspects it.
        Application.DoEvents()
        Return ucScreen
    End Function

    ''' <summary>
    ''' The report of the loaded meter, after objChange (when given) has changed its data.
    ''' </summary>
    Private Function Report(Optional ByVal objChange As Action(Of clsData) = Nothing) As ucReport
        Dim objData = MeterModelTests.LoggedOnData(mobjFixture)
        ' CurrentError is passed as the assert message, so a failed load shows its reason.
        Assert.True(MeterModelTests.LoadMeter(objData, "0541", "0003"), objData.CurrentError)
        ' The change is applied after loading and before hosting, so the report is built from the
        ' changed data.
        If objChange IsNot Nothing Then objChange(objData)
        Return Host(New ucReport, objData)
    End Function

    ''' <summary>
    ''' The report text in FRAM view, switched to by the mode button a right-click shows.
    ''' </summary>
    Private Shared Function FramText(ByVal ucScreen As ucReport) As String
        Dim cmdMode = Find(Of Button)(ucScreen, "cmdMode")
        ' Button.PerformClick does nothing unless the button can be selected, which needs it
        ' visible.
        cmdMode.Show()
        cmdMode.PerformClick()
        Return Find(Of RichTextBox)(ucScreen, "rtfReport").Text
    End Function

    ''' <summary>
    ''' A security right the user has set is reported (ConfigureData), with the alias given.
    ''' </summary>
    Private Shared Sub SetSecurity(ByVal objData As clsData, ByVal strAlias As String)
        With objData.Categories("Security").Attributes("ALR1_ConfigureRateSwitching")
            .AliasName = strAlias
            .Detail.ConfigureData = True
        End With
    End Sub

    ''' <summary>
    ''' Answers the next modal dialog: types strFileName into a file dialog's name box (when given)
    ''' and presses its accept button.
    ''' </summary>
    Private Shared Sub AnswerDialog(ByVal strFileName As String)
        ' This is the Windows Forms Timer, whose Tick runs on the UI thread while a modal dialog's
        ' loop runs. It must therefore be started before the click that opens the dialog, and it
        ' polls every 200 ms.
        Dim tmrDialog As New Timer With {.Interval = 200}
        AddHandler tmrDialog.Tick,
            Sub()
                Dim frmDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
                ' No dialog is open yet, so the timer keeps polling.
                If frmDialog Is Nothing Then Exit Sub
                ' Stopping first makes sure the dialog is answered only once.
                tmrDialog.Stop()
                If strFileName IsNot Nothing Then
                    ' The name box is taken to be the first control whose type is exactly ComboBox
                    ' (subclasses excluded) with the editable DropDown style. First throws if the
                    ' dialog has no such box.
                    AllControls(frmDialog).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = strFileName
                End If
                frmDialog.AcceptButton.PerformClick()
            End Sub
        tmrDialog.Start()
    End Sub

    Private Shared Function AllControls(ByVal ctlParent As Control) As IEnumerable(Of Control)
        ' Walks the tree depth first, recursively, giving each parent before its children.
        Return ctlParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Opens the load-database screen and picks strFile in its file dialog.
    ''' </summary>
    Private Function PickDatabaseFile(ByVal strFile As String) As ucLoadDatabase
        Dim ucScreen = Host(New ucLoadDatabase, MeterModelTests.LoggedOnData(mobjFixture))
        ' The content "mdf" is what the copy tests later expect to find at the target.
        File.WriteAllText(strFile, "mdf")
        ' The answer is armed before the click that opens the dialog.
        AnswerDialog(strFile)
        Find(Of Button)(ucScreen, "btnOpenFileDialog").PerformClick()
        Return ucScreen
    End Function

    <Fact>
    Public Sub ReportShowsTheMetersIdentityDescriptionsAndSettings()
        Dim strText = Find(Of RichTextBox)(Report(), "rtfReport").Text

        Assert.Contains("Meter: SxM4x0xSIM4 twin-relay(SIM4-AB)-B01", strText)
        ' Entries under a heading follow on lines joined by vbLf, each indented by one tab.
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
            ' The session is placed in mdlMain before frmMain is created.
            MUT.mdlMain.mobjData = objData
            mfrmHost = New MUT.frmMain
            mfrmHost.Show()
            Dim fnAnswered = AnswerMessageBox("OK")
            ClickMenu("Meter", "Interrogate")
            ' False means Interrogate raised no message box for the armed "OK" to answer.
            Assert.False(fnAnswered())
            ClickMenu("Tools", "Report")
        End Using

        ' The report was shown inside the main window, so the whole window is searched for it.
        Dim strText = Find(Of RichTextBox)(mfrmHost, "rtfReport").Text
        ' The vbLf before the heading and vbLf plus tab after it show a heading line followed by
        ' an indented entry.
        Assert.Contains(vbLf & "Maximalleistung" & vbLf & vbTab, strText)
    End Sub

    <Fact>
    Public Sub TextWithBackslashesBracesAndOtherLettersIsShownAsItIs()
        ' Backslashes and braces are special in RTF, and Ä and Ω lie outside ASCII.
        Dim ucScreen = Report(Sub(objData) objData.Meter.HardwareDescription = "Zähler Ω {L1\L2}")

        Assert.Contains(vbTab & "Zähler Ω {L1\L2}" & vbLf, Find(Of RichTextBox)(ucScreen, "rtfReport").Text)
    End Sub

    <Fact>
    Public Sub ASecurityAliasWithoutATranslationShowsItsPrefixOnce()
        ' The alias is the attribute's own name, for which there is no translation.
        Dim ucScreen = Report(Sub(objData) SetSecurity(objData, "ALR1_ConfigureRateSwitching"))

        Assert.Contains(vbTab & "ALR1_ConfigureRateSwitching: ", Find(Of RichTextBox)(ucScreen, "rtfReport").Text)
    End Sub

    <Fact>
    Public Sub FramViewShowsASecurityAliasWithoutUnderscore()
        Dim ucScreen = Report(Sub(objData) SetSecurity(objData, "Access Password"))

        Assert.Contains(": (Access Password)", FramText(ucScreen))
        ' No message at all means the FRAM switch raised no error.
        Assert.Empty(mlstMessages)
    End Sub

    <Fact>
    Public Sub FramViewShowsLongFramTextWhole()
        ' 40 hex digits, which is 20 bytes.
        Const FRAMValue As String = "000102030405060708090A0B0C0D0E0F10111213"
        Dim ucScreen = Report(Sub(objData) objData.Categories("System Options").Attributes("Scheme ID").FRAMValue = FRAMValue)

        ' Removing vbLf plus tab joins the wrapped continuation lines, so the value must appear
        ' unbroken after the "Byte 0x0300 0x" prefix.
        Assert.Contains("Byte 0x0300 0x" & FRAMValue & vbLf & ": (Scheme ID)", FramText(ucScreen).Replace(vbLf & vbTab, ""))
    End Sub

    <Fact>
    Public Sub AReportThatCannotBeBuiltIsReported()
        ' The unit suffix in "5 (s)" stops the report from being built, and the failure must be
        ' the only message.
        Report(Sub(objData) objData.Categories("Displays").Attributes("Display Scroll Time").Value = "5 (s)")

        Assert.Equal({"Failed To Build Report"}, mlstMessages)
    End Sub

    Private Sub ClickMenu(ByVal strMenu As String, ByVal strItem As String)
        ' Ampersands are removed because they mark access keys in menu texts. First throws if the
        ' menu or the item is missing.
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
            ' LoadFile with only a path reads the file as RTF and throws if it is not RTF.
            rtfOpened.LoadFile(strFile)
            ' Mono's RTF writer ends the file with one more paragraph mark.
            Assert.Equal(Find(Of RichTextBox)(ucScreen, "rtfReport").Text.TrimEnd(), rtfOpened.Text.TrimEnd())
        End Using
        ' The raw file must begin with the RTF header, not plain text.
        Assert.StartsWith("{\rtf1", File.ReadAllText(strFile))
        Assert.Contains("Save Complete", mlstMessages)
    End Sub

    <Fact>
    Public Sub SavingToALockedFileIsReported()
        Dim ucScreen = Report()
        Dim strFile = Path.Combine(mstrFolder, "report.rtf")

        ' FileShare.None keeps the file locked while Save runs, so the screen's write fails.
        Using objLock As New FileStream(strFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            AnswerDialog(strFile)
            ' The result is called but not asserted, so the test passes whether or not a message
            ' box appears.
            Dim fnReplaced = AnswerMessageBox("OK")
            ucScreen.tsMain.Items("tsbSave").PerformClick()
            fnReplaced()
        End Using

        Assert.Equal({"Failed To Save Report"}, mlstMessages)
    End Sub

    ''' <summary>
    ''' Needs the printer stand-in running (stubs/printer/start.sh): the PDF lands in ~/PDF.
    ''' </summary>
    <Fact>
    Public Sub PrintSendsTheReportToThePrinter()
        Dim ucScreen = Report()
        Dim strPdfFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' Existing PDFs are recorded so the new one can be found by difference.
        Dim astrBefore = If(Directory.Exists(strPdfFolder), Directory.GetFiles(strPdfFolder), {})

        ' Nothing means the print dialog gets no typed name and is only accepted.
        AnswerDialog(Nothing)
        ucScreen.tsMain.Items("tsbPrint").PerformClick()

        Assert.Equal({"Starting Print Job", "Report Successfully Printed"}, mlstMessages)
        Dim strPdf As String = Nothing
        ' Polls up to 100 times 300 ms, 30 s in all, until a new file holds "%%EOF", the marker
        ' that ends a PDF.
        For intTry = 1 To 100
            strPdf = If(Directory.Exists(strPdfFolder), Directory.GetFiles(strPdfFolder).Except(astrBefore).FirstOrDefault(), Nothing)
            If strPdf IsNot Nothing AndAlso File.ReadAllText(strPdf).Contains("%%EOF") Then Exit For
            Threading.Thread.Sleep(300)
        Next
        Assert.NotNull(strPdf)
        ' Spaces are removed so spacing does not matter, and the trailing "/" keeps "/Type/Pages"
        ' from matching.
        Assert.Contains("/Type/Page/", File.ReadAllText(strPdf).Replace(" ", ""))
        File.Delete(strPdf)
    End Sub

    <Fact>
    Public Sub AFileWithAnotherNameIsRefused()
        ' Any name other than the configured MU_NET.mdf is refused.
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "OTHER.mdf"))

        Assert.Equal({"Wrong Database File Selected. Please Reselect"}, mlstMessages)
        Assert.False(Find(Of Button)(ucScreen, "btnLoad").Enabled)
    End Sub

    <Fact>
    Public Sub AMissingLogFileBesideTheDatabaseIsReported()
        ' No MU_NET_log.ldf is written beside it, which is what this test needs.
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "MU_NET.mdf"))

        Find(Of Button)(ucScreen, "btnLoad").PerformClick()

        Assert.Equal({"Failed to Locate the LDF Log File. Please Ensure the MDF and LDF Files Are Located In the Same Directory"}, mlstMessages)
    End Sub

    <Fact>
    Public Sub TheDatabaseAndLogFilesAreCopiedBesideTheProgramsFolder()
        File.WriteAllText(Path.Combine(mstrFolder, "MU_NET_log.ldf"), "ldf")
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "MU_NET.mdf"))
        ' The target is the parent of the folder holding the assembly that defines ucLoadDatabase.
        Dim strTarget = Path.GetDirectoryName(Path.GetDirectoryName(GetType(ucLoadDatabase).Assembly.Location))

        Find(Of Button)(ucScreen, "btnLoad").PerformClick()

        Assert.Equal({"Database Files Moved. Please Restart Application For Changes To Take Effect."}, mlstMessages)
        Assert.Equal("mdf", File.ReadAllText(Path.Combine(strTarget, "MU_NET.mdf")))
        Assert.Equal("ldf", File.ReadAllText(Path.Combine(strTarget, "MU_NET_log.ldf")))
        ' The copies land outside the temp folder, so they are deleted here.
        File.Delete(Path.Combine(strTarget, "MU_NET.mdf"))
        File.Delete(Path.Combine(strTarget, "MU_NET_log.ldf"))
        ' After a successful load, Load is disabled again.
        Assert.False(Find(Of Button)(ucScreen, "btnLoad").Enabled)
    End Sub

    <Fact>
    Public Sub TheConfiguredFileInOtherLetterCaseIsAccepted()
        ' MU_NET.mdf in lower case is accepted: no message is raised and Load is enabled.
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "mu_net.mdf"))

        Assert.Empty(mlstMessages)
        Assert.True(Find(Of Button)(ucScreen, "btnLoad").Enabled)
    End Sub

    <Fact>
    Public Sub LoadCopiesTheFilePickedNotAPathTypedAfterwards()
        File.WriteAllText(Path.Combine(mstrFolder, "MU_NET_log.ldf"), "ldf")
        File.WriteAllText(Path.Combine(mstrFolder, "OTHER.mdf"), "other")
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "MU_NET.mdf"))
        Dim strTarget = Path.GetDirectoryName(Path.GetDirectoryName(GetType(ucLoadDatabase).Assembly.Location))

        ' The path typed after the pick must be ignored. The copy reads "mdf", not "other".
        Find(Of TextBox)(ucScreen, "txtFilePathName").Text = Path.Combine(mstrFolder, "OTHER.mdf")
        Find(Of Button)(ucScreen, "btnLoad").PerformClick()

        Dim strCopied = File.ReadAllText(Path.Combine(strTarget, "MU_NET.mdf"))
        ' The copy is read first and the assert comes after the deletes, so the files are removed
        ' even if the assert fails.
        File.Delete(Path.Combine(strTarget, "MU_NET.mdf"))
        File.Delete(Path.Combine(strTarget, "MU_NET_log.ldf"))
        Assert.Equal("mdf", strCopied)
    End Sub

    <Fact>
    Public Sub AFailedCopyIsReported()
        File.WriteAllText(Path.Combine(mstrFolder, "MU_NET_log.ldf"), "ldf")
        Dim ucScreen = PickDatabaseFile(Path.Combine(mstrFolder, "MU_NET.mdf"))
        Dim strTarget = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(GetType(ucLoadDatabase).Assembly.Location)), "MU_NET.mdf")

        ' The lock on the target makes the copy fail and is released before the delete below.
        Using objLock As New FileStream(strTarget, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Find(Of Button)(ucScreen, "btnLoad").PerformClick()
        End Using
        File.Delete(strTarget)

        Assert.Equal({"Failed to Copy the Database Files. Please Retry."}, mlstMessages)
    End Sub

    <Fact>
    Public Sub AStartupFileOfAnotherLayoutIsReportedAndLeftUnlocked()
        Dim objData = MeterModelTests.LoggedOnData(mobjFixture)
        Dim strStartup = Path.Combine(mstrFolder, "startup.xml")
        ' The element layout differs from the one the screen expects.
        File.WriteAllText(strStartup, "<splash><title>MUT</title><database><mdf>MU_NET.mdf</mdf></database></splash>")
        Dim strFolder = Environment.CurrentDirectory

        ' The screen is hosted while the current directory is the folder holding startup.xml.
        ' Finally restores the directory even if hosting throws.
        Environment.CurrentDirectory = mstrFolder
        Try
            Host(New ucLoadDatabase, objData)
        Finally
            Environment.CurrentDirectory = strFolder
        End Try

        ' Opening with FileShare.None throws if the screen left a handle open on the file.
        File.Open(strStartup, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        Assert.Equal({"Failed to Read the Database File Names From the Startup File"}, mlstMessages)
    End Sub

End Class
