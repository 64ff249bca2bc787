' Drives a meter over a serial link through one clsFlag object and keeps what it learns in a
' shared clsData model that callers assign through Data. InterrogateMeter, ConfigureMeter and
' Compare all open with the same chain: SignOnMeter, then SetMeterAcessLevel, then
' ReadHWAndSWBytes, with the latter two also calling ReadSecurityAccessLevels; each step returns
' False to stop the chain. Interrogation reads attributes into the model. Configuration first
' proves the connected meter matches the model, then writes attributes gated by ProcessCategory
' and ProcessAttributes, and ends with the commands in FinaliseConfiguration. The single-command
' methods sign on themselves, call Compare first, or, when told to skip the comparison, write on a
' session already open. Failures leave their text in ErrorDescription, mostly through the
' Format*Error helpers, and the flag object's events are raised again from this class.
Option Explicit On 

Imports PrireVik.Communications.Flag
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Meter

Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' The class owns a single flag object created in the constructor. Methods that sign on change that
''' object's settings (baud rate, length checks, turnaround delay, block sizes), and those settings
''' stay in place for later calls unless another method sets them again.
''' </summary>
Public Class clsCommunications

#Region "Events"
    ''' <summary>
    ''' Raised from mobjFlag_Receive with the text the flag object reports as received. Transmit,
    ''' Progress and SettingsChanged are forwarded the same way by the handlers near the end of the
    ''' class.
    ''' </summary>
    Public Event Receive(ByVal rx As String)
    Public Event Transmit(ByVal tx As String)
    Public Event Progress()
    Public Event SettingsChanged(ByVal NewSettings As String)

#End Region

