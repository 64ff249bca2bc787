Imports System.Windows.Forms
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Usercontrol_Base
Imports PrireVik.MUT.Usercontrol_Users

''' <summary>
''' The User Options screen (ucUserOptions) and the base every screen shares (ucBase) in the
''' program's main window, on the SQL Server stand-in. Each test works on a user of its own (mu_...,
''' with the database's default options: port 1, baud rate Automatic, sign-on delay 50, always on top
''' and top-left anchoring off, sticky position on) and removes it again.
''' </summary>
<Collection("SQL")>
Public Class UserOptionsTests

    ''' <summary>
    ''' Every test in the "SQL" collection shares this fixture and its database, so each test uses a
    ''' user name of its own and deletes that user at the end.
    ''' </summary>
    Private ReadOnly mobjFixture As SqlServerFixture

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
    End Sub

    Private Function NewUser(ByVal strUser As String) As clsData
        ' The admin creates the user with password "pw". Logging on as the new user then gives a
        ' clsData that carries that user's options.
        AddUser(LogOn(mobjFixture, "admin", "admin"), strUser, "pw", 3, 3)
        Return LogOn(mobjFixture, strUser, "pw")
    End Function

    Private Function StoredOptions(ByVal objData As clsData) As DataRow
        ' The row is read from the database rather than from the in-memory UserOptions, so the
        ' asserts check what was actually stored.
        Return objData.SQL.FetchUserOptions(objData.User.UserName).Tables(0).Rows(0)
    End Function

    Private Shared Function Shown(ByVal ucScreen As ucUserOptions) As String()
        ' The order is port box, baud rate and sign-on delay, matching the default triple {"1",
        ' "Automatic", "50"}.
        Return {Find(Of TextBox)(ucScreen, "txtCommPort").Text, Find(Of ComboBox)(ucScreen, "cmbBaudRate").Text, Find(Of ComboBox)(ucScreen, "cmbSignOnDelay").Text}
    End Function

    Private Shared Sub ChangeOptions(ByVal ucScreen As ucUserOptions)
        ' Each value differs from its default, so a save or a revert shows up in all three
        ' controls.
        Find(Of TextBox)(ucScreen, "txtCommPort").Text = "4"
        Find(Of ComboBox)(ucScreen, "cmbBaudRate").SelectedItem = "9600"
        Find(Of ComboBox)(ucScreen, "cmbSignOnDelay").SelectedItem = "100"
    End Sub

    <Fact>
    Public Sub OptionsAreShownSavedAndSeenAgainAfterReopeningAndANewLogOn()
        Dim objData = NewUser("mu_opt")
        Dim ucScreen As New ucUserOptions
        Using frmHost = Host(objData, ucScreen)
            Assert.Equal({"1", "Automatic", "50"}, Shown(ucScreen))
            Assert.True(Find(Of TabPage)(ucScreen, "tabComms").Visible)
            ChangeOptions(ucScreen)
            Item(ucScreen, "tsMain", "tsbSave").PerformClick()
            Dim drStored = StoredOptions(objData)
            ' The stored columns hold numbers, so the shown "9600" is stored as 9600.
            Assert.Equal({4, 9600, 100}, {CInt(drStored("COMM Port")), CInt(drStored("Baud Rate")), CInt(drStored("Sign On Delay"))})
            ' ChangeOptions leaves these three flags alone, so the save must keep their defaults.
            Assert.Equal({False, False, True}, {CBool(drStored("Always On Top")), CBool(drStored("Use Top Left Anchoring")), CBool(drStored("Sticky Window Position"))})

            ' A fresh screen in the same window has to load the saved values, not the state of the
            ' discarded control.
            ucScreen = New ucUserOptions
            frmHost.ShowScreen(ucScreen)
            Assert.Equal({"4", "9600", "100"}, Shown(ucScreen))
        End Using

        ucScreen = New ucUserOptions
        ' A new log-on reads the options again, showing the save lasted beyond the first session's
        ' objects.
        Using frmHost = Host(LogOn(mobjFixture, "mu_opt", "pw"), ucScreen)
            Assert.Equal({"4", "9600", "100"}, Shown(ucScreen))
        End Using
        objData.SQL.DeleteUser("mu_opt")
    End Sub

    <Fact>
    Public Sub RevertBringsBackTheStoredOptions()
        Dim objData = NewUser("mu_revert")
        Dim ucScreen As New ucUserOptions
        Using frmHost = Host(objData, ucScreen)
            ChangeOptions(ucScreen)
            ' Revert has to restore both the shown values and the in-memory options.
            Item(ucScreen, "tsMain", "tsbRevert").PerformClick()
            Assert.Equal({"1", "Automatic", "50"}, Shown(ucScreen))
            ' The baud rate shown as "Automatic" is held as 99 in UserOptions.BaudRate.
            Assert.Equal({1, 99, 50}, {CInt(objData.User.UserOptions.CommPort), CInt(objData.User.UserOptions.BaudRate), objData.User.UserOptions.SignOnDelay})
            Assert.True(objData.User.UserOptions.StickyWindowPosition)
            ' Revert disables itself once nothing is left unsaved.
            Assert.False(Item(ucScreen, "tsMain", "tsbRevert").Enabled)
        End Using
        objData.SQL.DeleteUser("mu_revert")
    End Sub

    ''' <summary>
    ''' clsUser refuses to save options it holds as unmodified.
    ''' </summary>
    <Fact>
    Public Sub AFailedSaveIsNotReportedCompleteAndTheChangesStayUnsaved()
        Dim objData = NewUser("mu_fail")
        Dim colMessages As New List(Of String)
        Dim ucScreen As New ucUserOptions
        ' Every message the screen raises is collected in order, so Last is the newest one.
        AddHandler ucScreen.ShowMessage, AddressOf colMessages.Add
        Using frmHost = Host(objData, ucScreen)
            ChangeOptions(ucScreen)
            ' Modified is cleared after the edits so that it is false at the moment Save is
            ' clicked.
            objData.User.UserOptions.Modified = False
            Item(ucScreen, "tsMain", "tsbSave").PerformClick()
            Assert.Equal("Failed To Save User Options", colMessages.Last)
            Assert.DoesNotContain("Save Complete", colMessages)
            ' Revert staying enabled shows the edits are still pending, and the stored port is
            ' still the default 1.
            Assert.True(Item(ucScreen, "tsMain", "tsbRevert").Enabled)
            Assert.Equal(1, CInt(StoredOptions(objData)("COMM Port")))
        End Using
        objData.SQL.DeleteUser("mu_fail")
    End Sub

    <Fact>
    Public Sub CloseWithUnsavedChangesAsksAndSavesOnYes()
        Dim objData = NewUser("mu_close")
        Dim blnClosed As Boolean = False
        Dim ucScreen As New ucUserOptions
        ' The flag records that the screen raised CloseClick.
        AddHandler ucScreen.CloseClick, Sub() blnClosed = True
        Using frmHost = Host(objData, ucScreen)
            ChangeOptions(ucScreen)
            ' The answer is armed before the click. The returned function is asserted later to
            ' show the prompt really appeared.
            Dim fnAnswered = AnswerMessageBox("Yes")
            Item(ucScreen, "tsMain", "tsbClose").PerformClick()
            Assert.True(fnAnswered())
            Assert.True(blnClosed)
            ' Answering Yes saved the changes, so the stored port is now 4.
            Assert.Equal(4, CInt(StoredOptions(objData)("COMM Port")))
            ' A closed screen is no longer anywhere in the host window's control tree.
            Assert.Empty(frmHost.Controls.Find("ucUserOptions", True))
        End Using
        objData.SQL.DeleteUser("mu_close")
    End Sub

    <Fact>
    Public Sub CloseWithAFailedSaveKeepsTheScreenAndItsChanges()
        Dim objData = NewUser("mu_keep")
        Dim ucScreen As New ucUserOptions
        Using frmHost = Host(objData, ucScreen)
            ChangeOptions(ucScreen)
            objData.User.UserOptions.Modified = False
            Dim fnAnswered = AnswerMessageBox("Yes")
            Item(ucScreen, "tsMain", "tsbClose").PerformClick()
            Assert.True(fnAnswered())
            ' The failed save cancels the close: the screen is not disposed and the edits are
            ' still shown.
            Assert.False(ucScreen.IsDisposed)
            Assert.Equal({"4", "9600", "100"}, Shown(ucScreen))
        End Using
        objData.SQL.DeleteUser("mu_keep")
    End Sub

    ''' <summary>
    ''' With a meter loaded the user may save, so the base asks first.
    ''' </summary>
    <Fact>
    Public Sub CloseWithAMeterLoadedAsksAgainAfterAFailedSave()
        Dim objData = NewUser("mu_again")
        ' A nonzero CoreMeterID is how this test gives the session a loaded meter.
        objData.Meter.CoreMeterID = 1
        Dim ucScreen As New ucUserOptions
        Using frmHost = Host(objData, ucScreen)
            ChangeOptions(ucScreen)
            objData.User.UserOptions.Modified = False
            ' The default returns False, so the assert below fails unless the failure message
            ' armed a second answer.
            Dim fnAgain As Func(Of Boolean) = Function() False
            ' When the save-failure message is raised, a "No" is armed for the next box. fnAgain()
            ' being True therefore proves the base asked again after the failure.
            AddHandler ucScreen.ShowMessage, Sub() fnAgain = AnswerMessageBox("No")
            Dim fnAnswered = AnswerMessageBox("Yes")
            Item(ucScreen, "tsMain", "tsbClose").PerformClick()
            Assert.True(fnAnswered())
            Assert.True(fnAgain())
        End Using
        objData.SQL.DeleteUser("mu_again")
    End Sub

    ''' <summary>
    ''' A user of meter access level 1, who sees the flag password box and may type up to 8 characters.
    ''' </summary>
    <Fact>
    Public Sub AnUnfinishedFlagPasswordLeavesTheOtherChangesUnsaved()
        ' The last argument is 1 here rather than 3, giving the meter access level that shows the
        ' flag password box.
        AddUser(LogOn(mobjFixture, "admin", "admin"), "mu_flag", "pw", 3, 1)
        Dim objData = LogOn(mobjFixture, "mu_flag", "pw")
        Dim ucScreen As New ucUserOptions
        Using frmHost = Host(objData, ucScreen)
            ChangeOptions(ucScreen)
            ' A single character leaves the flag password unfinished, and Revert staying enabled
            ' shows the other edits are still pending.
            Find(Of TextBox)(ucScreen, "txtFlagPassword").Text = "A"
            Assert.True(Item(ucScreen, "tsMain", "tsbRevert").Enabled)
        End Using
        objData.SQL.DeleteUser("mu_flag")
    End Sub

    ''' <summary>
    ''' The seed's operator has the language de-DE, admin en-GB.
    ''' </summary>
    <Fact>
    Public Sub TextsComeFromTheDatabaseInTheUsersLanguage()
        ' One case per seed user. Each user's password equals the user name, as the LogOn call
        ' below passes objCase.User twice.
        For Each objCase In {New With {.User = "operator", .Save = "Speichern", .Port = "Schnittstelle", .NewUser = "Neu"},
                             New With {.User = "admin", .Save = "Save", .Port = "Communications Port", .NewUser = "New"}}
            Dim objData = LogOn(mobjFixture, objCase.User, objCase.User)
            Dim ucScreen As New ucUserOptions
            Using frmHost = Host(objData, ucScreen)
                Assert.Equal(objCase.Save, Item(ucScreen, "tsMain", "tsbSave").Text)
                Assert.Equal(objCase.Port, Find(Of Label)(ucScreen, "lblGuiCommsPort").Text)
                Dim ucUsers As New ucManageUsers
                ' A second screen shown in the same window must also take its texts from the
                ' logged-on user's language.
                frmHost.ShowScreen(ucUsers)
                Assert.Equal(objCase.NewUser, Item(ucUsers, "tsManageUsers", "tsbNewUser").Text)
            End Using
        Next
    End Sub

End Class
