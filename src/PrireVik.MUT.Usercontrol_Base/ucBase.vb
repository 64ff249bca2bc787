' Base user control for meter configuration screens: it owns a toolbar of Revert, Recall, Save,
' Print and Close buttons, tracks unsaved changes, and forwards button actions to the host through
' events, while derived screens override the matching overridable methods. Start reads Data and
' Culture, so these are set before it is called; it translates the toolbar text from the database,
' sets the save button from the user's access level, runs the Startup hook and then applies
' per-screen security. Security runs in three steps that share the mblnDisabledControls flag and
' an exclude list: GetSecurityAttributesForControl picks attribute names from the screen name,
' CheckControlPermissions decides what stays editable, and DisableControls walks the screen's
' control tree. The Dirty setter reads that same flag, so outside config mode a screen left locked
' cannot become dirty. The remaining members are helpers for bit-mask packing, hex and text
' conversion, translation lookup and list sorting.
Option Explicit On

Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.RLC_SQL_Services
Imports PrireVik.MUT.User
Imports PrireVik.MUT.Meter
Imports PrireVik.MUT.Communications
Imports System.Globalization

Public Class ucBase

    ''' <summary>
    ''' Grows the array by one slot and stores the name in the new last slot; the array is passed
    ''' ByRef so the caller's variable receives the grown array. Nothing and an empty array both
    ''' become a one-element array, and a list of three names becomes four, so the order of addition
    ''' is kept.
    ''' </summary>
    Private Sub AddToExcludeList(ByRef arrExcludeList() As String, ByVal strControlName As String)
        If arrExcludeList Is Nothing Then ReDim Preserve arrExcludeList(0) Else ReDim Preserve arrExcludeList(arrExcludeList.Length)
        arrExcludeList(arrExcludeList.Length - 1) = strControlName
    End Sub