#Region "Private Attributes"
    ''' <summary>
    ''' Shared data model. It is never created here, so Data must be assigned before calling any
    ''' method that reads the model, including SetBaudRate; otherwise the first access to mobjData
    ''' throws.
    ''' </summary>
    Private mobjData As clsData
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses near the end of the class receive its events. It
    ''' is created in New, and no other code in this class assigns it.
    ''' </summary>
    Private WithEvents mobjFlag As clsFlag
    ''' <summary>
    ''' Last error text. Failing methods overwrite it, but nothing clears it on success, so it only
    ''' describes the most recent call that returned False.
    ''' </summary>
    Private mstrErrorDescription As String
    Private mblnCheckSWareOptions As Boolean   '=False
    ''' <summary>
    ''' SignOnMeter looks for this text in the shortened sign-on reply. A match at any index above
    ''' zero marks the meter as not LG type and skips the 'x' masking of the reply.
    ''' </summary>
    Private Const AMPBrand As String = "AMP"


    ' Attributes used in security readings
    '********************************************************************
    Private Const Customernumber As String = "Customer Number"
    Private Const Serialnumber As String = "Serial Number"
    Private Const Iecdeviceaddress As String = "IEC Device Address"
    Private Const Rates As String = "Rates"
    ''' <summary>
    ''' Schemeid, Reversepowerlevel and Calculatevalue are matched exactly against attribute names
    ''' in ProcessAttributes for the system options category. Attribute names in the model must
    ''' equal these strings character for character, or those attributes are refused in customer
    ''' mode.
    ''' </summary>
    Private Const Schemeid As String = "Scheme ID"
    Private Const Phaseonvoltage As String = "Phase On Voltage"

    Private Const Reversepowerlevel As String = "Reverse Power Level(Active Only kWh)"
    Private Const Calculatevalue As String = "Calculate kVah/RMS Value"
    '********************************************************************
    Private mlngAddress As Long = 0

#End Region

#Region "Properties"

    ''' <summary>
    ''' The model that every operation reads and updates. Compare, InterrogateMeter and SignOnMeter
    ''' go through this property, while other methods use the field directly; both reach the same
    ''' object.
    ''' </summary>
    Public Property Data() As clsData
        Get
            Return mobjData
        End Get
        Set(Value As clsData)
            mobjData = Value
        End Set
    End Property

    Public ReadOnly Property Flag() As clsFlag
        Get
            Return mobjFlag
        End Get
    End Property

    Public ReadOnly Property ErrorDescription() As String
        Get
            Return mstrErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' The flag object stores the port as text such as "COM3". The getter drops the first three
    ''' characters and converts the rest, so a port set to 3 reads back as 3. A stored name that is
    ''' not COM followed by digits makes CInt throw.
    ''' </summary>
    Public Property CommPort() As Integer
        Get
            Return CInt(mobjFlag.CommPort.Substring(3))
        End Get
        Set(Value As Integer)
            mobjFlag.CommPort = "COM" & Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Passed straight to the flag object; this class never reads the value itself.
    ''' </summary>
    Public Property SignOnDelay() As Integer
        Get
            Return mobjFlag.SignOnDelay
        End Get
        Set(Value As Integer)
            mobjFlag.SignOnDelay = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Turns text into uppercase hex, two digits per byte, using Encoding.Default, the system's
    ''' current ANSI code page. For example, "BOB" becomes the bytes 66, 79, 66 and then "424F42".
    ''' GetBytes replaces the 20-byte array created first, so the output length follows the input.
    ''' FinaliseConfiguration uses this to encode the user name.
    ''' </summary>
    Private Function ConvStr2Hex(ByVal CharString As String) As String
        Dim encoder As Encoding = Encoding.[Default]
        Dim ByteValue As Byte()
        Dim HexVal As String = ""
        ByteValue = New Byte(19) {}
        ' Convert the string into a byte[].
        ByteValue = encoder.GetBytes(CharString)
        ' Parse each element of the byte array to get the equivalent hex values
        Dim i As Integer
        For i = 0 To ByteValue.Length - 1
            ' ToString("X") gives a single digit for values below 16, so PadLeft keeps every byte
            ' at two characters. For example, 10 becomes "A" and then "0A".
            HexVal += ByteValue(i).ToString("X").PadLeft(2, "0"c)
        Next
        ' Display the Hex values.
        Return HexVal.Trim
    End Function


    ''' <summary>
    ''' Checks that the meter now on the line is the one the model holds. It runs the standard
    ''' sign-on chain, reads the access-level bytes and passes the fresh readings to
    ''' Data.Meter.RefreshMeterInfo with True. It then compares each Data.Meter value read with
    ''' argument False against the same value read with True. Any mismatch signs off and returns
    ''' False with an error. On success the session is left open with access gained, and
    ''' SendFormattedWriteCommand, SendExecuteCommand and WriteAttributeData write on that session.
    ''' </summary>
    Public Function Compare() As Boolean
        Dim blnALR1Active As Boolean

        Dim strALR1Bytes As String = ""

        Dim blnALR1aActive As Boolean
        Dim strALR1aBytes As String = ""
        Dim blnALR2Active As Boolean
        Dim strALR2Bytes As String = ""
        Dim blnALR2aActive As Boolean
        Dim strALR2aBytes As String = ""
        Dim blnALR3Active As Boolean
        Dim strALR3Bytes As String = ""
        Dim blnALR3aActive As Boolean
        Dim strALR3aBytes As String = ""
        Dim blnALR4Active As Boolean
        Dim strALR4Bytes As String = ""
        Dim blnALR4aActive As Boolean
        Dim strALR4aBytes As String = ""


        ' strSignOnReply receives the shortened reply from SignOnMeter: the five-character prefix
        ' is removed and, for non-AMP meters, three characters are masked with 'x'.
        ' strRawSignOnReply keeps the full reply, minus line breaks.
        Dim strSignOnReply As String = ""
        Dim strRawSignOnReply As String = ""


        ' set default value
        blnALR1Active = False

        strALR1Bytes = ""
        blnALR1aActive = False
        strALR1aBytes = ""
        blnALR2Active = False
        strALR2Bytes = ""
        blnALR2aActive = False
        strALR2aBytes = ""
        blnALR3Active = False
        strALR3Bytes = ""
        blnALR3aActive = False
        strALR3aBytes = ""
        blnALR4Active = False
        strALR4Bytes = ""
        blnALR4aActive = False
        strALR4aBytes = ""

        Dim strSignOn As String = ""
        Dim strHWBytes As String = ""
        Dim strSWBytes As String = ""

        ' Nothing in this method assigns bln_RLCType after it is set to False. SetMeterAcessLevel
        ' and ReadHWAndSWBytes take it by value, so both receive False.
        Dim bln_RLCType As Boolean
        Dim lngAttributeCount As Integer
        Dim lngAttributeLoop As Integer

        strSignOnReply = ""
        strRawSignOnReply = ""

        bln_RLCType = False
        lngAttributeCount = 0
        lngAttributeLoop = 0

        Dim sStr1 As String = ""
        Dim sStr2 As String = ""

        Try

            '   Sign-On to the meter
            If Not SignOnMeter(strSignOnReply, strRawSignOnReply, True) Then
                ' SignOnMeter has already set the error text and signed off before returning
                ' False.
                Return False
            End If


            '   Set the meter access level
            If Not SetMeterAcessLevel(strSignOnReply, True, bln_RLCType) Then Return False

            '   Get the HW/SW bytes
            If Not ReadHWAndSWBytes(strSignOnReply, bln_RLCType, strHWBytes, strSWBytes, True) Then Return False


            '   Read the active security access levels
            If Not ReadSecurityAccessLevels(blnALR1Active, blnALR1aActive, blnALR2Active, blnALR2aActive, blnALR3Active, blnALR3aActive, blnALR4Active, _
                    blnALR4aActive, strALR1Bytes, strALR1aBytes, strALR2Bytes, strALR2aBytes, strALR3Bytes, strALR3aBytes, strALR4Bytes, strALR4aBytes) Then Return False

            '   Refresh the meter instance with the new sign on information
            If Not Data.Meter.RefreshMeterInfo(strSignOnReply, strHWBytes, strSWBytes, True) Then

                ' aborted due to different meter.
                mobjFlag.SignOff()

                ' RefreshMeterInfo returned False, so its own CurrentError text is passed on
                ' without formatting.
                mstrErrorDescription = Data.Meter.CurrentError

                Return False
            End If


            ' make sure that the config meter is the same as the operational meter. [no Config mode]
            '********************************************************************************************
            ' No Config mode due to no access to data configured mode
            ' therefore this is a pre-requisit for a config meter.
            '********************************************************************************************

            ' check compare meter_no (X) and current meter_no (X)
            ' FIRST CHK THE MeterSignOn (X) and current MeterSignOn (X)

            sStr1 = ""
            sStr2 = ""

            sStr1 = strSignOnReply
            ' The reply from this session is compared as text with MeterSignOn(True). A difference
            ' stops the check before the meter number or option bytes are looked at.
            sStr2 = Data.Meter.MeterSignOn(True)

            If sStr1 <> sStr2 Then

                ' The bracketed part carries the reply. FormatCompareError cuts from the first '('
                ' to the first ')' into the user message, so a reply that itself contained ')'
                ' would be cut at that point.
                mstrErrorDescription = FormatCompareError("The connected meter is different to the currently active meter: (" & sStr1 & ")", mobjFlag.ErrorObj.Source)


                mobjFlag.SignOff()

                Return False

            End If

            sStr1 = ""
            sStr2 = ""

            ' Meter number, hardware and software text are joined in the same order on both sides,
            ' False view against True view, and compared as one string.
            sStr1 = mobjData.Meter.MeterNo(False) & mobjData.Meter.Hardware(False) & mobjData.Meter.Software(False)
            sStr2 = mobjData.Meter.MeterNo(True) & mobjData.Meter.Hardware(True) & mobjData.Meter.Software(True)


            If sStr1 <> sStr2 Then

                ' Same message key as the sign-on check, but the bracket now holds sStr1, the
                ' joined False-view values, rather than the reply.
                mstrErrorDescription = FormatCompareError("The connected meter is different to the currently active meter: (" & sStr1 & ")", mobjFlag.ErrorObj.Source)

                mobjFlag.SignOff()

                Return False


            End If

            ' check compare hardware/firm ware bytes of config and current meter
            ' if no match then show user error message

            sStr1 = ""
            sStr2 = ""

            ' The option bytes are compared separately from the text above, SW before HW on both
            ' sides, so a change only in options gets its own message.
            sStr1 = mobjData.Meter.SWBytes(False) & mobjData.Meter.HWBytes(False)
            sStr2 = mobjData.Meter.SWBytes(True) & mobjData.Meter.HWBytes(True)

            If sStr1 <> sStr2 Then
                ' The bracket holds MeterSignOn(True). FormatCompareError recognises this message
                ' by 'software/hardware options', because the text has no colon after 'active
                ' meter'.
                mstrErrorDescription = FormatCompareError("The connected meter software/hardware options are different to the currently active meter (" & mobjData.Meter.MeterSignOn(True) & ")", mobjFlag.ErrorObj.Source)

                mobjFlag.SignOff()

                Return False
            End If

            ' Outside config mode, the access-level bytes just read must equal those stored in the
            ' model. In config mode ReadSecurityAccessLevels reads nothing, so every flag is still
            ' False and the check would pass anyway.
            If Not mobjData.ConfigMode Then

                If Not CheckSecurityAttributesValid(
                  blnALR1Active, blnALR1aActive,
                  blnALR2Active, blnALR2aActive,
                  blnALR3Active, blnALR3aActive,
                  blnALR4Active, blnALR4aActive,
                  strALR1Bytes, strALR1aBytes,
                  strALR2Bytes, strALR2aBytes,
                  strALR3Bytes, strALR3aBytes,
                  strALR4Bytes, strALR4aBytes) Then

                    Return False

                End If
            End If

        Catch ex As Exception
            ' Any exception ends the check with False. Unlike the mismatch paths above, this path
            ' does not sign off.
            mstrErrorDescription = "Internal error : " & ex.Message.ToString
            System.Console.WriteLine("Compare meter " & ex.Message.ToString)
            Return False
        Finally

        End Try

        ' Reached only when every check passed. The meter stays signed on at the access level
        ' gained above, ready for the caller's write.
        Return True
    End Function


    ''' <summary>
    ''' Writes the model's attribute values into the connected meter in one pass. The chain is
    ''' sign-on, access level, HW/SW bytes and access-level bytes, then CheckMeterHWSWCompatibility
    ''' against the model and, outside config mode, CheckSecurityAttributesValid. No write happens
    ''' unless all of these pass. Then come the optional software-option write (config mode only),
    ''' ConfigureDataToMeter and FinaliseConfiguration. blnAutoSignOff goes by reference to the
    ''' helpers, which clear it on failure, but the Finally block signs off in every case
    ''' regardless.
    ''' </summary>
    Public Function ConfigureMeter(Optional ByVal blnAutoSignOff As Boolean = True) As Boolean

        Dim blnALR1Active As Boolean
        Dim strALR1Bytes As String = ""

        Dim blnALR1aActive As Boolean
        Dim strALR1aBytes As String = ""

        Dim blnALR2Active As Boolean
        Dim strALR2Bytes As String = ""

        Dim blnALR2aActive As Boolean
        Dim strALR2aBytes As String = ""

        Dim blnALR3Active As Boolean
        Dim strALR3Bytes As String = ""

        Dim blnALR3aActive As Boolean
        Dim strALR3aBytes As String = ""


        Dim blnALR4Active As Boolean
        Dim strALR4Bytes As String = ""
        Dim blnALR4aActive As Boolean
        Dim strALR4aBytes As String = ""
        ' strSignOnReply gets the shortened, masked reply used for model lookups.
        ' strRawSignOnReply gets the full reply without line breaks, which
        ' CheckMeterHWSWCompatibility masks and compares with the stored raw sign-on.
        Dim strSignOnReply As String = ""
        Dim strRawSignOnReply As String = ""

        Dim strHWBytes As String = ""
        Dim strSignOn As String = ""
        Dim strSWBytes As String = ""
        ' As in Compare, this stays False. SetMeterAcessLevel, ReadHWAndSWBytes and
        ' CheckMeterHWSWCompatibility all receive it by value.
        Dim bln_RLCType As Boolean
        Dim lngAttributeCount As Integer
        Dim lngAttributeLoop As Integer
        Dim lngCategoryCount As Integer
        Dim lngCategoryLoop As Integer
        Dim blnProcessAttribute As Boolean
        Dim intAccess As Integer

        'Boolean value to set if configured is required or not
        Dim blnConfigureIsRequired As Boolean

        Dim strCategory As String

        Dim intCount As Integer
        Dim strEav As String
        Dim strComment As String
        Dim strBuffer As String = ""


        strHWBytes = ""
        strSWBytes = ""
        strSignOn = ""
        bln_RLCType = False
        blnConfigureIsRequired = False
        lngAttributeCount = 0
        lngAttributeLoop = 0
        lngCategoryCount = 0
        lngCategoryLoop = 0
        strCategory = ""
        blnProcessAttribute = False
        intAccess = 0
        intCount = 0
        strEav = ""
        strComment = ""

        Try

            '   Sign-On to the meter
            If Not SignOnMeter(strSignOnReply, strRawSignOnReply, blnAutoSignOff) Then Return False
            '*******************************************************************************************************************************

            '   Set the meter access level
            If Not SetMeterAcessLevel(strSignOnReply, blnAutoSignOff, bln_RLCType) Then Return False

            '   Get the HW/SW bytes

            If Not ReadHWAndSWBytes(strSignOnReply, bln_RLCType, strHWBytes, strSWBytes, blnAutoSignOff) Then Return False
            '*******************************************************************************************************************************

            '   Read the active security access levels

            If Not ReadSecurityAccessLevels(
              blnALR1Active, blnALR1aActive,
              blnALR2Active, blnALR2aActive,
              blnALR3Active, blnALR3aActive,
              blnALR4Active, blnALR4aActive,
              strALR1Bytes, strALR1aBytes, strALR2Bytes, strALR2aBytes, strALR3Bytes, strALR3aBytes, strALR4Bytes, strALR4aBytes) Then Return False

            '   Check to see if the active op security access levels are the same as those on the connected meter
            '   if not leave w/ error, dont configure any options. Config options is ALL or notta.
            If Not CheckMeterHWSWCompatibility(strRawSignOnReply, strSignOnReply, bln_RLCType, strHWBytes, strSWBytes) Then Return False
            '*******************************************************************************************************************************

            If Not mobjData.ConfigMode Then
                ' Writes are later gated by the model's Security values. This check makes the
                ' access-level bytes in the model agree with the meter's before any write goes
                ' out.
                If Not CheckSecurityAttributesValid(
                  blnALR1Active, blnALR1aActive,
                  blnALR2Active, blnALR2aActive,
                  blnALR3Active, blnALR3aActive,
                  blnALR4Active, blnALR4aActive,
                  strALR1Bytes, strALR1aBytes,
                  strALR2Bytes, strALR2aBytes,
                  strALR3Bytes, strALR3aBytes,
                  strALR4Bytes, strALR4aBytes) Then

                    ' CheckSecurityAttributesValid already set the error text; the Finally block
                    ' signs off.
                    Return False

                End If
            End If

            '   All prerequisites are in check so fire up the config of the meter

            '    UPDATE SW OPTION================================================================================
            ' Based on User Option to update SW Option

            If mobjData.ConfigMode And mobjData.MiscAttributes.Exists("Allow SWare Option Update") Then

                ' In config mode, when the model has this misc attribute, its FRAM value is
                ' written to its address before any category data, so the meter receives it first.
                Dim objSWareUpdate As clsAttribute

                objSWareUpdate = mobjData.MiscAttributes.Item("Allow SWare Option Update")
                If Not mobjFlag.WriteData(objSWareUpdate.Detail.Address, objSWareUpdate.FRAMValue) Then
                    mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    ' Clearing the flag does not prevent the sign-off, because the Finally block
                    ' below does not look at it.
                    blnAutoSignOff = False
                    Return False
                End If

                objSWareUpdate = Nothing
            End If
            '==================================================================================================================================================

            '===============================================================
            'Configures the Meter with the Modified Values from the Data Object
            '===============================================================

            If Not ConfigureDataToMeter() Then Return False


            '================================================================
            ' Return True or False
            '================================================================
            If FinaliseConfiguration(mobjData.User.UserAccessLevelRights) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Any exception from the model or the flag object ends configuration with False.
            ' Earlier writes are not undone.
            mstrErrorDescription = "Configure meter error : " & ex.Message.ToString
            System.Console.WriteLine("Configure meter " & ex.Message.ToString)
            Return False
        Finally
            ' Signs off on success, failure and exception alike. A caller cannot keep the session
            ' open through blnAutoSignOff in this method.
            If Not mobjFlag Is Nothing Then
                mobjFlag.SignOff()
                System.Console.WriteLine("ConfigureMeter:Sign_Off")
            End If
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Writes attribute FRAM values category by category, in model order. For each attribute that
    ''' passes ProcessCategory, ConfigureData and ProcessAttributes, it starts a buffer with that
    ''' attribute's FRAM value. If the attribute ends inside its 256-byte page, it appends the FRAM
    ''' values of following attributes whose address continues exactly where the previous one ended,
    ''' then writes the whole buffer once at the first address. An attribute that would reach past
    ''' the page end is instead written one byte per call. Attributes absorbed into a group are
    ''' skipped by advancing the loop index.
    ''' </summary>
    Private Function ConfigureDataToMeter() As Boolean
        Dim intAccess As Integer
        Dim strEav As String
        Dim strAttributeaddress As String
        Dim strCategory As String
        Dim strNextAddress As String
        Dim intCount As Integer
        Dim blnAtleastOneSuccesful As Boolean

        strNextAddress = ""
        strEav = ""
        blnAtleastOneSuccesful = False
        strAttributeaddress = ""
        strCategory = ""
        intCount = 0
        ' intCount is zero here, so every category is visited. The same variable is reused below
        ' as the inner scan index and as the byte index.
        For intCategoryLoop As Integer = intCount To mobjData.Categories.Count - 1
            With mobjData.Categories.Item(intCategoryLoop).Attributes
                ' Unsupported categories are skipped without a message, and ProcessCategory is not
                ' consulted for them.
                If mobjData.Categories.Item(intCategoryLoop).Supported Then    ' the meter may not have a particular category

                    System.Console.WriteLine("")
                    System.Console.WriteLine("ConfigureMeter:" & mobjData.Categories.Item(intCategoryLoop).Name)
                    System.Console.WriteLine("")

                    ' ProcessCategory and ProcessAttributes match against this trimmed, lowercase
                    ' name. For example, 'System Options ' becomes 'system options'.
                    strCategory = mobjData.Categories.Item(intCategoryLoop).Name.Trim.ToLower
                    intAccess = mobjData.User.UserAccessLevelRights

                    ' When the category is refused, none of its attributes is written; only a
                    ' console line records it.
                    If ProcessCategory(intCategoryLoop, intAccess, strCategory) Then
                        For intAttributeLoop As Integer = 0 To .Count - 1
                            System.Console.WriteLine("ConfigureMeter:AttributeName:" & .Item(intAttributeLoop).Name & ":ConfigureData:" & .Item(intAttributeLoop).Detail.ConfigureData & ":ConfigModeOnly:" & .Item(intAttributeLoop).ConfigModeOnly)

                            '#--------------------------------------------------
                            '# Get FRAM values
                            '#--------------------------------------------------
                            If .Item(intAttributeLoop).Detail.ConfigureData Then
                                If ProcessAttributes(intAttributeLoop, strCategory, intCategoryLoop, intAccess) Then

                                    ' An attribute with an empty Value is skipped. So is one whose
                                    ' FRAMText equals strEav, which after a write holds either
                                    ' that attribute's FRAMText or an empty string, as set at the
                                    ' end of this block.
                                    If .Item(intAttributeLoop).FRAMText <> strEav And .Item(intAttributeLoop).Value <> "" Then
                                        ' False marks the grouped path. The byte-by-byte path
                                        ' below sets it to True, and the single buffer write after
                                        ' the branch runs only while it stays False.
                                        blnAtleastOneSuccesful = False

                                        ' The group starts with this attribute. strEav is the data
                                        ' buffer, strAttributeaddress tracks the address of the
                                        ' last attribute taken in, and strNextAddress keeps the
                                        ' group's start address for the final write.
                                        strEav = .Item(intAttributeLoop).FRAMValue
                                        strAttributeaddress = .Item(intAttributeLoop).Detail.Address.Trim()
                                        strNextAddress = .Item(intAttributeLoop).Detail.Address
                                        System.Console.WriteLine("ConfigureMeter_DataSEQ:" & CLng("&H" & .Item(intAttributeLoop).Detail.Address.Trim.Substring(.Item(intAttributeLoop).Detail.Address.Trim.Length - 2, 2)) + .Item(intAttributeLoop).Detail.Length)
                                        ' Only the last two hex digits of the address count as the
                                        ' offset within a page. Address '0110' with length 2 gives
                                        ' 0x10 + 2 = 18, so grouping is tried. Address '01FE' with
                                        ' length 3 gives 254 + 3 = 257, so the bytes are written
                                        ' one at a time. The address needs at least two
                                        ' characters.
                                        If (CLng("&H" & .Item(intAttributeLoop).Detail.Address.Trim.Substring(.Item(intAttributeLoop).Detail.Address.Trim.Length - 2, 2)) + .Item(intAttributeLoop).Detail.Length) <= 255 Then       ' To avoid overrun
                                            System.Console.WriteLine("ConfigureMeter_AttCount:" & .Count)
                                            ' Scans forward from the next attribute. Each one
                                            ' either extends the group, is absorbed because it
                                            ' shares the current address, is passed over, or ends
                                            ' the scan.
                                            For intCount = (intAttributeLoop + 1) To .Count - 1

                                                System.Console.WriteLine("OneGo:ConfigureMeter:AttributeName:" & .Item(intAttributeLoop).Name & ":ConfigureData:" & .Item(intAttributeLoop).Detail.ConfigureData)
                                                System.Console.WriteLine("OneGo:ConfigureMeter_FRAM:" & .Item(intCount).FRAMText)
                                                System.Console.WriteLine("OneGo:ConfigureMeter_ADDRESS_FF:" & (.Item(intCount - 1).Detail.Address.Substring(.Item(intCount - 1).Detail.Address.Length - 2, 2)))


                                                ' Only attributes marked for configuration are
                                                ' considered, and their FRAMText must be non-empty
                                                ' and differ from the whole current buffer. A
                                                ' predecessor whose address ends in FF stops
                                                ' extension. Attributes that fail this test are
                                                ' passed over without ending the scan and without
                                                ' advancing intAttributeLoop.
                                                If .Item(intCount).FRAMText <> strEav And .Item(intCount).Detail.ConfigureData And .Item(intCount).FRAMText <> "" And .Item(intCount - 1).Detail.Address.Substring(.Item(intCount - 1).Detail.Address.Length - 2, 2) <> "FF" Then
                                                    ' Multi write
                                                    System.Console.WriteLine("ConfigureMeter_Overrun:" & CLng("&H" & .Item(intCount).Detail.Address.Substring(.Item(intCount).Detail.Address.Length - 2, 2)) + .Item(intCount).Detail.Length)


                                                    ' Attribute Crossing the Page Boundary
                                                    ' (Only the next attribute can be used in the Multi Write and when they are not end up crossing the page boundary)
                                                    If CLng("&H" & .Item(intCount).Detail.Address.Substring(.Item(intCount).Detail.Address.Length - 2, 2)) + .Item(intCount).Detail.Length > 256 Then
                                                        '        '# exit if end of page
                                                        System.Console.WriteLine("ConfigureMeter:PageEnd:ExitFor=1")
                                                        Exit For
                                                    End If

                                                    If intAttributeLoop <= .Count Then
                                                        System.Console.WriteLine("ConfigureMeter_AddressOrder:" & CLng("&H" & .Item(intCount).Detail.Address) & ":" & CLng("&H" & strAttributeaddress) + .Item(intAttributeLoop).Detail.Length)
                                                        System.Console.WriteLine("ConfigureMeter_AddressOrder1:" & CLng("&H" & .Item(intCount).Detail.Address) & ":" & CLng("&H" & strAttributeaddress))

                                                        System.Console.WriteLine("ConfigureMeter:ACT_AttributeName:" & .Item(intAttributeLoop).Name & ":ConfigureData:" & .Item(intAttributeLoop).Detail.ConfigureData)
                                                        System.Console.WriteLine("ConfigureMeter:FWD_AttributeName:" & .Item(intCount).Name & ":ConfigureData:" & .Item(intCount).Detail.ConfigureData)

                                                        'The following condition will also take care of attributes grouped at various parts of the configuration file
                                                        If CLng("&H" & .Item(intCount).Detail.Address) = CLng("&H" & strAttributeaddress) + .Item(intAttributeLoop).Detail.Length Then
                                                            If .Item(intCount).Detail.ConfigureData Then
                                                                strEav = strEav + .Item(intCount).FRAMValue
                                                            Else
                                                                System.Console.WriteLine("ConfigureMeter:FWD_AttributeName:Not Configure:" & .Item(intCount).Name)
                                                            End If
                                                            ' Moving the outer loop's variable forward makes the
                                                            ' outer For skip this attribute, so it is not
                                                            ' written again on its own.
                                                            intAttributeLoop = intAttributeLoop + 1
                                                            strAttributeaddress = .Item(intCount).Detail.Address
                                                        ElseIf CLng("&H" & .Item(intCount).Detail.Address) = CLng("&H" & strAttributeaddress) Then
                                                            intAttributeLoop = intAttributeLoop + 1
                                                        Else
                                                            '         '# exit if not sequencial
                                                            System.Console.WriteLine("ConfigureMeter:ExitFor=2")
                                                            Exit For
                                                        End If
                                                    Else
                                                        '         '# exit if end of page
                                                        System.Console.WriteLine("ConfigureMeterWriteSequentialEnd:ExitFor=3")
                                                        Exit For
                                                    End If
                                                End If

                                            Next
                                        Else
                                            ' Optimize by single write one by one
                                            strAttributeaddress = Hex(CLng("&H" & .Item(intAttributeLoop).Detail.Address))
                                            mlngAddress = CLng("&H" & strAttributeaddress)

                                            ' Step 2 walks the FRAM hex one byte at a time.
                                            ' 'AABBCC' at 0x1FE writes AA to 1FE, BB to 1FF and CC
                                            ' to 200, crossing into the next page one byte per
                                            ' call.
                                            For intCount = 0 To .Item(intAttributeLoop).FRAMValue.Length - 1 Step 2
                                                Dim strAttributeName As String
                                                Dim strFrame As String
                                                Dim intDetailLength As Integer
                                                Dim intFramLength As Integer

                                                strAttributeName = .Item(intAttributeLoop).Name
                                                strFrame = .Item(intAttributeLoop).FRAMValue
                                                intDetailLength = .Item(intAttributeLoop).Detail.Length
                                                intFramLength = .Item(intAttributeLoop).FRAMValue.Length
                                                strAttributeaddress = Hex(mlngAddress)

                                                If .Item(intAttributeLoop).Detail.ConfigureData Then
                                                    strEav = .Item(intAttributeLoop).FRAMValue.Substring(intCount, 2)
                                                Else
                                                    System.Console.WriteLine("Not Configure")
                                                End If

                                                System.Console.WriteLine("Single:ConfigureMeter:AttributeName:" & .Item(intAttributeLoop).Name & ":ConfigureData:" & .Item(intAttributeLoop).Detail.ConfigureData)

                                                System.Console.WriteLine("Single:ConfigureMeter LOOP Address To be written: " & strAttributeaddress)
                                                System.Console.WriteLine("Single:ConfigureMeter LOOP Buffer To be written: " & strEav)
                                                ' Each byte is written with its own call. The first
                                                ' failure returns False, and the earlier bytes of
                                                ' this attribute are already in the meter.
                                                If mobjFlag.WriteData(strAttributeaddress, strEav, False) Then
                                                    System.Console.WriteLine("")
                                                    System.Console.WriteLine("***************************************************")
                                                    System.Console.WriteLine("ConfigureMeter LOOP Address Written: " & strAttributeaddress)
                                                    System.Console.WriteLine("ConfigureMeter LOOP Buffer Written: " & strEav)
                                                    System.Console.WriteLine("***************************************************")
                                                    System.Console.WriteLine("")
                                                    blnAtleastOneSuccesful = True
                                                Else
                                                    System.Console.WriteLine("")
                                                    System.Console.WriteLine("***************************************************")
                                                    System.Console.WriteLine("ConfigureMeter LOOP Address Failed: " & strAttributeaddress)
                                                    System.Console.WriteLine("ConfigureMeter LOOP Buffer Failed: " & strEav)
                                                    System.Console.WriteLine("***************************************************")
                                                    System.Console.WriteLine("")
                                                    mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                                                    Return False
                                                End If
                                                mlngAddress = mlngAddress + 1
                                            Next
                                        End If

                                        ' Only the grouped path reaches this write. The whole
                                        ' buffer goes to the group's first address exactly as
                                        ' given in the model, without trimming.
                                        If Not blnAtleastOneSuccesful Then
                                            System.Console.WriteLine("ConfigureMeter Address To be written (IF): " & strNextAddress)
                                            If mobjFlag.WriteData(strNextAddress, strEav, False) Then
                                                System.Console.WriteLine("")
                                                System.Console.WriteLine("***************************************************")
                                                System.Console.WriteLine("ConfigureMeter Address Written: " & strNextAddress)
                                                System.Console.WriteLine("ConfigureMeter Buffer Written: " & strEav)
                                                System.Console.WriteLine("***************************************************")
                                                System.Console.WriteLine("")
                                            Else
                                                System.Console.WriteLine("")
                                                System.Console.WriteLine("***************************************************")
                                                System.Console.WriteLine("ConfigureMeter Address Failed: " & strNextAddress)
                                                System.Console.WriteLine("ConfigureMeter Buffer Failed: " & strEav)
                                                System.Console.WriteLine("***************************************************")
                                                System.Console.WriteLine("")
                                                mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                                                Return False
                                            End If
                                        End If
                                        ' After an attribute is written, strEav becomes that
                                        ' attribute's FRAMText when intCount is exactly one past
                                        ' intAttributeLoop, and empty otherwise. The next
                                        ' attribute's FRAMText test compares against this value.
                                        If (intAttributeLoop + 1) = intCount Then
                                            strEav = .Item(intAttributeLoop).FRAMText
                                        Else
                                            strEav = ""
                                        End If
                                    End If

                                End If
                            End If


                        Next
                    Else
                        System.Console.WriteLine("***NO PROCESS CAT:" & strCategory)
                    End If
                End If
            End With
        Next
        ' Returns True even when nothing was written, for example when every category was
        ' unsupported or refused.
        Return True
    End Function
    ''' <summary>
    ''' Decides whether one attribute may be written, starting from True. In config mode every
    ''' attribute passes, because each later check applies only outside config mode. Outside it,
    ''' ConfigModeOnly attributes are refused first. Then, for system options, TOU, entry tables,
    ''' daylight saving and communication options, a key built as 'ALR' + access level + suffix is
    ''' looked up in the Security category, and the attribute passes only if that key exists with
    ''' Value 'Enabled'. These category checks assign the result outright, so for the attributes
    ''' they cover they replace the ConfigModeOnly outcome.
    ''' </summary>
    Private Function ProcessAttributes(ByVal intAttributeLoop As Integer, ByVal strCategory As String, ByVal intCategoryLoop As Integer, ByVal intAccessRights As Integer) As Boolean
        Dim blnProcessAttribute As Boolean = True
        Dim intSecurityCk As Integer = 0

        Dim strSecurityCk As String = ""
        Dim strCommsAttributeName As String
        Dim strEntryTableName As String
        Dim strDSTAttributeName As String

        'If not Config mode then process TOU rate if required.
        With mobjData.Categories.Item(intCategoryLoop).Attributes

            '#--------------------------------------------------
            '# CHECK IF ATTRIBUTE ALLOWED ACCORDING TO ACCESS LEVEL
            '#--------------------------------------------------
            If mobjData.ConfigMode Then
                '#---------------------------------
                'makes sure that all the attributes will be processed in the Config Mode.
                blnProcessAttribute = True
                System.Console.WriteLine("*********************")
                System.Console.WriteLine("ConfigureMeter:ConfigMode:ProcessAttribute:" & .Item(intAttributeLoop).Name)
            Else
                '#---------------------------------
                'makes sure that attributes that must not be configured get ignored on processing in the 'They Mode'.

                If .Item(intAttributeLoop).ConfigModeOnly Then
                    'Attributes that should not be Processed in the They Mode are Skipped
                    'through the following condition based on corresponding attribute property in the XML.
                    blnProcessAttribute = False
                    System.Console.WriteLine("*********************")
                    System.Console.WriteLine("ConfigureMeter:CustomerMode:DO_NOT_ProcessAttribute:" & .Item(intAttributeLoop).Name)
                Else
                    blnProcessAttribute = True
                    System.Console.WriteLine("*********************")
                    System.Console.WriteLine("ConfigureMeter:CustomerMode:ProcessAttribute:" & .Item(intAttributeLoop).Name)
                End If
            End If

            ' In customer mode only Scheme ID, Reverse Power Level and Calculate kVah/RMS Value
            ' can be written from system options, each behind its own key. For example, access
            ' level 2 with Scheme ID gives 'ALR2_SetSchemeID'. Every other system option is
            ' refused.
            If Not mobjData.ConfigMode And (strCategory = "system options") Then
                intSecurityCk = 1
                System.Console.WriteLine("ConfigureMeter:AttributeSecurityCk:" & .Item(intAttributeLoop).Name)
                '========================================================================================================
                ''Note: Please Dont change the Name System Option from Attributes
                Select Case .Item(intAttributeLoop).Name
                    Case Schemeid ' To avoid down load error
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_SetSchemeID"
                        intSecurityCk = 1


                    Case Reversepowerlevel 'If they access 4, don't allow to change the Revsere Power Level.
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_SetRevEnergyThreshold"
                        intSecurityCk = 1


                    Case Calculatevalue
                        ' If in They Mode, don't process Power Measurement for AMP.
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_SetPowerMeasurement"
                        intSecurityCk = 1

                    Case Else
                        intSecurityCk = 0
                End Select

                ' Rule 0 refuses. Rule 1 needs the key present with Value exactly 'Enabled', so a
                ' missing key also refuses.
                Select Case True
                    Case intSecurityCk = 0
                        System.Console.WriteLine("ConfigureMeter:AttributeSecurityCk:DO NOT PROCESS******" & .Item(intAttributeLoop).Name)
                        blnProcessAttribute = False
                    Case intSecurityCk = 1
                        If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                            If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled" Then
                                blnProcessAttribute = True
                            Else
                                blnProcessAttribute = False

                            End If
                        Else
                            blnProcessAttribute = False

                        End If
                End Select
            End If


            '#--------------------------------------------------
            '# CHECK FOR TOU CONFIGURATIONS
            '#--------------------------------------------------
            strEntryTableName = ""
            strDSTAttributeName = ""

            ' TOU attributes are matched by name: 'active' and 'passive' case-insensitively,
            ' 'Emergency TOU Table' exactly, and the first matching case wins. Names that match
            ' none are allowed. Keys here carry an 'a' after the level, for example
            ' 'ALR3a_AllowTOU1Config'.
            If Not mobjData.ConfigMode And (strCategory = "tou") Then

                System.Console.WriteLine("ConfigureMeter:AttributeSecurityCk:" & .Item(intAttributeLoop).Name)

                Select Case True
                    Case .Item(intAttributeLoop).Name.ToLower.Contains("active")
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowTOU1Config"
                        intSecurityCk = 1

                    Case .Item(intAttributeLoop).Name.ToLower.Contains("passive")
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowTOU2Config"
                        intSecurityCk = 1

                    Case .Item(intAttributeLoop).Name = "Emergency TOU Table"
                        ' To support TOU Invoke and Revert Feature (Security)
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowEmergencyTOUConfig"
                        intSecurityCk = 1

                    Case Else
                        intSecurityCk = 0

                End Select

                Select Case True
                    Case intSecurityCk = 0
                        blnProcessAttribute = True
                    Case intSecurityCk = 1                  '## tou rates
                        If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                            If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled" Then
                                blnProcessAttribute = True
                            Else
                                blnProcessAttribute = False
                            End If
                        Else
                            blnProcessAttribute = False

                        End If
                    Case intSecurityCk = 2
                        blnProcessAttribute = True
                End Select

            End If

            '#--------------------------------------------------
            '# CHECK FOR ENTRYTABLE CONFIGURATION
            '#--------------------------------------------------
            If Not mobjData.ConfigMode And (strCategory = "entry tables") Then
                System.Console.WriteLine("ConfigureMeter:AttributeSecurityCk:" & .Item(intAttributeLoop).Name)

                strEntryTableName = .Item(intAttributeLoop).Name

                If strEntryTableName.StartsWith("ENERGY") Then
                    strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowEREntryTableConfig"
                    intSecurityCk = 1
                ElseIf strEntryTableName.StartsWith("MD") Then
                    strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowMDEntryTableConfig"
                    intSecurityCk = 1
                ElseIf strEntryTableName.ToLower.Contains("entry_table") Then
                    strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowEntryTableConfig"
                    intSecurityCk = 1
                Else
                    intSecurityCk = 0
                End If


                Select Case True
                    Case intSecurityCk = 0
                        blnProcessAttribute = True
                    Case intSecurityCk = 1
                        If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                            If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled" Then
                                blnProcessAttribute = True
                            Else
                                blnProcessAttribute = False
                            End If
                        Else
                            blnProcessAttribute = False

                        End If
                End Select


            End If


            '#--------------------------------------------------
            '# CHECK FOR DAYLIGHT SAVING SEASON1/2 CONFIGURATION
            '#--------------------------------------------------
            If Not mobjData.ConfigMode And (strCategory = "daylight saving") Then

                System.Console.WriteLine("ConfigureMeter:AttributeSecurityCk:" & .Item(intAttributeLoop).Name)

                strDSTAttributeName = .Item(intAttributeLoop).Name

                If strDSTAttributeName.ToLower.Contains("tou switching on dst") Then
                    strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowDST2Season"
                    intSecurityCk = 1
                Else
                    intSecurityCk = 0
                End If

                Select Case True
                    Case intSecurityCk = 0
                        blnProcessAttribute = True
                    Case intSecurityCk = 1
                        If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                            If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled" Then
                                blnProcessAttribute = True
                            Else
                                blnProcessAttribute = False
                            End If
                        Else
                            blnProcessAttribute = False

                        End If
                End Select
            End If


            '#--------------------------------------------------
            '# CHECK FOR Communication Options Configuration
            '#--------------------------------------------------
            If Not mobjData.ConfigMode And (strCategory = "communication options") Then
                strSecurityCk = "ALR" & intAccessRights.ToString & "_AllowElectInterface"
                strCommsAttributeName = .Item(intAttributeLoop).Name

                If strCommsAttributeName.ToLower.Contains("electrical initial baud rate") Or strCommsAttributeName.ToLower.Contains("electrical switch baud rate") Then
                    If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                        If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled" Then
                            blnProcessAttribute = True
                        Else
                            blnProcessAttribute = False
                        End If
                    Else
                        blnProcessAttribute = False
                    End If
                End If

                If Not blnProcessAttribute Then System.Console.WriteLine("ConfigureMeter:AttributeTOUCk:DO NOT PROCESS******" & .Item(intAttributeLoop).Name)

            End If

        End With

        Return (blnProcessAttribute)

    End Function
    ''' <summary>
    ''' Decides whether a whole category is written. Config mode passes every category except
    ''' 'maximum demand', which needs the Config Options attribute 'Maximum Demand' set to
    ''' 'Enabled'. Customer mode passes everything when the model has no misc attribute 'METERALR' +
    ''' level. Otherwise the category name picks a rule: -1 always passes, 0 never passes, 1 needs
    ''' one Security key to be 'Enabled', and 2 needs all three keys to exist with at least one
    ''' 'Enabled'. Under rules 1 and 2 a missing key leaves the initial False.
    ''' </summary>
    Private Function ProcessCategory(ByVal intCategoryLoop As Integer, ByVal intAccessRights As Integer, ByVal strCategory As String) As Boolean
        Dim blnProcessAttribute As Boolean
        Dim intSecurityCk As Integer
        Dim strSecurityCk As String
        Dim strSecurityCk1 As String
        Dim strSecurityCk2 As String

        blnProcessAttribute = False
        strSecurityCk = ""
        strSecurityCk1 = ""
        strSecurityCk2 = ""


        If mobjData.ConfigMode Then
            '#---------------------------------
            'makes sure that all the attributes will be processed in the Config Mode.
            'Exception: Max demand will be treated separately
            'Note: Max demand will be for the most part disabled in the Config Option, which is OK,
            'Max demand disabled does neither mean we cannot configure the lenght, intervals nor the individual HHMM within an entry table.
            'The Max Demand category attributes is only made mandatory if Max demand is enabled in Config Options

            If mobjData.Categories.Item(intCategoryLoop).Name.ToLower = "maximum demand" Then
                ' The maximum demand test above uses the category Name lowercased but not trimmed,
                ' unlike strCategory. Exists is checked for the attribute but not for the Config
                ' Options category itself.
                If mobjData.Categories.Item("Config Options").Attributes.Exists("Maximum Demand") Then
                    If mobjData.Categories.Item("Config Options").Attributes.Item("Maximum Demand").Value = "Enabled" Then
                        blnProcessAttribute = True
                    Else
                        blnProcessAttribute = False
                    End If
                Else
                    blnProcessAttribute = False
                End If
            Else
                blnProcessAttribute = True
            End If

        Else

            ' For example, level 2 looks for 'METERALR2', the same misc attribute
            ' ReadSecurityAccessLevels reads from the meter.
            strSecurityCk = "METERALR" & intAccessRights.ToString

            If mobjData.MiscAttributes.Exists(strSecurityCk) Then
                '#---------------------------------
                'makes sure that attributes that must not be configured get ignored on processing in the 'They Mode'.

                Select Case True               ' rate switching
                    Case strCategory = "rate switching"
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigureRateSwitching"
                        intSecurityCk = 1

                    ' Energy registration sets two keys but uses rule 0, so in customer mode it is
                    ' never written and the keys are not consulted.
                    Case strCategory = "energy registration"
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigureEnergyReg"
                        strSecurityCk1 = "ALR" & intAccessRights.ToString & "_CalcCheckSum"
                        intSecurityCk = 0

                    Case strCategory = "displays"          ' displays
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigureDisplays"
                        intSecurityCk = 1

                    Case strCategory = "config options"            ' config options
                        intSecurityCk = 0

                    Case strCategory = "system options"            ' system options
                        intSecurityCk = -1                      ' System Option is always to be processed even when the meter does not support 

                    Case strCategory = "security"               ' security
                        intSecurityCk = -1                      ' Security is always to be processed even when the meter does not support

                    Case strCategory = "maximum demand"            ' maximum demand
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigureMaxDemand"
                        intSecurityCk = 1


                    Case strCategory = "display legends"            ' display legends
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigureDisplays"
                        intSecurityCk = 1


                    ' Communication options pass if any one of the three keys is 'Enabled', but
                    ' only when all three exist in Security.
                    Case strCategory = "communication options"            ' Comms
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigureCommsOpt"
                        strSecurityCk1 = "ALR" & intAccessRights.ToString & "a_Allow Enabled/Disabled MDTP"
                        strSecurityCk2 = "ALR" & intAccessRights.ToString & "_AllowElectInterface"

                        intSecurityCk = 2     '1 ref check for any one enabled access others require.

                    Case strCategory = "pulsed output"
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_ConfigurePulseOutput"
                        intSecurityCk = 1

                    Case strCategory = "tamper detection"
                        intSecurityCk = 0

                    Case strCategory = "load profiling"      ' Load Profile
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowLPConfig"
                        intSecurityCk = 1

                    Case strCategory = "previous billing"      ' Previous Billing
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_AllowBillingConfig"
                        intSecurityCk = 1

                    Case strCategory = "tamper/event"               ' Tamper/event
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowTamperEventConfig"
                        intSecurityCk = 1

                    Case strCategory = "daylight saving"               ' Daylight Saving
                        strSecurityCk = "ALR" & intAccessRights.ToString & "_AllowDSTDisable"
                        intSecurityCk = 1

                    Case strCategory = "tou"               ' TOU
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowTOU1Config"
                        strSecurityCk1 = "ALR" & intAccessRights.ToString & "a_AllowTOU2Config"
                        strSecurityCk2 = "ALR" & intAccessRights.ToString & "a_AllowEmergencyTOUConfig"
                        intSecurityCk = 2

                    ' Entry tables use rule -1 and always pass here, even though three keys are
                    ' set. The per-attribute keys in ProcessAttributes do the gating instead.
                    Case strCategory = "entry tables"      ' Entry Tables
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowEntryTableConfig"
                        strSecurityCk1 = "ALR" & intAccessRights.ToString & "a_AllowEREntryTableConfig"
                        strSecurityCk2 = "ALR" & intAccessRights.ToString & "a_AllowMDEntryTableConfig"
                        intSecurityCk = -1

                    Case strCategory = "relay operation"               ' Relays
                        strSecurityCk = "ALR" & intAccessRights.ToString & "a_AllowRelayConfig"
                        intSecurityCk = 1

                    ' Category names not listed are always written in customer mode.
                    Case Else
                        intSecurityCk = -1

                End Select

                Select Case True
                    Case intSecurityCk = -1
                        blnProcessAttribute = True
                    Case intSecurityCk = 0                 '## Tamper/Event and Daylight saving and load profile
                        blnProcessAttribute = False
                    Case intSecurityCk = 1
                        ' Under rule 1 with the key absent, blnProcessAttribute keeps its initial
                        ' False and the category is skipped.
                        If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                            If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled" Then
                                blnProcessAttribute = True
                            Else
                                blnProcessAttribute = False
                            End If
                        End If
                    Case intSecurityCk = 2               '## communication options need atleast one enabled area.
                        If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) And mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk1) And mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk2) Then
                            If (mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Enabled") Or (mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk1).Value = "Enabled") Or (mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk2).Value = "Enabled") Then
                                blnProcessAttribute = True
                            Else
                                blnProcessAttribute = False
                            End If
                        End If

                End Select
            Else '#-No Security
                blnProcessAttribute = True        ' self flash 
            End If
        End If

        Return (blnProcessAttribute)

    End Function
    ''' <summary>
    ''' Runs the follow-up commands after category data is written, in a fixed order: disable DST,
    ''' clear the billing log, reset tamper counters, reset the load profile, the programming tag,
    ''' the last-user name, meter refresh and checksum. Outside config mode, each gated step is
    ''' blocked only when its Security key exists with Value 'Disabled', so a missing key allows it;
    ''' this is the reverse of ProcessCategory. Most trigger values are reset after their write so
    ''' the next configuration does not repeat them. The first failed write returns False and skips
    ''' the remaining steps.
    ''' </summary>
    Private Function FinaliseConfiguration(ByVal intAccess As Integer) As Boolean

        Dim blnProcessAttribute As Boolean
        Dim strSecurityCk As String
        Dim strSecurityCk1 As String
        Dim strBuffer As String

        strSecurityCk = ""
        strSecurityCk1 = ""
        strBuffer = ""

        '#--------------------------------------------------
        '# DISABLE DST
        '#--------------------------------------------------
        blnProcessAttribute = True

        ' Access level 1 gives 'ALR1_AllowDSTDisable'. The same key also gates the daylight saving
        ' category in ProcessCategory.
        strSecurityCk = "ALR" & intAccess.ToString & "_AllowDSTDisable"

        If Not mobjData.ConfigMode Then
            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If
        Else
            blnProcessAttribute = True
        End If


        If blnProcessAttribute Then
            ' Whenever the Daylight Saving category exists and the step is allowed, its
            ' DISABLE_DAYLIGHT_SAVING attribute is written. That attribute's existence is not
            ' checked before Item.
            If mobjData.Categories.Exists("Daylight Saving") Then
                With mobjData.Categories.Item("Daylight Saving").Attributes.Item("DISABLE_DAYLIGHT_SAVING")

                    If Not mobjFlag.WriteData(.Detail.Address, .FRAMValue, False) Then
                        mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                        Return False
                    End If
                End With
            End If
        End If

        '#--------------------------------------------------
        '# CLEAR BILLING LOG
        '#--------------------------------------------------
        blnProcessAttribute = True

        strSecurityCk = "ALR" & intAccess.ToString & "a_AllowBillingReset"

        If Not mobjData.ConfigMode Then
            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If
        End If

        If blnProcessAttribute Then
            ' Writes only when the user set Value to 'Clear'. The Value is then blanked so the
            ' command is not repeated.
            If mobjData.MiscAttributes.Exists("Clear Billing Log") Then
                With mobjData.MiscAttributes.Item("Clear Billing Log")
                    If .Value = "Clear" Then
                        If Not mobjFlag.WriteData(.Detail.Address, .FRAMValue, False) Then
                            mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                            Return False
                        End If
                        .Value = ""
                    End If
                End With
            End If
        End If


        '#--------------------------------------------------
        '# CLEAR TAMPER COUNTERS
        '#--------------------------------------------------
        blnProcessAttribute = True

        strSecurityCk = "ALR" & intAccess.ToString & "a_AllowTamperCounterReset"

        If Not mobjData.ConfigMode Then
            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If
        Else                                    ' To reset Configure Value
            blnProcessAttribute = True
        End If

        If blnProcessAttribute Then
            If mobjData.MiscAttributes.Exists("Reset Tamper/Event Log") Then
                With mobjData.MiscAttributes.Item("Reset Tamper/Event Log")
                    ' '01' requests the reset and is set back to '00' once written.
                    If .Value = "01" Then
                        If Not mobjFlag.WriteData(.Detail.Address, .FRAMValue, False) Then
                            mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                            Return False
                        End If
                        .Value = "00"
                    End If
                End With
            End If
        End If

        '#--------------------------------------------------
        '# CLEAR LOAD PROFILE (IMMEDIATE COMMAND)
        '#--------------------------------------------------
        blnProcessAttribute = True

        strSecurityCk = "ALR" & intAccess.ToString & "a_AllowLPReset"

        If Not mobjData.ConfigMode Then
            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If
        Else
            blnProcessAttribute = True
        End If


        If blnProcessAttribute Then
            If mobjData.MiscAttributes.Exists("Reset Load Profile") Then
                With mobjData.MiscAttributes.Item("Reset Load Profile")
                    If .Value = "01" Then
                        ' Sent through SendFormattedWriteCommand with blnCompare True, which skips
                        ' Compare and writes on the session already open, and with blnSignOff
                        ' False, which keeps that session for the steps below.
                        If Not SendFormattedWriteCommand(.Detail.Address, .FRAMValue, True, False) Then
                            mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                            Return False
                        End If
                        .Value = "00"
                    End If
                End With
            End If
        End If

        '#--------------------------------------------------
        '# INVOKE TOU
        '#--------------------------------------------------
        blnProcessAttribute = True

        strSecurityCk = "ALR" & intAccess.ToString & "a_AllowTOU1Config"

        If Not mobjData.ConfigMode Then
            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If
        Else
            blnProcessAttribute = True
        End If


        If blnProcessAttribute Then
            If mobjData.MiscAttributes.Exists("PROGRAMMING_TAG") Then
                With mobjData.MiscAttributes.Item("PROGRAMMING_TAG")
                    ' The tag is written only when its Value is 'Enabled', but the Value is
                    ' cleared afterwards in either case.
                    If .Value = "Enabled" Then
                        If Not mobjFlag.WriteData(.Detail.Address, .FRAMValue, False) Then       ' ~ - selects seperate Bank
                            mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                            Return False
                        End If
                    End If
                    ' Invoke-Enable -> Disabled
                    .Value = ""
                End With
            End If
        End If

        '#--------------------------------------------------
        '# WRITE USER NAME TO METER
        '#--------------------------------------------------

        blnProcessAttribute = True
        strBuffer = ""
        strSecurityCk = "ALR" & intAccess.ToString & "a_AllowToolWriteLastConfigUserName"
        ' Two keys gate the user name, one with and one without the 'a' suffix. Either one set to
        ' 'Disabled' blocks the write.
        strSecurityCk1 = "ALR" & intAccess.ToString & "AllowWriteLastConfigUserName"

        If Not mobjData.ConfigMode Then
            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If

            If mobjData.Categories.Item("Security").Attributes.Exists(strSecurityCk1) Then
                If mobjData.Categories.Item("Security").Attributes.Item(strSecurityCk1).Value = "Disabled" Then
                    blnProcessAttribute = False
                End If
            End If
        End If

        If blnProcessAttribute Then
            strBuffer = ""
            If mobjData.MiscAttributes.Exists("Last Configuration Change") Then
                With mobjData.MiscAttributes.Item("Last Configuration Change")
                    ' write Config hex value in Hex (Add 0)
                    strBuffer = mobjData.User.UserName.ToString
                    ' The name is cut to 8 characters, hex encoded, and left padded to 16 digits
                    ' with space bytes (hex 20). 'BOB' encodes to '424F42', pads with ten '*' in
                    ' front, and each '**' pair becomes '20', giving '2020202020424F42', eight
                    ' bytes. Hex output always has even length, so the '*' run pairs up exactly. A
                    ' name whose encoding exceeds eight bytes is neither padded nor cut further.
                    If strBuffer.Length > 8 Then
                        strBuffer = strBuffer.Substring(0, 8)
                    End If
                    strBuffer = ConvStr2Hex(strBuffer)
                    strBuffer = strBuffer.PadLeft(16, "*"c)
                    strBuffer = strBuffer.Replace("**", "20")
                    If Not mobjFlag.WriteData(.Detail.Address, strBuffer, False) Then
                        mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                        Return False
                    End If
                End With
            End If
        End If


        '#--------------------------------------------------
        '# WRITE METER REFRESH
        '#--------------------------------------------------
        If mobjData.MiscAttributes.Exists("Meter Refresh") Then     'Update Meter Refresh in any configuration 
            With mobjData.MiscAttributes.Item("Meter Refresh")
                System.Console.WriteLine("ConfigureMeter:MeterRefresh:Address:" & .Detail.Address & "-FRAM:" & .FRAMValue)
                If Not mobjFlag.WriteData(.Detail.Address, .FRAMValue, False) Then
                    mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    Return False
                End If
            End With
        End If

        If mobjData.MiscAttributes.Exists("CALC CSUM") Then     'Update Meter CALC CSUM in any configuration
            With mobjData.MiscAttributes.Item("CALC CSUM")
                ' The checksum command is sent last, and only if its ConfigureData is set.
                If .Detail.ConfigureData Then
                    System.Console.WriteLine("ConfigureMeter:CalculateCheckSum:Address:" & .Detail.Address & "-FRAM:" & .FRAMValue)
                    If Not mobjFlag.WriteData(.Detail.Address, .FRAMValue, False) Then
                        mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                        Return False
                    End If
                End If
            End With
        End If

        Return True
    End Function

    ''' <summary>
    ''' Hands strReturnData to the five-argument SignOn as its second argument and returns whatever
    ''' it holds afterwards; no separate read is issued. It sets no flag options, so it relies on
    ''' settings left by earlier calls. The Finally block always signs off. On exception the
    ''' function reaches its end without Return and yields False.
    ''' </summary>
    Public Function BillingReadOut(ByRef strReturnData As String) As Boolean
        Dim strSignOn As String = ""
        Try

            '#--------------------------------------------------
            '# Sign-On to the meter
            '#--------------------------------------------------
            If Not mobjFlag.SignOn(strSignOn, strReturnData, True, True, "") Then
                '===========================
                mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                '===========================
                Return False
            End If

            Return True

        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            mstrErrorDescription = "Billing read out error : " & ex.Message.ToString
        Finally
            mobjFlag.SignOff()
        End Try
    End Function


    ''' <summary>
    ''' Signs on at the user's baud rate with both length checks off, then reads strReadCommand in
    ''' FormattedWithAck mode, passing ReadAttempts and strReadParameter to the flag object. No
    ''' access level is gained. The Finally block signs off in every case, so a failed sign-on signs
    ''' off twice. On exception the function returns False by default.
    ''' </summary>
    Public Function ReadDataWithAck(ByVal strReadCommand As String, ByRef strReturnData As String, ByVal ReadAttempts As Integer, Optional ByVal strReadParameter As String = " ") As Boolean
        Dim strSignOnReply As String = ""
        Dim strSignOnResponse As String = ""
        Try
            With mobjFlag
                .DontCheckSignOnResponseLength = True
                .DontCheckSignOnLength = True
                .ForceBaudRate = SetBaudRate()
                '#--------------------------------------------------
                '# Sign-On to the meter
                '#--------------------------------------------------
                If Not .SignOn(strSignOnReply, strSignOnResponse, False) Then
                    '===========================
                    mstrErrorDescription = FormatSignOnError(.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    mobjFlag.SignOff()
                    Return False
                    '================================
                End If

            End With
            '#--------------------------------------------------
            '# Read the data
            '#--------------------------------------------------
            ' Return to end pointer address while reading budget (LP and Instant)

            If Not mobjFlag.ReadData(strReadCommand, 1, strReturnData, False, ReadAttempts, clsFlagBase.ReadWriteType.FormattedWithAck, strReadParameter) Then
                '===========================
                mstrErrorDescription = FormatReadDataError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                '===========================
                Return False
            End If

            Return True

        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            mstrErrorDescription = "Read data error : " & ex.Message.ToString
        Finally
            mobjFlag.SignOff()
        End Try
    End Function
    ''' <summary>
    ''' Signs on and reads intLength from strCommand with the flag object's plain ReadData. Unlike
    ''' the other read helpers, Finally does not sign off, so the session stays open after the read
    ''' whether it succeeded or failed. Read failures are formatted with FormatWriteError.
    ''' </summary>
    Public Function SendUnformattedReadCommand(ByVal strCommand As String, ByVal intLength As Integer, ByRef strBuffer As String) As Boolean
        Dim strSignOnReply As String = ""
        Dim strSignOnResponse As String = ""
        Try
            With mobjFlag
                .DontCheckSignOnResponseLength = True
                .DontCheckSignOnLength = True
                .ForceBaudRate = SetBaudRate()
                '#--------------------------------------------------
                '# Sign-On to the meter
                '#--------------------------------------------------
                If Not .SignOn(strSignOnReply, strSignOnResponse, True) Then
                    '===========================
                    mstrErrorDescription = FormatSignOnError(.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    mobjFlag.SignOff()
                    Return False
                    '================================
                End If
            End With

            If Not mobjFlag.ReadData(strCommand, intLength, strBuffer) Then
                '===========================
                mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                '===========================
                Return False
            End If

            Return True

        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            mstrErrorDescription = "Read command error : " & ex.Message.ToString
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as ReadDataWithAck, but with one attempt and Formatted mode. It is the only
    ''' place in this class that sets DontCheckSignOnResponseLength to False before signing on. The
    ''' Finally block always signs off.
    ''' </summary>
    Public Function SendFormattedReadCommand(ByVal strCommand As String, ByRef strBuffer As String, Optional ByVal strCommandParameter As String = "") As Boolean
        Dim strSignOnReply As String = ""
        Dim strSignOnResponse As String = ""
        Try
            With mobjFlag
                .DontCheckSignOnResponseLength = False
                .DontCheckSignOnLength = True
                .ForceBaudRate = SetBaudRate()

                '#--------------------------------------------------
                '# Sign-On to the meter
                '#--------------------------------------------------
                If Not .SignOn(strSignOnReply, strSignOnResponse, True) Then
                    '===========================
                    mstrErrorDescription = FormatSignOnError(.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    mobjFlag.SignOff()
                    Return False
                    '================================
                End If

            End With
            '#--------------------------------------------------
            '# Read the meter data
            '#--------------------------------------------------
            If Not mobjFlag.ReadData(strCommand, 1, strBuffer, False, 1, clsFlagBase.ReadWriteType.Formatted, strCommandParameter) Then
                '===========================
                mstrErrorDescription = FormatReadDataError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                '===========================
                Return False
            End If

            Return True

        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            mstrErrorDescription = "Read command error : " & ex.Message.ToString
        Finally
            mobjFlag.SignOff()
        End Try
    End Function
    ''' <summary>
    ''' With blnCompare False, Compare first signs on, checks the meter against the model and leaves
    ''' the session open; the write then follows on that session. If Compare fails, the function
    ''' falls through and returns False with Compare's error text. With blnCompare True the caller
    ''' must already hold an open session, as FinaliseConfiguration does. blnSignOff decides whether
    ''' Finally signs off.
    ''' </summary>
    Public Function SendFormattedWriteCommand(ByVal strCommand As String, ByVal strCommandParameter As String, Optional ByVal blnCompare As Boolean = False, Optional ByVal blnSignOff As Boolean = False) As Boolean

        Dim strSignOnReply As String = ""
        Dim strSignOnResponse As String = ""

        Try
            '#-------------------------------------------------
            'I need to check if the meter is present and if the password is correct.
            If Not blnCompare Then
                If Compare() Then

                    If mobjFlag.WriteData(strCommand, strCommandParameter, 1, False, clsFlagBase.ReadWriteType.Formatted) Then
                    Else
                        mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                        Return False
                    End If
                    Return True
                End If
            Else

                If mobjFlag.WriteData(strCommand, strCommandParameter, 1, False, clsFlagBase.ReadWriteType.Formatted) Then
                Else
                    mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    Return False
                End If
                Return True
            End If

        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            mstrErrorDescription = "Write command error : " & ex.Message.ToString
        Finally
            If blnSignOff Then
                mobjFlag.SignOff()
            End If


        End Try
    End Function

    ''' <summary>
    ''' Always runs Compare first, then sends strCommand in Execute mode on that session. A failed
    ''' Compare returns False through the function default. The Finally block always signs off.
    ''' </summary>
    Public Function SendExecuteCommand(ByVal strCommand As String, ByVal blnExecuteBlock As Boolean, Optional ByVal strCommandParameter As String = "") As Boolean
        Try
            '#-------------------------------------------------
            'I need to check if the meter is present and if the password is correct.

            If Compare() Then
                If mobjFlag.WriteData(strCommand, strCommandParameter, 1, False, clsFlagBase.ReadWriteType.Execute) Then
                Else
                    mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    Return False
                End If
                Return True

            End If

        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            mstrErrorDescription = "Execute command error : " & ex.Message.ToString
        Finally
            mobjFlag.SignOff()
        End Try
    End Function

    ''' <summary>
    ''' Writes one attribute's FRAM value at its model address, after Compare unless blnCompare is
    ''' True. Unlike SendFormattedWriteCommand, Finally always signs off, so a caller passing
    ''' blnCompare True loses its session afterwards. A failed Compare returns False with Compare's
    ''' error text.
    ''' </summary>
    Public Function WriteAttributeData(ByVal objAttribute As clsAttribute, ByVal strDescription As String, Optional ByVal blnCompare As Boolean = False) As Boolean

        Try

            If Not blnCompare Then
                If Compare() Then
                    If mobjFlag.WriteData(objAttribute.Detail.Address, objAttribute.FRAMValue, False) Then
                    Else
                        mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                        Return False
                    End If
                    Return True
                End If
            Else
                If mobjFlag.WriteData(objAttribute.Detail.Address, objAttribute.FRAMValue) Then
                Else
                    mstrErrorDescription = FormatWriteError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                    Return False
                End If
                Return True
            End If

        Catch ex As Exception
            mstrErrorDescription = "Error strDescription : " & ex.Message.ToString
        Finally
            mobjFlag.SignOff()
        End Try
    End Function

    ''' <summary>
    ''' Maps the user's numeric baud option to the flag enum. 99 selects BaudSwitching, and any
    ''' value not listed, 0 included, falls back to 300.
    ''' </summary>
    Public Function SetBaudRate() As clsFlagBase.BaudRates
        Select Case mobjData.User.UserOptions.BaudRate
            Case 300
                Return clsFlagBase.BaudRates.Baud300
            Case 600
                Return clsFlagBase.BaudRates.Baud600
            Case 1200
                Return clsFlagBase.BaudRates.Baud1200
            Case 2400
                Return clsFlagBase.BaudRates.Baud2400
            Case 4800
                Return clsFlagBase.BaudRates.Baud4800
            Case 9600
                Return clsFlagBase.BaudRates.Baud9600
            Case 14400
                Return clsFlagBase.BaudRates.Baud14400
            Case 19200
                Return clsFlagBase.BaudRates.Baud19200

            Case 99       ' To support baud rate on comms options
                Return clsFlagBase.BaudRates.BaudSwitching
            Case Else
                Return clsFlagBase.BaudRates.Baud300
        End Select

    End Function

#Region "Interrogate"

    ''' <summary>
    ''' Reads the connected meter into the model. After the sign-on chain it stores the raw reply
    ''' and lets RefreshMeterInfo with False and the two attribute refreshes prepare the model. It
    ''' then reads every ReadAtSignOn attribute category by category and decodes each into Value and
    ''' FRAMValue. Energy channel counters are rebuilt per category as attributes are read, and
    ''' BuildAttributeCrossReference runs once at the end. With blnAutoSignOff False the session
    ''' stays open on success; helpers that fail clear the flag, so Finally does not sign off after
    ''' them.
    ''' </summary>
    Public Function InterrogateMeter(Optional ByVal blnAutoSignOff As Boolean = True) As Boolean

        Dim bln_RLCType As Boolean
        Dim intAttributeLoop As Integer
        Dim intCategoryLoop As Integer

        Dim strBuffer As String
        Dim strByteData As String = ""
        Dim strHWBytes As String = ""
        Dim strSignOn As String
        Dim strRawSignOnReply As String
        Dim strAddress As String
        Dim strSWBytes As String = ""

        ' default set
        strBuffer = ""
        strSignOn = ""
        strRawSignOnReply = ""
        strAddress = ""
        ' bln_RLCType stays False through SetMeterAcessLevel and ReadHWAndSWBytes, which take it
        ' by value. ReadHWAndSWBytes stores that False as MeterRLCType.
        bln_RLCType = False

        Try

            '#----------------------------------------------------
            '# Sign-On to the meter: Start
            '#----------------------------------------------------

            If Not SignOnMeter(strSignOn, strRawSignOnReply, blnAutoSignOff) Then Return False

            '#------------------------------------------------
            '# Set the meter access level
            '#----------------------------------------------------
            If Not SetMeterAcessLevel(strSignOn, blnAutoSignOff, bln_RLCType) Then Return False


            '#----------------------------------------------------
            '# Read HW/SW bytes from  bank 6
            '#----------------------------------------------------

            If Not ReadHWAndSWBytes(strSignOn, bln_RLCType, strHWBytes, strSWBytes, blnAutoSignOff) Then Return False


            ' Stored before the refresh. CheckMeterHWSWCompatibility later compares a new raw
            ' reply against this value, so ConfigureMeter depends on an earlier interrogation of
            ' the same meter type.
            Data.Meter.MeterRawSignon = strRawSignOnReply
            If Data.Meter.RefreshMeterInfo(strSignOn, strHWBytes, strSWBytes, False) Then

                '#--------------------------------------------------
                '# Refresh the attributes
                '#--------------------------------------------------
                If Data.Categories.RefreshAttributes(Data.Meter.ConfigAttributes) And Data.Categories.RefreshMiscAttributes Then

                    '#--------------------------------------------------
                    '# Read all of the matching attributes
                    '#--------------------------------------------------
                    For intCategoryLoop = 0 To Data.Categories.Count - 1

                        ' Counters are zeroed for every category, whether or not it is read.
                        ' ValidateEnergyChannels then sees zero for each channel until the first
                        ' enabled attribute of that channel in this pass sets it.
                        Data.Categories.Item(intCategoryLoop).EnergyChannelsStatus() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel1() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel2() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel3() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel4() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel5() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel6() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel7() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel8() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel9() = 0
                        Data.Categories.Item(intCategoryLoop).EnergyChannel10() = 0


                        For intAttributeLoop = 0 To Data.Categories.Item(intCategoryLoop).Attributes.Count - 1
                            With Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop)
                                System.Console.WriteLine(Data.Categories.Item(intCategoryLoop).Name)
                                System.Console.WriteLine("Interrogate:" & Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).Name)
                                If Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).Name = "ALR1" Then
                                    System.Console.WriteLine("ALR1")
                                End If
                                If Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).Name = "CALC CSUM" Then
                                    System.Console.WriteLine("CALC CSUM")

                                End If
                                ' Attributes without ReadAtSignOn keep their old values and do not
                                ' update the cached address.
                                If .Detail.ReadAtSignOn Then
                                    ' Instead of reading the same attributes read the assigned previous Data
                                    If strAddress = .Detail.Address Then

                                        ' Cached path: the same address was just read, so the
                                        ' previous buffer is decoded again. For a partial mask the
                                        ' masked bits decide. For example, buffer '0A' with mask 2
                                        ' gives 10 And 2 = 2, which is nonzero, so the result is
                                        ' 'Enabled', or 'Disabled' when InvertBitMask is set.
                                        ' FRAMValue keeps the whole buffer either way.
                                        If .Detail.BitMask <> 0 And .Detail.BitMask <> &HFFFFFFFF Then
                                            If .InvertBitMask Then
                                                If CLng("&H" & strBuffer) And .Detail.BitMask Then
                                                    .Value = "Disabled"
                                                    .FRAMValue = strBuffer
                                                Else
                                                    .Value = "Enabled"
                                                    .FRAMValue = strBuffer
                                                End If
                                            Else
                                                If CLng("&H" & strBuffer) And .Detail.BitMask Then
                                                    .Value = "Enabled"
                                                    .FRAMValue = strBuffer
                                                Else
                                                    .Value = "Disabled"
                                                    .FRAMValue = strBuffer
                                                End If
                                            End If
                                        End If

                                        ' Must be under read at sign on
                                        ' Support reading > 8 bit and save the actual byte of values.

                                        If .Detail.BitMask = &HFFFFFFFF Then
                                            '                            '# display att value as a number
                                            '                            '#check for direct read (no mask needed)
                                            .Value = (CLng("&H" & strBuffer)).ToString
                                            '                            '# will store as 1 byte to end of a strEav. ( 808080800c0f for example)
                                            .FRAMValue = strBuffer
                                        End If

                                        '        '##--------------------


                                        If .Detail.BitMask = 0 Then
                                            '                        '# if no bit mask they indicate that this att is enabled in the meter

                                            .Value = "Enabled"
                                            ' A zero mask means presence only: Value is 'Enabled'
                                            ' whatever the buffer holds, and a full mask instead
                                            ' shows the whole buffer as a decimal number.
                                            .FRAMValue = strBuffer

                                        End If
                                    Else
                                        ' Fresh read of Detail.Length from Detail.Address into
                                        ' strBuffer. Decoding then matches the cached path, except
                                        ' that a full-mask value of zero is replaced by '01'
                                        ' first.
                                        If mobjFlag.ReadData(.Detail.Address, .Detail.Length, strBuffer) Then
                                            If .Detail.BitMask <> 0 And .Detail.BitMask <> &HFFFFFFFF Then
                                                If .InvertBitMask Then
                                                    If CLng("&H" & strBuffer) And .Detail.BitMask Then
                                                        .Value = "Disabled"
                                                        .FRAMValue = strBuffer
                                                    Else
                                                        .Value = "Enabled"
                                                        .FRAMValue = strBuffer
                                                    End If
                                                Else
                                                    If CLng("&H" & strBuffer) And .Detail.BitMask Then
                                                        .Value = "Enabled"
                                                        .FRAMValue = strBuffer
                                                    Else
                                                        .Value = "Disabled"
                                                        .FRAMValue = strBuffer
                                                    End If
                                                End If
                                            End If

                                            ' Must be under read at sign on
                                            ' Support reading > 8 bit and save the actual byte of values.

                                            If .Detail.BitMask = &HFFFFFFFF Then
                                                '                            '# display att value as a number
                                                '                            '#check for direct read (no mask needed)
                                                If CLng("&H" & strBuffer) = 0 Then
                                                    ' A zero reading under the full mask is stored as
                                                    ' '01', so Value shows 1 and FRAMValue shows '01'.
                                                    ' The replaced buffer also feeds any following
                                                    ' attribute at the same address through the cache.
                                                    strBuffer = "01"
                                                End If
                                                ' Decimal text of the whole buffer; for example,
                                                ' '0C' becomes '12'.
                                                .Value = (CLng("&H" & strBuffer)).ToString
                                                '                            '# will store as 1 byte to end of a strEav. ( 808080800c0f for example)
                                                .FRAMValue = strBuffer
                                            End If

                                            '        '##--------------------


                                            If .Detail.BitMask = 0 Then
                                                '                        '# if no bit mask they indicate that this att is enabled in the meter

                                                .Value = "Enabled"
                                                .FRAMValue = strBuffer

                                            End If
                                        Else
                                            ' A failed read ends the interrogation. With
                                            ' blnAutoSignOff False the session is left open.
                                            If blnAutoSignOff Then mobjFlag.SignOff()
                                            '===========================
                                            mstrErrorDescription = FormatReadDataError(mobjFlag.ErrorObj.Description, mobjFlag.ErrorObj.Source)
                                            Return False
                                            '================================
                                        End If
                                    End If
                                    ' Only the last address read is remembered. Attributes can
                                    ' share a buffer only if they are adjacent among the
                                    ' ReadAtSignOn attributes of the category.
                                    strAddress = .Detail.Address

                                    '#------------------------------------------
                                    '# Confirmation of Energy Channels against Meter Type
                                    '# This is an exception to the rule...
                                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                                    '' Should not apply this fix for "Miscellaneous" page

                                    If Not Data.Categories.Item(intCategoryLoop).Name.ToLower = "miscellaneous" Then
                                        ' The alias must contain H1 to H9, or lowercase h10, after
                                        ' its first character. It must not contain 'Ignore',
                                        ' 'Energy Type' or 'LED' past the first character, and the
                                        ' attribute must read 'Enabled'. ValidateEnergyChannels
                                        ' then tests the Name, not the alias.
                                        If (((Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H1") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H2") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H3") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H4") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H5") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H6") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H7") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H8") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("H9") > 0) Or (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("h10") > 0)) And (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("Ignore") <= 0) And (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("Energy Type") <= 0) And (Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).AliasName.IndexOf("LED") <= 0) And Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop).Value = "Enabled") Then
                                            ValidateEnergyChannels(Data.Categories.Item(intCategoryLoop).Attributes.Item(intAttributeLoop), Data.Categories.Item(intCategoryLoop))
                                        End If

                                        ' Whenever the category has 'Rate (FlexII)', its Value is
                                        ' recomputed from FRAMValue as hex divided by four; for
                                        ' example, '0C' gives 12 / 4 = '3' and '0A' gives '2.5'.
                                        ' This runs after each ReadAtSignOn attribute of the
                                        ' category, so the final Value reflects FRAMValue as it
                                        ' stands after the last one.
                                        If Data.Categories.Item(intCategoryLoop).Attributes.Exists("Rate (FlexII)") Then
                                            With Data.Categories.Item(intCategoryLoop).Attributes.Item("Rate (FlexII)")
                                                .Value = (CInt("&H" & .FRAMValue) / 4).ToString

                                            End With

                                        End If
                                    End If
                                End If
                            End With
                        Next
                    Next
                    ' Built only after every category was read, so cross references see the final
                    ' values.
                    Data.Categories.BuildAttributeCrossReference()
                    Return True
                Else
                    ' Attribute refresh failed; the error text comes from Categories.CurrentError.
                    mobjFlag.SignOff()
                    mstrErrorDescription = Data.Categories.CurrentError
                    Return False
                End If
            Else
                mobjFlag.SignOff()
                ' RefreshMeterInfo failed and its text is reformatted. A message containing
                ' 'refreshmeterinfo failed' must also contain ':' for the formatter to cut it.
                mstrErrorDescription = FormatRefreshMeterInfoError(Data.Meter.CurrentError, "RefreshMeterInfo")
                Return False
            End If

        Catch ex As Exception
            mstrErrorDescription = "Interrogate meter error : " & ex.Message.ToString
            System.Console.WriteLine("Interrogate meter " & ex.Message.ToString)
            Return False
        Finally
            ' With blnAutoSignOff still True, the session is closed on every exit, success
            ' included.
            If blnAutoSignOff Then
                If Not mobjFlag Is Nothing Then
                    mobjFlag.SignOff()
                    System.Console.WriteLine("sign off error is " & strByteData)
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Records the first enabled attribute found for each energy channel in the category. The first
    ''' channel tag found in the attribute Name picks the channel: H1 to H9 or lowercase h10, after
    ''' the first character, with no 'Ignore', 'Energy Type' or 'LED'. If that channel's counter is
    ''' still zero and the attribute is 'Enabled', its FRAM hex becomes the counter and the
    ''' channel's bit is set in EnergyChannelsStatus. A counter already set leaves everything
    ''' unchanged. For example, Name 'Channel H3' with FRAM '05' gives EnergyChannel3 = 5 and status
    ''' Or 4.
    ''' </summary>
    Private Sub ValidateEnergyChannels(ByRef objAttribute As clsAttribute, ByRef objCategory As clsCategory)
        Dim blnChannel_H1 As Boolean
        Dim blnChannel_H2 As Boolean
        Dim blnChannel_H3 As Boolean
        Dim blnChannel_H4 As Boolean
        Dim blnChannel_H5 As Boolean
        Dim blnChannel_H6 As Boolean
        Dim blnChannel_H7 As Boolean
        Dim blnChannel_H8 As Boolean
        Dim blnChannel_H9 As Boolean
        Dim blnChannel_H10 As Boolean
        Dim intValue As Integer

        blnChannel_H10 = False

        intValue = 0

        blnChannel_H1 = False
        blnChannel_H2 = False
        blnChannel_H3 = False
        blnChannel_H4 = False
        blnChannel_H5 = False
        blnChannel_H6 = False
        blnChannel_H7 = False
        blnChannel_H8 = False
        blnChannel_H9 = False
        blnChannel_H10 = False

        System.Console.WriteLine("ClsCommunications:ValidateEnergyChannels:" & objAttribute.Name & ":" & objAttribute.Value & ":" & objAttribute.FRAMValue)
        Select Case True
            ' Select Case True takes the first true case, so at most one channel flag is set per
            ' call.
            Case ((objAttribute.Name.IndexOf("H1") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel1 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H1 = True
                        objCategory.EnergyChannel1 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
            Case ((objAttribute.Name.IndexOf("H2") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel2() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H2 = True
                        objCategory.EnergyChannel2 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
            Case ((objAttribute.Name.IndexOf("H3") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel3() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H3 = True
                        objCategory.EnergyChannel3 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
            Case ((objAttribute.Name.IndexOf("H4") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel4() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H4 = True
                        objCategory.EnergyChannel4 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If

            Case ((objAttribute.Name.IndexOf("H5") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel5 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H5 = True
                        objCategory.EnergyChannel5 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit

                End If

            Case ((objAttribute.Name.IndexOf("H6") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel6() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H6 = True
                        objCategory.EnergyChannel6 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If

            Case ((objAttribute.Name.IndexOf("H7") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel7() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H7 = True
                        objCategory.EnergyChannel7 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
            Case ((objAttribute.Name.IndexOf("H8") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel8() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H8 = True
                        objCategory.EnergyChannel8 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
            Case ((objAttribute.Name.IndexOf("H9") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel9() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H9 = True
                        objCategory.EnergyChannel9 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
            Case ((objAttribute.Name.IndexOf("h10") > 0) And (objAttribute.Name.IndexOf("Ignore") <= 0) And (objAttribute.Name.IndexOf("Energy Type") <= 0) And (objAttribute.Name.IndexOf("LED") <= 0))
                If objCategory.EnergyChannel10() = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnChannel_H10 = True
                        objCategory.EnergyChannel10 = CInt("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    GoTo zExit
                End If
        End Select

' Bits follow the channel number: H1 is 1, H2 is 2, H3 is 4, and so on up to h10 at 512. This
' method only ORs bits in; InterrogateMeter zeroes them per category before reading.
zExit:
        '    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        If blnChannel_H1 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 1
        End If

        If blnChannel_H2 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 2
        End If

        If blnChannel_H3 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 4
        End If

        If blnChannel_H4 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 8
        End If

        If blnChannel_H5 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 16
        End If

        If blnChannel_H6 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 32
        End If

        If blnChannel_H7 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 64
        End If

        If blnChannel_H8 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 128
        End If

        If blnChannel_H9 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 256
        End If

        If blnChannel_H10 Then
            objCategory.EnergyChannelsStatus() = objCategory.EnergyChannelsStatus() Or 512
        End If

        System.Console.WriteLine("clsCommunications:ValidateEnergyChannels:" & objCategory.EnergyChannelsStatus)
    End Sub

#End Region

#Region "Candidates for Tweaking"

    'Candidates for Tweaking - begin

#Region "Constructor and Destructor"

    ''' <summary>
    ''' Creates the flag object and sets a sign-off delay of 100. An exception is only written to
    ''' the console, leaving mobjFlag as Nothing, so every later call that uses it fails.
    ''' </summary>
    Public Sub New()

        '#--------------------------------------------------
        '# Initialise connectivity object
        '#--------------------------------------------------
        Try
            mobjFlag = New clsFlag

            mobjFlag.SignOffDelay = 100
        Catch ex As Exception
            System.Console.WriteLine("New clsCommunication " & ex.Message.ToString)
        End Try


    End Sub

#End Region


#End Region

    ''' <summary>
    ''' This function will sign On meter and return SignOnReply and RawSignOnReply
    ''' </summary>
    ''' <param name="strSignOnReply"></param>
    ''' <param name="strRawSignOnReply"></param>
    ''' <param name="blnAutoSignOff"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SignOnMeter(ByRef strSignOnReply As String, ByRef strRawSignOnReply As String, ByRef blnAutoSignOff As Boolean) As Boolean
        ' Prepares the flag object for a session (length checks off, turnaround delay 20, Block32
        ' reads, Block16 writes, the user's baud rate) and signs on. The raw reply keeps
        ' everything except line breaks; the returned reply drops its first five characters.
        ' Unless that reply contains 'AMP' past its start, the meter is flagged LG type and
        ' characters 1, 4 and 6 become 'x'. For example, '/LGZ4ABCDEFG' becomes 'AxCDxFx', so at
        ' least seven characters must follow the prefix. MeterLG_Type set here decides which calls
        ' SetMeterAcessLevel makes.
        Dim strSignOn As String = ""
        '*******************************************************************************************************************************

        With mobjFlag
            .DontCheckSignOnResponseLength = True
            .DontCheckSignOnLength = True
            .TurnAroundDelay = 20
            .ReadBlockSize = clsFlagBase.ReadWriteBlockSize.Block32
            .WriteBlockSize = clsFlagBase.ReadWriteBlockSize.Block16
            .ForceBaudRate = SetBaudRate()
            '#--------------------------------------------------
            '# Sign-On to the meter
            '#--------------------------------------------------
            If Not .SignOn(strSignOnReply, strSignOn, True) Then
                '===========================
                mstrErrorDescription = FormatSignOnError(.ErrorObj.Description, .ErrorObj.Source)
                ' Cleared so that callers whose Finally honours the flag do not sign off a second
                ' time.
                blnAutoSignOff = False
                mobjFlag.SignOff()
                Return False
                '================================
            Else
                strRawSignOnReply = removeCrlf(strSignOnReply)
                ' (/LGZxxxx)
                strSignOnReply = removeCrlf(strSignOnReply.Substring(5))

                ' IndexOf returns 0 for a match at the very start, and that case counts as no
                ' match here.
                If strSignOnReply.IndexOf(AMPBrand) > 0 Then
                    Data.Meter.MeterLG_Type = False
                Else
                    Data.Meter.MeterLG_Type = True
                    strSignOnReply = strSignOnReply.Remove(1, 1).Insert(1, "x").Remove(4, 1).Insert(4, "x").Remove(6, 1).Insert(6, "x")
                    System.Console.WriteLine("Interrogate:" & strSignOnReply)
                End If
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' This function will gain ACCESS LEVEL AUTHORITY
    ''' </summary>
    ''' <param name="strSignOnReply"></param>
    ''' <param name="blnAutoSignOff"></param>
    ''' <param name="bln_RLCMeter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SetMeterAcessLevel(ByVal strSignOnReply As String, ByRef blnAutoSignOff As Boolean, ByVal bln_RLCMeter As Boolean) As Boolean
        '#--------------------------------------------------
        '# Set the meter access level
        '#--------------------------------------------------
        mobjFlag.FlagPassword = mobjData.User.UserOptions.FlagPassword.Trim

        ' Gains this session's access level. The password is reloaded from user options first, so
        ' the '0' added for LG type level 2 never accumulates across calls. Outside config mode
        ' the user's level picks the call: LG type meters use the RLC variants, other meters use
        ' GetP1 or GetP2, and both use GetRLCP3 and GetRLCP4 for levels 3 and 4. Levels outside 1
        ' to 4 gain nothing and still return True. Config mode always gains RLC PA, and
        ' UsePAForConfig then adds PA access. Failed GetRLCP3 or GetRLCP4 calls set no error text,
        ' and no failure here signs off.
        With mobjFlag
            If Not mobjData.ConfigMode Then
                If Data.Meter.MeterLG_Type Then
                    Select Case mobjData.User.UserAccessLevelRights
                        Case 1
                            If Not .GetRLCP1 Then
                                '===========================
                                mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                                blnAutoSignOff = False
                                Return False
                                '================================
                            End If

                        Case 2
                            '#---------------------------------------------------------------------------------
                            '#   Getrealp2: FLAG__P2=PP+"0" and this is an RLC meter, so we must add this zero
                            '#   to PP for password (from Handlgrp.pas scos2torus unit)
                            '#---------------------------------------------------------------------------------

                            mobjFlag.FlagPassword = mobjFlag.FlagPassword & "0"

                            If Not .GetRLCP2 Then
                                '===========================
                                mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                                blnAutoSignOff = False
                                Return False
                                '================================
                            End If

                        Case 3
                            ' Level 3 is refused only when bln_RLCMeter is True, and every caller
                            ' in this class passes a local that is still False.
                            If Not bln_RLCMeter Then
                                If Not .GetRLCP3 Then Return False
                            Else
                                '===========================
                                mstrErrorDescription = FormatAccessError("This Meter Does Not Support Access Level 3", .ErrorObj.Source)
                                blnAutoSignOff = False
                                Return False
                                '================================
                            End If
                        Case 4
                            If Not .GetRLCP4 Then Return False

                    End Select

                Else


                    '#---------------------------------------------------------------------------------
                    '#   We gain access to standard LG meters thru p1 and p2 only
                    '#---------------------------------------------------------------------------------
                    '#
                    Select Case mobjData.User.UserAccessLevelRights
                        Case 1
                            If Not .GetP1 Then
                                '===========================
                                mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                                blnAutoSignOff = False
                                Return False
                                '================================
                            End If
                        Case 2
                            If Not .GetP2 Then
                                '===========================
                                mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                                blnAutoSignOff = False
                                Return False
                                '================================
                            End If
                        Case 3
                            '# ALR3 does not exist in LG meters
                            If Not bln_RLCMeter Then
                                If Not .GetRLCP3 Then Return False
                            Else
                                '===========================
                                mstrErrorDescription = FormatAccessError("This Meter Does Not Support Access Level 3", .ErrorObj.Source)
                                blnAutoSignOff = False
                                Return False
                                '================================
                            End If

                        Case 4
                            If Not .GetRLCP4 Then Return False

                    End Select
                End If
            Else

                '#---------------------------------------------------------------------------------------------------
                '# To perform the configure as a meter config we must gain RLC access.
                '# Allowing LG Meters to gain ALRA access for configuration
                '#---------------------------------------------------------------------------------------------------
                '#
                If Not .GetRLCPA Then
                    '===========================
                    mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                    blnAutoSignOff = False
                    Return False
                    '================================
                End If
            End If

            'If it is AMP and you have configured and told it to use PA for Config 
            'then we have to use PA access level.

            If mobjData.Meter.UsePAForConfig Then
                If bln_RLCMeter Then
                    If Not .GetRLCPA Then
                        '===========================
                        mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                        blnAutoSignOff = False
                        Return False
                        '=========================================
                    End If
                Else
                    If Not .GetPA Then
                        '===========================
                        mstrErrorDescription = FormatAccessError(.ErrorObj.Description, .ErrorObj.Source)
                        blnAutoSignOff = False
                        Return False
                        '=========================================
                    End If
                End If
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' This function will read the HW and SW bytes and give two 
    ''' output: strHWBytes and strSWBytes
    ''' </summary>
    ''' <param name="strSignOnReply"></param>
    ''' <param name="bln_RLCMeter"></param>
    ''' <param name="strHWBytes"></param>
    ''' <param name="strSWBytes"></param>
    ''' <param name="blnAutoSignOff"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Private Function ReadHWAndSWBytes(ByVal strSignOnReply As String, ByVal bln_RLCMeter As Boolean, ByRef strHWBytes As String, ByRef strSWBytes As String, ByRef blnAutoSignOff As Boolean) As Boolean
        ' Asks the SQL layer for the hardware and software byte addresses and lengths that belong
        ' to this sign-on reply and meter type. It stores the lengths and type on Data.Meter, then
        ' reads the hardware bytes and the software bytes, in that order. A failed lookup returns
        ' without signing off, while a failed read signs off; both clear blnAutoSignOff.
        Dim strHWBytesAddress As String = ""
        Dim strSWBytesAddress As String = ""
        Dim intHWBytesLen As Integer = 0
        Dim intSWBytesLen As Integer = 0

        mobjData.Meter.MeterRLCType = bln_RLCMeter

        If Not mobjData.SQL.GetConfigBytesAddressInfo(strSignOnReply, strHWBytesAddress, strSWBytesAddress, bln_RLCMeter, intHWBytesLen, intSWBytesLen) Then
            mstrErrorDescription = mobjData.SQL.CurrentError
            blnAutoSignOff = False
            Return False
        End If
        mobjData.Meter.MeterHWByteLen = intHWBytesLen
        mobjData.Meter.MeterSWByteLen = intSWBytesLen

        With mobjFlag

            If Not .ReadData(strHWBytesAddress, intHWBytesLen, strHWBytes) Then
                mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                blnAutoSignOff = False
                mobjFlag.SignOff()
                Return False
            End If

            If Not .ReadData(strSWBytesAddress, intSWBytesLen, strSWBytes) Then
                mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                blnAutoSignOff = False
                mobjFlag.SignOff()
                Return False
            End If
        End With
        Return True

    End Function

    ''' <summary>
    ''' TO READ SECURITY ACCESS LEVEL ALR1,2,3+1a,2a,3a,a)
    ''' </summary>
    ''' <param name="blnALR1Active"></param>
    ''' <param name="blnALR1aActive"></param>
    ''' <param name="blnALR2Active"></param>
    ''' <param name="blnALR2aActive"></param>
    ''' <param name="blnALR3Active"></param>
    ''' <param name="blnALR3aActive"></param>
    ''' <param name="blnALR4Active"></param>
    ''' <param name="blnALR4aActive"></param>
    ''' <param name="strALR1Bytes"></param>
    ''' <param name="strALR1aBytes"></param>
    ''' <param name="strALR2Bytes"></param>
    ''' <param name="strALR2aBytes"></param>
    ''' <param name="strALR3Bytes"></param>
    ''' <param name="strALR3aBytes"></param>
    ''' <param name="strALR4Bytes"></param>
    ''' <param name="strALR4aBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadSecurityAccessLevels(ByRef blnALR1Active As Boolean, ByRef blnALR1aActive As Boolean, ByRef blnALR2Active As Boolean, ByRef blnALR2aActive As Boolean, _
                                              ByRef blnALR3Active As Boolean, ByRef blnALR3aActive As Boolean, ByRef blnALR4Active As Boolean, ByRef blnALR4aActive As Boolean, _
                                              ByRef strALR1Bytes As String, ByRef strALR1aBytes As String, ByRef strALR2Bytes As String, ByRef strALR2aBytes As String, _
                                              ByRef strALR3Bytes As String, ByRef strALR3aBytes As String, ByRef strALR4Bytes As String, ByRef strALR4aBytes As String) As Boolean

        ' Outside config mode, reads each access-level byte block, METERALR1 to METERALR4a, that
        ' exists as a misc attribute, using its model address and length, and marks it active.
        ' Blocks that are absent stay inactive and leave the caller's string as it was. In config
        ' mode nothing is read and every flag stays as passed in. The first failed read returns
        ' False with error text but does not sign off.
        With mobjFlag

            If Not mobjData.ConfigMode Then
                If mobjData.MiscAttributes.Exists("METERALR1") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR1").Detail.Address, mobjData.MiscAttributes.Item("METERALR1").Detail.Length, strALR1Bytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR1Active = True

                End If
                If mobjData.MiscAttributes.Exists("METERALR1a") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR1a").Detail.Address, mobjData.MiscAttributes.Item("METERALR1a").Detail.Length, strALR1aBytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR1aActive = True
                End If

                ' ----------------------------------------------------------------------------------
                ' Read ALR2 and ALR2a

                If mobjData.MiscAttributes.Exists("METERALR2") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR2").Detail.Address, mobjData.MiscAttributes.Item("METERALR2").Detail.Length, strALR2Bytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR2Active = True
                End If

                If mobjData.MiscAttributes.Exists("METERALR2a") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR2a").Detail.Address, mobjData.MiscAttributes.Item("METERALR2a").Detail.Length, strALR2aBytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR2aActive = True
                End If


                If mobjData.MiscAttributes.Exists("METERALR3") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR3").Detail.Address, mobjData.MiscAttributes.Item("METERALR3").Detail.Length, strALR3Bytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR3Active = True
                End If


                If mobjData.MiscAttributes.Exists("METERALR3a") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR3a").Detail.Address, mobjData.MiscAttributes.Item("METERALR3a").Detail.Length, strALR3aBytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR3aActive = True
                End If


                If mobjData.MiscAttributes.Exists("METERALR4") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR4").Detail.Address, mobjData.MiscAttributes.Item("METERALR4").Detail.Length, strALR4Bytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR4Active = True
                End If


                If mobjData.MiscAttributes.Exists("METERALR4a") Then

                    If Not .ReadData(mobjData.MiscAttributes.Item("METERALR4a").Detail.Address, mobjData.MiscAttributes.Item("METERALR4a").Detail.Length, strALR4aBytes) Then
                        mstrErrorDescription = FormatReadDataError(.ErrorObj.Description, .ErrorObj.Source)
                        Return False
                    End If
                    blnALR4aActive = True
                End If
            End If
        End With

        Return True

    End Function

    ''' <summary>
    ''' Check that the security access level bytes of the connected meter
    ''' match those of the currently active meter
    ''' </summary>
    ''' <param name="blnALR1Active"></param>
    ''' <param name="blnALR1aActive"></param>
    ''' <param name="blnALR2Active"></param>
    ''' <param name="blnALR2aActive"></param>
    ''' <param name="blnALR3Active"></param>
    ''' <param name="blnALR3aActive"></param>
    ''' <param name="blnALR4Active"></param>
    ''' <param name="blnALR4aActive"></param>
    ''' <param name="strALR1Bytes"></param>
    ''' <param name="strALR1aBytes"></param>
    ''' <param name="strALR2Bytes"></param>
    ''' <param name="strALR2aBytes"></param>
    ''' <param name="strALR3Bytes"></param>
    ''' <param name="strALR3aBytes"></param>
    ''' <param name="strALR4Bytes"></param>
    ''' <param name="strALR4aBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckSecurityAttributesValid(ByVal blnALR1Active As Boolean, ByVal blnALR1aActive As Boolean, ByVal blnALR2Active As Boolean, ByVal blnALR2aActive As Boolean, _
                                                  ByRef blnALR3Active As Boolean, ByVal blnALR3aActive As Boolean, ByVal blnALR4Active As Boolean, ByVal blnALR4aActive As Boolean, _
                                                  ByVal strALR1Bytes As String, ByVal strALR1aBytes As String, ByVal strALR2Bytes As String, ByVal strALR2aBytes As String, _
                                                  ByVal strALR3Bytes As String, ByVal strALR3aBytes As String, ByVal strALR4Bytes As String, ByVal strALR4aBytes As String) As Boolean

        ' For each active block, the model's FRAMValue must equal the bytes just read, compared as
        ' exact strings. Each 'a' block reports the same message as its base level, so the text
        ' does not tell the two apart. The message carries the model's sign-on in brackets, which
        ' FormatAccessLevelError extracts.
        If blnALR1Active Then
            If Not (mobjData.MiscAttributes.Item("METERALR1").FRAMValue = strALR1Bytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR1 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If

        If blnALR1aActive Then
            If Not (mobjData.MiscAttributes.Item("METERALR1a").FRAMValue = strALR1aBytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR1 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If


        If blnALR2Active Then
            If Not (mobjData.MiscAttributes.Item("METERALR2").FRAMValue = strALR2Bytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR2 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If
        If blnALR2aActive Then

            If Not (mobjData.MiscAttributes.Item("METERALR2a").FRAMValue = strALR2aBytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR2 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If

        If blnALR3Active Then
            If Not (mobjData.MiscAttributes.Item("METERALR3").FRAMValue = strALR3Bytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR3 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If

        If blnALR3aActive Then
            If Not (mobjData.MiscAttributes.Item("METERALR3a").FRAMValue = strALR3aBytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR3 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If

        If blnALR4Active Then
            If Not (mobjData.MiscAttributes.Item("METERALR4").FRAMValue = strALR4Bytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR4 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If

        If blnALR4aActive Then
            If Not (mobjData.MiscAttributes.Item("METERALR4a").FRAMValue = strALR4aBytes) Then
                '===========================
                mstrErrorDescription = FormatAccessLevelError("The currently active meter ALR4 options are different to the connected meter: (" & mobjData.Meter.MeterSignOn(False) & ")", "clsCommunications.ConfigureMeter")
                Return False
                '===========================
            End If
        End If


        Return True

    End Function


    ''' <summary>
    ''' This function will check if the HW and SW version are compatible or not
    ''' </summary>
    ''' <param name="strSignRawOnReply"></param>
    ''' <param name="strSignOnReply"></param>
    ''' <param name="bln_RLCMeter"></param>
    ''' <param name="strHWBytes"></param>
    ''' <param name="strSWBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Private Function CheckMeterHWSWCompatibility(ByVal strSignRawOnReply As String, ByVal strSignOnReply As String, ByVal bln_RLCMeter As Boolean, ByVal strHWBytes As String, ByVal strSWBytes As String) As Boolean
        ' Decides whether the connected meter can take the model's configuration. Outside config
        ' mode, two core meter IDs are rejected outright. Otherwise the masked raw replies, the
        ' RLC type and the HW and SW bytes must all equal the model's stored values. On any
        ' difference, the unmasked replies, type, HW and SW are tested in that order, and the
        ' first difference names the error. A difference only in the SW bytes is accepted in
        ' config mode.
        Dim strReconSignOnReply As String = ""
        Dim ReconSignRawOnReply As String = ""

        If Not (mobjData.ConfigMode) And (mobjData.Meter.CoreMeterID(False) = &H46 Or mobjData.Meter.CoreMeterID(False) = &H4F) Then
            '===========================
            mstrErrorDescription = FormatRefreshMeterInfoError("The Meter Configuration Is Not Supported: (" & strSignOnReply & ")", "InterrogateMeter")
            Return False
            '===========================
        End If

        '' This condition checks two types of checks 
        ''   1. First check if the signon reply is the compactible, not only do the prefix match but also the identity of the meter to make sure 100% gurantee
        ''   2. Check the HWSWBytes to make sure that the version is the same or compactible
        strReconSignOnReply = mobjData.Meter.MeterRawSignon
        'Custom start
        ReconSignRawOnReply = strSignRawOnReply.Remove(6, 1).Insert(6, "x").Remove(9, 1).Insert(9, "x").Remove(11, 1).Insert(11, "x")

        ' The live raw reply and the stored raw sign-on are both masked at positions 6, 9 and
        ' 11. These are positions 1, 4 and 6 shifted by the five characters of the /XXXZ
        ' prefix, so they line up with the mask SignOnMeter puts on the short reply. Both
        ' strings then drop the five-character prefix when it is /LGZ. For example,
        ' /LGZ4ABCDEFG masks to /LGZ4AxCDxFx and then becomes AxCDxFx. Remove(11, 1) needs a
        ' reply of at least 12 characters.
        strReconSignOnReply = strReconSignOnReply.Remove(6, 1).Insert(6, "x").Remove(9, 1).Insert(9, "x").Remove(11, 1).Insert(11, "x")
        ' The prefix is removed only when it is /LGZ, and each string is checked separately. A
        ' reply with another prefix keeps it and can match only a stored reply with the same
        ' prefix.
        If ReconSignRawOnReply.StartsWith("/LGZ") Then
            ReconSignRawOnReply = ReconSignRawOnReply.Substring(5)

        End If
        If strReconSignOnReply.StartsWith("/LGZ") Then
            strReconSignOnReply = strReconSignOnReply.Substring(5)
        End If

        'Custom end

        If (ReconSignRawOnReply = strReconSignOnReply) And (bln_RLCMeter = mobjData.Meter.MeterRLCType) And (strHWBytes = mobjData.Meter.HWBytes(False)) And (strSWBytes = mobjData.Meter.SWBytes(False)) Then
            System.Console.WriteLine("ConfigureMeter: Matched=True")
        Else
            System.Console.WriteLine("ConfigureMeter: Matched=False")
            'Disallow HW/SW Minor Version Mismatch in Customer Mode
            Select Case True
                ' These tests use the unmasked replies, so the positions masked above count again
                ' when the message is chosen.
                Case (Not (strSignRawOnReply = mobjData.Meter.MeterRawSignon))
                    mstrErrorDescription = FormatSignOnReplyError("Meter Sign On not compatible", "clsCommunications.ConfigureMeter")

                    Return False
                Case (Not (bln_RLCMeter = mobjData.Meter.MeterRLCType))
                    mstrErrorDescription = FormatSignOnReplyError("Meter Type not compatible", "clsCommunications.ConfigureMeter")

                    Return False
                Case (Not (strHWBytes = mobjData.Meter.HWBytes(False)))
                    mstrErrorDescription = FormatSignOnReplyError("Meter HW Bytes not compatible", "clsCommunications.ConfigureMeter")
                    Return False
                Case (Not (strSWBytes = mobjData.Meter.SWBytes(False)))
                    If mobjData.ConfigMode Then
                        Return True
                    Else
                        mstrErrorDescription = FormatSignOnReplyError("Meter SW Bytes not compatible", "clsCommunications.ConfigureMeter")
                        Return False
                    End If
                Case Else
                    mstrErrorDescription = FormatSignOnReplyError("Meter not compatible", "clsCommunications.ConfigureMeter")
                    Return False
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Turns flag write errors into 'message key, text,' followed by ' : ' and the source. Matching
    ''' is by lowercase substring, and the first listed match wins. Unmatched text becomes 'unknown
    ''' error', dropping the original message; Nothing is treated as empty and gives the same
    ''' result.
    ''' </summary>
    Private Function FormatWriteError(ByVal strError As String, ByVal strSource As String) As String
        Dim strMod As String = ""
        Dim strRawError As String = ""
        '******************************************************************************************

        If strError Is Nothing Then
            strError = ""
        End If

        Select Case True

            Case strError.ToLower.Contains("no response to command")
                strMod = "msgNoResponse, No response to command,"

            Case strError.ToLower.Contains("the address to write to is invalid")
                strMod = "msgWriteAddressInvalid, The Address To Write To Is Invalid,"
            Case strError.ToLower.Contains("there is no data to write")
                strMod = "msgNoDataToWrite, There Is No Data To Write,"
            Case strError.ToLower.Contains("the data to write is invalid in length")
                strMod = "msgWriteLengthInvalid, The Data To Write Is Invalid In Length,"
            Case Else
                strMod = "unknown error"
        End Select

        Return strMod & " : " & strSource
        '******************************************************************************************
    End Function

    ''' <summary>
    ''' Takes the text from the first '(' to the first ')', inclusive, and appends it to the
    ''' matching message key; for example, '...meter: (ABC)' gives '(ABC)'. A missing bracket gives
    ''' an empty part. A ')' before the first '(' gives a negative length and throws. Unmatched
    ''' messages are kept as they are.
    ''' </summary>
    Private Function FormatAccessLevelError(ByVal strError As String, ByVal strSource As String) As String

        Dim strMod As String

        Dim strRawError As String
        Dim iStart As Integer
        Dim iEnd As Integer
        '******************************************************************************************
        strMod = ""
        strRawError = ""
        iStart = 0
        iEnd = 0

        iStart = strError.IndexOf("(")
        iEnd = strError.IndexOf(")")

        If iStart = -1 Or iEnd = -1 Then
            strRawError = ""
        Else
            strRawError = strError.Substring(iStart, iEnd - iStart + 1)
        End If

        Select Case True
            Case strError.ToLower.Contains("the currently active meter alr1")
                strMod = "msgALR1OptionsDiff, The currently active meter ALR1 options are different to the connected meter: ," & strRawError
            Case strError.ToLower.Contains("the currently active meter alr2")
                strMod = "msgALR2OptionsDiff, The currently active meter ALR2 options are different to the connected meter: ," & strRawError
            Case strError.ToLower.Contains("the currently active meter alr3")
                strMod = "msgALR3OptionsDiff, The currently active meter ALR3 options are different to the connected meter: ," & strRawError
            Case strError.ToLower.Contains("the currently active meter alr4")
                strMod = "msgALR4OptionsDiff, The currently active meter ALR4 options are different to the connected meter: ," & strRawError
            Case Else
                strMod = strError
        End Select

        '******************************************************************************************
        Return strMod & " : " & strSource

    End Function

    ''' <summary>
    ''' Same bracket extraction as FormatAccessLevelError. The first case is tested first, so only
    ''' text without 'active meter:' reaches the software/hardware case.
    ''' </summary>
    Private Function FormatCompareError(ByVal strError As String, ByVal strSource As String) As String

        Dim strMod As String

        Dim strRawError As String
        Dim iStart As Integer
        Dim iEnd As Integer
        '******************************************************************************************
        strMod = ""
        strRawError = ""
        iStart = 0
        iEnd = 0

        iStart = strError.IndexOf("(")
        iEnd = strError.IndexOf(")")

        If iStart = -1 Or iEnd = -1 Then
            strRawError = ""
        Else
            strRawError = strError.Substring(iStart, iEnd - iStart + 1)
        End If

        Select Case True
            Case strError.ToLower.Contains("the connected meter is different to the currently active meter:")
                strMod = "msgCompareDiff1, The connected meter is different to the currently active meter: ," & strRawError
            Case strError.ToLower.Contains("software/hardware options")
                strMod = "msgCompareDiff2, The connected meter software/hardware options are different to the currently active meter: ," & strRawError

            Case Else
                strMod = strError
        End Select

        '******************************************************************************************
        Return strMod & " : " & strSource
    End Function

    ''' <summary>
    ''' Recognised messages have their line breaks removed and are cut from their first '(' or ':'
    ''' onward, so each must contain that character. For example, the config-not-supported text from
    ''' CheckMeterHWSWCompatibility keeps its bracketed reply.
    ''' </summary>
    Private Function FormatRefreshMeterInfoError(ByVal strError As String, ByVal strSource As String) As String

        Dim strMod As String
        Dim strRawError As String

        strMod = ""
        strRawError = ""
        '******************************************************************************************
        Select Case True

            Case strError.ToLower.Contains("the meter configuration is not supported")
                strRawError = removeCrlf(strError)
                strRawError = strRawError.Substring(strRawError.IndexOf("("))
                strMod = "msgMeterConfigNotSupported, This meter configuration is not supported: ," & strRawError
            Case strError.ToLower.Contains("refreshmeterinfo failed")
                strRawError = removeCrlf(strError)
                strRawError = strRawError.Substring(strRawError.IndexOf(":"))
                strMod = "msgRefreshMeterInfoFailed, RefreshMeterInfo failed: ," & strRawError
            Case Else
                strMod = strError
        End Select
        '******************************************************************************************
        Return strMod & " : " & strSource
    End Function
    ''' <summary>
    ''' Same key mapping, for read errors. Unmatched text is kept as it is, unlike in
    ''' FormatWriteError.
    ''' </summary>
    Private Function FormatReadDataError(ByVal strError As String, ByVal strSource As String) As String
        Dim strMod As String
        Dim strRawError As String

        strMod = ""
        strRawError = ""
        '******************************************************************************************
        Select Case True

            Case strError.ToLower.Contains("no response to command")
                strMod = "msgNoResponse, No response to command  ,"
            Case strError.ToLower.Contains("the address to read from")
                strMod = "msgAddressInvalid, The Address To Read From Is Invalid , "
            Case strError.ToLower.Contains("the length of data to read")
                strMod = "msgLengthInvalid, The Length Of Data To Read Is Invalid , "
            Case strError.ToLower.Contains("read length is invalid")
                strMod = "msgReadLengthInvalid, Read Length Is Invalid, "
            Case Else
                strMod = strError

        End Select
        '******************************************************************************************

        Return strMod & " : " & strSource
    End Function

    ''' <summary>
    ''' The seed-specific PA message is tested before the general 'failed to gain pa access',
    ''' because the general text is contained in it. The RLC PA text does not contain the general
    ''' one, so its own case still matches.
    ''' </summary>
    Private Function FormatAccessError(ByVal strError As String, ByVal strSource As String) As String
        Dim strMod As String
        Dim strRawError As String

        strMod = ""
        strRawError = ""
        '******************************************************************************************
        Select Case True

            Case strError.ToLower.Contains("flag password is not set")
                strMod = "msgFlagPwdNotSet, Flag Password Is Not Set , "
            Case strError.ToLower.Contains("failed to gain p1 access")
                strMod = "msgP1AccessFailed, Failed To Gain P1 Access , "
            Case strError.ToLower.Contains("failed to gain p2 access")
                strMod = "msgP2AccessFailed, Failed To Gain P2 Access , "
            Case strError.ToLower.Contains("failed to gain pa access - no password seed set")
                strMod = "msgPAAcessFailedNoSeed, Failed To Gain PA Access - No Password Seed Set, "
            Case strError.ToLower.Contains("failed to gain pa access")
                strMod = "msgPAAccessFailed, Failed To Gain PA Access, "
            Case strError.ToLower.Contains("failed to gain rlc pa access")
                strMod = "msgRLCPAAccessFailed, Failed To Gain RLC PA Access - No Password Seed Set, "
            Case strError.ToLower.Contains("this meter does not support access level 3")
                strMod = "msgNoALR3, This Meter Does Not Support Access Level 3, "
            Case Else
                strMod = strError
        End Select

        '******************************************************************************************
        Return strMod & " : " & strSource

    End Function

    ''' <summary>
    ''' Maps the compatibility messages from CheckMeterHWSWCompatibility. The four specific texts
    ''' are tested before 'meter not compatible', which none of them contains.
    ''' </summary>
    Private Function FormatSignOnReplyError(ByVal strError As String, ByVal strSource As String) As String
        Dim strMod As String
        Dim strRawError As String

        strMod = ""
        strRawError = ""
        '******************************************************************************************
        Select Case True

            Case strError.ToLower.Contains("meter sign on not compatible")
                strMod = "msgMeterSignOnNotComp, Meter Sign On not compatible ,"
            Case strError.ToLower.Contains("meter type not compatible")
                strMod = "msgMeterTypeNotComp, Meter Type not compatible ,"
            Case strError.ToLower.Contains("meter hw bytes not compatible")
                strMod = "msgHWBytesNotComp, Meter HW Bytes not compatible ,"
            Case strError.ToLower.Contains("meter sw bytes not compatible")
                strMod = "msgSWBytesNotComp, Meter SW Bytes not compatible ,"
            Case strError.ToLower.Contains("meter not compatible")
                strMod = "msgMeterNotComp, Meter not compatible ,"
            Case Else
                strMod = strError & " : " & strSource
        End Select
        '******************************************************************************************
        Return strMod & " : " & strSource
    End Function

    ''' <summary>
    ''' The fixed offsets skip the matched phrase when it starts the message: 'no response to
    ''' command' is 22 characters, 'invalid response to command' 27 and 'nak received from command'
    ''' 25, so only the detail after it is appended. Length errors extract the part from '&lt;' to
    ''' '&gt;', and both characters must be present.
    ''' </summary>
    Private Function FormatSignOnError(ByVal strError As String, ByVal strSource As String) As String
        Dim strMod As String
        Dim strRawError As String
        Dim iStart As Integer
        Dim iEnd As Integer

        strMod = ""
        strRawError = ""
        iStart = 0
        iEnd = 0
        '******************************************************************************************
        Select Case True

            Case strError.ToLower.Contains("no response to command")


                strMod = "msgNoResponse, No response to command  ," & strError.Substring(22)

            Case strError.ToLower.Contains("invalid response to command")


                strMod = "msgInvalidResponse, Invalid response to command  ," & strError.Substring(27)

            Case strError.ToLower.Contains("the bcc of the")
                strMod = "msgBCCIncorrect, " & strError & " ,"

            Case strError.ToLower.Contains("shorter than expected")
                iStart = strError.IndexOf("<")
                iEnd = strError.IndexOf(">")

                strMod = "msgShortResponse, Response shorter than expected ," & strError.Substring(iStart, iEnd - iStart + 1)

            Case strError.ToLower.Contains("longer than expected")
                iStart = strError.IndexOf("<")
                iEnd = strError.IndexOf(">")

                strMod = "msgLongResponse, Response longer than expected ," & strError.Substring(iStart, iEnd - iStart + 1)


            Case strError.ToLower.Contains("nak received from command")
                strMod = "msgNAK, NAK received from command  ," & strError.Substring(25)

            Case Else
                strMod = strError

        End Select
        '******************************************************************************************
        Return strMod & " : " & strSource

    End Function

    Private Function encrypt(ByRef Data As String) As String
        '*******************************************************
        '                   Local Variables
        '*******************************************************
        Dim strKey As String
        Dim lngdatalength As Integer
        Dim strAlphabet As String
        '*******************************************************
        '                   Initialisations
        '*******************************************************
        Dim rnd As System.Random
        strKey = ""
        strAlphabet = ""
        rnd = New Random
        '*******************************************************
        '                   Code
        '*******************************************************
        Try
            lngdatalength = Data.Length
            Return strKey & strAlphabet
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Keys.Enter and Keys.LineFeed have the values 13 and 10, and an enum's hash code is its
    ''' underlying value. So this class's Chr gives carriage return and line feed, and both are
    ''' removed wherever they occur. On exception, the string is returned as far as it was
    ''' processed.
    ''' </summary>
    Private Function removeCrlf(ByVal strData As String) As String
        '-----------------------------------------------------
        '
        '   Purpose : remove the return and line feed character  from the string
        '
        '-----------------------------------------------------
        '
        '*******************************************************
        '                   Local Variables
        '*******************************************************
        Dim sCrLf As String
        Dim sLf As String
        '*******************************************************
        '                   Code
        '*******************************************************
        Try
            sCrLf = Chr(Keys.Enter.GetHashCode)
            sLf = Chr(Keys.LineFeed.GetHashCode)
            strData = strData.Replace(sCrLf, "")
            strData = strData.Replace(sLf, "")
            Return strData
        Catch ex As Exception
            System.Console.WriteLine(ex.Message.ToString)
            Return strData
        End Try


    End Function


    ''' <summary>
    ''' Extracts a bit field. The value is masked, then value and mask are both halved until the
    ''' mask's lowest bit is 1. For mask &amp;H30 and FRAM '25', 0x25 And 0x30 = 0x20, and four
    ''' halvings give 2. The / operator divides as Double, but the bits below the mask are zero
    ''' after masking, so each halving is exact before the result goes back into a Long. A zero mask
    ''' returns 0 before the loop, which would otherwise never end.
    ''' </summary>
    Private Function calculateAttributeValue(ByVal bitMask As Long, ByVal FRAMValue As String) As Integer
        '-----------------------------------------------------
        '
        '   Purpose: calculates the value of the object
        '
        '-----------------------------------------------------
        '
        '*******************************************************
        '                   Local Variables
        '*******************************************************
        Dim lngValue As Long
        Dim newbitmask As Long
        '*******************************************************
        '                   Initialisations
        '*******************************************************
        lngValue = 0
        '*******************************************************
        '                   Code
        '*******************************************************

        Try
            If bitMask = 0 Then
                Return 0
            End If
            newbitmask = bitMask

            lngValue = (CLng("&H" & FRAMValue) And newbitmask)
            Do While ((newbitmask And 1) = 0)
                newbitmask = newbitmask / 2
                lngValue = lngValue / 2
            Loop

            Return CInt(lngValue)
        Catch ex As Exception
            mstrErrorDescription = "Internal Error: " & ex.Message.ToString
            Return 0
        End Try

    End Function

