' Builds a text report of the current meter and its configuration, shows it as rich text, and lets
' the user print it or save it as an RTF file. createReport writes the meter details and then
' walks each category's attributes. It calls the addReportItem overloads and addBlankLine, which
' append every line to two buffers at once: RTF body text for the screen, and plain text with TAB,
' CRLF and <red> marks for the printer. constructRTF wraps the RTF buffer in a fixed header and
' footer only once the whole walk succeeds. A right-click button switches mblnFramMode between
' attribute values and FRAM text, and the report is then rebuilt from empty buffers.
Option Strict On

Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Meter
Imports PrireVik.MUT.Usercontrol_Base
Imports PrireVik.MUT.User

Public Class ucReport

    ''' <summary>
    ''' Prints the plain-text buffer in PrintButton; its TabChar is set just before each job.
    ''' </summary>
    Private mobjPrinter As New clsPrinting

    ''' <summary>
    ''' RTF body of the report, without header and footer; emptied at the start of createReport and
    ''' wrapped by constructRTF.
    ''' </summary>
    Private mstrBuffer As String
    ''' <summary>
    ''' Plain-text twin of mstrBuffer for printing: the same lines, with TAB for indents, CRLF for
    ''' line ends and &lt;red&gt;…&lt;/red&gt; around values.
    ''' </summary>
    Private mstrPrint As String
    ''' <summary>
    ''' False shows attribute names with their values; True shows each attribute's FRAM text with
    ''' its label in brackets. It starts False and is flipped only by cmdMode_Click.
    ''' </summary>
    Private mblnFramMode As Boolean

    ''' <summary>
    ''' Folded energy labels already reported, as "label: value" lines joined by CRLF, used to skip
    ''' repeats when reactive measurement is off; cleared at each createReport.
    ''' </summary>
    Private mstrChInfo As String = ""

    Protected Overrides Sub Startup()
        MyBase.Startup()

        RevertShown = False
        RecallShown = False

        rtfReport.Dock = DockStyle.Fill


        ' The report is built once here at startup and stays until the mode button rebuilds it.
        createReport()

        SaveOverrideEnable = True

        ' Marked dirty so the report can be saved straight away without any edit, matching what
        ' SaveButton restores after each save.
        Dirty = True

        AlwaysAllowClose = True
        pstrGuiText = "Report"


    End Sub

    ''' <summary>
    ''' Prints mstrPrint, not the RichTextBox contents, so only what the add methods wrote to the
    ''' plain-text buffer reaches the printer.
    ''' </summary>
    Protected Overrides Sub PrintButton()

        ' A new PrinterSettings opens the dialog on the default printer; the settings chosen there
        ' go to StartPrint.
        Dim dlgPrint As New PrintDialog With {.PrinterSettings = New System.Drawing.Printing.PrinterSettings}
        pmsgResult = dlgPrint.ShowDialog

        If pmsgResult = Windows.Forms.DialogResult.OK Then
            RaiseShowMessage(ConfigDisplayText("ucReport", pstrCulture, "msgprintstarted", "Starting Print Job"))
            Me.Refresh()
            mobjPrinter.TabChar = TAB
            mobjPrinter.StartPrint(mstrPrint, dlgPrint.PrinterSettings)
            Me.Refresh()

            ' The base handling and the success message run only after StartPrint returns; a
            ' cancelled dialog does nothing at all.
            MyBase.PrintButton()
            RaiseShowMessage(ConfigDisplayText("ucReport", pstrCulture, "msgprintsuccess", "Report Successfully Printed"))
        End If

    End Sub

    ''' <summary>
    ''' Any failure while saving is written to the console and shown to the user as a message.
    ''' </summary>
    Protected Overrides Sub SaveButton()

        Dim dlgSaveFile As New SaveFileDialog()

        Try

            Dim strFilename As String

            strFilename = ""

            ' Only .rtf is offered, matching saveReport, which writes the RichTextBox contents as
            ' RTF.
            dlgSaveFile.Filter = "*.rtf|*.rtf"
            dlgSaveFile.Title = "Save Report"

            pmsgResult = dlgSaveFile.ShowDialog
            If pmsgResult = Windows.Forms.DialogResult.OK Then
                strFilename = dlgSaveFile.FileName
                ' The file holds what rtfReport shows now, so it follows the current view,
                ' attributes or FRAM.
                saveReport(strFilename)

                MyBase.SaveButton()
                Dirty = True ' the base clears it; the report stays saveable, in either view

            End If
        Catch ex As Exception
            Console.WriteLine("savebutton " & ex.Message.ToString)
            RaiseShowMessage(ConfigDisplayText("ucReport", pstrCulture, "msgsavefailed", "Failed To Save Report"))
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds both buffers from scratch, so it can run again after a mode switch; the displayed
    ''' text changes only when the whole walk succeeds.
    ''' </summary>
    Private Sub createReport()

        Dim intIndex As Integer
        Dim intCategory As Integer
        Dim intAttribute As Integer

        Dim objAttribute As clsAttribute
        Dim objCategory As clsCategory
        Dim strCategory As String
        Dim strAttributeFilter As String = ""
        Dim ValidFilterItem As Boolean = False
        Dim blnReactiveEnabled As Boolean

        Try
            mstrBuffer = ""
            mstrPrint = ""

            Dim objMeter As clsMeterInformation = pobjData.Meter

            ' Date and time are read when the report is built, so a rebuild after a mode switch
            ' shows the new time.
            Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "Date", "Date"), My.Computer.Clock.LocalTime.ToShortDateString)
            Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "Time", "Time"), My.Computer.Clock.LocalTime.ToShortTimeString)

            Me.addBlankLine()
            Dim strMeter As String = ""
            strMeter = ConfigDisplayText(Me.Name, pobjData.Culture, "Meter", "Meter")

            ' For manufacturer "AMP" the line is MeterNo, Hardware, a space and Software; for any
            ' other it is MeterNo, CrossReferenceHardware, Hardware in brackets and Software.
            If objMeter.Manufacturer = "AMP" Then
                Me.addReportItem(strMeter, objMeter.MeterNo & objMeter.Hardware & " " & objMeter.Software)
            Else
                ' A hardware code of two characters or fewer after trimming has its dashes removed
                ' first: " -1 " becomes " 1 ", trims to "1" and shows as "(1)", while "AB-1" stays
                ' "(AB-1)".
                If objMeter.Hardware.ToString.Trim.Length > 2 Then
                    Me.addReportItem(strMeter, objMeter.MeterNo & objMeter.CrossReferenceHardware & "(" & objMeter.Hardware & ")" & objMeter.Software)
                Else
                    Me.addReportItem(strMeter, objMeter.MeterNo & objMeter.CrossReferenceHardware & "(" & objMeter.Hardware.Replace("-", "").ToString.Trim() & ")" & objMeter.Software)
                End If
            End If


            Me.addBlankLine()

            Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "Hardware Description", "Hardware Description"))
            Me.addReportItem(objMeter.HardwareDescription, True)
            Me.addBlankLine()

            ' Software description lines appear only when it is not empty; the blank line after it
            ' is written either way.
            If objMeter.SoftwareDescription <> "" Then
                Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "Software Description", "Software Description"))
                Me.addReportItem(objMeter.SoftwareDescription, True)
            End If
            Me.addBlankLine()


            Me.addReportItem("******** " & ConfigDisplayText(Me.Name, pobjData.Culture, "Configuration Settings", "Configuration Settings") & " ********")
            Me.addBlankLine()

            ' The meter object is needed only for the header lines above.
            objMeter = Nothing

            ' Outside config mode the category at index 0 is left out of the report.
            If pobjData.ConfigMode Then
                intIndex = 0
            Else
                intIndex = 1
            End If

            ' Read once for the whole walk. When it is False, quadrant labels are folded into
            ' forward and reverse and repeated lines are dropped.
            blnReactiveEnabled = ReactiveMeasurementEnabled
            ' Cleared here and not only at startup, so a rebuild after a mode switch does not
            ' treat the earlier run's lines as repeats.
            mstrChInfo = ""
            For intCategory = intIndex To pobjData.Categories.Count - 1
                ' Records whether this category produced any attribute line; used below to print
                ' "[no current data]" for three categories.
                ValidFilterItem = False
                objCategory = pobjData.Categories(intCategory)
                strCategory = objCategory.Name

                ' Supported categories print no heading here, except maximum demand when
                ' MaxDemandEnabled; categories that are not supported always print their
                ' translated name.
                If objCategory.Supported Then
                    If strCategory.ToLower = "maximum demand" Then
                        If MaxDemandEnabled Then
                            Me.addReportItem(objCategory.Translation)
                        End If
                    End If
                Else
                    Me.addReportItem(objCategory.Translation)
                End If
                Console.WriteLine("Checking Report Data For " & strCategory)
                ' VB And evaluates both sides, so dataIsValid runs even when ActiveCount is 0. A
                ' category with no active attributes, or one that fails dataIsValid, gets a single
                ' "[no current data]" line.
                If objCategory.Attributes.ActiveCount > 0 And Me.dataIsValid(strCategory) Then

                    ' Every attribute is walked here, not just the first ActiveCount that
                    ' dataIsValid checks; Nothing entries are skipped.
                    For intAttribute = 0 To objCategory.Attributes.Count - 1
                        objAttribute = objCategory.Attributes(intAttribute)
                        ' Energy registration has its own filter: the FRAM value must not be
                        ' "0000", the value must not be empty, "Not Used" or "Disabled", and only
                        ' "Enabled" attributes are listed.
                        If strCategory.ToLower = "energy registration" Then

                            If objAttribute IsNot Nothing Then

                                ' Config-mode-only attributes appear only in config mode; all
                                ' others pass this test.
                                If (objAttribute.ConfigModeOnly And pobjData.ConfigMode) Or Not objAttribute.ConfigModeOnly Then
                                    If objAttribute.FRAMValue <> "0000" Then
                                        If objAttribute.Detail.ConfigureData Then
                                            Console.WriteLine(objAttribute.Name & " : " & objAttribute.Value & " : " & objAttribute.FRAMText & " : " & objAttribute.Detail.Address)
                                            If (objAttribute.Value <> "" And objAttribute.Value <> "Not Used" And objAttribute.Value <> "Disabled") Then
                                                If mblnFramMode Then
                                                    ' IndexOf("Ignore") <= 0 lets through aliases
                                                    ' without "Ignore" and those that begin with it;
                                                    ' "Ignore" anywhere later drops the attribute.
                                                    If objAttribute.Value = "Enabled" And objAttribute.AliasName.IndexOf("Ignore") <= 0 Then

                                                        ' The label is the attItems text keyed by
                                                        ' AttributeID, with the alias as fallback.
                                                        strAttributeFilter = ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName)
                                                        If Not blnReactiveEnabled Then
                                                            ' Folding example: "Import (QI)" and "Import (QIV)"
                                                            ' both become "Import (F)", and (QII) and (QIII)
                                                            ' become (R). The first adds "Import (F): Enabled"
                                                            ' to mstrChInfo; the second then finds that text and
                                                            ' is not reported. Replacing "(QI)" first leaves
                                                            ' "(QII)", "(QIII)" and "(QIV)" intact, because none
                                                            ' of them has ")" right after "(QI".
                                                            If mstrChInfo.IndexOf(strAttributeFilter.Replace("(QI)", "(F)").Replace("(QII)", "(R)").Replace("(QIV)", "(F)").Replace("(QIII)", "(R)").Trim() & ": " & objAttribute.Value) < 0 Then

                                                                mstrChInfo = mstrChInfo & strAttributeFilter.Replace("(QI)", "(F)").Replace("(QII)", "(R)").Replace("(QIV)", "(F)").Replace("(QIII)", "(R)").Trim() & ": " & objAttribute.Value & CRLF



                                                                ' In FRAM view the line shows the FRAM text with the
                                                                ' folded label in brackets, while mstrChInfo still
                                                                ' records the label with its value.
                                                                Me.addReportItem(objAttribute.FRAMText, "(" & strAttributeFilter.Replace("(QI)", "(F)").Replace("(QII)", "(R)").Replace("(QIV)", "(F)").Replace("(QIII)", "(R)").Trim() & ")", True)
                                                                Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Add")
                                                                ValidFilterItem = True
                                                            End If
                                                        Else

                                                            ' With reactive measurement on, the unfolded label
                                                            ' is used and nothing is checked for repeats.
                                                            Me.addReportItem(objAttribute.FRAMText, "(" & strAttributeFilter & ")", True)
                                                            Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Add")
                                                            ValidFilterItem = True
                                                        End If

                                                    End If
                                                Else
                                                    ' Attribute view uses the same filter; the line is
                                                    ' the label with its value, which here is always
                                                    ' "Enabled".
                                                    If objAttribute.Value = "Enabled" And objAttribute.AliasName.IndexOf("Ignore") <= 0 Then
                                                        strAttributeFilter = ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName)

                                                        If Not blnReactiveEnabled Then
                                                            If mstrChInfo.IndexOf(strAttributeFilter.Replace("(QI)", "(F)").Replace("(QII)", "(R)").Replace("(QIV)", "(F)").Replace("(QIII)", "(R)").Trim() & ": " & objAttribute.Value) < 0 Then

                                                                mstrChInfo = mstrChInfo & strAttributeFilter.Replace("(QI)", "(F)").Replace("(QII)", "(R)").Replace("(QIV)", "(F)").Replace("(QIII)", "(R)").Trim() & ": " & objAttribute.Value & CRLF

                                                                Me.addReportItem(strAttributeFilter.Replace("(QI)", "(F)").Replace("(QII)", "(R)").Replace("(QIV)", "(F)").Replace("(QIII)", "(R)").Trim(), objAttribute.Value, True)

                                                                Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Add")
                                                                ValidFilterItem = True
                                                            End If
                                                        Else
                                                            Me.addReportItem(strAttributeFilter, objAttribute.Value, True)

                                                            Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Add")
                                                            ValidFilterItem = True
                                                        End If
                                                    End If
                                                End If

                                            Else

                                                Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore")

                                            End If
                                        Else
                                            Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore")
                                        End If
                                    Else
                                        Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore")
                                    End If
                                Else
                                    Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore")
                                End If
                            End If
                        Else
                            ' Other categories accept any value except empty and "Not Used", and
                            ' require ConfigureData.
                            If objAttribute IsNot Nothing Then

                                If (objAttribute.ConfigModeOnly And pobjData.ConfigMode) Or Not objAttribute.ConfigModeOnly Then

                                    If objAttribute.Value <> "" And objAttribute.Value <> "Not Used" Then
                                        Console.WriteLine("objAttribute.Detail.ConfigureData:" & objAttribute.Detail.ConfigureData)
                                        If objAttribute.Detail.ConfigureData Then
                                            ' Maximum demand lines use the alias untranslated, and
                                            ' are left out entirely when MaxDemandEnabled is
                                            ' False.
                                            If strCategory.ToLower = "maximum demand" Then
                                                If MaxDemandEnabled Then
                                                    If mblnFramMode Then
                                                        Me.addReportItem(objAttribute.FRAMText, "(" & objAttribute.AliasName & ")", True)
                                                        ValidFilterItem = True
                                                    Else
                                                        Me.addReportItem(objAttribute.AliasName, objAttribute.Value, True)
                                                        ValidFilterItem = True
                                                    End If
                                                End If
                                            Else
                                                Console.WriteLine("objAttribute.AliasName :" & objAttribute.AliasName)
                                                Console.WriteLine("objAttribute.Value:" & objAttribute.Value)
                                                Console.WriteLine("objAttribute.FRAMText:" & objAttribute.FRAMText)
                                                Console.WriteLine("objAttribute.Detail.ConfigureData:" & objAttribute.Detail.ConfigureData)
                                                If mblnFramMode Then
                                                    Dim strFramText As String = ""
                                                    Dim intLength As Integer = 0

                                                    strFramText = objAttribute.FRAMText

                                                    ' FRAM text over 50 characters is split into three
                                                    ' lines; shorter text stays on one line.
                                                    If strFramText.Length > 50 Then


                                                        intLength = strFramText.Length


                                                        ' For 60 characters the pieces start at 0, 20 and
                                                        ' 40, each 20 long. CInt rounds the divisions when
                                                        ' the length is not a multiple of 3, and the last
                                                        ' piece takes the rest.
                                                        strFramText = strFramText.Substring(0, CInt(intLength / 3)) & Environment.NewLine & strFramText.Substring(CInt(intLength / 3), CInt(intLength / 3)) & Environment.NewLine & strFramText.Substring(2 * CInt(intLength / 3))

                                                    End If

                                                    ' Security aliases keep the text before the first
                                                    ' "_" as it is and translate only the rest. Example:
                                                    ' "A_Key" gives "A_" plus the ucSecurity text for
                                                    ' "Key". Aliases without "_" are translated as
                                                    ' other attributes are.
                                                    If strCategory.ToLower = "security" And objAttribute.AliasName.Contains("_") Then
                                                        Me.addReportItem(strFramText, "(" & objAttribute.AliasName.Substring(0, objAttribute.AliasName.IndexOf("_")) & "_" & ConfigDisplayText("ucSecurity", pobjData.Culture, objAttribute.AliasName.Substring(objAttribute.AliasName.IndexOf("_") + 1), objAttribute.AliasName.Substring(objAttribute.AliasName.IndexOf("_") + 1)) & ")", True)
                                                    Else
                                                        Me.addReportItem(strFramText, "(" & ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName) & ")", True)
                                                    End If
                                                    ValidFilterItem = True
                                                Else
                                                    Dim strValue As String

                                                    If strCategory.ToLower = "displays" Then
                                                        strValue = objAttribute.Value
                                                        If strValue.Contains("(") Then
                                                            ' The value is translated by the four characters
                                                            ' after its first "(": for "Total (ABCD) x" the
                                                            ' ucDisplays key is "ABCD" and the full value is the
                                                            ' fallback. Fewer than four characters after "("
                                                            ' make Substring throw, which ends the whole build
                                                            ' in the catch below.
                                                            Dim strDisplayText As String = strValue.Substring(strValue.IndexOf("(") + 1, 4)
                                                            strDisplayText = ConfigDisplayText("ucDisplays", pobjData.Culture, strDisplayText, strValue)
                                                            Me.addReportItem(ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName), strDisplayText, True)
                                                        Else

                                                            Me.addReportItem(ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName), objAttribute.Value, True)
                                                        End If
                                                    Else
                                                        ' Same prefix handling as in the FRAM branch above,
                                                        ' here followed by the value instead of a bracketed
                                                        ' label.
                                                        If strCategory.ToLower = "security" Then
                                                            If objAttribute.AliasName.Contains("_") Then
                                                                Me.addReportItem(objAttribute.AliasName.Substring(0, objAttribute.AliasName.IndexOf("_")) & "_" & ConfigDisplayText("ucSecurity", pobjData.Culture, objAttribute.AliasName.Substring(objAttribute.AliasName.IndexOf("_") + 1), objAttribute.AliasName.Substring(objAttribute.AliasName.IndexOf("_") + 1)), objAttribute.Value, True)
                                                            Else
                                                                Me.addReportItem(ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName), objAttribute.Value, True)
                                                            End If
                                                        Else
                                                            Me.addReportItem(ConfigDisplayText("attItems", pobjData.Culture, CType(objAttribute.AttributeID, String), objAttribute.AliasName), objAttribute.Value, True)
                                                        End If
                                                    End If
                                                    ValidFilterItem = True
                                                End If
                                            End If
                                        Else
                                            Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore:ConfigureData:" & objAttribute.Detail.ConfigureData)
                                        End If
                                    Else
                                        Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore:Value")
                                    End If
                                Else
                                    Console.WriteLine("ReportAttribute:" & objAttribute.Name & ":" & objAttribute.AliasName & ":Ignore:ConfigModeOnly:" & objAttribute.ConfigModeOnly)
                                End If
                            End If
                        End If

                    Next intAttribute

                    ' Only these three categories get "[no current data]" when every attribute was
                    ' filtered out; other categories just end with the blank line.
                    If Not ValidFilterItem And strCategory.ToLower = "energy registration" Then
                        Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "[no current data]", "[no current data]"), True)
                    End If

                    If Not ValidFilterItem And strCategory.ToLower = "security" Then
                        Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "[no current data]", "[no current data]"), True)
                    End If

                    If Not ValidFilterItem And strCategory.ToLower = "system options" Then
                        Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "[no current data]", "[no current data]"), True)
                    End If

                Else
                    ' Reached when the category has no active attributes or dataIsValid returns
                    ' False.
                    Me.addReportItem(ConfigDisplayText(Me.Name, pobjData.Culture, "[no current data]", "[no current data]"), True)
                End If
                Me.addBlankLine()
            Next intCategory

            ' Runs only if the loop finished. After an exception rtfReport keeps its previous
            ' contents and the user is told the report was not built.
            Me.constructRTF()

        Catch ex As Exception
            ' The catch also covers errors from constructRTF, such as the Rtf setter rejecting the
            ' text.
            Console.WriteLine("createReport: " & ex.Message.ToString)
            RaiseShowMessage(ConfigDisplayText("ucReport", pstrCulture, "msgreportfailed", "Failed To Build Report"))
        Finally

            objCategory = Nothing
            objAttribute = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when none of the first ActiveCount attributes of the named category lacks the
    ''' data the report needs; returns False as soon as one does, and on any exception. The result
    ''' depends only on flgIsFinished; flgIsCategoryValid and flgIsDataValid do not change it.
    ''' </summary>
    Private Function dataIsValid(ByRef strCatergoryName As String) As Boolean

        Dim flgIsCategoryValid As Boolean
        Dim flgIsDataValid As Boolean
        Dim flgIsFinished As Boolean
        Dim intCounter As Integer
        Dim intIndex As Integer
        Dim objAttribute As clsAttribute
        Dim objCategory As clsCategory
        Dim lstrMsg As String = ""

        Try

            flgIsDataValid = False

            ' strCatergoryName is only read; it is never assigned here despite ByRef.
            objCategory = pobjData.Categories(strCatergoryName)
            '60084688 Report was not displaying Energy Registration data

            If strCatergoryName.ToLower = "energy registration" Or strCatergoryName.ToLower = "displays" Or strCatergoryName.ToLower = "security" Or strCatergoryName.ToLower = "system options" _
            Or strCatergoryName.ToLower = "communication options" Or strCatergoryName.ToLower = "pulsed output" Or strCatergoryName.ToLower = "tamper detection" _
            Or strCatergoryName.ToLower = "maximum demand" Or strCatergoryName.ToLower = "display legends" Or strCatergoryName.ToLower = "tou" Or strCatergoryName.ToLower = "daylight saving" Or strCatergoryName.ToLower = "load profiling" Or strCatergoryName.ToLower = "relay operation" Or strCatergoryName.ToLower = "entry tables" _
            Or strCatergoryName.ToLower = "tamper event" Or strCatergoryName.ToLower = "previous billing" Then

                ' For the listed categories, attributes without ConfigureData always count as
                ' present, and an "Enabled" attribute is checked only for a FRAM value.
                With objCategory.Attributes
                    intCounter = .ActiveCount
                    If intCounter > 0 Then
                        ' Only indices 0 to ActiveCount - 1 are checked.
                        For intIndex = 0 To intCounter - 1

                            objAttribute = .Item(intIndex)

                            If objAttribute.Detail.ConfigureData Then
                                If objAttribute.Value = "Enabled" Then
                                    ' An enabled attribute with no FRAM value stops the scan and
                                    ' makes the result False.
                                    If objAttribute.FRAMValue = "" Then
                                        flgIsCategoryValid = False
                                        flgIsFinished = True
                                        Exit For
                                    Else
                                        flgIsCategoryValid = True
                                    End If
                                Else
                                    ' A missing value or FRAM value makes the result False in two
                                    ' cases. If the attribute is config-mode-only and config mode
                                    ' is on, scanning continues but the result is already fixed;
                                    ' if it is not config-mode-only, scanning stops.
                                    ' Config-mode-only attributes outside config mode are passed
                                    ' over.
                                    If objAttribute.Value = "" Or objAttribute.FRAMValue = "" Then
                                        If objAttribute.ConfigModeOnly And pobjData.ConfigMode Then
                                            flgIsDataValid = True
                                            flgIsFinished = True
                                        ElseIf Not objAttribute.ConfigModeOnly Then
                                            flgIsCategoryValid = False
                                            flgIsFinished = True
                                            Exit For
                                        End If

                                    Else
                                        flgIsCategoryValid = True
                                    End If
                                End If
                            Else
                                flgIsCategoryValid = True
                            End If

                        Next intIndex
                    Else
                        ' No active attributes also gives False.
                        flgIsCategoryValid = False
                        flgIsFinished = True
                    End If
                End With

            Else

                ' All other categories apply the missing-value rule to every active attribute,
                ' with no ConfigureData or "Enabled" check.
                With objCategory.Attributes
                    intCounter = .ActiveCount
                    If intCounter > 0 Then
                        For intIndex = 0 To intCounter - 1
                            objAttribute = .Item(intIndex)
                            If (.Item(intIndex).Value = "" Or objAttribute.FRAMValue = "") Then
                                If (objAttribute.ConfigModeOnly And pobjData.ConfigMode) Then
                                    flgIsDataValid = True
                                    flgIsFinished = True
                                ElseIf Not objAttribute.ConfigModeOnly Then
                                    flgIsCategoryValid = False
                                    flgIsFinished = True
                                    Exit For
                                End If

                            Else
                                flgIsCategoryValid = True
                            End If
                        Next intIndex
                    Else
                        flgIsCategoryValid = False
                        flgIsFinished = True
                    End If
                End With

            End If
            If Not flgIsCategoryValid Then
                If lstrMsg = "" Then
                    lstrMsg = objCategory.Name
                Else
                    lstrMsg = lstrMsg & CRLF & objCategory.Name
                End If

            Else
                If flgIsDataValid Then
                    If lstrMsg = "" Then
                        lstrMsg = objCategory.Translation
                    Else
                        lstrMsg = lstrMsg & CRLF & objCategory.Translation
                    End If

                End If
            End If

            flgIsDataValid = False
            ' Example: two active attributes, the first with a value and a FRAM value, the second
            ' not config-mode-only with an empty FRAM value. flgIsFinished becomes True at the
            ' second, the function returns False, and createReport prints "[no current data]".
            dataIsValid = Not flgIsFinished

        Catch ex As Exception
            Console.WriteLine("DataIsValid " & ex.Message.ToString)
            dataIsValid = False
        Finally
            objCategory = Nothing
            objAttribute = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Ends a line in both buffers; after an item that already ended its line, this leaves an empty
    ''' line.
    ''' </summary>
    Private Sub addBlankLine()
        mstrBuffer = mstrBuffer & "\par "
        mstrPrint = mstrPrint & CRLF
    End Sub

    ''' <summary>
    ''' Heading form: no value and no indent.
    ''' </summary>
    Private Sub addReportItem(ByVal strItem As String)

        addReportItem(strItem, "", False)
    End Sub

    ''' <summary>
    ''' Item with a value, not indented.
    ''' </summary>
    Private Sub addReportItem(ByVal strItem As String, ByVal strValue As String)

        addReportItem(strItem, strValue, False)
    End Sub

    ''' <summary>
    ''' Indented line with no value.
    ''' </summary>
    Private Sub addReportItem(ByVal strItem As String, ByVal blnIndent As Boolean)

        addReportItem(strItem, "", blnIndent)
    End Sub
    '60084688
    Private Sub addEnergyRegReportItem(ByVal strItem As String, ByVal blnIndent As Boolean)


        ' Like addReportItem, but takes no value and always puts TAB before each piece in the
        ' print text, whatever blnIndent is. A single piece gets no line break at all, so the
        ' caller has to end the line.
        Dim strElements() As String
        Dim intIndex As Integer
        Dim strTab As String
        Dim strLineBreak As String
        Dim strEnergyElement As String

        strTab = ""
        strEnergyElement = ""
        Try

            If blnIndent Then
                strTab = "\tab "
            End If

            strLineBreak = "\par "
            ' Empty pieces are dropped, so adjacent separators do not make empty lines.
            strElements = strItem.Split(pastrSeparator, StringSplitOptions.RemoveEmptyEntries)

            For intIndex = 0 To strElements.GetUpperBound(0)
                strEnergyElement = strElements(intIndex)

                mstrBuffer = mstrBuffer & strTab & escapeRTF(strEnergyElement)
                mstrPrint = mstrPrint & TAB & strEnergyElement


                If strElements.GetUpperBound(0) > 0 Then
                    mstrBuffer = mstrBuffer & strLineBreak
                    mstrPrint = mstrPrint & CRLF
                End If
            Next intIndex

        Catch ex As Exception
            Console.WriteLine("addreportitem " & ex.Message.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Splits strItem on pastrSeparator, writes each piece on its own line when there are several,
    ''' then appends the value in red after ": ". Example: item "Rate" with value "On" and an indent
    ''' gives "\tab Rate: \cf1 On\cf0 \par " in RTF, and TAB &amp; "Rate: &lt;red&gt;On&lt;/red&gt;"
    ''' &amp; CRLF in the print text.
    ''' </summary>
    Private Sub addReportItem(ByVal strItem As String, ByVal strValue As String, ByVal blnIndent As Boolean)

        Dim strElements() As String
        Dim intIndex As Integer
        Dim strTab As String
        Dim strLineBreak As String
        Dim strElement As String

        strTab = ""
        strElement = ""
        Try

            If blnIndent Then
                strTab = "\tab "
            End If

            strLineBreak = "\par "
            ' If strItem is empty or holds only separators, no pieces remain, GetUpperBound is -1,
            ' and only the value or the line break is written.
            strElements = strItem.Split(pastrSeparator, StringSplitOptions.RemoveEmptyEntries)

            For intIndex = 0 To strElements.GetUpperBound(0)
                strElement = strElements(intIndex)

                ' Text is escaped by escapeRTF, so a backslash, { or } in an item or value is not
                ' read as RTF syntax.
                mstrBuffer = mstrBuffer & strTab & escapeRTF(strElement)
                mstrPrint = mstrPrint & If(blnIndent, TAB, "") & strElement


                ' With two or more pieces each one ends its own line, so a value then starts a new
                ' line with ": ". For example, pieces "A" and "B" with value "V" give lines "A",
                ' "B" and ": V".
                If strElements.GetUpperBound(0) > 0 Then
                    mstrBuffer = mstrBuffer & strLineBreak
                    mstrPrint = mstrPrint & CRLF
                End If
            Next intIndex

            If strValue <> "" Then
                ' \cf1 selects entry 1 of the header's colour table, which is red, and \cf0 goes
                ' back to the default colour; the print text marks the same span with <red> tags.
                mstrBuffer = mstrBuffer & ": \cf1 " & escapeRTF(strValue) & "\cf0 " & strLineBreak
                mstrPrint = mstrPrint & ": <red>" & strValue & "</red>" & CRLF
            Else

                mstrBuffer = mstrBuffer & strLineBreak
                mstrPrint = mstrPrint & CRLF
            End If
        Catch ex As Exception
            ' Errors are only logged, so the build goes on with the next item.
            Console.WriteLine("addreportitem " & ex.Message.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Escapes \, { and } and writes characters outside ASCII as \u with a "?" fallback (the header's
    ''' \uc1), so text is shown as it is.
    ''' </summary>
    Private Function escapeRTF(ByVal strText As String) As String
        Dim strEscaped As String = ""
        For Each chrText As Char In strText
            If chrText = "\"c Or chrText = "{"c Or chrText = "}"c Then
                strEscaped = strEscaped & "\" & chrText
            ElseIf AscW(chrText) > 127 Then
                strEscaped = strEscaped & "\u" & If(AscW(chrText) > 32767, AscW(chrText) - 65536, AscW(chrText)) & "?"
            Else
                ' Other ASCII characters, control characters included, are copied unchanged.
                strEscaped = strEscaped & chrText
            End If
        Next
        Return strEscaped
    End Function

    Private Sub saveReport(ByVal strFile As String)

        ' RichTextBox.SaveFile with only a path writes RTF, so the file keeps the displayed fonts
        ' and colours.
        Me.rtfReport.SaveFile(strFile)

    End Sub

    Private Sub constructRTF()

        Dim strHeader As String
        Dim strFooter As String

        strHeader = "{\rtf1\ansi\ansicpg1252\deff0\deflang2057{\fonttbl{\f0\fswiss\fprq2\fcharset0 Verdana;}{\f1\fswiss\fcharset0 Arial;}}{\colortbl ;\red255\green0\blue0;}\viewkind4\uc1\pard\nowidctlpar\f0\fs20"
        ' The footer switches to font 1, adds a last paragraph mark and closes the group opened in
        ' the header.
        strFooter = "\pard\f1\par}"

        ' Setting Rtf replaces the whole contents; text the control cannot parse makes the setter
        ' throw, and createReport's catch handles it.
        Me.rtfReport.Rtf = strHeader & mstrBuffer & strFooter

    End Sub

    ''' <summary>
    ''' The caption names the view a click switches to, not the current one.
    ''' </summary>
    Private Sub labelModeButton()
        If mblnFramMode Then
            Me.cmdMode.Text = "Show Attributes"
        Else
            Me.cmdMode.Text = "Show FRAM"
        End If
    End Sub

    ''' <summary>
    ''' A right-click toggles the mode button at the click point, but only for a super user or in
    ''' config mode; any other click, or any other user, hides it.
    ''' </summary>
    Private Sub rtfReport_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rtfReport.MouseUp

        If e.Button = Windows.Forms.MouseButtons.Right Then
            If pobjData.User.AccessLevel = clsUser.enAccessLevels.SuperUser_AL Or pobjData.ConfigMode Then ' limit visibility here.
                If Me.cmdMode.Visible Then
                    Me.cmdMode.Hide()
                Else
                    ' The caption is refreshed before each show, since mblnFramMode may have
                    ' changed since the last one.
                    labelModeButton()
                    Me.cmdMode.Left = e.Location.X
                    Me.cmdMode.Top = e.Location.Y
                    Me.cmdMode.Show()
                End If
            Else
                Me.cmdMode.Hide()
            End If
        Else
            Me.cmdMode.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Hides the button, flips the view and rebuilds the whole report; createReport empties the
    ''' buffers and mstrChInfo, so the new view starts clean.
    ''' </summary>
    Private Sub cmdMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMode.Click

        Me.cmdMode.Hide()
        mblnFramMode = Not mblnFramMode
        createReport()

    End Sub
End Class
