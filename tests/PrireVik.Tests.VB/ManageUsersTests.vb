Imports System.IO
Imports System.Windows.Forms
Imports PrireVik.MUT.Usercontrol_Users

''' <summary>
''' The Manage Users screen (ucManageUsers) in the program's main window, on the SQL Server
''' stand-in. Users a test adds are named mu_... and removed again, so the seed users stay as they are.
''' </summary>
<Collection("SQL")>
Public Class ManageUsersTests

    ''' <summary>
    ''' The "SQL" collection shares one SqlServerFixture, and xUnit does not run tests of one
    ''' collection in parallel. That is why each test cleans up its mu_ users itself.
    ''' </summary>
    Private ReadOnly mobjFixture As SqlServerFixture

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
    End Sub

    <Fact>
    Public Sub UsersAreListedWithTheirLevelsAndThePasswordsHidden()
        Dim objData = LogOn(mobjFixture, "admin", "admin")
        Dim ucScreen As New ucManageUsers
        Using frmHost = Host(objData, ucScreen)
            Dim grdUsers = Find(Of DataGridView)(ucScreen, "grdUsers")
            ' FetchUsers(False) gives the stored order, and the grid must list the same user names
            ' in that same order.
            Dim colStored = objData.SQL.FetchUsers(False).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("username").ToString)
            Assert.Equal(colStored, grdUsers.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("username").Value.ToString))
            Assert.Contains("operator", colStored)
            Assert.Equal({"Level 3", "Meter Access Level 1"}, {grdUsers.Rows(0).Cells("levelname").Value, grdUsers.Rows(0).Cells("MeterAccessDesc").Value})
            ' The password and creation date are in the grid's data but must stay hidden.
            Assert.False(grdUsers.Columns("password").Visible)
            Assert.False(grdUsers.Columns("creationdate").Visible)
            Assert.Equal("User Level", grdUsers.Columns("levelname").HeaderText)
        End Using
    End Sub

    <Fact>
    Public Sub TheFirstRowsLevelsShowInTheBoxesOnOpening()
        Dim ucScreen As New ucManageUsers
        Using frmHost = Host(LogOn(mobjFixture, "admin", "admin"), ucScreen)
            Dim grdUsers = Find(Of DataGridView)(ucScreen, "grdUsers")
            Assert.Equal({grdUsers.Rows(0).Cells("levelname").Value, grdUsers.Rows(0).Cells("MeterAccessDesc").Value},
                         {Find(Of ComboBox)(ucScreen, "cmbLevel").Text, Find(Of ComboBox)(ucScreen, "cmbAccessLevel").Text})
        End Using
    End Sub

    <Fact>
    Public Sub ANewUserIsSavedAndCanLogOn()
        Dim objData = LogOn(mobjFixture, "admin", "admin")
        Dim ucScreen As New ucManageUsers
        Using frmHost = Host(objData, ucScreen)
            Item(ucScreen, "tsManageUsers", "tsbNewUser").PerformClick()
            Find(Of TextBox)(ucScreen, "txtUsername").Text = "mu_new"
            Find(Of TextBox)(ucScreen, "txtPassword").Text = "Pass 1"
            Find(Of TextBox)(ucScreen, "txtConfirm").Text = "Pass 1"
            Find(Of ComboBox)(ucScreen, "cmbLevel").SelectedIndex = 1
            Find(Of ComboBox)(ucScreen, "cmbAccessLevel").SelectedIndex = 2
            Item(ucScreen, "tsManageUsers", "tsbSave").PerformClick()
            Assert.Contains("mu_new", Find(Of DataGridView)(ucScreen, "grdUsers").Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("username").Value.ToString))
        End Using

        ' Logging on as the new user proves that the password was saved in a form ValidateUser
        ' accepts.
        Dim objNew = LogOn(mobjFixture, "mu_new", "Pass 1")
        Assert.Equal(2, CInt(objNew.User.AccessLevel))
        Assert.Equal(3, objNew.User.UserAccessLevelRights)
        ' Cleanup goes through SQL directly so the seed users are left as they were.
        objData.SQL.DeleteUser("mu_new")
    End Sub

    <Fact>
    Public Sub AUserIsEditedInLevelAccessLevelAndPassword()
        Dim objData = LogOn(mobjFixture, "admin", "admin")
        ' AddUser takes the level and the meter access rights, here level 1 and rights 4.
        AddUser(objData, "mu_edit", "old", 1, 4)
        Dim ucScreen As New ucManageUsers
        Using frmHost = Host(objData, ucScreen)
            SelectUser(ucScreen, "mu_edit")
            ' Selecting a row puts the user's password into the text box as plain text.
            Assert.Equal("old", Find(Of TextBox)(ucScreen, "txtPassword").Text)
            Item(ucScreen, "tsManageUsers", "tsbEdit").PerformClick()
            Find(Of TextBox)(ucScreen, "txtPassword").Text = "new"
            Find(Of TextBox)(ucScreen, "txtConfirm").Text = "new"
            Find(Of ComboBox)(ucScreen, "cmbLevel").SelectedIndex = 2
            Find(Of ComboBox)(ucScreen, "cmbAccessLevel").SelectedIndex = 1
            Item(ucScreen, "tsManageUsers", "tsbSave").PerformClick()
        End Using

        Dim objEdited = LogOn(mobjFixture, "mu_edit", "new")
        Assert.Equal(3, CInt(objEdited.User.AccessLevel))
        Assert.Equal(2, objEdited.User.UserAccessLevelRights)
        objData.SQL.DeleteUser("mu_edit")
    End Sub

    <Fact>
    Public Sub AUserIsDeletedButAdminDeveloperAndTheLoggedOnUserAreNot()
        Dim objAdmin = LogOn(mobjFixture, "admin", "admin")
        ' mu_boss has level 3 but is not admin. Deleting therefore has to be refused for admin by
        ' a disabled button, and for the logged-on user by a message.
        AddUser(objAdmin, "mu_boss", "boss", 3, 1)
        AddUser(objAdmin, "mu_gone", "gone", 1, 4)
        Dim objData = LogOn(mobjFixture, "mu_boss", "boss")
        Dim colMessages As New List(Of String)
        Dim ucScreen As New ucManageUsers
        AddHandler ucScreen.ShowMessage, AddressOf colMessages.Add
        Using frmHost = Host(objData, ucScreen)
            SelectUser(ucScreen, "admin")
            Assert.False(Item(ucScreen, "tsManageUsers", "tsbDelete").Enabled)

            SelectUser(ucScreen, "mu_boss")
            ' The box answer is set up before the click that opens it. The returned function
            ' reports afterwards whether a box was actually answered.
            Dim fnAnswered = AnswerMessageBox("Yes")
            Item(ucScreen, "tsManageUsers", "tsbDelete").PerformClick()
            Assert.True(fnAnswered())
            Assert.Equal("Cannot remove currently logged on user", colMessages.Last)

            SelectUser(ucScreen, "mu_gone")
            fnAnswered = AnswerMessageBox("Yes")
            Item(ucScreen, "tsManageUsers", "tsbDelete").PerformClick()
            Assert.True(fnAnswered())
            Assert.Equal("User mu_gone Deleted.", colMessages.Last)
        End Using

        ' clsUser refuses to delete developer even outside the screen. The counts below confirm
        ' that only mu_gone was removed.
        Assert.False(objData.User.DeleteUser("developer"))
        Assert.Equal(0, objAdmin.SQL.ValidateUser("mu_gone").Tables(0).Rows.Count)
        Assert.Equal(1, objAdmin.SQL.ValidateUser("mu_boss").Tables(0).Rows.Count)
        Assert.Equal(1, objAdmin.SQL.ValidateUser("developer").Tables(0).Rows.Count)
        objAdmin.SQL.DeleteUser("mu_boss")
    End Sub

    ''' <summary>
    ''' One password is stored as an encryption with a CR and a control character in it (key &amp;H50:
    ''' "MC" gives ChrW(2) and CR), as about half of all encryptions have. The operator, whose language
    ''' is de-DE, keeps the seed users as they are: the import replaces all others.
    ''' </summary>
    <Fact>
    Public Sub UsersExportedAndImportedKeepLevelsAccessLevelsAndPasswords()
        ' The operator user works in de-DE, so the export and import messages arrive in German.
        Dim objData = LogOn(mobjFixture, "operator", "operator")
        Dim strFile = Path.Combine(mobjFixture.Root, "users.xml")
        Dim strEncrypted = ChrW(&H50) & ChrW(2) & vbCr & "|"
        Assert.Equal("MC1", New General.Encrypt_Decrypt.clsEncDec().Decrypt(strEncrypted))
        Assert.True(objData.SQL.SaveUser("mu_ctl", strEncrypted, 2, 3))
        AddUser(objData, "mu_two", "second", 3, 4)
        AddUser(objData, "mu_one", "first", 1, 1)
        Dim colMessages As New List(Of String)
        Dim ucScreen As New ucManageUsers
        AddHandler ucScreen.ShowMessage, AddressOf colMessages.Add
        Using frmHost = Host(objData, ucScreen)
            Dim fnAnswered = AnswerFileDialog(strFile, "Save")
            AnswerMessageBox("OK")
            Item(ucScreen, "tsManageUsers", "tsbExport").PerformClick()
            Assert.True(fnAnswered())
            Assert.Equal("Benutzer exportiert", colMessages.Last)

            ' Between export and import, mu_two is removed and mu_one is given a new password and
            ' levels. The import must restore both from the file.
            objData.SQL.DeleteUser("mu_two")
            AddUser(objData, "mu_one", "changed", 2, 2)
            fnAnswered = AnswerFileDialog(strFile, "Open")
            AnswerMessageBox("OK")
            Item(ucScreen, "tsManageUsers", "tsbImport").PerformClick()
            Assert.True(fnAnswered())
            Assert.Equal("Benutzer importiert", colMessages.Last)
        End Using

        ' Each user must log on with the exported password and have the exported level and access
        ' rights. Each is removed afterwards.
        For Each objUser In {New With {.Name = "mu_ctl", .Password = "MC1", .Level = 2, .Access = 3},
                             New With {.Name = "mu_two", .Password = "second", .Level = 3, .Access = 4},
                             New With {.Name = "mu_one", .Password = "first", .Level = 1, .Access = 1}}
            Dim objImported = LogOn(mobjFixture, objUser.Name, objUser.Password)
            Assert.Equal(objUser.Level, CInt(objImported.User.AccessLevel))
            Assert.Equal(objUser.Access, objImported.User.UserAccessLevelRights)
            objData.SQL.DeleteUser(objUser.Name)
        Next
    End Sub

    <Fact>
    Public Sub AnImportedUnknownLevelNameDoesNotTakeTheLevelOfTheRowBefore()
        Dim objData = LogOn(mobjFixture, "operator", "operator")
        Dim strFile = Path.Combine(mobjFixture.Root, "levels.xml")
        ' mu_a_high holds level 3, so an import that carried a level forward from that row would
        ' wrongly give 3 to mu_b_odd.
        AddUser(objData, "mu_a_high", "high", 3, 4)
        AddUser(objData, "mu_b_odd", "odd", 2, 4)
        Assert.True(objData.User.WriteUsersFile(strFile))
        ' The level name "Level 4" does not exist, so after import mu_b_odd's level id must be 0.
        File.WriteAllText(strFile, File.ReadAllText(strFile).Replace("<levelname>Level 2<", "<levelname>Level 4<"))

        Assert.True(objData.User.ReadUsersFile(strFile))

        Assert.Equal(0, CInt(objData.SQL.ValidateUser("mu_b_odd").Tables(0).Rows(0)("user level id")))
        objData.SQL.DeleteUser("mu_a_high")
        objData.SQL.DeleteUser("mu_b_odd")
    End Sub

    <Fact>
    Public Sub TheUserLevelLocksNewEditAndDelete()
        Dim ucScreen As New ucManageUsers
        Using frmHost = Host(LogOn(mobjFixture, "operator", "operator"), ucScreen)
            SelectUser(ucScreen, "admin")
            ' The operator cannot add or delete anyone, may edit only their own row, and cannot
            ' edit the admin row. Admin gets all three buttons on another user's row.
            Assert.Equal({False, False, False}, {"tsbNewUser", "tsbEdit", "tsbDelete"}.Select(Function(s) Item(ucScreen, "tsManageUsers", s).Enabled))
            SelectUser(ucScreen, "operator")
            Assert.Equal({False, True, False}, {"tsbNewUser", "tsbEdit", "tsbDelete"}.Select(Function(s) Item(ucScreen, "tsManageUsers", s).Enabled))
        End Using

        ucScreen = New ucManageUsers
        Using frmHost = Host(LogOn(mobjFixture, "admin", "admin"), ucScreen)
            SelectUser(ucScreen, "operator")
            Assert.Equal({True, True, True}, {"tsbNewUser", "tsbEdit", "tsbDelete"}.Select(Function(s) Item(ucScreen, "tsManageUsers", s).Enabled))
        End Using
    End Sub

End Class
