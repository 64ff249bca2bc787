Imports System.Windows.Forms
Imports PrireVik.MUT
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Usercontrol_Base

''' <summary>
''' Hosts a screen as the program does: a clsData logged on as the program's start logs on, the main
''' window, and the screen shown in its panel by frmMain.ShowScreen. Buttons are clicked with
''' PerformClick; a message box a screen shows is answered by a timer that presses the named button.
''' </summary>
Public Module ScreenHost

    Public Function LogOn(ByVal objFixture As SqlServerFixture, ByVal strUser As String, ByVal strPassword As String) As clsData
        Dim objData = MeterModelTests.NewData(objFixture)
        objData.User.UserName = strUser
        objData.User.Password = strPassword
        Assert.True(objData.User.ValidateUser(), objData.CurrentError)
        objData.User.FetchUserOptions()
        Return objData
    End Function

    ''' <summary>
    ''' Adds a user through clsUser.SaveUser, as the Manage Users screen saves one.
    ''' </summary>
    Public Sub AddUser(ByVal objData As clsData, ByVal strUser As String, ByVal strPassword As String, ByVal intLevel As Integer, ByVal intAccessLevel As Integer)
        Assert.True(objData.User.SaveUser(strUser, strPassword, intLevel, intAccessLevel))
    End Sub

    ''' <summary>
    ''' The main window, shown, with the screen in its panel. Dispose it to close it without saving
    ''' the window's place for the user.
    ''' </summary>
    Public Function Host(ByVal objData As clsData, ByVal ucScreen As ucBase) As frmMain
        mdlMain.mobjData = objData
        Dim frmHost As New frmMain
        frmHost.Show()
        frmHost.ShowScreen(ucScreen)
        Return frmHost
    End Function

    Public Function Find(Of T As Control)(ByVal ctlParent As Control, ByVal strName As String) As T
        Return CType(ctlParent.Controls.Find(strName, True)(0), T)
    End Function

    Public Function Item(ByVal ctlParent As Control, ByVal strToolStrip As String, ByVal strItem As String) As ToolStripItem
        Return Find(Of ToolStrip)(ctlParent, strToolStrip).Items(strItem)
    End Function

    ''' <summary>
    ''' Makes the grid's row of the user the current one, as a click on it does.
    ''' </summary>
    Public Sub SelectUser(ByVal ucScreen As Control, ByVal strUser As String)
        Dim grdUsers = Find(Of DataGridView)(ucScreen, "grdUsers")
        grdUsers.CurrentCell = grdUsers.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("username").Value.ToString = strUser).Cells("username")
    End Sub

    ''' <summary>
    ''' Answers the next message box (Mono's MessageBoxForm) that has a button of that text by pressing
    ''' it. The function returned tells whether one was answered, and ends the waiting.
    ''' </summary>
    Public Function AnswerMessageBox(ByVal strButton As String) As Func(Of Boolean)
        Return Answer("MessageBoxForm", strButton, Nothing)
    End Function

    ''' <summary>
    ''' Answers the next file dialog (Mono's DialogForm) with the file name typed and the button of
    ''' that text pressed.
    ''' </summary>
    Public Function AnswerFileDialog(ByVal strFile As String, ByVal strButton As String) As Func(Of Boolean)
        Return Answer("DialogForm", strButton, Sub(frmDialog) Descendants(frmDialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = strFile)
    End Function

    Private Function Answer(ByVal strForm As String, ByVal strButton As String, ByVal objFill As Action(Of Form)) As Func(Of Boolean)
        Dim blnAnswered As Boolean = False
        Dim tmrAnswer As New Timer With {.Interval = 100}
        AddHandler tmrAnswer.Tick,
            Sub()
                Dim frmDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = strForm)
                If frmDialog Is Nothing Then Exit Sub
                Dim btnAnswer = Descendants(frmDialog).OfType(Of Button).FirstOrDefault(Function(b) b.Text = strButton)
                If btnAnswer Is Nothing Then Exit Sub
                tmrAnswer.Stop()
                blnAnswered = True
                If objFill IsNot Nothing Then objFill(frmDialog)
                btnAnswer.PerformClick()
            End Sub
        tmrAnswer.Start()
        Return Function()
                   tmrAnswer.Stop()
                   Return blnAnswered
               End Function
    End Function

    Private Function Descendants(ByVal ctlParent As Control) As IEnumerable(Of Control)
        Return ctlParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

End Module
