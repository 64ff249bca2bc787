Imports PrireVik.General.Encrypt_Decrypt
Imports PrireVik.MUT.User
''' <summary>
''' A user-control screen for listing, creating, editing, deleting, importing and exporting
''' application users through pobjData.User, with a grid of users beside detail fields. Startup
''' fills both level combos, then binds the grid, then applies the button and field states.
''' Selecting a grid row copies that user into the fields, and the password is decrypted on the way.
''' Every edit to a field runs checkChanges, which moves the private mode between ModifiedOK and
''' ModifiedNOK, and enableControls turns that mode into enabled or disabled buttons and fields.
''' Saving goes through saveUser, which reloads the grid and returns to the selected state.
''' </summary>
Public Class ucManageUsers
    Inherits PrireVik.MUT.Usercontrol_Base.ucBase

    ''' <summary>
    ''' These are the screen states that enableControls maps to button and field availability.
    ''' Default and Selected ignore field edits, and the other four states let checkChanges
    ''' re-evaluate the fields.
    ''' </summary>
    Private Enum enEnableModes
        Default_em
        Selected_em
        New_em
        Edit_em
        ModifiedNOK_em
        ModifiedOK_em
    End Enum

    ''' <summary>
    ''' This is the current screen state. It is changed only through enableControls(mode),
    ''' checkChanges, or directly by updateUsersGrid when the user fetch fails.
    ''' </summary>
    Private menEnableMode As enEnableModes
    ''' <summary>
    ''' This is true while saveUser runs, so that selectGridRow ignores the row events raised when
    ''' the grid is rebound and the fields keep the values being saved.
    ''' </summary>
    Private mblnSaving As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' This caption is reused as the title of the import and export result message boxes.
        pstrGuiText = "Manage Users"

    End Sub

    Protected Overrides Sub Startup()

        MyBase.HideToolStrip()

        ' Localised texts are applied before the data loads, so header and message lookups that
        ' follow run with the culture already in place.
        ConfigPageDisplayText(Me, pstrCulture)

        ' The combos are filled before the grid is bound, so that any row selection copying level
        ' texts into them finds their items already loaded.
        updateLevelsCombo()

        updateAccessLevelsCombo()

        updateUsersGrid()

        ' This uses whatever mode is current, which is Default on a fresh control unless
        ' updateUsersGrid has set ModifiedNOK after a failed fetch.
        enableControls()

        SaveOverrideEnable = True

    End Sub

    ''' <summary>
    ''' The handler fires for every row the grid makes current, including rows entered because the
    ''' grid was rebound. selectGridRow skips these while a save is running.
    ''' </summary>
    Private Sub grdUsers_RowEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdUsers.RowEnter

        selectGridRow(e.RowIndex)

    End Sub

    Private Sub tsbEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbEdit.Click

        ' Only the mode changes here. The fields keep the selected user's values, and editing them
        ' then drives checkChanges.
        enableControls(enEnableModes.Edit_em)

    End Sub

    Private Sub tsbNewUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbNewUser.Click

        ' The mode is switched first so that the field clears below pass through checkChanges in
        ' an editable mode. Any field that actually changes leaves the mode at ModifiedNOK,
        ' because empty fields fail the validation.
        enableControls(enEnableModes.New_em)

        Me.txtUsername.Text = ""
        Me.txtPassword.Text = ""
        Me.txtConfirm.Text = ""
        Me.cmbLevel.Text = ""
        Me.cmbAccessLevel.Text = ""

    End Sub

    Private Sub tsbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbClose.Click

        MyBase.CloseButton()
        ' The control disposes itself after the base close handling, so it must not be used after
        ' Close is clicked.
        Dispose()

    End Sub

    Private Sub tsbDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbDelete.Click

        Dim strUsername As String
        Dim msgDelete As DialogResult

        ' The user to delete is taken from the detail field, not from the grid row, so it is
        ' whichever user was last copied into the fields.
        strUsername = Me.txtUsername.Text

        msgDelete = MessageBox.Show(ConfigDisplayText("msgdeleteuser", _
                                                  pobjData.Culture, _
                                                  "information", _
                                                  "Are you sure you want to delete this user?"), _
                                ConfigDisplayText("ucManageUsers", _
                                                  pobjData.Culture, _
                                                  "ucManageUsers", _
                                                  "Manage Users"), _
                                             MessageBoxButtons.YesNo, _
                                             MessageBoxIcon.Question)
        If msgDelete = Windows.Forms.DialogResult.Yes Then
            ' On success the grid is reloaded and the screen returns to Selected mode. On failure
            ' the user layer's own error text is shown instead.
            If pobjData.User.DeleteUser(strUsername) = True Then

                updateUsersGrid()

                enableControls(enEnableModes.Selected_em)

                RaiseShowMessage("User " & strUsername & " Deleted.")
            Else
                RaiseShowMessage(pobjData.User.CurrentError)
            End If
        End If

    End Sub

    Private Sub txtUsername_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUsername.TextChanged

        checkChanges()

    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged

        checkChanges()

    End Sub

    Private Sub txtConfirm_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConfirm.TextChanged

        checkChanges()

    End Sub

    Private Sub cmbLevel_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAccessLevel.SelectedIndexChanged, cmbLevel.SelectedIndexChanged

        checkChanges()

    End Sub

    Private Sub ucManageUsers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.tsbClose.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbClose", _
                                             "Close")

        Me.tsbDelete.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbDelete", _
                                             "Delete")

        Me.tsbEdit.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbEdit", _
                                             "Edit")

        Me.tsbExport.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbExport", _
                                             "Export")

        Me.tsbImport.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbImport", _
                                             "Import")

        Me.tsbNewUser.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbNewUser", _
                                             "New User")

        Me.tsbSave.Text = ConfigDisplayText(Me.Name, _
                                             pobjData.Culture, _
                                             "tsbSave", _
                                             "Save")

    End Sub

    Private Sub ucManageUsers_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        ' This stretches the tab control to the bottom of the user control, and the grid is sized
        ' to leave room inside the tab. For example, with Height 500, tcMain.Top 40 and
        ' grdUsers.Top 10, tcMain becomes 462 high and the grid 422.
        tcMain.Height = Me.Height - (tcMain.Top - 2)
        grdUsers.Height = tcMain.Height - (grdUsers.Top + 30)

    End Sub

    Private Sub tsbSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbSave.Click

        saveUser()

    End Sub

    ''' <summary>
    ''' This asks for a target XML file and writes all users to it. Every outcome, including cancel
    ''' and exceptions, ends in the Finally block, which shows one result message in the status area
    ''' and in a message box.
    ''' </summary>
    Private Sub tsbExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbExport.Click
        Dim sfdExport As SaveFileDialog
        Dim path As String = ""
        Dim msg As String = ""

        Try
            sfdExport = New SaveFileDialog()
            RaiseShowMessage(ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgUserExport", _
                                              "Exporting Users"))

            With sfdExport
                .Filter = "xml files (.xml)|*.xml"
                ' The dialog opens in the application's install folder.
                .InitialDirectory = My.Application.Info.DirectoryPath
                pmsgResult = .ShowDialog
                If pmsgResult = Windows.Forms.DialogResult.Cancel Then
                    msg = ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgUserExportCancel", _
                                              "Exporting Of Users Cancelled")

                    ' Exit Sub inside Try still runs Finally, so a cancel shows the cancel text in
                    ' both the status area and the message box.
                    Exit Sub
                End If
                path = .FileName
            End With

            ' The directory part of the chosen file must exist before WriteUsersFile is called.
            ' Otherwise only the invalid-path message is produced.
            If My.Computer.FileSystem.DirectoryExists(System.IO.Path.GetDirectoryName(path)) Then
                If pobjData.User.WriteUsersFile(path) Then
                    msg = ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgUserExported", _
                                              "Users Exported")
                Else
                    msg = ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgUserExportFail", _
                                              "User Export failed")
                End If
            Else
                msg = ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgInvalidPath", _
                                              "Path does not exist")
            End If
        Catch ex As Exception
            msg = ConfigDisplayText("ucManageUsers", _
                                             pstrCulture, _
                                             "msgUserExportFail", _
                                             "User Export failed")
            Console.WriteLine("ExportUsers " & ex.Message.ToString)
        Finally
            RaiseShowMessage(msg)
            pmsgResult = MessageBox.Show(msg, _
                                         pstrGuiText)
            ' After the modal message box closes, the hosting window is asked to come back on top.
            RaiseTopMost()
            sfdExport = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This mirrors the export flow for reading users from an XML file. The grid is refreshed only
    ''' after a successful read, so a failed import leaves the old list on screen.
    ''' </summary>
    Private Sub tsbImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbImport.Click
        Dim ofdImport As OpenFileDialog
        Dim path As String = ""
        Dim msg As String = ""

        Try

            RaiseShowMessage(ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgUserImport", _
                                              "Importing Users"))

            ofdImport = New OpenFileDialog

            With ofdImport
                .Filter = "xml files (.xml)|*.xml"
                .InitialDirectory = My.Application.Info.DirectoryPath
                pmsgResult = .ShowDialog
                If pmsgResult = Windows.Forms.DialogResult.Cancel Then
                    msg = ConfigDisplayText("ucManageUsers", _
                                              pstrCulture, _
                                              "msgUserImportCanc", _
                                              "Importing Users cancelled")

                    Exit Sub
                End If
                path = .FileName
            End With

            ' Unlike the export, this checks for the file itself rather than its folder.
            If My.Computer.FileSystem.FileExists(path) Then
                If pobjData.User.ReadUsersFile(path) = True Then
                    msg = ConfigDisplayText("ucManageUsers", _
                                            pstrCulture, _
                                            "msgUserImported", _
                                            "Users Imported")
                    updateUsersGrid()
                Else
                    msg = ConfigDisplayText("ucManageUsers", _
                                            pstrCulture, _
                                            "msgUserImportFailed", _
                                            "Importing of Users failed")
                End If
            Else
                msg = ConfigDisplayText("ucManageUsers", _
                                            pstrCulture, _
                                            "msgUserImportNoFile", _
                                            "Import file does not exist")
            End If
        Catch ex As Exception
            msg = ConfigDisplayText("ucManageUsers", _
                                            pstrCulture, _
                                            "msgUserImportFailed", _
                                            "Importing of Users failed")
            Console.WriteLine("ImportUsers " & ex.Message.ToString)
        Finally
            RaiseShowMessage(msg)
            pmsgResult = MessageBox.Show(msg, _
                                         pstrGuiText)
            RaiseTopMost()
        End Try

    End Sub

    ''' <summary>
    ''' This reloads all users from pobjData.User into the grid, sets localised headers for the
    ''' visible columns, and hides the password and creation date columns. Resetting DataSource
    ''' rebinds the grid, which can raise RowEnter and so call selectGridRow.
    ''' </summary>
    Private Sub updateUsersGrid()
        Dim dstUsers As DataSet
        Dim dtaUsers As DataTable

        Try

            dstUsers = pobjData.User.FetchUsers()

            ' A Nothing data set means the fetch failed. The mode is set to ModifiedNOK without
            ' calling enableControls, so the buttons keep their current states until the next
            ' refresh of the control states.
            If Not dstUsers Is Nothing Then

                ' Only the first table of the returned data set is shown.
                dtaUsers = dstUsers.Tables(0)

                Me.grdUsers.DataSource = dtaUsers

                Me.grdUsers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill


                Me.grdUsers.Columns.Item("levelname").HeaderText = getTranslation("level name", _
                                                                                  "User Level", _
                                                                                  Me.[GetType])

                Me.grdUsers.Columns.Item("username").HeaderText = ConfigDisplayText("ucManageUsers", _
                                                                                  pstrCulture, _
                                                                                  "colUsername", _
                                                                                  "User Name")
                Me.grdUsers.Columns.Item("levelname").HeaderText = ConfigDisplayText("ucManageUsers", _
                                                                                  pstrCulture, _
                                                                                  "colUserlevel", _
                                                                                  "User Level")
                Me.grdUsers.Columns.Item("MeterAccessDesc").HeaderText = ConfigDisplayText("ucManageUsers", _
                                                                                  pstrCulture, _
                                                                                  "colAccesslevel", _
                                                                                  "Access Level")
                ' The column names used here must match those returned by FetchUsers, and
                ' selectGridRow reads the same names. An unknown name throws and is caught below,
                ' leaving later header settings unapplied.
                Me.grdUsers.Columns.Item("password").Visible = False
                Me.grdUsers.Columns.Item("creationdate").Visible = False

                Me.grdUsers.AllowUserToResizeColumns = False
                Me.grdUsers.AllowUserToResizeRows = False
            Else
                menEnableMode = enEnableModes.ModifiedNOK_em
                RaiseShowMessage(pobjData.CurrentError)
            End If

        Catch ex As Exception
            Console.WriteLine("updateusersGrid " & ex.Message.ToString())

        Finally
            dstUsers = Nothing
            dtaUsers = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This refills the user level combo from the "level name" column, in the order the rows are
    ''' returned. saveUser relies on that order, because it turns the selected position into the
    ''' level number.
    ''' </summary>
    Private Sub updateLevelsCombo()
        Dim drLevel As DataRow
        Dim dstLevels As DataSet
        Dim dtaLevels As DataTable

        Try
            dstLevels = pobjData.User.FetchUserLevels()

            If Not dstLevels Is Nothing Then

                dtaLevels = dstLevels.Tables(0)
                Me.cmbLevel.Items.Clear()
                For Each drLevel In dtaLevels.Rows
                    ' The grid's column for the same value is "levelname", while this reads "level
                    ' name". The two names come from different result sets.
                    Me.cmbLevel.Items.Add(drLevel("level name"))
                Next
            Else
                RaiseShowMessage(pobjData.CurrentError)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message.ToString())
            RaiseShowMessage(ex.Message.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' This refills the access level combo with descriptions the current user is allowed to assign.
    ''' The request passes the current user's rights and a flag value.
    ''' </summary>
    Private Sub updateAccessLevelsCombo()
        Dim drLevel As DataRow
        Dim dstLevels As DataSet
        Dim dtaLevels As DataTable
        Dim lngDev As Integer = 0

        Try

            ' The flag is 1 when the logged-in name is "admin" in any letter case, or when the
            ' user is marked as Developer. Otherwise it stays 0.
            If pobjData.User.UserName.ToLower = "admin" Or _
                pobjData.User.Developer = True Then
                lngDev = 1
            End If
            dstLevels = pobjData.User.FetchUserAccessLevels(pobjData.User.UserAccessLevelRights, _
                                                            lngDev)

            If Not dstLevels Is Nothing Then

                dtaLevels = dstLevels.Tables(0)
                Me.cmbAccessLevel.Items.Clear()
                For Each drLevel In dtaLevels.Rows
                    Console.WriteLine(drLevel("MeterAccessDesc"))
                    ' saveUser reads the access level number from the last character of these
                    ' descriptions, so each description must end in a single digit.
                    Me.cmbAccessLevel.Items.Add(drLevel("MeterAccessDesc"))
                Next
            Else
                RaiseShowMessage(pobjData.CurrentError)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message.ToString())
            RaiseShowMessage(ex.Message.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' This copies a grid row into the detail fields and switches to Selected mode. Setting each
    ''' field raises its change event, but checkChanges does nothing once Selected is applied.
    ''' </summary>
    Private Sub selectGridRow(ByVal intRow As Integer)
        Dim strPasswd As String
        Dim enc As clsEncDec

        Try
            If Not mblnSaving Then

                enc = New clsEncDec

                With grdUsers
                    Me.txtUsername.Text = .Rows.Item(intRow).Cells("username").Value.ToString
                    Me.cmbLevel.Text = .Rows.Item(intRow).Cells("levelname").Value.ToString
                    Me.cmbAccessLevel.Text = .Rows.Item(intRow).Cells("MeterAccessDesc").Value.ToString
                    ' The stored password value is decrypted before display, so the password and
                    ' confirm fields both hold the plain text and match each other.
                    strPasswd = .Rows.Item(intRow).Cells("password").Value.ToString
                    strPasswd = enc.Decrypt(strPasswd)
                    Me.txtPassword.Text = strPasswd
                    Me.txtConfirm.Text = strPasswd

                    enableControls(enEnableModes.Selected_em)
                End With
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        Finally
            enc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This validates the fields only while the screen is in an editing state. All four fields must
    ''' be non-empty, both combos must have a selected item, and the password must equal the
    ''' confirmation. The result becomes ModifiedOK or ModifiedNOK, and enableControls is then
    ''' called so Save follows the result.
    ''' </summary>
    Private Sub checkChanges()

        If menEnableMode = enEnableModes.Edit_em Or _
            menEnableMode = enEnableModes.New_em Or _
            menEnableMode = enEnableModes.ModifiedNOK_em Or _
            menEnableMode = enEnableModes.ModifiedOK_em Then

            If Me.txtUsername.Text <> "" And _
                Me.txtPassword.Text <> "" And _
                Me.txtConfirm.Text <> "" And _
                Me.cmbLevel.SelectedIndex > -1 And _
                Me.txtPassword.Text = Me.txtConfirm.Text And _
                Me.cmbAccessLevel.SelectedIndex > -1 Then

                menEnableMode = enEnableModes.ModifiedOK_em

            Else

                menEnableMode = enEnableModes.ModifiedNOK_em

            End If

            enableControls()
        End If
    End Sub

    ''' <summary>
    ''' This saves the fields as a user when the mode is ModifiedOK, and does nothing otherwise. It
    ''' then reloads the grid and reselects the row that was current before the save.
    ''' </summary>
    Public Sub saveUser()
        Dim strUserName As String
        Dim strPassword As String
        Dim intUserLevel As Integer
        Dim intAccessLevel As Integer
        Dim intRow As Integer

        Try
            mblnSaving = True
            If menEnableMode = enEnableModes.ModifiedOK_em Then

                ' The row defaults to 0 when the grid has no current row.
                If Not Me.grdUsers.CurrentRow Is Nothing Then intRow = Me.grdUsers.CurrentRow.Index

                ' The level number is the one-based position in the combo. For example, the third
                ' item at index 2 gives level 3.
                intUserLevel = Me.cmbLevel.SelectedIndex + 1

                ' A developer who picks the last level item gets SuperUser_AL instead of that
                ' item's position number.
                If intUserLevel = Me.cmbLevel.Items.Count And pobjData.User.Developer Then
                    intUserLevel = clsUser.enAccessLevels.SuperUser_AL
                End If

                ' This takes the last character of the access description as the number. For
                ' example, a text ending in "2" gives 2. A non-digit ending throws, and the Catch
                ' below clears the saving flag.
                intAccessLevel = CType(Me.cmbAccessLevel.Text.Substring(Me.cmbAccessLevel.Text.Length - 1, 1), Integer)

                ' Only the password is trimmed. The user name is passed exactly as typed.
                strPassword = Me.txtPassword.Text.Trim

                If pobjData.User.SaveUser(Me.txtUsername.Text, strPassword, intUserLevel, intAccessLevel) = True Then
                    RaiseShowMessage("User " & Me.txtUsername.Text & " saved.")
                Else
                    RaiseShowMessage(pobjData.CurrentError)
                End If

                ' The grid is reloaded whether or not the save succeeded. mblnSaving is still true
                ' here, so the row events from rebinding leave the fields untouched.
                updateUsersGrid()

                enableControls(enEnableModes.Selected_em)

                ' This selects the row at the old index, which may hold a different user if the
                ' reload changed the row order.
                Me.grdUsers.Rows.Item(intRow).Selected = True

            End If
            mblnSaving = False

        Catch ex As Exception
            mblnSaving = False
            Console.WriteLine("saveUser " & ex.Message.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' This is the overload that records a new mode before applying it, whereas the parameterless
    ''' overload only reapplies the current mode.
    ''' </summary>
    Private Sub enableControls(ByVal enEnableMode As enEnableModes)
        menEnableMode = enEnableMode
        enableControls()
    End Sub

    Private Sub enableControls()
        Dim blnModify As Boolean

        ' Creating and deleting users needs an access level above Operator_R_W.
        blnModify = pobjData.User.AccessLevel > clsUser.enAccessLevels.Operator_R_W

        Select Case menEnableMode
            Case enEnableModes.Default_em
                Me.tsbNewUser.Enabled = False
                Me.tsbEdit.Enabled = False
                Me.tsbDelete.Enabled = False
                Me.tsbSave.Enabled = False
                Me.txtUsername.Enabled = True
                Me.txtPassword.Enabled = True
                Me.txtConfirm.Enabled = True
                Me.cmbLevel.Enabled = True
                Me.cmbAccessLevel.Enabled = True

            Case enEnableModes.Selected_em
                Me.tsbNewUser.Enabled = blnModify

                Select Case pobjData.User.AccessLevel
                    ' MeterTech_AL and SuperUser_AL users may edit anyone. Other users may edit
                    ' only the record whose name matches their own login.
                    Case clsUser.enAccessLevels.MeterTech_AL, clsUser.enAccessLevels.SuperUser_AL
                        Me.tsbEdit.Enabled = True
                    Case Else
                        If Me.txtUsername.Text = pobjData.User.UserName Then
                            Me.tsbEdit.Enabled = True
                        Else
                            Me.tsbEdit.Enabled = False
                        End If
                End Select

                ' The "developer" and "admin" records can never be deleted, whatever the letter
                ' case.
                Me.tsbDelete.Enabled = (Not Me.txtUsername.Text.ToLower = "developer") _
                                        And (Not Me.txtUsername.Text.ToLower = "admin") _
                                        And blnModify

                Me.tsbSave.Enabled = False
                Me.txtUsername.Enabled = False
                Me.txtPassword.Enabled = False
                Me.txtConfirm.Enabled = False
                Me.cmbLevel.Enabled = False
                Me.cmbAccessLevel.Enabled = False

            Case enEnableModes.Edit_em
                Me.tsbNewUser.Enabled = blnModify
                Me.tsbEdit.Enabled = False
                Me.tsbDelete.Enabled = (Not Me.txtUsername.Text.ToLower = "developer") _
                                        And (Not Me.txtUsername.Text.ToLower = "admin") _
                                        And blnModify
                Me.tsbSave.Enabled = False
                Me.txtUsername.Enabled = False
                Me.txtPassword.Enabled = True
                Me.txtConfirm.Enabled = True
                Me.cmbLevel.Enabled = True
                Me.cmbAccessLevel.Enabled = True

                Me.txtPassword.Focus()

            Case enEnableModes.New_em
                Me.tsbNewUser.Enabled = blnModify
                Me.tsbEdit.Enabled = False
                Me.tsbDelete.Enabled = False
                Me.tsbSave.Enabled = False
                Me.txtUsername.Enabled = True
                Me.txtPassword.Enabled = True
                Me.txtConfirm.Enabled = True
                Me.cmbLevel.Enabled = True
                Me.cmbAccessLevel.Enabled = True

                Me.txtUsername.Focus()

            ' This case and the next leave txtUsername.Enabled as the previous mode set it. The
            ' name therefore stays editable after New and locked after Edit.
            Case enEnableModes.ModifiedNOK_em
                Me.tsbNewUser.Enabled = blnModify
                Me.tsbEdit.Enabled = False
                Me.tsbDelete.Enabled = False
                Me.tsbSave.Enabled = False
                Me.txtPassword.Enabled = True
                Me.txtConfirm.Enabled = True
                Me.cmbLevel.Enabled = True
                Me.cmbAccessLevel.Enabled = True

            Case enEnableModes.ModifiedOK_em
                Me.tsbNewUser.Enabled = blnModify
                Me.tsbEdit.Enabled = False
                Me.tsbDelete.Enabled = False
                ' This is the only state in which Save is enabled, matching the check at the start
                ' of saveUser.
                Me.tsbSave.Enabled = True
                Me.txtPassword.Enabled = True
                Me.txtConfirm.Enabled = True
                Me.cmbLevel.Enabled = True
                Me.cmbAccessLevel.Enabled = True

        End Select
    End Sub

End Class