#Region "Custom Events for main Screen"
    ''' <summary>
    ''' Raised for the host screen, which carries out the actual revert, recall, print, save and
    ''' close work. FullDownload passes its flag ByRef so a handler can answer through it, and
    ''' DataChanged carries the new dirty state each time Dirty or Data is set.
    ''' </summary>
    Public Event RevertClick()
    Public Event RecallClick()
    Public Event PrintClick()
    Public Event SaveClick()
    Public Event CloseClick()
    Public Event FullDownload(ByRef blnValid As Boolean)
    Public Event MessageBoxShow()
    Public Event RefreshGUI()
    Public Event ShowMessage(ByVal strMessage As String)
    Public Event SetupProgress(ByVal intMax As Integer)
    Public Event ResetProgress()
    Public Event TopMost()
    Public Event DataChanged(ByVal ctlblnDirty As Boolean)
#End Region
    'Controls return variables
    Protected CRLF As String = Environment.NewLine
    ''' <summary>
    ''' TAB is built by this class's own Chr function, which hides the Visual Basic Chr inside the
    ''' class; CRLF follows the platform's new-line text.
    ''' </summary>
    Protected TAB As String = Chr(9)

    'Overloaded global variables
    Protected pobjData As PrireVik.MUT.Data_Services.clsData
    Protected pobjComms As PrireVik.MUT.Communications.clsCommunications
    ''' <summary>
    ''' Display name of the screen: Start replaces it with the translated text for the control's own
    ''' name and keeps the old value only if translation throws, and RecallButton places it inside
    ''' the confirmation message and uses it as the dialog title.
    ''' </summary>
    Protected pstrGuiText As String
    Protected pmsgResult As DialogResult
    Protected pstrCulture As String
    Protected pastrSeparator(1) As String
    ''' <summary>
    ''' Set by CheckControlPermissions when security restricts the screen; DisableControls does
    ''' nothing unless it is True, and outside config mode the Dirty setter forces every new value
    ''' to False while it stays True. Several DisableControls branches reset it to False after
    ''' disabling, so the controls left editable can still make the screen dirty.
    ''' </summary>
    Protected mblnDisabledControls As Boolean = False
    ''' <summary>
    ''' The Dirty setter reads these on each change, so new values of DisableSave and DisableRevert
    ''' only take effect the next time Dirty is set.
    ''' </summary>
    Protected mblnDisableSave As Boolean = False
    Protected mblnDisableRevert As Boolean = False
    Protected mblnDisableprint As Boolean = False
    ''' <summary>
    ''' Name of the control currently being tested; the exclude-list loops set it before each
    ''' Array.FindAll call and ArrPointerCheck compares every list entry with it, because the
    ''' predicate receives only the list element.
    ''' </summary>
    Private mstrControl As String = ""


    Private mblnDirty As Boolean
    ''' <summary>
    ''' Set through SaveOverrideEnable; while True the SaveEnabled setter no longer forces the save
    ''' button off for users that SaveIT rejects.
    ''' </summary>
    Private mblnAlwaysAllowSave As Boolean
    ''' <summary>
    ''' When True, closeButtonClick skips the unsaved-changes prompt and closes at once.
    ''' </summary>
    Private mblnAlwaysAllowClose As Boolean = False

    ''' <summary>
    ''' Identifies which screen's security rules apply: GetSecurityAttributesForControl stores one
    ''' of these in an Integer and DisableControls picks its disabling branch by it. A screen whose
    ''' name is not recognised leaves the value at 0, which no DisableControls branch handles.
    ''' </summary>
    Protected Enum AccessRightTypes
        SecurityAccess = 0
        DisplayAccess = 1
        EnergyRegAccess = 2
        SecurityAccessLG = 3
        SecurityAccessBRALERIO = 4
        SystemOptions = 5
        MaxDemand = 6
        CommunicationOptions = 7
        PulsedOutput = 8
        TamperDetection = 9
        RateSwitching = 10
        DaylightSaving = 11
        TOU = 12
        EntryTables = 13
        LoadProfiling = 14
        TamperEvent = 15
        PreviousBilling = 16
        RelayOperation = 17
    End Enum

    ''' <summary>
    ''' Does nothing, not even storing the value, while Data is Nothing. Otherwise it stores the
    ''' value, raises DataChanged with it and updates the toolbar; the last If runs after the
    ''' DisableSave branch, so it alone decides the final revert state. Both branches match except
    ''' that outside config mode a restricted screen turns every value into False: setting True
    ''' after security disabled the controls stores False and keeps save and revert off.
    ''' </summary>
    Protected Property Dirty() As Boolean
        Get
            Return mblnDirty
        End Get
        Set(ByVal value As Boolean)
            If pobjData Is Nothing Then Exit Property
            If pobjData.ConfigMode = False Then
                If mblnDisabledControls = True Then
                    Console.WriteLine("PreValue:" & value)
                    value = False
                    Console.WriteLine("PostValue:" & value)
                End If

                Console.WriteLine("dirtyvalue:" & value)
                mblnDirty = value
                RaiseEvent DataChanged(mblnDirty)
                ' Save follows the value unless DisableSave is set, and Revert unless DisableRevert
                ' is set. SaveEnabled still applies the SaveIT check.
                If mblnDisableSave = False Then
                    tsbRevert.Enabled = value
                    SaveEnabled = value
                Else
                    tsbRevert.Enabled = value
                End If

                If mblnDisableRevert = False Then
                    tsbRevert.Enabled = value
                Else
                    tsbRevert.Enabled = False
                End If
            Else
                Console.WriteLine("dirtyvalue:" & value)
                mblnDirty = value
                RaiseEvent DataChanged(mblnDirty)
                If mblnDisableSave = False Then
                    tsbRevert.Enabled = value
                    SaveEnabled = value
                Else
                    tsbRevert.Enabled = value
                End If

                If mblnDisableRevert = False Then
                    tsbRevert.Enabled = value
                Else
                    tsbRevert.Enabled = False
                End If
            End If
        End Set
    End Property

    Protected Property AlwaysAllowClose() As Boolean
        Get
            Return mblnAlwaysAllowClose
        End Get
        Set(ByVal value As Boolean)
            mblnAlwaysAllowClose = value
        End Set
    End Property

    Protected Property DisableRevert() As Boolean
        Get
            Return mblnDisableRevert
        End Get
        Set(ByVal value As Boolean)
            mblnDisableRevert = value
        End Set
    End Property

    Protected Property DisableSave() As Boolean
        Get
            Return mblnDisableSave
        End Get
        Set(ByVal value As Boolean)
            mblnDisableSave = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike DisableSave and DisableRevert this applies at once, setting the print button's
    ''' Enabled to the opposite value; Dirty never touches the print button.
    ''' </summary>
    Protected Property DisablePrint() As Boolean
        Get
            Return mblnDisableprint
        End Get
        Set(ByVal value As Boolean)
            mblnDisableprint = value
            tsbPrint.Enabled = Not value
        End Set
    End Property


    ''' <summary>
    ''' The prompt appears only when all four hold: SaveIT passes, AlwaysAllowClose is off, the save
    ''' button is enabled and there are unsaved changes. No clears the field directly rather than
    ''' through Dirty, so no DataChanged event is raised and the toolbar is left as it was.
    ''' CloseButton follows in every case, after either answer.
    ''' </summary>
    Private Sub closeButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbClose.Click
        If SaveIT() = True And AlwaysAllowClose = False Then
            If SaveEnabled = True Then
                If mblnDirty = True Then
                    Select Case System.Windows.Forms.MessageBox.Show(ConfigDisplayText("msgsavechanges", Me.pstrCulture, "information", "Save Changes?"), ConfigDisplayText("msgsavechangestitle", Me.pstrCulture, "information", "There are unsaved changes."), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, 0)
                        Case DialogResult.Yes
                            ' SaveButton clears Dirty once the save is done. A failed save leaves it
                            ' set, for a screen whose CloseButton checks it before closing.
                            SaveButton()
                        Case DialogResult.No
                            mblnDirty = False
                    End Select
                End If
            End If
        End If
        CloseButton()
    End Sub

    ''' <summary>
    ''' Each toolbar click handler only forwards to its overridable method, so derived screens
    ''' change a button's behaviour by overriding RevertButton, RecallButton, SaveButton,
    ''' PrintButton or CloseButton rather than by handling the click.
    ''' </summary>
    Private Sub revertButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbRevert.Click
        RevertButton()
    End Sub

    Private Sub recallButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbRecall.Click
        RecallButton()
    End Sub

    Private Sub saveButtonClickSave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbSave.Click
        SaveButton()
    End Sub

    Private Sub tsbPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbPrint.Click
        PrintButton()
    End Sub


    ''' <summary>
    ''' Fetches every translated row for the given screen name and culture and applies each by
    ''' control name, searching all nesting levels below this control. A row whose IdentifierID
    ''' matches no child but equals the passed control's own name, ignoring case, sets that
    ''' control's Text instead. An error on one row is logged and the loop goes on; a missing
    ''' dataset is logged and leaves the screen untranslated.
    ''' </summary>
    Protected Sub ConfigPageDisplayText(ByVal ctl As System.Windows.Forms.UserControl, ByVal strCulture As String)
        '-----------------------------------------------------------------------------------------------------
        '   Purpose: Store screen layout language display text.
        '   Parameters: ctl (type: System.Windows.Forms.UserControl)
        '               strCulture - language culture: defaulted to "en-GB"
        '
        '   Returns: None
        '
        '   Assumptions: Identifier and display text fields are not null
        '-----------------------------------------------------------------------------------------------------
        Dim drData As DataRow = Nothing
        Dim dsData As DataSet = Nothing
        Dim dtData As DataTable = Nothing
        Dim objCtlToModify As Object = Nothing
        Dim strFieldName As String = "ConfigPageDisplayText:"
        Dim strIdentifierID As String = ""
        Dim strDisplayText As String = ""
        Try
            'Retrieve language text for specific screen 
            'Apply language text to specific object
            dsData = pobjData.SQL.GetPageLanguageText(ctl.Name, strCulture)

            With dsData

                If Not dsData Is Nothing Then

                    dtData = dsData.Tables(0)

                    For Each drData In dtData.Rows
                        Try

                            strIdentifierID = drData.Item("IdentifierID").ToString()
                            strDisplayText = drData.Item("DisplayText").ToString()

                            ' Controls.Find returns an array, empty rather than Nothing when no
                            ' control has that name, so the length check below turns no match into
                            ' Nothing; with several matches only the first is used.
                            objCtlToModify = Me.Controls.Find(strIdentifierID.ToString(), True)

                            If Not objCtlToModify Is Nothing Then
                                Try
                                    If CType(objCtlToModify, System.Array).Length <> 0 Then
                                        objCtlToModify = objCtlToModify(0)
                                        Console.WriteLine(objCtlToModify.Name)
                                    Else
                                        objCtlToModify = Nothing
                                    End If
                                Catch
                                    objCtlToModify = Nothing
                                End Try
                            End If


                            If Not objCtlToModify Is Nothing Then
                                ' A ComboBox receives a list instead of text: DisplayText is read
                                ' character by character and each run ending at a comma is trimmed
                                ' and appended as an item. Text after the last comma is never
                                ' added, so "Low, High," adds Low and High while "Low, High" adds
                                ' only Low. Items are appended to any already present, and
                                ' SelectedIndex goes back to 0 after each one.
                                Select Case True
                                    Case TypeOf (objCtlToModify) Is ComboBox
                                        Dim intCount As Integer = 0
                                        Dim strDisplayValue As String = drData.Item("DisplayText").ToString()
                                        Dim strValue As String = ""
                                        strDisplayText = ""
                                        Dim cboComboBox As ComboBox

                                        cboComboBox = CType(objCtlToModify, System.Windows.Forms.ComboBox)

                                        While intCount <> strDisplayValue.Length
                                            strValue = strDisplayValue.Substring(intCount, 1)
                                            intCount = intCount + 1
                                            If strValue = "," Then
                                                cboComboBox.Items.Add(strDisplayText.Trim())
                                                strDisplayText = ""
                                                ' Set first item to default
                                                cboComboBox.SelectedIndex = 0
                                            Else
                                                strDisplayText &= strValue
                                            End If
                                        End While
                                        cboComboBox = Nothing
                                    Case Else

                                        objCtlToModify.Text = strDisplayText
                                End Select
                                objCtlToModify = Nothing
                            'Alternate translation mechanism for compatibility between user controls and forms
                            ElseIf ctl.Name.ToUpper = strIdentifierID.ToUpper Then
                                ctl.Text = strDisplayText
                            End If
                            ' Cleared so the next row starts fresh even when this row matched
                            ' nothing.
                            strIdentifierID = ""
                            strDisplayText = ""
                        Catch exc As Exception
                            Console.WriteLine("No translation")
                        End Try

                    Next

                Else
                    Throw New ApplicationException(strFieldName & pobjData.SQL.CurrentError)
                End If

            End With

        Catch error_Renamed As Exception
            Console.WriteLine(error_Renamed.Message)
        Finally
            dsData = Nothing
            dtData = Nothing
            drData = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Three-argument form: an empty string is the result when no translation exists.
    ''' </summary>
    Protected Function ConfigDisplayText(ByVal ObjName As String, ByVal strCulture As String, ByVal strIdentifierID As String) As String
        Return ConfigDisplayText(ObjName, strCulture, strIdentifierID, "")
    End Function

    ''' <summary>
    ''' Returns the DisplayText of the last row the query gives, the default text when there are no
    ''' rows, and also the default when the dataset is Nothing or any error occurs, because the
    ''' Finally block assigns strValue as the result on every path. Message lookups in this class
    ''' pass a message key as ObjName and "information" as the identifier, while Start passes
    ''' "ucBase" with a button name.
    ''' </summary>
    Protected Function ConfigDisplayText(ByVal ObjName As String, ByVal strCulture As String, ByVal strIdentifierID As String, ByVal strDefaultText As String) As String
        '-----------------------------------------------------------------------------------------------------
        '   Purpose: Store screen layout language display text.
        '   Parameters: ObjName (Type: String)
        '               strCulture - language culture: defaulted to "en-GB"
        '
        '   Assumptions: Identifier and display text fields are not null
        '-----------------------------------------------------------------------------------------------------
        Dim drData As DataRow = Nothing
        Dim dsData As DataSet = Nothing
        Dim dtData As DataTable = Nothing
        Dim strFieldName As String = "ConfigDisplayText:"
        Dim strValue As String = ""

        Dim count As Integer = 0

        Try
            strValue = strDefaultText

            'Retrieve language text for specific screen
            dsData = pobjData.SQL.GetItemLanguageText(ObjName, strCulture, strIdentifierID)

            With dsData
                If Not dsData Is Nothing Then
                    dtData = dsData.Tables(0)

                    For Each drData In dtData.Rows
                        ' Later rows overwrite earlier ones, so with duplicates the last row wins;
                        ' count only records that at least one row was seen.
                        strValue = drData.Item("DisplayText").ToString()
                        count = 1
                    Next
                    If count = 0 Then
                        Console.WriteLine("No Translation")
                    End If
                Else
                    Throw New ApplicationException(strFieldName & pobjData.SQL.CurrentError)
                End If

            End With

        Catch error_Renamed As Exception
            Console.WriteLine(error_Renamed.Message)
        Finally
            dsData = Nothing
            dtData = Nothing
            drData = Nothing
            ConfigDisplayText = strValue
        End Try
    End Function

    ''' <summary>
    ''' True while no Data object is set. Otherwise True only when the user's access level is
    ''' strictly above Operator_R_W and the meter's CoreMeterID is above 0, so a user at
    ''' Operator_R_W, or any user while CoreMeterID is 0, gets False. Gates the save button through
    ''' SaveEnabled and the unsaved-changes prompt in closeButtonClick.
    ''' </summary>
    Protected Function SaveIT() As Boolean
        Dim blnSaveIT As Boolean = False
        Dim intAccessLevel As Integer

        If pobjData Is Nothing = False Then
            intAccessLevel = pobjData.User.AccessLevel
            If intAccessLevel > clsUser.enAccessLevels.Operator_R_W And pobjData.Meter.CoreMeterID > 0 Then
                blnSaveIT = True
            End If
        Else
            blnSaveIT = True
        End If
        Return blnSaveIT
    End Function

    ''' <summary>
    ''' Reads the description for one energy register channel from a late-bound reader and returns
    ''' the first column of the last row read. No reader, no rows or any exception give an empty
    ''' string; the Finally block sets the result on every path.
    ''' </summary>
    Protected Function RetrieveEnergyChannelDesc(ByVal lngSWBytes As Long, ByVal intERChannel As Integer) As String

        Dim strDescription As String = ""
        Dim rdReader As Object = Nothing

        Try

            rdReader = pobjData.SQL.GetERChannelDescriptions(lngSWBytes, intERChannel)

            If rdReader Is Nothing = False Then
                While rdReader.Read()
                    strDescription = rdReader.GetValue(0).ToString()
                End While
                rdReader.Close()
                rdReader = Nothing
            Else
                strDescription = ""
            End If
        Catch exc As Exception
            Console.WriteLine("ucBase:RetrieveDesc:" & exc.Message.ToString)
            strDescription = ""
        Finally
            rdReader = Nothing
            RetrieveEnergyChannelDesc = strDescription
        End Try
    End Function

    ''' <summary>
    ''' RaiseEvent works only in the class that declares the event, so derived screens call these
    ''' Raise helpers to signal the host.
    ''' </summary>
    Protected Sub RaiseResetProgress()
        RaiseEvent ResetProgress()
    End Sub

    Protected Sub RaiseSetupProgress(ByVal intMax As Integer)
        RaiseEvent SetupProgress(intMax)
    End Sub

    Protected Sub RaiseRefreshGUI()
        RaiseEvent RefreshGUI()
    End Sub

    Protected Sub RaiseShowMessage(ByVal strMessage As String)
        RaiseEvent ShowMessage(strMessage)
    End Sub

    ''' <summary>
    ''' Start calls this after setting SaveEnabled and before the security checks, so the base
    ''' version leaves save and revert off until the first Dirty = True. An override that skips
    ''' MyBase.Startup keeps whatever Start set, and security still runs afterwards and can disable
    ''' controls the override enabled.
    ''' </summary>
    Protected Overridable Sub Startup()
        'use of this function is for the developper to add logic
        'That will execute AFTER the UCBase user control
        'has been loaded and setup correctly but before it
        'has been displayed to the user
        tsbRevert.Enabled = False
        tsbSave.Enabled = False
    End Sub

    ''' <summary>
    ''' Hides the whole toolbar; the buttons keep their Enabled state, so Dirty and SaveEnabled go
    ''' on updating them while hidden.
    ''' </summary>
    Protected Sub HideToolStrip()
        tsMain.Visible = False
    End Sub

    ''' <summary>
    ''' The Shown properties change only Visible; Enabled is still driven by Dirty and SaveEnabled,
    ''' so a hidden button may be enabled.
    ''' </summary>
    Protected Property RevertShown() As Boolean
        Get
            Return tsbRevert.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.tsbRevert.Visible = value
        End Set
    End Property

    Protected Property RecallShown() As Boolean
        Get
            Return tsbRecall.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.tsbRecall.Visible = value
        End Set
    End Property


    Protected Property PrintShown() As Boolean
        Get
            Return tsbPrint.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.tsbPrint.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Turns off save, print, revert and recall but not close. Save and revert come back on the
    ''' next Dirty = True, while print and recall stay off until code enables them again.
    ''' </summary>
    Protected Sub DisableAll()
        tsbSave.Enabled = False
        tsbPrint.Enabled = False
        tsbRevert.Enabled = False
        tsbRecall.Enabled = False
    End Sub

    Protected Property SaveShown() As Boolean
        Get
            Return tsbSave.Visible
        End Get
        Set(ByVal value As Boolean)
            tsbSave.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' The setter applies the value first, then turns save off again when SaveIT fails and
    ''' SaveOverrideEnable is False. For example an Operator_R_W user setting True ends with save
    ''' disabled unless the override is set, while setting False always disables. The getter reads
    ''' the button itself, so it reports the state after this check.
    ''' </summary>
    Protected Property SaveEnabled() As Boolean
        Get
            Return tsbSave.Enabled
        End Get
        Set(ByVal value As Boolean)
            tsbSave.Enabled = value
            Dim blnSave As Boolean = SaveIT()
            If blnSave = False And mblnAlwaysAllowSave = False Then
                tsbSave.Enabled = False
            End If

        End Set
    End Property
    Protected Property SaveOverrideEnable() As Boolean
        Get
            Return mblnAlwaysAllowSave
        End Get
        Set(ByVal value As Boolean)
            mblnAlwaysAllowSave = value
        End Set
    End Property

    ''' <summary>
    ''' Raises CloseClick first, while this screen is still attached, then clears every control from
    ''' the parent container, which removes this screen together with its siblings. A parent is
    ''' required, and an override that still wants the screen removed must call the base.
    ''' </summary>
    Protected Overridable Sub CloseButton()
        'raise and MainForm Close Event
        RaiseEvent CloseClick()
        Me.Parent.Controls.Clear()
    End Sub

    Protected Overridable Sub RevertButton()
    End Sub

    ''' <summary>
    ''' Builds the confirmation from two translated parts around pstrGuiText and keeps the answer in
    ''' pmsgResult for derived screens. RecallClick is raised only on Yes, while TopMost is raised
    ''' after either answer.
    ''' </summary>
    Protected Overridable Sub RecallButton(ByVal blnDoingAutoDownload As Boolean)
        pmsgResult = System.Windows.Forms.MessageBox.Show(ConfigDisplayText("msgrecallconfirm1", Me.pstrCulture, "information", "Are you sure you want to recall the ") & pstrGuiText & ConfigDisplayText("msgrecallconfirm2", Me.pstrCulture, "information", " from the meter? "), pstrGuiText, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, 0)

        If pmsgResult = DialogResult.Yes Then
            'raise and MainForm Recall Event
            RaiseEvent RecallClick()
        End If

        RaiseEvent TopMost()
    End Sub

    ''' <summary>
    ''' Parameterless form used by the toolbar click; passes False.
    ''' </summary>
    Protected Overridable Sub RecallButton()
        RecallButton(False)
    End Sub

    Protected Sub RaiseTopMost()
        RaiseEvent TopMost()
    End Sub

    Protected Overridable Sub PrintButton()
    End Sub

    ''' <summary>
    ''' Shows the completion message, lets the host save through SaveClick, then sets Dirty through
    ''' the property so DataChanged reports False and the setter turns save and revert off. An
    ''' override that replaces this needs to clear Dirty itself, since closeButtonClick reads the
    ''' dirty field.
    ''' </summary>
    Protected Overridable Sub SaveButton()
        'use of this function is for the developper to add to if
        'the standard UCBase Save feature isn't satisfactory.

        RaiseShowMessage(ConfigDisplayText("msgsavecomplete", Me.pstrCulture, "information", "Save Complete"))

        RaiseEvent SaveClick()
        Dirty = False
        RaiseEvent TopMost()
    End Sub

    ''' <summary>
    ''' Shifts the value left to line up with the lowest set bit of the mask. With mask &amp;H30 and
    ''' value 2 the loop halves 48 to 24, 12, 6 and 3 while doubling 2 to 4, 8, 16 and 32, so the
    ''' result is 32, which lies inside the mask. A zero mask returns the value unchanged; an
    ''' overflow while doubling is caught and logged and the result is 0. CalculateAttributeValue
    ''' reverses this.
    ''' </summary>
    Protected Function CalculateFRAMValue(ByVal lngBitMask As Long, ByVal intValue As Integer) As Long
        ' Purpose: Calculate FRAM value by using bit shifting. We first divide our bitMask by 2 until we have our bitmask in binary.
        ' the number of times (tally) that we divide by two is essentially the number of times we had to shift our bitMask to the right
        ' to approach a bit mask and ALSO the number of times we had to shift the value to the left for our encoding .. hence the reason why we multiply

        ' Parameter: accepts lng bit mask and integer value to encode

        Dim lngBinaryBitMask As Long
        Dim lngFRAMValue As Long
        Try
            If lngBitMask = 0 Then
                CalculateFRAMValue = intValue
            Else
                lngBinaryBitMask = lngBitMask
                lngFRAMValue = intValue
                While (lngBinaryBitMask And 1) = 0
                    lngBinaryBitMask \= 2
                    lngFRAMValue *= 2
                End While
                CalculateFRAMValue = lngFRAMValue
            End If

        Catch exc As Exception
            Console.WriteLine("CalculateFRAMValue " & exc.Message & " " & lngBitMask & "," & intValue)
            Console.WriteLine("ConfigOptions.CalculateFRAMValue")
        End Try
    End Function

    ''' <summary>
    ''' Applies per-user restrictions only when blnShowGUI is True, outside config mode, for a user
    ''' who is not Anonymous, on a meter whose CoreMeterID is above 0, and when a MiscAttributes
    ''' entry named METERALR plus the user's rights level exists, such as METERALR2 for level 2. The
    ''' three helpers then run in order and share names, count, flags and the exclude list through
    ''' ByRef arguments. Any exception is logged and leaves the controls as they were at that point.
    ''' </summary>
    Protected Sub VerifySecurityAccessRights(ByVal blnShowGUI As Boolean)

        Const DISABLESMALLDISPLAY As Integer = &H40
        Dim blnDisableActiveTOU As Boolean
        Dim blnDisablePassiveTOU As Boolean
        Dim blnDisableEmergTOU As Boolean
        Dim strTempAttribute As String = ""
        Dim strTempAttribute1 As String = ""
        Dim strTempAttribute2 As String = ""
        Dim strControlName As String = ""
        Dim intAccessCount As Integer = 0
        Dim intAccessType As Integer = 0
        Dim arrExcludeList() As String = Nothing
        Dim I As Integer
        Dim X As Integer
        ' Slot 0 first holds the METERALR name for the existence check;
        ' GetSecurityAttributesForControl then overwrites the slots ByRef with the screen's own
        ' ALR names, except for screens whose rules build their names in CheckControlPermissions.
        Dim strAttributeName(2) As String
        Dim strControlAttributeName(2) As String

        Try

            If blnShowGUI = False Then Exit Sub

            If Not pobjData.ConfigMode Then
                'Check access rights for this meter and user combination here.

                strControlAttributeName(0) = "ACTIVETAB"
                strControlAttributeName(1) = "PASSIVETAB"
                strControlAttributeName(2) = "EMERGENCYTAB"

                'Check whether operator is allowed to download meter configuration data
                If pobjData.User.AccessLevel = clsUser.enAccessLevels.Anonymous Then

                Else

                    ' UserAccessLevelRights is the numeric level used in every ALR and METERALR
                    ' name, separate from AccessLevel, which is compared with the enum members.
                    strAttributeName(0) = "METERALR" & pobjData.User.UserAccessLevelRights.ToString
                    If pobjData.Meter.CoreMeterID > 0 Then
                        If pobjData.MiscAttributes.Exists(strAttributeName(0)) Then

                            GetSecurityAttributesForControl(intAccessType, strAttributeName(0), strAttributeName(1), strAttributeName(2), intAccessCount)

                            CheckControlPermissions(intAccessCount, strAttributeName(0), strAttributeName(1), strAttributeName(2), arrExcludeList, blnDisablePassiveTOU, blnDisableActiveTOU, blnDisableEmergTOU)

                            DisableControls(intAccessType, arrExcludeList, blnDisablePassiveTOU, blnDisableActiveTOU, blnDisableEmergTOU)

                        End If
                    End If
                End If
            End If
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Turns the attribute names into a decision in mblnDisabledControls and, for partial access, a
    ''' list of control names that stay editable. Values are compared with the exact strings
    ''' "Enabled" or "Disabled". intAccessCount picks the rule: -1 restricts always, 1 and 2
    ''' restrict unless every named attribute is Enabled and leave the flag unchanged when one is
    ''' missing, and 3 to 7 are screen-specific rules.
    ''' </summary>
    Private Sub CheckControlPermissions(ByVal intAccessCount As Integer, ByVal strTempAttribute As String, ByVal strTempAttribute1 As String, ByVal strTempAttribute2 As String, ByRef arrExcludeList() As String, ByRef blnDisablePassiveTOU As Boolean, ByRef blnDisableActiveTOU As Boolean, ByRef blnDisableEmergTOU As Boolean)
        Dim intLevel As Integer
        Dim arrAttributeName() As String
        Dim arrControlAttributeName() As String
        Dim I As Integer

        intLevel = pobjData.User.UserAccessLevelRights

        Select Case intAccessCount
            Case -1
                mblnDisabledControls = True

            Case 1
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" Then
                        mblnDisabledControls = False
                    Else
                        mblnDisabledControls = True
                    End If
                End If
            Case 2
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) And pobjData.Categories("Security").Attributes.Exists(strTempAttribute1) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" And _
                       pobjData.Categories("Security").Attributes.Item(strTempAttribute1).Value = "Enabled" Then
                        mblnDisabledControls = False
                    Else
                        mblnDisabledControls = True
                    End If
                End If
            ' Each TOU tab is judged on its own attribute. Names added here are later set Enabled
            ' = True by DisabledTOUControls while everything else it walks is disabled. A disabled
            ' emergency tab adds no names, but flags the screen and starts an empty list so that
            ' its tab is walked.
            Case 3
                mblnDisabledControls = False
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute2) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute2).Value = "Enabled" Then
                        blnDisableEmergTOU = False
                    Else
                        blnDisableEmergTOU = True
                        mblnDisabledControls = True
                        If arrExcludeList Is Nothing Then arrExcludeList = New String() {}
                    End If
                End If

                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" Then
                        blnDisableActiveTOU = False
                    Else
                        blnDisableActiveTOU = True
                        mblnDisabledControls = True
                        AddToExcludeList(arrExcludeList, "tbActiveTab")
                        AddToExcludeList(arrExcludeList, "tbActiveDayTables")
                        AddToExcludeList(arrExcludeList, "tcActive")
                    End If
                End If

                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute1) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute1).Value = "Enabled" Then
                        blnDisablePassiveTOU = False
                    Else
                        mblnDisabledControls = True
                        blnDisablePassiveTOU = True
                        AddToExcludeList(arrExcludeList, "tbPassiveTab")
                        AddToExcludeList(arrExcludeList, "tbPassiveDayTables")
                        AddToExcludeList(arrExcludeList, "tcPassive")
                    End If
                End If
                If Not arrExcludeList Is Nothing Then
                    If arrExcludeList.Length >= 3 Then
                        mblnDisabledControls = True
                    End If
                End If
            ' Here the list collects the parts the user may change, and DisableControls disables
            ' each part missing from it. With entry tables and energy rates allowed but not MD
            ' rates, the list has two names, the screen is flagged, and only the MD rates group is
            ' disabled; with all three allowed this case does not set the flag, so nothing is
            ' disabled.
            Case 4
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" Then
                        AddToExcludeList(arrExcludeList, "tbEntryTables")
                    End If
                End If
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute1) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute1).Value = "Enabled" Then
                        AddToExcludeList(arrExcludeList, "gbEnergyRates")
                    End If
                End If
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute2) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute2).Value = "Enabled" Then
                        AddToExcludeList(arrExcludeList, "gbMDRates")
                    End If
                End If
                If arrExcludeList Is Nothing Then
                    mblnDisabledControls = True
                ElseIf arrExcludeList.Length < 3 Then
                    mblnDisabledControls = True
                End If
            ' Each allowed option keeps its input control and the label formed by replacing the
            ' three-letter prefix with lbl, so txtSchemeID also keeps lblSchemeID; the reverse
            ' power option also keeps lblReverseMinMax. The screen is always flagged, so options
            ' not allowed end up disabled, and when none is allowed the list stays Nothing and
            ' DisableControls disables the whole first level.
            Case 5
                mblnDisabledControls = False

                ReDim arrAttributeName(2)
                ReDim arrControlAttributeName(2)

                arrAttributeName(0) = "ALR" & intLevel.ToString & "_SetRevEnergyThreshold"   'Reverse Power Level
                arrControlAttributeName(0) = "txtReversePowerLevel"
                arrAttributeName(1) = "ALR" & intLevel.ToString & "_SetPowerMeasurement"    'Power Fractional
                arrControlAttributeName(1) = "chkCalcValue"
                arrAttributeName(2) = "ALR" & intLevel.ToString & "_SetSchemeID"            'Scheme ID
                arrControlAttributeName(2) = "txtSchemeID"

                For I = 0 To 2
                    If pobjData.Categories("Security").Attributes.Exists(arrAttributeName(I)) Then
                        If pobjData.Categories("Security").Attributes.Item(arrAttributeName(I)).Value = "Enabled" Then
                            AddToExcludeList(arrExcludeList, arrControlAttributeName(I))
                            AddToExcludeList(arrExcludeList, "lbl" & arrControlAttributeName(I).Substring(3))
                            If I = 0 Then
                                AddToExcludeList(arrExcludeList, "lblReverseMinMax")
                            End If
                        End If
                    End If
                Next
                mblnDisabledControls = True

            ' Builds the names with ReDim, discarding any earlier list. With DST disabling allowed
            ' and DISABLE_DAYLIGHT_SAVING stored as "00", eight daylight controls stay editable;
            ' with any other stored value only chkDaylightDisable does. Allowing two-season
            ' switching adds chkSwitchDST at index 8; when the list held one name, slots 1 to 7
            ' stay Nothing and match no control. If the AllowDSTDisable attribute is absent
            ' nothing is changed.
            Case 6
                strTempAttribute = "ALR" & intLevel.ToString & "_AllowDSTDisable"
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" Then
                        If pobjData.Categories("Daylight Saving").Attributes.Item("DISABLE_DAYLIGHT_SAVING").FRAMValue = "00" Then
                            ReDim arrExcludeList(7)
                            arrExcludeList(0) = "gbDaylightStart"
                            arrExcludeList(1) = "gbDaylightEnd"
                            arrExcludeList(2) = "gbDSTOptions"
                            arrExcludeList(3) = "rbDaysWeeks"
                            arrExcludeList(4) = "chkBillingAtDST"
                            arrExcludeList(5) = "rbDates"
                            arrExcludeList(6) = "lblDSTOptions"
                            arrExcludeList(7) = "chkDaylightDisable"
                        Else
                            ReDim arrExcludeList(0)
                            arrExcludeList(0) = "chkDaylightDisable"
                        End If

                        strTempAttribute = "ALR" & intLevel.ToString & "a_AllowDST2Season"
                        If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                            If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" Then
                                ReDim Preserve arrExcludeList(8)
                                arrExcludeList(8) = "chkSwitchDST"
                            End If
                        End If
                        mblnDisabledControls = True
                    Else
                        strTempAttribute = "ALR" & intLevel.ToString & "a_AllowDST2Season"
                        If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                            If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Enabled" Then
                                ReDim arrExcludeList(0)
                                arrExcludeList(0) = "chkSwitchDST"
                            End If
                        End If
                        mblnDisabledControls = True
                    End If
                End If

            ' Three outcomes keep different controls editable. Communications options Disabled:
            ' restrict, keeping chkMDTP if MDTP is allowed and the electrical interface controls
            ' if that interface is allowed. Otherwise, electrical interface Disabled: restrict,
            ' keeping the flag interface controls and both baud-rate labels, plus chkMDTP if
            ' allowed. Otherwise, MDTP Disabled: restrict, keeping both interface groups. Any
            ' other combination, or a missing attribute at the start of a chain, leaves the flag
            ' as it was.
            Case 7
                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute) Then
                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute).Value = "Disabled" Then
                        If pobjData.Categories("Security").Attributes.Exists(strTempAttribute2) Then
                            If pobjData.Categories("Security").Attributes.Item(strTempAttribute2).Value = "Enabled" Then
                                AddToExcludeList(arrExcludeList, "chkMDTP")
                            End If
                        End If
                        If pobjData.Categories("Security").Attributes.Exists(strTempAttribute1) Then
                            If pobjData.Categories("Security").Attributes.Item(strTempAttribute1).Value = "Enabled" Then
                                AddToExcludeList(arrExcludeList, "lblElectricalInterface")
                                AddToExcludeList(arrExcludeList, "cmbElecInitialBaudRate")
                                AddToExcludeList(arrExcludeList, "cmbElecSwitchBaudRate")
                            End If
                        End If
                        mblnDisabledControls = True
                    Else
                        If pobjData.Categories("Security").Attributes.Exists(strTempAttribute1) Then
                            If pobjData.Categories("Security").Attributes.Item(strTempAttribute1).Value = "Disabled" Then
                                AddToExcludeList(arrExcludeList, "lblFlagInterface")
                                AddToExcludeList(arrExcludeList, "cmbFlagInitialBaudRate")
                                AddToExcludeList(arrExcludeList, "cmbFlagSwitchBaudRate")
                                AddToExcludeList(arrExcludeList, "lblInitialBaudRate")
                                AddToExcludeList(arrExcludeList, "lblSwitchBaudRate")

                                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute2) Then
                                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute2).Value = "Enabled" Then
                                        AddToExcludeList(arrExcludeList, "chkMDTP")
                                    End If
                                End If
                                mblnDisabledControls = True
                            Else
                                If pobjData.Categories("Security").Attributes.Exists(strTempAttribute2) Then
                                    If pobjData.Categories("Security").Attributes.Item(strTempAttribute2).Value = "Disabled" Then
                                        AddToExcludeList(arrExcludeList, "lblFlagInterface")
                                        AddToExcludeList(arrExcludeList, "cmbFlagInitialBaudRate")
                                        AddToExcludeList(arrExcludeList, "cmbFlagSwitchBaudRate")
                                        AddToExcludeList(arrExcludeList, "lblInitialBaudRate")
                                        AddToExcludeList(arrExcludeList, "lblSwitchBaudRate")

                                        AddToExcludeList(arrExcludeList, "lblElectricalInterface")
                                        AddToExcludeList(arrExcludeList, "cmbElecInitialBaudRate")
                                        AddToExcludeList(arrExcludeList, "cmbElecSwitchBaudRate")
                                        mblnDisabledControls = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Recognises the screen by the lower-cased name of the parent container's first control, so
    ''' the screen is expected to be that first child. For each known screen it sets the rule count,
    ''' the AccessRightTypes value and up to three names built as ALR plus the rights level plus a
    ''' suffix; at level 3 the display screen gets ALR3_ConfigureDisplays with count 1. Unknown
    ''' names leave count and type at 0, which no case in the two later methods matches.
    ''' </summary>
    Private Sub GetSecurityAttributesForControl(ByRef intAccessType As Integer, ByRef strTempAttribute As String, ByRef strTempAttribute1 As String, ByRef strTempAttribute2 As String, ByRef intAccessCount As Integer)
        Dim strControlName As String = ""
        Dim intLevel As Integer

        intLevel = pobjData.User.UserAccessLevelRights
        strControlName = Me.Parent.Controls(0).Name

        Select Case strControlName.ToLower
            '------------------------------- Rate Switching -------------------------------
            Case "ucrateswitching"
                intAccessType = AccessRightTypes.RateSwitching
                strTempAttribute = "ALR" & intLevel.ToString & "_ConfigureRateSwitching"
                intAccessCount = 1

            Case "ucenergyregistration"
                intAccessType = AccessRightTypes.EnergyRegAccess
                strTempAttribute = "ALR" & intLevel.ToString & "_ConfigureEnergyReg"
                strTempAttribute1 = "ALR" & intLevel.ToString & "_CalcCheckSum"
                ' Count -1 restricts the energy registration screen for every user who reaches
                ' this check, whatever its attributes say.
                intAccessCount = -1

                '------------------------------- Display Configuration -------------------------------
            Case "ucdisplays"
                intAccessType = AccessRightTypes.DisplayAccess
                strTempAttribute = "ALR" & intLevel.ToString & "_ConfigureDisplays"
                intAccessCount = 1

                '----------------------------- System Configuration ---------------------------------

            Case "ucmaxdemand"
                intAccessType = AccessRightTypes.MaxDemand
                strTempAttribute = "ALR" & intLevel.ToString & "_ConfigureMaxDemand"
                intAccessCount = 1

            Case "ucsystemoptions"
                intAccessType = AccessRightTypes.SystemOptions
                intAccessCount = 5

            Case "uccommunicationoptions"
                strTempAttribute = "ALR" & intLevel.ToString & "_ConfigureCommsOpt"
                strTempAttribute1 = "ALR" & intLevel.ToString & "_AllowElectInterface"
                strTempAttribute2 = "ALR" & intLevel.ToString & "a_Allow Enabled/Disabled MDTP"
                intAccessType = AccessRightTypes.CommunicationOptions
                intAccessCount = 7
            Case "ucpulsedoutput"
                strTempAttribute = "ALR" & intLevel.ToString & "_ConfigurePulseOutput"
                intAccessType = AccessRightTypes.PulsedOutput
                intAccessCount = 1
            Case "ucdaylightsaving"
                intAccessType = AccessRightTypes.DaylightSaving
                intAccessCount = 6


            Case "ucloadprofiling"
                strTempAttribute = "ALR" & intLevel.ToString & "a_AllowLPConfig"
                intAccessType = AccessRightTypes.LoadProfiling
                intAccessCount = 1
            Case "uctou"
                strTempAttribute = "ALR" & intLevel.ToString & "a_AllowTOU1Config"
                strTempAttribute1 = "ALR" & intLevel.ToString & "a_AllowTOU2Config"
                strTempAttribute2 = "ALR" & intLevel.ToString & "a_AllowEmergencyTOUConfig"
                intAccessType = AccessRightTypes.TOU
                intAccessCount = 3
                '-------------------------------- Entry Tables Tab -----------------------------------
            Case "ucentrytables"
                strTempAttribute = "ALR" & intLevel.ToString & "a_AllowEntryTableConfig"
                strTempAttribute1 = "ALR" & intLevel.ToString & "a_AllowEREntryTableConfig"
                strTempAttribute2 = "ALR" & intLevel.ToString & "a_AllowMDEntryTableConfig"
                intAccessType = AccessRightTypes.EntryTables
                intAccessCount = 4
            Case "uctamperevent"
                strTempAttribute = "ALR" & intLevel.ToString & "a_AllowTamperEventConfig"
                intAccessType = AccessRightTypes.TamperEvent
                intAccessCount = 1
            Case "ucpreviousbilling"
                strTempAttribute = "ALR" & intLevel.ToString & "_AllowBillingConfig"
                intAccessType = AccessRightTypes.PreviousBilling
                intAccessCount = 1
            Case "ucrelayoperation"
                strTempAttribute = "ALR" & intLevel.ToString & "a_AllowRelayConfig"
                intAccessType = AccessRightTypes.RelayOperation
                intAccessCount = 1

        End Select
    End Sub

    ''' <summary>
    ''' Does nothing unless the screen was flagged. Disabling a container in Windows Forms also
    ''' makes its children unusable, so branches that restrict a whole screen disable only the first
    ''' level under its first container. Exclude-list branches start from Me.Controls while
    ''' whole-screen branches start from Me.Parent.Controls(0); both reach the same controls when
    ''' this screen is its parent's first child, as GetSecurityAttributesForControl expects.
    ''' </summary>
    Private Sub DisableControls(ByVal intAccessType As Integer, ByRef arrExcludeList() As String, ByVal blnDisablePassiveTOU As Boolean, ByVal blnDisableActiveTOU As Boolean, ByVal blnDisableEmergTOU As Boolean)

        If mblnDisabledControls = False Then Exit Sub
        Console.WriteLine("Count:" & Me.Parent.Controls.Count)
        Console.WriteLine("ControlName:" & Me.Parent.Controls(0).Name)
        Select Case intAccessType
            Case AccessRightTypes.RateSwitching
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)

            Case AccessRightTypes.EnergyRegAccess
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)

            ' Two passes at two depths: the first keeps tbpgDispCycles enabled among the first
            ' container's children, and the second walks the first child at that level and keeps
            ' cboDisplayCycles enabled. Windows Forms shows a control as disabled while any
            ' container above it is disabled, so each level needs its own kept name.
            Case AccessRightTypes.DisplayAccess
                ReDim arrExcludeList(0)
                arrExcludeList(0) = "tbpgDispCycles"
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls, arrExcludeList)
                arrExcludeList(0) = "cboDisplayCycles"
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls(0).Controls, arrExcludeList)
                arrExcludeList = Nothing
            Case AccessRightTypes.MaxDemand
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)

            Case AccessRightTypes.SystemOptions
                If arrExcludeList Is Nothing = False Then
                    DisabledControls(Me.Controls(0).Controls(0).Controls, arrExcludeList)
                    arrExcludeList = Nothing
                Else
                    DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
                End If

                mblnDisabledControls = False


            Case AccessRightTypes.CommunicationOptions

                If arrExcludeList Is Nothing = False Then
                    DisabledControls(Me.Controls(0).Controls(0).Controls, arrExcludeList)
                    ' The listed controls stay editable, so their edits must still make the screen
                    ' dirty.
                    mblnDisabledControls = False
                Else
                    DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
                End If
            Case AccessRightTypes.PulsedOutput
                ' Five slots hold four names; the last stays Nothing and matches no control. The
                ' list is fixed here, so pulse count and duration stay editable for every user
                ' flagged by the ConfigurePulseOutput attribute.
                ReDim arrExcludeList(4)
                arrExcludeList(0) = "lblNumberOfPulses"
                arrExcludeList(1) = "cmbNumberOfPulses"
                arrExcludeList(2) = "lblPulseDuration"
                arrExcludeList(3) = "cmbPulseDuration"

                DisabledControls(Me.Controls(0).Controls(0).Controls, arrExcludeList)
                arrExcludeList = Nothing
                mblnDisabledControls = False
            Case AccessRightTypes.LoadProfiling
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)

            Case AccessRightTypes.DaylightSaving
                If arrExcludeList Is Nothing = False Then
                    DisabledControls(Me.Controls(0).Controls(0).Controls, arrExcludeList)
                Else
                    DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
                End If

                mblnDisabledControls = False
                arrExcludeList = Nothing

            ' Each disabled TOU kind walks its own child of the first container, index 0 for
            ' passive, 1 for active and 2 for emergency, each with the same list built in
            ' CheckControlPermissions. The list is set to Nothing afterwards so a later run starts
            ' empty.
            Case AccessRightTypes.TOU
                If arrExcludeList Is Nothing = False Then
                    If blnDisablePassiveTOU = True Then
                        DisabledTOUControls(Me.Controls(0).Controls(0).Controls, arrExcludeList)
                    End If

                    If blnDisableActiveTOU = True Then
                        DisabledTOUControls(Me.Controls(0).Controls(1).Controls, arrExcludeList)
                    End If

                    If blnDisableEmergTOU = True Then
                        DisabledTOUControls(Me.Controls(0).Controls(2).Controls, arrExcludeList)
                    End If
                Else
                    DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
                End If
                mblnDisabledControls = False
                'Erase arrExcludeList Back to the default empty state.
                arrExcludeList = Nothing
            Case AccessRightTypes.TamperEvent
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
            Case AccessRightTypes.PreviousBilling
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
            Case AccessRightTypes.RelayOperation
                DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
            ' The list names the allowed parts, so a name that IndexOf reports as -1 means that
            ' part is disabled: the first container for entry tables, and the gbEnergyRates or
            ' gbMDRates group looked up by name in the second container.
            Case AccessRightTypes.EntryTables
                If arrExcludeList Is Nothing = False Then
                    If Array.IndexOf(arrExcludeList, "tbEntryTables") = -1 Then
                        DisabledControls(Me.Controls(0).Controls(0).Controls)
                    End If
                    If Array.IndexOf(arrExcludeList, "gbEnergyRates") = -1 Then
                        DisabledControls(Me.Controls(0).Controls(1).Controls.Item("gbEnergyRates").Controls)
                    End If
                    If Array.IndexOf(arrExcludeList, "gbMDRates") = -1 Then
                        DisabledControls(Me.Controls(0).Controls(1).Controls.Item("gbMDRates").Controls)
                    End If
                Else
                    DisabledControls(Me.Parent.Controls(0).Controls(0).Controls)
                    DisabledControls(Me.Parent.Controls(0).Controls(1).Controls)
                End If
                mblnDisabledControls = False
                arrExcludeList = Nothing
        End Select
    End Sub


    ''' <summary>
    ''' Disables only the direct children of the collection; deeper controls become unusable through
    ''' their disabled containers. An exception is logged and stops the loop part way, leaving later
    ''' children as they were.
    ''' </summary>
    Protected Sub DisabledControls(ByRef objctlCollection As Control.ControlCollection)
        ' Purpose: Disables all controls
        Dim X As Integer
        Dim Y As Integer

        Try
            For X = 0 To objctlCollection.Count - 1
                Console.WriteLine("Disable Controls: " & objctlCollection.Item(X).Name & "-Enabled:" & objctlCollection.Item(X).Enabled)
                objctlCollection.Item(X).Enabled = False
                Console.WriteLine("Disabled Controls: " & objctlCollection.Item(X).Name & "-Enabled:" & objctlCollection.Item(X).Enabled)
            Next
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Predicate for Array.FindAll: True when the list element equals mstrControl exactly, case
    ''' included, so "tbEntryTables" does not match a control named "TbEntryTables".
    ''' </summary>
    Private Function ArrPointerCheck(ByVal strArrElement As String) As Boolean
        'Purpose: Array.FindAll() routine looks at each element in an array one by one.
        'When called, this function compares each element in the array
        'with the name of the current control

        If mstrControl = strArrElement Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks only the direct children: a control whose name appears in the list is set Enabled =
    ''' True, every other one False. Array.FindAll throws when the list is Nothing; the exception is
    ''' caught and logged and the remaining children are left as they were, so callers in this class
    ''' test for Nothing before choosing this overload.
    ''' </summary>
    Protected Sub DisabledControls(ByRef objctlCollection As Control.ControlCollection, ByVal arrExcludeList As String())

        ' Purpose: Disables all controls that are not in the exclude list
        Dim X As Integer
        Dim Y As Integer


        Try
            For X = 0 To objctlCollection.Count - 1
                Console.WriteLine("Disable Controls: " & objctlCollection.Item(X).Name & "-Enabled:" & objctlCollection.Item(X).Enabled)

                mstrControl = objctlCollection.Item(X).Name

                If Array.FindAll(arrExcludeList, New Predicate(Of String)(AddressOf ArrPointerCheck)).Length > 0 Then
                    objctlCollection.Item(X).Enabled = True
                    Console.WriteLine("Exclude Controls: " & objctlCollection.Item(X).Name & "-Exclude:" & objctlCollection.Item(X).Enabled)
                Else
                    objctlCollection.Item(X).Enabled = False
                    Console.WriteLine("Disabled Controls: " & objctlCollection.Item(X).Name & "-Enabled:" & objctlCollection.Item(X).Enabled)
                End If

            Next
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Same rule as the exclude-list DisabledControls, applied at four depths: the collection's
    ''' controls, their children, grandchildren and great-grandchildren. Each control is matched by
    ''' its own name, so listing a container does not keep its children enabled; controls below the
    ''' fourth depth keep their own Enabled value but cannot be used while a container above them is
    ''' disabled.
    ''' </summary>
    Protected Sub DisabledTOUControls(ByRef objctlCollection As Control.ControlCollection, ByVal arrExcludeList As String())

        ' Purpose: Disables all controls that are not in the exclude list, down to four levels
        Dim X As Integer
        Dim Y As Integer
        Dim z As Integer
        Dim I As Integer
        Try
            For X = 0 To objctlCollection.Count - 1
                Console.WriteLine("Disable Controls: " & objctlCollection.Item(X).Name & "-Enabled:" & objctlCollection.Item(X).Enabled)
                mstrControl = objctlCollection.Item(X).Name

                If Array.FindAll(arrExcludeList, New Predicate(Of String)(AddressOf ArrPointerCheck)).Length > 0 Then
                    objctlCollection.Item(X).Enabled = True
                    Console.WriteLine("Exclude Controls: " & objctlCollection.Item(X).Name & "-Exclude:" & objctlCollection.Item(X).Enabled)
                Else
                    objctlCollection.Item(X).Enabled = False
                    Console.WriteLine("Disabled Controls: " & objctlCollection.Item(X).Name & "-Enabled:" & objctlCollection.Item(X).Enabled)
                End If

                For Y = 0 To objctlCollection.Item(X).Controls.Count - 1
                    mstrControl = objctlCollection.Item(X).Controls(Y).Name

                    If Array.FindAll(arrExcludeList, New Predicate(Of String)(AddressOf ArrPointerCheck)).Length > 0 Then
                        objctlCollection.Item(X).Controls(Y).Enabled = True
                        Console.WriteLine("Exclude Controls: " & objctlCollection.Item(X).Controls(Y).Name & "-Exclude:" & objctlCollection.Item(X).Controls(Y).Enabled)
                    Else
                        objctlCollection.Item(X).Controls(Y).Enabled = False
                        Console.WriteLine("Disabled Controls: " & objctlCollection.Item(X).Controls(Y).Name & "-Enabled:" & objctlCollection.Item(X).Controls(Y).Enabled)
                    End If


                    'Rerun through this process again for the child controls
                    For z = 0 To objctlCollection.Item(X).Controls(Y).Controls.Count - 1
                        mstrControl = objctlCollection.Item(X).Controls(Y).Controls(z).Name
                        If Array.FindAll(arrExcludeList, New Predicate(Of String)(AddressOf ArrPointerCheck)).Length > 0 Then
                            objctlCollection.Item(X).Controls(Y).Controls(z).Enabled = True
                            Console.WriteLine("Exclude Controls: " & objctlCollection.Item(X).Controls(Y).Controls(z).Name & "-Exclude:" & objctlCollection.Item(X).Controls(Y).Controls(z).Enabled)
                        Else
                            objctlCollection.Item(X).Controls(Y).Controls(z).Enabled = False
                            Console.WriteLine("Disabled Controls: " & objctlCollection.Item(X).Controls(Y).Controls(z).Name & "-Enabled:" & objctlCollection.Item(X).Controls(Y).Controls(z).Enabled)
                        End If

                        'Rerun through refine controls
                        For I = 0 To objctlCollection.Item(X).Controls(Y).Controls(z).Controls.Count - 1
                            mstrControl = objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Name
                            If Array.FindAll(arrExcludeList, New Predicate(Of String)(AddressOf ArrPointerCheck)).Length > 0 Then
                                objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Enabled = True
                                Console.WriteLine("Exclude Controls: " & objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Name & "-Exclude:" & objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Enabled)
                            Else
                                objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Enabled = False
                                Console.WriteLine("Disabled Controls: " & objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Name & "-Enabled:" & objctlCollection.Item(X).Controls(Y).Controls(z).Controls(I).Enabled)
                            End If
                        Next
                    Next
                Next
            Next
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Form overload: disables the form's direct child controls, writing each name to the console
    ''' first.
    ''' </summary>
    Protected Sub DisabledControls(ByRef objFrm As System.Windows.Forms.Form)
        ' Purpose: Disables all controls
        Dim X As Integer


        Try
            For X = 0 To objFrm.Controls.Count - 1
                Console.WriteLine("Disable Controls: " & objFrm.Controls.Item(X).Name)
                objFrm.Controls(X).Enabled = False
            Next
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Disables the grandchildren of the user control while leaving its direct children enabled, so
    ''' the containers stay active but their contents cannot be used.
    ''' </summary>
    Protected Sub DisabledControls(ByRef objFrm As System.Windows.Forms.UserControl, ByVal blnDisablePChild As Boolean)
        ' Purpose: Disables all child controls
        Dim X As Integer
        Dim Y As Integer


        Try
            For X = 0 To objFrm.Controls.Count - 1
                Console.WriteLine("Parent Controls: " & objFrm.Controls(X).Name)
                For Y = 0 To objFrm.Controls(X).Controls.Count - 1
                    Console.WriteLine("Disable Controls: " & objFrm.Controls(X).Controls(Y).Name)
                    objFrm.Controls(X).Controls(Y).Enabled = False
                Next
            Next
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Disables the user control itself, which makes everything inside it unusable.
    ''' </summary>
    Protected Sub DisabledControls(ByRef objctl As System.Windows.Forms.UserControl)
        ' Purpose: Disables the control
        Try
            objctl.Enabled = False
        Catch exc As Exception
            Console.WriteLine(exc.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' ORs the mask into the running total only when the attribute is set and not inverted; every
    ''' other combination leaves the total unchanged, so this never clears a bit. With a total of
    ''' &amp;H01 and a set, non-inverted mask of &amp;H04, the total becomes &amp;H05.
    ''' </summary>
    Protected Sub AppendFRAMValue(ByVal lngBitMask As Long, _
                                  ByVal blnSetBitMask As Boolean, _
                                  ByVal blnBitMaskInvert As Boolean, _
                       ByRef lngTotalBitMasks As Long)

        If blnSetBitMask Then
            If blnBitMaskInvert = False Then
                lngTotalBitMasks = lngTotalBitMasks Or lngBitMask
            End If
        End If
    End Sub

    ''' <summary>
    ''' The normal test needs every bit of the attribute mask set in the total; the inverted test
    ''' needs none of them set. With total &amp;H04 and mask &amp;H0C the normal test gives False,
    ''' since only one of the two bits is present, and the inverted test also gives False, since
    ''' that bit is not clear.
    ''' </summary>
    Protected Function AttributeIsEnabled(ByVal lngTotalBitMask As Long, ByVal lngAttributeBitMask As Long, Optional ByVal blnInvertBitMask As Boolean = False) As Boolean
        If blnInvertBitMask Then
            If (lngTotalBitMask And lngAttributeBitMask) = 0 Then
                AttributeIsEnabled = True
            Else
                AttributeIsEnabled = False
            End If
        Else
            If (lngTotalBitMask And lngAttributeBitMask) = lngAttributeBitMask Then
                AttributeIsEnabled = True
            Else
                AttributeIsEnabled = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps only the masked bits of the hex text, then shifts them down to bit 0. For FRAMValue
    ''' "3A" and mask &amp;H30, &amp;H3A is 58, 58 And 48 is 48, and four halvings of both mask and
    ''' value give 3. Text that is not valid hex makes the conversion throw; the error is logged and
    ''' the function returns 0.
    ''' </summary>
    Protected Function CalculateAttributeValue(ByVal bitMask As Long, ByVal FRAMValue As String) As Long
        Dim binaryMask As Long
        Dim attributeValue As Long
        Try
            'halve the bitmask until its lowest bit is 1, shifting the value right by the same number of places
            binaryMask = bitMask
            attributeValue = CLng("&H" & FRAMValue) And bitMask
            While (binaryMask And 1) = 0
                binaryMask \= 2
                attributeValue \= 2
            End While
            Return attributeValue
        Catch exc As Exception
            Console.WriteLine("CalculateAttributeValue " & exc.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Replaces only the first occurrence: "a-b-c" with "-" and "+" gives "a+b-c". Text without the
    ''' search string comes back unchanged, and any exception is logged and returns the input. The
    ''' name hides the Visual Basic Replace here and in derived screens, so unqualified calls there
    ''' replace one occurrence, not all.
    ''' </summary>
    Protected Function Replace(ByVal strExpression As String, ByVal strFind As String, ByVal strReplace As String) As String
        '-----------------------------------------------------------------------------------------------------
        '   Purpose: Replaces the first group of characters indicated by strFind 
        '   Parameters: strExpression As String - contains the string to be evaluated.
        '               strFind as string - Contains to string to look for in strExpression
        '               strReplace as String - it is the string that will replace any string found in strExpression
        '-----------------------------------------------------------------------------------------------------
        Dim lngLValue As Integer
        Dim strLValue As String = ""
        Dim strRValue As String = ""
        Try
            If strExpression.Contains(strFind) Then
                lngLValue = strExpression.IndexOf(strFind)
                strLValue = strExpression.Substring(0, lngLValue)
                strRValue = strExpression.Substring(lngLValue + strFind.Length)
                Replace = strLValue & strReplace & strRValue
            Else
                Replace = strExpression
            End If
        Catch exc As Exception
            Console.WriteLine("replace " & exc.Message.ToString)
            Replace = strExpression
        End Try
    End Function

    ''' <summary>
    ''' Convert.ToChar accepts 0 to 65535; values outside that range throw and come back as an empty
    ''' string. This member hides the Visual Basic Chr in this class and its subclasses, including
    ''' for the TAB field.
    ''' </summary>
    Protected Function Chr(ByVal lngValue As Long) As String
        '-----------------------------------------------------------------------------------------------------
        '   Parameters: lngValue as Long.
        '   Notes:      Return an equivalent character of the numeric value; if the value cannot
        '               be converted then an empty string is returned.
        '-----------------------------------------------------------------------------------------------------
        Try
            Return Convert.ToChar(lngValue)
        Catch exc As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Converts the number to decimal text and returns the code of its first character, not the
    ''' number itself: Asc(65) gives 54, the code of the digit 6.
    ''' </summary>
    Protected Function Asc(ByVal lngValue As Long) As Long
        Return Asc(lngValue.ToString)
    End Function

    ''' <summary>
    ''' Returns the ASCII code of the first character. An empty string makes the index throw and
    ''' returns 0, and the ASCII encoder turns a character outside 0 to 127 into the code of a
    ''' question mark, 63.
    ''' </summary>
    Protected Function Asc(ByVal strValue As String) As Long
        Dim ascii As System.Text.ASCIIEncoding
        Dim byteAsciCode() As Byte
        Try
            ascii = New System.Text.ASCIIEncoding()
            byteAsciCode = ascii.GetBytes(strValue)
            Asc = byteAsciCode(0)
        Catch exc As Exception
            Asc = 0
        End Try

    End Function

    ''' <summary>
    ''' Parses the text as a decimal number first, so "255" with 4 characters gives "00FF"; text
    ''' that cannot be converted throws from this overload, which has no Try.
    ''' </summary>
    Protected Function padHex(ByVal strValue As String, ByVal intNumChars As Integer) As String
        Return padHex(CType(strValue, Long), intNumChars)
    End Function

    ''' <summary>
    ''' Uppercase hex padded with zeros on the left; PadLeft never shortens, so 4096 with 2
    ''' characters gives "1000". A negative number gives its full two's-complement hex, sixteen F
    ''' digits for -1.
    ''' </summary>
    Protected Function padHex(ByVal lngValue As Long, ByVal intNumChars As Integer) As String
        Try
            'Convert to hex
            'Pad out string to required length
            padHex = lngValue.ToString("X").PadLeft(intNumChars, "0"c)
        Catch exc As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up strItem in the resources belonging to sysType for the culture in pstrCulture.
    ''' "en-GB" returns the default without a lookup; a missing or empty resource, or any exception
    ''' during the lookup, also returns the default.
    ''' </summary>
    Protected Function getTranslation(ByVal strItem As String, ByVal strDefault As String, ByVal sysType As System.Type) As String
        '-----------------------------------------------------------------------------------------------------
        '   Purpose: Gets the translated text of a resource item for the current culture.
        '   Parameters: strItem - resource item name
        '               strDefault - text returned when no translation is found
        '               sysType (type: System.Type)
        '
        '   Assumptions: UI culture is defaulted to "en-GB",
        '-----------------------------------------------------------------------------------------------------
        Dim ri As New System.Globalization.CultureInfo(pstrCulture)
        Dim s As String

        Dim rm As New System.Resources.ResourceManager(sysType)

        Try
            'Set Resource set to culture
            If Not pstrCulture Is Nothing Then
                If (pstrCulture = "en-GB") Then
                    'Do nothing. Default labels
                    getTranslation = strDefault
                Else
                    s = rm.GetString(strItem, ri)
                    If s = "" Then
                        getTranslation = strDefault
                    Else
                        getTranslation = s
                    End If
                End If
            Else
                getTranslation = strDefault
            End If
        Catch exc As Exception
            getTranslation = strDefault
        Finally
            ri = Nothing
            rm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces two hex digits for a byte-sized value. Non-negative text is padded to two digits,
    ''' so "10" gives "0A"; negative text keeps only the last two digits of its two's-complement
    ''' hex, so "-2" gives "FE". Positive values above 255 are not shortened: "300" gives "12C".
    ''' </summary>
    Protected Function ConvertIntHex(ByVal strValue As String) As String
        'Purpose :  Convert a char(1) to hex
        '           Convert a Int16 to hex
        'Parameters : enter Int32 format integer value as String  
        'Returns : String

        Dim strReturn As String = ""
        Dim lngReturn As Long = 0

        If strValue.Contains("-") Then
            'Me handles conversion of negative Hex number '2' characters access required by parent routine 
            strReturn = Hex(strValue)
            strReturn = strReturn.Substring(strReturn.Length - 2, 2)
        Else
            strReturn = Hex(strValue).PadLeft(2, "0"c)
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Reverses ConvertIntHex for two hex digits: values up to &amp;H7F come back as they are,
    ''' larger ones are read as signed bytes. For "FE", 254 is above 127, so "&amp;HFFFE" is read as
    ''' 65534 and 65536 is subtracted, giving "-2"; "7F" gives "127".
    ''' </summary>
    Protected Function ConvertHexInt(ByVal strValue As String) As String
        'Purpose : Convert a Int16 hex  to  Int32 format string  
        'Returns : String
        Dim strReturn As String = ""
        Dim lngReturn As Long = 0

        'Me handles conversion of negative Hex number '2' characters access required by parent routine 
        If CType("&H" & strValue, Integer) > 127 Then
            lngReturn = CType("&HFF" & strValue, Long)
            lngReturn -= 65536
        Else
            lngReturn = CType("&H" & strValue, Long)
        End If

        Return lngReturn.ToString
    End Function


    ' constants used in conversion of string from/to hexadecimal representation
    Protected Function ConvHex2Str(ByVal HexString As String) As String
        'the .net class library provides a built-in method to convert the bytes to a string (like Encoding.ASCII.GetString(...)!
        Dim Enc As System.Text.Encoding = System.Text.Encoding.Default
        ' Turns each pair of hex digits into one byte and decodes the bytes with the system
        ' default code page, so six digits give three bytes; the input is expected to have an even
        ' number of digits. The exact text "0000" returns an empty string before any parsing.
        Dim bytes As Byte()
        Dim Count As Integer = 0

        If HexString = "0000" Then
            ConvHex2Str = ""
            Exit Function
        End If

        ReDim bytes(HexString.Length / 2 - 1)
        For I As Integer = 0 To HexString.Length - 1 Step 2
            'Hex2Byte
            bytes(Count) = Byte.Parse(HexString.Substring(I, 2), Globalization.NumberStyles.HexNumber)
            Count += 1
        Next
        ConvHex2Str = Enc.GetString(bytes, 0, HexString.Length / 2)
    End Function

    ''' <summary>
    ''' Encodes the string with the system default code page and writes two uppercase hex digits per
    ''' byte, so a byte of 10 becomes "0A"; ConvHex2Str reverses it under the same code page.
    ''' </summary>
    Protected Function ConvStr2Hex(ByVal CharString As String) As String
        'the .net class library provides a built-in method to convert the bytes to a string (like Encoding.ASCII.GetString(...)!
        Dim Enc As System.Text.Encoding = System.Text.Encoding.Default
        Dim bytes() As Byte
        Dim I As Integer
        Dim hexText As String = ""
        ReDim bytes(19)
        bytes = Enc.GetBytes(CharString)
        For I = 0 To bytes.Length - 1
            hexText &= bytes(I).ToString("X").PadLeft(2, "0"c)
        Next
        ConvStr2Hex = hexText.Trim
    End Function

    ''' <summary>
    ''' Sorts the list box by the first two characters of each item: those keys are sorted together
    ''' with the full item texts, so "10 abc" and "02 def" come back as "02 def", "10 abc". An item
    ''' shorter than two characters makes Substring throw before the list is cleared, so the
    ''' exception is logged and the list is left unsorted.
    ''' </summary>
    Protected Sub SortListbox(ByRef sender As ListBox)
        Try
            Dim x As Integer
            Dim temp() As String
            Dim Values() As String
            If sender.Items.Count > 0 Then
                ReDim temp(sender.Items.Count - 1)
                For I As Integer = 0 To sender.Items.Count - 1
                    temp(I) = CStr(sender.Items(I))
                Next

                ReDim Values(temp.Length - 1)
                For z As Integer = 0 To temp.Length - 1
                    'source depends on information positioning...at start or at end to be sorted
                    If temp(z) <> Nothing Then
                        Values(z) = temp(z).Substring(0, 2)
                    End If
                Next

                Array.Sort(Values, temp)

                sender.Items.Clear()
                sender.Items.AddRange(temp)

            End If

        Catch exc As Exception
            Console.WriteLine(exc.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' True only when the Config Options category has a Maximum Demand attribute whose value is
    ''' exactly "Enabled"; a missing attribute gives False. ReactiveMeasurementEnabled applies the
    ''' same rule to kVArh.
    ''' </summary>
    Public ReadOnly Property MaxDemandEnabled() As Boolean
        Get
            If pobjData.Categories("Config Options").Attributes.Exists("Maximum Demand") Then
                If pobjData.Categories("Config Options").Attributes.Item("Maximum Demand").Value = "Enabled" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ReactiveMeasurementEnabled() As Boolean
        Get
            If pobjData.Categories("Config Options").Attributes.Exists("kVArh") Then
                If pobjData.Categories("Config Options").Attributes.Item("kVArh").Value = "Enabled" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Translation comes first: the screen's name is looked up as both object and identifier, and
    ''' the five button captions under "ucBase" fall back to the English defaults; if that throws,
    ''' the previous GuiName is kept. SaveEnabled = SaveIT() then sets save from the access check,
    ''' Startup runs the derived hook, and the security check runs last so its disabling overrides
    ''' anything Startup enabled.
    ''' </summary>
    Public Sub Start(ByVal blnShowGUI As Boolean)

        Dim strGuiText As String = ""
        Try
            strGuiText = ConfigDisplayText(Me.Name, pstrCulture, Me.Name, "")

            tsbRevert.Text = ConfigDisplayText("ucBase", Me.pstrCulture, "tsbRevert", "Revert")
            tsbRecall.Text = ConfigDisplayText("ucBase", Me.pstrCulture, "tsbRecall", "Recall")
            tsbSave.Text = ConfigDisplayText("ucBase", Me.pstrCulture, "tsbSave", "Save")
            tsbPrint.Text = ConfigDisplayText("ucBase", Me.pstrCulture, "tsbPrint", "Print")
            tsbClose.Text = ConfigDisplayText("ucBase", Me.pstrCulture, "tsbClose", "Close")
        Catch exc As Exception
            strGuiText = pstrGuiText
        Finally
            pstrGuiText = strGuiText
        End Try
        SaveEnabled = SaveIT()

        Startup()
        VerifySecurityAccessRights(blnShowGUI)
    End Sub


    ''' <summary>
    ''' For a message starting with "msg" the message text itself is not used: the communications
    ''' object's ErrorDescription is split on commas into a lookup key, default text and a suffix
    ''' appended untranslated, so it needs at least three parts or the index throws. Any other
    ''' message is returned as given. The result always starts with a space.
    ''' </summary>
    Public Function TranslateErrorMessage(ByVal strErrorMessage As String) As String
        Dim strDisplayText As String = ""
        Dim strSplit() As String
        If strErrorMessage.StartsWith("msg") Then
            strSplit = pobjComms.ErrorDescription.Split(CChar(","))
            strDisplayText = ConfigDisplayText(strSplit(0), pobjData.Culture, "information", strSplit(1) & " ") & strSplit(2)
        Else
            strDisplayText = strErrorMessage
        End If
        TranslateErrorMessage = " " & strDisplayText
    End Function

    ''' <summary>
    ''' A handler can set the ByRef flag to False to report failure; with no handler the result is
    ''' True. The parent container is cleared on every path, removing this screen whatever the
    ''' handler answered.
    ''' </summary>
    Public Function DoFullDownload() As Boolean
        'This extra Event was added to support
        'automatic downloading when the meter
        'moves to certain display.
        Dim blnFullDL As Boolean = True

        RaiseEvent FullDownload(blnFullDL)

        'This is used to make sure that the user
        'hasn't moved to a previous form with 
        'the previous key,
        Parent.Controls.Clear()

        'Finally return the value of the FullDL
        Return blnFullDL
    End Function

    ''' <summary>
    ''' Replaces the data object without touching the dirty field, then raises DataChanged with the
    ''' current Dirty value. While no data object is set, Dirty cannot change and SaveIT returns
    ''' True.
    ''' </summary>
    Public Property Data() As PrireVik.MUT.Data_Services.clsData
        Get
            Return pobjData
        End Get
        Set(ByVal Value As PrireVik.MUT.Data_Services.clsData)
            pobjData = Value
            RaiseEvent DataChanged(Dirty)
        End Set
    End Property

    Public Property Comms() As PrireVik.MUT.Communications.clsCommunications
        Get
            Return pobjComms
        End Get
        Set(ByVal Value As PrireVik.MUT.Communications.clsCommunications)
            pobjComms = Value
        End Set
    End Property

    Public Property GuiName() As String
        Get
            Return pstrGuiText
        End Get
        Set(ByVal Value As String)
            pstrGuiText = Value
        End Set
    End Property

    ''' <summary>
    ''' Culture name used by every translation lookup; getTranslation treats "en-GB" as the
    ''' untranslated default.
    ''' </summary>
    Public Property Culture() As String
        Get
            Return pstrCulture
        End Get
        Set(ByVal Value As String)
            pstrCulture = Value
        End Set
    End Property

    ''' <summary>
    ''' The border is set after InitializeComponent, so it overrides any border style the designer
    ''' set.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.BorderStyle = BorderStyle.FixedSingle


        ' Slot 0 holds CR and slot 1 holds LF, whatever Environment.NewLine is.
        pastrSeparator(0) = vbCr 'Adds support for both CRLF & CR line breaks. 
        pastrSeparator(1) = vbLf

    End Sub

End Class
