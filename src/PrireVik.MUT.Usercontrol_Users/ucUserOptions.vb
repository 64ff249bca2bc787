' A user control that shows and edits the current user's options in pobjData.User.UserOptions,
' such as always on top, info tips, colours, comm port, baud rate, flag password, sign-on delay
' and window anchoring. The constructor fills the choice lists; Startup and RevertButton fetch the
' options and call loadControls to copy them onto the controls. Each control's change handler
' writes its value straight back into UserOptions and sets Dirty, so the options object is edited
' in place and SaveUserOptions only has to persist it. CloseButton offers to save while Dirty,
' then refetches the options before the control is closed and disposed.
Imports PrireVik.MUT.User

Public Class ucUserOptions
    Inherits MUT.Usercontrol_Base.ucBase

#Region " Base overrides"
    ''' <summary>
    ''' Recall and print are hidden for this page. The options must be fetched before loadControls,
    ''' which branches on OptionsFetched.
    ''' </summary>
    Protected Overrides Sub Startup()
        RecallShown = False
        PrintShown = False
        pobjData.User.FetchUserOptions()
        loadControls()
        SaveOverrideEnable = True
    End Sub

    ''' <summary>
    ''' The handlers have already written edits into UserOptions, so the refetch comes before
    ''' loadControls, which then shows the fetched values.
    ''' </summary>
    Protected Overrides Sub RevertButton()
        pobjData.User.FetchUserOptions()

        loadControls()
        MyBase.RevertButton()
    End Sub
    Protected Overrides Sub SaveButton()
        ' Dirty is cleared and the base save runs only when SaveUserOptions succeeds. On failure
        ' only a message is shown, so Dirty stays set.
        If pobjData.User.SaveUserOptions Then
            RaiseShowMessage(ConfigDisplayText("ucUserOptions", pstrCulture, "msgusersettingssaved", "User Options Saved"))
            Dirty = False
            MyBase.SaveButton()
        Else
            RaiseShowMessage(ConfigDisplayText("ucUserOptions", pstrCulture, "msgusersettingssavederror", "Failed To Save User Options Saved"))
        End If
    End Sub
    Protected Overrides Sub CloseButton()
        ' Choosing Yes with a failed save leaves dirty True, so the close below is skipped and the
        ' control stays open. Choosing No clears dirty without saving.
        Select Case dirty
            Case True 'Dirty and to exit
                Select Case MessageBox.Show( _
                 ConfigDisplayText("msgsavechanges", pstrCulture, "information", "Save Changes?"), _
                 ConfigDisplayText("msgsavechangestitle", pstrCulture, "information", "There are unsaved changes."), _
                  MessageBoxButtons.YesNo, _
                  MessageBoxIcon.Question, _
                  MessageBoxDefaultButton.Button1, _
                  MessageBoxOptions.DefaultDesktopOnly, _
                  False)
                    Case DialogResult.Yes
                        'Saving requested 
                        If pobjData.User.SaveUserOptions Then
                            dirty = False
                            RaiseShowMessage(ConfigDisplayText("msgusersettingssaved", pstrCulture, "ucUserOptions", "User Options Saved"))
                        Else
                            dirty = True
                            RaiseShowMessage(pobjData.CurrentError)
                        End If
                    Case DialogResult.No
                        dirty = False
                End Select
        End Select

        ' The options are refetched because the handlers edited UserOptions in place. A failed
        ' fetch only shows the error; the control still closes.
        If dirty = False Then 'Close to exit
            If pobjData.User.FetchUserOptions() = False Then RaiseShowMessage(pobjData.CurrentError)
            MyBase.CloseButton()
            Dispose()
        End If
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
        ' The lists must be filled before any load, because loadControls selects baud rate and
        ' sign-on delay items by index.
        setuplists()
        pstrGuiText = "User Options"
    End Sub

    ''' <summary>
    ''' Both branches fill the same controls. The fetched branch shows the stored comm values and
    ''' ends with Dirty False. The unfetched branch shows default comm values and ends with Dirty
    ''' True, so the defaults count as unsaved.
    ''' </summary>
    Private Sub loadControls()
        'Remove "Infotips" & "Balloon" choices for the momment
        Dim tp1 As TabPage = tabGeneral
        Dim tp2 As TabPage = tabComms
        ' Removes tabGeneral (already gone on a later call, e.g. Revert). tabComms is selected first,
        ' so the page left is shown.
        tcMain.SelectedTab = tp2
        tcMain.TabPages.Remove(tp1)

        tp1 = Nothing
        tp2 = Nothing

        'End of "removal"

        ConfigPageDisplayText(Me, pstrCulture)
        With pobjData.User.UserOptions
            ' Setting these fires the CheckedChanged handlers, which write InfoTips and
            ' InfoTipStyle into UserOptions before the branch below reads them.
            chkInfotips.Checked = True
            optStandard.Checked = True
            optStandard.Visible = False
            chkInfotips.Visible = False
            optBalloon.Visible = False
            optBalloon.Enabled = False

            If pobjData.User.OptionsFetched = True Then
                '# General
                If .AlwaysOnTop = True Then
                    chkAlwaysOnTop.CheckState = CheckState.Checked
                Else
                    chkAlwaysOnTop.CheckState = CheckState.Unchecked
                End If

                If .InfoTips = True Then
                    chkInfotips.CheckState = CheckState.Checked
                    If .InfoTipStyle = 0 Then
                        optStandard.Select()
                    ElseIf .InfoTipStyle = 1 Then
                        optBalloon.Select()
                    End If
                Else
                    chkInfotips.CheckState = CheckState.Unchecked
                End If

                ' The stored colours are packed ARGB integers, which FromArgb unpacks.
                picForeColour.BackColor = System.Drawing.Color.FromArgb(.InfoTipForeColour)
                picBackColour.BackColor = System.Drawing.Color.FromArgb(.InfoTipBackColour)

                '# Communications
                txtCommPort.Text = .CommPort.ToString
                ' A BaudRate of 99 stands for the last list item, "Automatic". Any other rate is
                ' shown as text, so 9600 becomes "9600".
                If pobjData.User.UserOptions.BaudRate = 99 Then
                    cmbBaudRate.SelectedIndex = (cmbBaudRate.Items.Count - 1)
                Else
                    cmbBaudRate.Text = .BaudRate.ToString
                End If
                txtFlagPassword.Text = .FlagPassword.Trim
                cmbSignOnDelay.Text = .SignOnDelay.ToString
                ' Both formats are overwritten with these fixed strings on every load, in both
                ' branches.
                .DateFormat = "dd/mm/yyyy"
                .TimeFormat = "hh:nn:ss"

                If .UseTopLeftAnchoring = True Then
                    chkUseTopLeft.CheckState = CheckState.Checked
                Else
                    chkUseTopLeft.CheckState = CheckState.Unchecked
                End If
                If .StickyWindowPosition = True Then
                    chkStickyPosition.CheckState = CheckState.Checked
                Else
                    chkStickyPosition.CheckState = CheckState.Unchecked
                End If

                ' Dirty is reset only after the fills, because each programmatic change above runs
                ' a handler that sets Dirty True.
                Dirty = False
                ' In config mode, or above access level 2, the flag password is hidden and the
                ' sign-on delay label and list move into its place.
                If pobjData.ConfigMode = True Then
                    txtFlagPassword.Visible = False
                    lblGuiFlagPassword.Visible = False
                    lblGuiSignOnDelay.Top = lblGuiFlagPassword.Top
                    lblGuiSignOnDelay.Left = lblGuiFlagPassword.Left
                    cmbSignOnDelay.Left = txtFlagPassword.Left
                    cmbSignOnDelay.Top = txtFlagPassword.Top
                Else
                    If pobjData.User.UserAccessLevelRights > 2 Then
                        txtFlagPassword.Visible = False
                        lblGuiFlagPassword.Visible = False
                        lblGuiSignOnDelay.Top = lblGuiFlagPassword.Top
                        lblGuiSignOnDelay.Left = lblGuiFlagPassword.Left
                        cmbSignOnDelay.Left = txtFlagPassword.Left
                        cmbSignOnDelay.Top = txtFlagPassword.Top
                    End If

                    ' MaxLength follows the access level: 1 gives 8, 2 gives 7, and 3 or more
                    ' gives 4. These are the lengths txtFlagPassword_TextChanged needs before it
                    ' stores a password.
                    If pobjData.User.UserAccessLevelRights = 1 Then
                        txtFlagPassword.MaxLength = 8
                    End If
                    If pobjData.User.UserAccessLevelRights = 2 Then
                        txtFlagPassword.MaxLength = 7
                    End If
                    If pobjData.User.UserAccessLevelRights >= 3 Then
                        txtFlagPassword.MaxLength = 4
                    End If
                End If
            Else
                '# Options have not been loaded (from datasource) into class 
                '# therefore set defaults on screen.

                '# General
                If .AlwaysOnTop = True Then
                    chkAlwaysOnTop.CheckState = CheckState.Checked
                Else
                    chkAlwaysOnTop.CheckState = CheckState.Unchecked
                End If

                If .InfoTips = True Then
                    chkInfotips.CheckState = CheckState.Checked
                    If .InfoTipStyle = 0 Then
                        optStandard.Select()
                    ElseIf .InfoTipStyle = 1 Then
                        optBalloon.Select()
                    End If
                Else
                    chkInfotips.CheckState = CheckState.Unchecked
                End If

                picForeColour.BackColor = System.Drawing.Color.FromArgb(.InfoTipForeColour)
                picBackColour.BackColor = System.Drawing.Color.FromArgb(.InfoTipBackColour)

                '# Communications
                '  All set to defaults here
                txtCommPort.Text = .CommPort.ToString
                ' Index 6 is "Automatic" in setuplists, which the baud rate handler turns into 99.
                ' Index 0 of the delay list is "5".
                cmbBaudRate.SelectedIndex = 6
                txtFlagPassword.Text = ""
                cmbSignOnDelay.SelectedIndex = 0
                .DateFormat = "dd/mm/yyyy"
                .TimeFormat = "hh:nn:ss"
                '# Checkboxes
                If .UseTopLeftAnchoring = True Then
                    chkUseTopLeft.CheckState = CheckState.Checked
                Else
                    chkUseTopLeft.CheckState = CheckState.Unchecked
                End If
                If .StickyWindowPosition = True Then
                    chkStickyPosition.CheckState = CheckState.Checked
                Else
                    chkStickyPosition.CheckState = CheckState.Unchecked
                End If

                ' The defaults shown are not yet stored, so the page starts out needing a save.
                Dirty = True

                If pobjData.ConfigMode = True Then
                    txtFlagPassword.Visible = False
                    lblGuiFlagPassword.Visible = False
                    lblGuiSignOnDelay.Top = lblGuiFlagPassword.Top
                    lblGuiSignOnDelay.Left = lblGuiFlagPassword.Left
                    cmbSignOnDelay.Left = txtFlagPassword.Left
                    cmbSignOnDelay.Top = txtFlagPassword.Top
                Else
                    If pobjData.User.UserAccessLevelRights > 2 Then
                        txtFlagPassword.Visible = False
                        lblGuiFlagPassword.Visible = False
                        lblGuiSignOnDelay.Top = lblGuiFlagPassword.Top
                        lblGuiSignOnDelay.Left = lblGuiFlagPassword.Left
                        cmbSignOnDelay.Left = txtFlagPassword.Left
                        cmbSignOnDelay.Top = txtFlagPassword.Top
                    End If
                End If

                ' RefreshGUI is raised here only in the unfetched branch, after the defaults are
                ' in place.
                RaiseRefreshGUI()

            End If
        End With

    End Sub

    ''' <summary>
    ''' "Automatic" must stay the last baud rate item. Both loadControls and
    ''' cmbBaudRate_SelectedIndexChanged treat the last index as rate 99, and loadControls uses
    ''' index 6 as the default. All other items in both lists are parsed with CShort, so they must
    ''' stay numeric.
    ''' </summary>
    Private Sub setuplists()
        With cmbBaudRate
            .Items.Clear()
            .Items.Add("300")
            .Items.Add("600")
            .Items.Add("1200")
            .Items.Add("2400")
            .Items.Add("4800")
            .Items.Add("9600")
            .Items.Add("Automatic")
        End With

        With cmbSignOnDelay
            .Items.Clear()
            .Items.Add("5")
            .Items.Add("25")
            .Items.Add("50")
            .Items.Add("75")
            .Items.Add("100")
            .Items.Add("150")
            .Items.Add("200")
            .Items.Add("250")
            .Items.Add("300")
            .Items.Add("350")
            .Items.Add("400")
            .Items.Add("450")
            .Items.Add("500")
            .Items.Add("550")
            .Items.Add("600")
            .Items.Add("650")
            .Items.Add("700")
            .Items.Add("750")
            .Items.Add("800")
            .Items.Add("850")
            .Items.Add("900")
            .Items.Add("950")
            .Items.Add("1000")
            .SelectedText = "5"
        End With

    End Sub

#Region " Event Handlers"
    ''' <summary>
    ''' Whenever the base control reports a data change, the save button is forced back on.
    ''' </summary>
    Private Sub ucUserOptions_DataChanged(ByVal ctlblnDirty As Boolean) Handles MyBase.DataChanged
        ' This method captures the Dirty event from the User control base 
        ' and ensures the save button is on
        SaveOverrideEnable = True
    End Sub

    Private Sub ucUserOptions_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' The tab control is stretched to the bottom of the control. With Height 400 and
        ' tcMain.Top 30, its height becomes 400 - 28 = 372.
        tcMain.Height = (Me.Height - (tcMain.Top - 2))
    End Sub

