''' <summary>
''' Asks for a user name and password and logs the user on through clsUser.ValidateUser. A refused
''' log-on shows the reason and may be tried again; Cancel ends the program.
''' </summary>
Public Class frmLogOn
    Inherits Form

    Private txtUsername As New TextBox
    Private txtPassword As New TextBox
    Private lblMessage As New Label
    Private WithEvents btnOK As New Button
    Private btnCancel As New Button

    Public Sub New()

        Me.Text = mstrTitle
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(300, 150)

        Me.Controls.Add(New Label With {.Text = "User name", .Location = New Point(10, 15), .AutoSize = True})
        Me.Controls.Add(New Label With {.Text = "Password", .Location = New Point(10, 45), .AutoSize = True})
        txtUsername.SetBounds(100, 12, 190, 20)
        txtPassword.SetBounds(100, 42, 190, 20)
        ' Only the password box masks its input; the user name is shown as typed.
        txtPassword.UseSystemPasswordChar = True
        lblMessage.SetBounds(10, 72, 280, 36)
        lblMessage.ForeColor = Color.Red
        btnOK.Text = "Log On"
        btnOK.SetBounds(130, 115, 75, 25)
        btnCancel.Text = "Cancel"
        btnCancel.SetBounds(215, 115, 75, 25)
        ' This closes the dialog with Cancel without any handler of its own, when the form is
        ' shown modally.
        btnCancel.DialogResult = DialogResult.Cancel
        Me.Controls.AddRange(New Control() {txtUsername, txtPassword, lblMessage, btnOK, btnCancel})
        ' Enter runs the log-on and Escape acts as Cancel.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click

        ' The user name is trimmed but the password is kept as typed, so spaces in it count.
        mobjData.User.UserName = txtUsername.Text.Trim
        mobjData.User.Password = txtPassword.Text

        Try
            ' Only a validated user sets OK, which closes the modal dialog; a refusal leaves it
            ' open for another try.
            If mobjData.User.ValidateUser() Then
                Me.DialogResult = DialogResult.OK
            Else
                ' CurrentError gives the newest changed error text, or repeats the last one if
                ' none changed.
                lblMessage.Text = mobjData.CurrentError
                txtPassword.SelectAll()
                txtPassword.Focus()
            End If
        Catch ex As Exception
            ' An exception also leaves the dialog open.
            lblMessage.Text = ex.Message
        End Try

    End Sub

End Class
