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

        mnuMain.Items.Add(New ToolStripMenuItem("&File", Nothing, mnuOpen, mnuSave, New ToolStripSeparator, mnuExit))
        stsMain.Items.Add(lblStatus)
        lblStatus.Text = mobjData.User.UserName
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

End Class