#Region " GUI: Tab 1"

    ''' <summary>
    ''' The style radio buttons are shown only while info tips are on.
    ''' </summary>
    Private Sub chkInfotips_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInfotips.CheckedChanged
        If chkInfotips.CheckState = CheckState.Checked Then
            'Choose a style
            optBalloon.Visible = True
            optStandard.Visible = True
        Else
            'unchecked
            optBalloon.Visible = False
            optStandard.Visible = False
        End If
        pobjData.User.UserOptions.InfoTips = (chkInfotips.CheckState = CheckState.Checked)
        Dirty = True
    End Sub

    Private Sub chkAlwaysOnTop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAlwaysOnTop.CheckedChanged
        pobjData.User.UserOptions.AlwaysOnTop = (chkAlwaysOnTop.CheckState = CheckState.Checked)
        Dirty = True
    End Sub

    ''' <summary>
    ''' Moving the selection fires both radio handlers. Each handler sets the style from its own
    ''' state, so the stored value comes out the same whichever runs last.
    ''' </summary>
    Private Sub optStandard_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optStandard.CheckedChanged
        If optStandard.Checked = True Then
            pobjData.User.UserOptions.InfoTipStyle = 0
        Else
            pobjData.User.UserOptions.InfoTipStyle = 1
        End If
        Dirty = True
    End Sub

    Private Sub optBalloon_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBalloon.CheckedChanged
        If optBalloon.Checked = True Then
            pobjData.User.UserOptions.InfoTipStyle = 1
        Else
            pobjData.User.UserOptions.InfoTipStyle = 0
        End If
        Dirty = True
    End Sub

    Private Sub chkStickyPosition_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStickyPosition.CheckedChanged
        pobjData.User.UserOptions.StickyWindowPosition = (chkStickyPosition.CheckState = CheckState.Checked)
        Dirty = True
    End Sub

    Private Sub chkUseTopLeft_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseTopLeft.CheckedChanged
        pobjData.User.UserOptions.UseTopLeftAnchoring = (chkUseTopLeft.CheckState = CheckState.Checked)
        ' Among these handlers, only the anchoring change raises RefreshGUI, and it does so after
        ' the new value is written.
        RaiseRefreshGUI()
        Dirty = True
    End Sub

#End Region

#Region " GUI: Tab 2"
    Private Sub cmbCommPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        pobjData.User.UserOptions.CommPort = CShort(txtCommPort.Text)
        Dirty = True
    End Sub

    Private Sub cmbSignOnDelay_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSignOnDelay.SelectedIndexChanged
        ' The delay is parsed from the selected item's text, so "250" becomes 250.
        pobjData.User.UserOptions.SignOnDelay = CShort(cmbSignOnDelay.Items(cmbSignOnDelay.SelectedIndex))
        Dirty = True
    End Sub

    Private Sub cmbBaudRate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBaudRate.SelectedIndexChanged
        ' The last item maps to 99. Any other item is parsed, so "2400" becomes 2400.
        If (cmbBaudRate.SelectedIndex + 1) = cmbBaudRate.Items.Count Then
            'Automatic
            pobjData.User.UserOptions.BaudRate = 99
        Else
            pobjData.User.UserOptions.BaudRate = CShort(cmbBaudRate.Items(cmbBaudRate.SelectedIndex))
        End If
        Dirty = True
    End Sub

    ''' <summary>
    ''' The handler accepts digits typed without Shift, letters A to Z with any modifier, and Back,
    ''' Delete and the arrow keys. Any other key has its KeyPress suppressed. Shifted digits are
    ''' refused because they produce symbols rather than numbers.
    ''' </summary>
    Private Sub txtFlagPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFlagPassword.KeyDown
        Select Case e.KeyCode
            Case Keys.NumPad0 To Keys.NumPad9
                If Not e.Modifiers = Keys.Shift Then
                    GoTo accepted
                End If
            Case Keys.D0 To Keys.D9
                If Not e.Modifiers = Keys.Shift Then
                    GoTo accepted
                End If
            Case Keys.A To Keys.Z
                GoTo accepted
            Case Keys.Back, Keys.Delete, Keys.Up, Keys.Down, Keys.Right, Keys.Left
                GoTo accepted
        End Select
        e.SuppressKeyPress = True
        Console.WriteLine("reject")
        Exit Sub