#Region "mobjFlag Event Handlers"

    ''' <summary>
    ''' The four handlers pass the flag object's events straight on, so callers only need to
    ''' subscribe to this class.
    ''' </summary>
    Private Sub mobjFlag_Progress() Handles mobjFlag.Progress
        RaiseEvent Progress()
    End Sub

    Private Sub mobjFlag_Receive(ByVal rx As String) Handles mobjFlag.Receive
        RaiseEvent Receive(rx)
    End Sub

    ''' <summary>
    ''' The flag event carries no data, so the current Settings text is read from the flag object
    ''' and sent along.
    ''' </summary>
    Private Sub mobjFlag_SettingsChange() Handles mobjFlag.SettingsChange
        RaiseEvent SettingsChanged(mobjFlag.Settings)
    End Sub

    Private Sub mobjFlag_Transmit(ByVal tx As String) Handles mobjFlag.Transmit
        RaiseEvent Transmit(tx)
    End Sub

#End Region

#Region "VB Converted Functions"

    ''' <summary>
    ''' Within this class, calls to Chr resolve to this member rather than the VB function.
    ''' Convert.ToChar throws for values outside the Char range, and those calls return an empty
    ''' string instead.
    ''' </summary>
    Protected Function Chr(ByVal lngValue As Long) As String
        Try
            Return Convert.ToChar(lngValue)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Converts the number to decimal text and returns the code of its first digit. For example, 65
    ''' gives '65' and then 54, the code of '6'.
    ''' </summary>
    Protected Function Asc(ByVal lngValue As Long) As Long
        Return Asc(lngValue.ToString())
    End Function

    ''' <summary>
    ''' ASCIIEncoding replaces characters above 127 with '?', code 63. An empty string has no first
    ''' byte, so the exception path returns 0.
    ''' </summary>
    Protected Function Asc(ByVal strValue As String) As Long
        Try
            Dim ascii As New System.Text.ASCIIEncoding
            Dim byteArray As Byte() = ascii.GetBytes(strValue)

            Return byteArray(0)
        Catch ex As Exception
            Return 0
        End Try
    End Function

#End Region


End Class
