Imports PrireVik.MUT.File_Services
Imports PrireVik.MUT.Meter

''' <summary>
''' The program's main window. It takes its place from the user's saved form values and saves it
''' again on closing; its File menu opens and saves meter files: .muc, and .cbm config files, whose
''' extension puts the data in config mode.
''' </summary>
Public Class frmMain
    Inherits Form

    Private Const FileFilter As String = "Meter files (*.muc)|*.muc|Config files (*.cbm)|*.cbm"

    Private WithEvents mnuOpen As New ToolStripMenuItem("&Open...")
    Private WithEvents mnuSave As New ToolStripMenuItem("&Save...")
    Private WithEvents mnuExit As New ToolStripMenuItem("E&xit")
    Private lblStatus As New ToolStripStatusLabel

    Public Sub New()

        Dim mnuMain As New MenuStrip
        Dim stsMain As New StatusStrip

        Me.Text = mstrTitle
        Me.Size = New Size(1024, 720)
        Me.TopMost = mobjData.User.UserOptions.AlwaysOnTop

        If mobjData.User.FetchFormValues() Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(mobjData.User.FormValues.MainLeft, mobjData.User.FormValues.MainTop)
        End If

        Dim dsLanguage As DataSet = mobjData.User.FetchUserLanguage()
        If dsLanguage IsNot Nothing AndAlso dsLanguage.Tables(0).Rows.Count > 0 Then mobjData.Culture = dsLanguage.Tables(0).Rows(0)("Locale").ToString
        mobjCommunications.Data = mobjData

        mnuMain.Items.Add(New ToolStripMenuItem("&File", Nothing, mnuOpen, mnuSave, New ToolStripSeparator, mnuExit))
        mnuMain.Items.Add(New ToolStripMenuItem("&Meter", Nothing, mnuInterrogate, mnuConfigure, mnuCompare, mnuBillingReadOut))
        mnuMain.Items.Add(New ToolStripMenuItem("&Tools", Nothing, mnuManageUsers, mnuUserOptions, mnuReport, mnuLoadDatabase))
        stsMain.Items.Add(lblStatus)
        stsMain.Items.Add(prgMeter)
        lblStatus.Text = mobjData.User.UserName
        pnlScreen.Dock = DockStyle.Fill
        Me.Controls.Add(pnlScreen)
        Me.Controls.Add(mnuMain)
        Me.Controls.Add(stsMain)
        Me.MainMenuStrip = mnuMain

    End Sub

    Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpen.Click

        Dim objFile As New clsFile

        Using dlgOpen As New OpenFileDialog
            dlgOpen.Filter = FileFilter
            If dlgOpen.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Cursor = Cursors.WaitCursor
            mobjData.ConfigMode = dlgOpen.FileName.EndsWith(".cbm")
            mobjData.Categories = New clsCategories
            If objFile.OpenFile(dlgOpen.FileName, mobjData) Then
                lblStatus.Text = dlgOpen.FileName & ": " & mobjData.Meter.Description
                TranslateCategories()
            Else
                lblStatus.Text = objFile.ErrorDescription
            End If
            Cursor = Cursors.Default
        End Using

    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSave.Click

        Dim objFile As New clsFile

        Using dlgSave As New SaveFileDialog
            dlgSave.Filter = FileFilter
            dlgSave.FilterIndex = If(mobjData.ConfigMode, 2, 1)
            If dlgSave.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            mobjData.ConfigMode = dlgSave.FileName.EndsWith(".cbm")
            If objFile.SaveFile(dlgSave.FileName, mobjData) Then
                lblStatus.Text = "Saved " & dlgSave.FileName
            Else
                lblStatus.Text = objFile.ErrorDescription
            End If
        End Using

    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

        mobjData.User.FormValues.MainLeft = Me.Left
        mobjData.User.FormValues.MainTop = Me.Top
        mobjData.User.FormValues.Modified = True
        Try
            mobjData.User.SaveFormValues()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

#Region "Meter"

    ' The Meter menu runs the meter jobs through one clsCommunications on the program's clsData,
    ' with the COM port and sign-on delay of the user's options.
    Private WithEvents mobjCommunications As New Communications.clsCommunications
    Private WithEvents mnuInterrogate As New ToolStripMenuItem("&Interrogate")
    Private WithEvents mnuConfigure As New ToolStripMenuItem("&Configure")
    Private WithEvents mnuCompare As New ToolStripMenuItem("Co&mpare")
    Private WithEvents mnuBillingReadOut As New ToolStripMenuItem("&Billing Read-Out")
    Private prgMeter As New ToolStripProgressBar

    ''' <summary>
    ''' Shows the job's progress in the status bar, and its error when it fails.
    ''' </summary>
    Private Function RunMeterJob(ByVal strJob As String, ByVal objJob As Func(Of Boolean)) As Boolean
        mobjCommunications.CommPort = mobjData.User.UserOptions.CommPort
        mobjCommunications.SignOnDelay = mobjData.User.UserOptions.SignOnDelay
        lblStatus.Text = strJob & "..."
        prgMeter.Value = 0
        Cursor = Cursors.WaitCursor
        RunMeterJob = objJob()
        Cursor = Cursors.Default
        prgMeter.Value = 0
        If RunMeterJob Then
            lblStatus.Text = strJob & ": " & mobjData.Meter.Description
        Else
            lblStatus.Text = strJob & " failed"
            MessageBox.Show(Me, mobjCommunications.ErrorDescription, strJob, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Function

    Private Sub mobjCommunications_Progress() Handles mobjCommunications.Progress
        prgMeter.Value = (prgMeter.Value + 1) Mod (prgMeter.Maximum + 1)
    End Sub

    ''' <summary>
    ''' Reads the meter afresh into the program's clsData.
    ''' </summary>
    Private Function Interrogate() As Boolean
        mobjData.ConfigMode = False
        mobjData.Categories = New clsCategories
        Interrogate = RunMeterJob("Interrogate", Function() mobjCommunications.InterrogateMeter())
        If Interrogate Then TranslateCategories()
    End Function

    ''' <summary>
    ''' Gives the loaded meter's categories their names in the user's language.
    ''' </summary>
    Private Sub TranslateCategories()
        Try
            mobjData.Categories.FetchCategoryTranslations()
        Catch ex As Exception
            lblStatus.Text = ex.Message
        End Try
    End Sub

    Private Sub mnuInterrogate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuInterrogate.Click
        Interrogate()
    End Sub

    Private Sub mnuConfigure_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuConfigure.Click
        RunMeterJob("Configure", Function() mobjCommunications.ConfigureMeter())
    End Sub

    ''' <summary>
    ''' Compare leaves a matching meter signed on for a write that follows; here nothing follows.
    ''' </summary>
    Private Sub mnuCompare_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCompare.Click
        If RunMeterJob("Compare", Function() mobjCommunications.Compare()) Then mobjCommunications.Flag.SignOff()
    End Sub

    Private Sub mnuBillingReadOut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBillingReadOut.Click
        Dim strBlock As String = ""
        If Not RunMeterJob("Billing Read-Out", Function() mobjCommunications.BillingReadOut(strBlock)) Then Exit Sub
        Using frmBlock As New Form With {.Text = "Billing Read-Out", .Size = New Size(480, 360), .StartPosition = FormStartPosition.CenterParent}
            Dim cmdClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            frmBlock.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 10), .Text = strBlock})
            frmBlock.Controls.Add(cmdClose)
            frmBlock.CancelButton = cmdClose
            frmBlock.ShowDialog(Me)
        End Using
    End Sub

#End Region

#Region "Tools"

    ' The Tools menu opens the screens (built on ucBase) in the window's panel, one at a time,
    ' through ShowScreen, in the user's language.
    Private WithEvents mnuManageUsers As New ToolStripMenuItem("Manage &Users")
    Private WithEvents mnuUserOptions As New ToolStripMenuItem("User &Options")
    Private WithEvents mnuReport As New ToolStripMenuItem("&Report")
    Private WithEvents mnuLoadDatabase As New ToolStripMenuItem("&Load Database")
    Private pnlScreen As New Panel

    Private Sub mnuManageUsers_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuManageUsers.Click
        ShowScreen(New Usercontrol_Users.ucManageUsers)
    End Sub

    Private Sub mnuUserOptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUserOptions.Click
        ShowScreen(New Usercontrol_Users.ucUserOptions)
    End Sub

    Private Sub mnuReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReport.Click
        ShowScreen(New UserControl_Utilities.ucReport)
    End Sub

    Private Sub mnuLoadDatabase_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLoadDatabase.Click
        ShowScreen(New UserControl_Utilities.ucLoadDatabase)
    End Sub

    ''' <summary>
    ''' Shows a new screen in the panel in place of the one shown: Data, Comms and Culture set and its
    ''' events handled, then Start(True). The screen removes itself on Close.
    ''' </summary>
    Public Sub ShowScreen(ByVal ucScreen As Usercontrol_Base.ucBase)
        pnlScreen.Controls.Clear()
        ucScreen.Data = mobjData
        ucScreen.Comms = mobjCommunications
        ucScreen.Culture = mobjData.Culture
        AddHandler ucScreen.ShowMessage, AddressOf Screen_ShowMessage
        AddHandler ucScreen.CloseClick, AddressOf Screen_CloseClick
        AddHandler ucScreen.TopMost, AddressOf ApplyUserOptions
        AddHandler ucScreen.RefreshGUI, AddressOf ApplyUserOptions
        AddHandler ucScreen.SaveClick, AddressOf ApplyUserOptions
        AddHandler ucScreen.FullDownload, AddressOf Screen_FullDownload
        AddHandler ucScreen.RecallClick, AddressOf Screen_RecallClick
        pnlScreen.Controls.Add(ucScreen)
        ApplyUserOptions()
        Cursor = Cursors.WaitCursor
        ucScreen.Start(True)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Applies the user's options to the window and to the screen shown, which is anchored top-left
    ''' or fills the panel. The meter jobs take the port and sign-on delay from them as they run.
    ''' </summary>
    Private Sub ApplyUserOptions()
        Me.TopMost = mobjData.User.UserOptions.AlwaysOnTop
        For Each ctlScreen As Control In pnlScreen.Controls
            ctlScreen.Dock = If(mobjData.User.UserOptions.UseTopLeftAnchoring, DockStyle.None, DockStyle.Fill)
        Next
    End Sub

    Private Sub Screen_ShowMessage(ByVal strMessage As String)
        lblStatus.Text = strMessage
    End Sub

    Private Sub Screen_CloseClick()
        lblStatus.Text = mobjData.User.UserName
    End Sub

    ''' <summary>
    ''' A screen's full download, and its recall, interrogates the meter as the Meter menu does.
    ''' </summary>
    Private Sub Screen_FullDownload(ByRef blnValid As Boolean)
        blnValid = Interrogate()
    End Sub

    Private Sub Screen_RecallClick()
        Interrogate()
    End Sub

#End Region

End Class