accepted:
        e.SuppressKeyPress = False
    End Sub

    ''' <summary>
    ''' This filter works like the flag password filter, except letters are refused, so only digits
    ''' and editing keys get through.
    ''' </summary>
    Private Sub txtCommPort_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCommPort.KeyDown
        Select Case e.KeyCode
            Case Keys.NumPad0 To Keys.NumPad9
                If Not e.Modifiers = Keys.Shift Then
                    GoTo accepted
                End If
            Case Keys.D0 To Keys.D9
                If Not e.Modifiers = Keys.Shift Then
                    GoTo accepted
                End If
            Case Keys.Back, Keys.Delete, Keys.Up, Keys.Down, Keys.Right, Keys.Left
                GoTo accepted
        End Select
        e.SuppressKeyPress = True
        Console.WriteLine("reject")
        Exit Sub

accepted:
        e.SuppressKeyPress = False
    End Sub
    Private Sub txtCommPort_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCommPort.KeyUp
        ' When the number goes above 99, the last character is dropped and the caret moves to the
        ' end. For example, "123" becomes "12".
        If Not txtCommPort.Text = "" Then
            If CType(txtCommPort.Text, Integer) > 99 Then
                txtCommPort.Text = txtCommPort.Text.Substring(0, txtCommPort.Text.Length - 1)
                txtCommPort.SelectionStart = txtCommPort.Text.Length
            End If
        End If
    End Sub

    Private Sub txtFlagPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFlagPassword.TextChanged
        Dim acclev As Integer = pobjData.User.UserAccessLevelRights
        Dim mx As Integer = 0
        ' Levels 3 and 4 share the limit of 4, matching the MaxLength that loadControls sets for
        ' level 3 and above.
        Select Case acclev
            Case 1
                mx = 8
            Case 2
                mx = 7
            Case 3
                mx = 4
            Case 4
                mx = 4
        End Select

        If txtFlagPassword.Text.Length = 0 = True Then
            ' Nothing is stored, so Dirty keeps what the other edits made it.
        Else
            ' The password is copied into UserOptions only when its length equals the level's
            ' limit. With a limit of 8, "ABC123" is not stored and "ABC12345" is, and Dirty is left
            ' as it is for the shorter one. Access levels outside 1 to 4 leave mx at 0, so no typed
            ' password is ever stored.
            If txtFlagPassword.Text.Length = mx Then
                dirty = True
                pobjData.User.UserOptions.FlagPassword = txtFlagPassword.Text
            End If
        End If
    End Sub

    Private Sub txtCommPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCommPort.TextChanged
        ' Val reads the leading digits, so an empty box stores 0. This handler also runs when
        ' loadControls sets the text, which is why loadControls resets Dirty afterwards.
        pobjData.User.UserOptions.CommPort = CType(Val(txtCommPort.Text), Short)
        Dirty = True
    End Sub
#End Region

#End Region

End Class
