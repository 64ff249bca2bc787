' Runs a framed serial dialogue with a meter: it opens the port, builds telegrams (SOH, command
' code, STX, address and parameter, ETX, then a BCC), sends them and polls for the reply. It also
' checks the reply's BCC and strips the framing. ReadData and WriteData split large unformatted
' transfers into blocks of ReadBlockSize or WriteBlockSize bytes. For each block they call Send,
' then ReadAddressData, ReceiveData or GetChar, and they may finish with SignOff. The methods
' share state through protected fields: m_strLastSend, which ReceiveData uses to strip the echo
' and to word errors; the signing-on and signing-off flags, which change how ReceiveData stops and
' logs; m_blnCancel, checked between blocks; and m_intTurnAroundDelay, slept after every receive.
' Most methods return False rather than throw and record the message through LogError, and every
' wait loop calls Application.DoEvents so the UI thread keeps pumping while the port is polled.
Option Explicit On
Imports System.Math

Imports System.IO.Ports
Imports System.Threading
Imports System.Windows.Forms
''' <summary>
''' Raises Progress after each Send and ReceiveData, Transmit with each text written, Receive with
''' each non-empty reply, and FlagSettingsChange when SignOff reopens the port at the sign-on rate.
''' </summary>
Public Class clsFlagBase

    ''' <summary>
    ''' Values are byte counts. Reads send one value per request; writes cut the hex data into
    ''' pieces of twice the value in characters. Block16 and Block32 share their values with
    ''' block16Bytes and block32Bytes, so a Select Case on either name reaches the same branch.
    ''' </summary>
    Public Enum ReadWriteBlockSize
        block2Bytes = 2
        block4Bytes = 4
        block8Bytes = 8
        block16Bytes = 16
        block32Bytes = 32
        block64Bytes = 64
        block128Bytes = 128
        block256Bytes = 256
        Block16 = block16Bytes
        Block32 = block32Bytes
    End Enum

    ''' <summary>
    ''' Chooses the command code through FormatIECCommand and how the address and parenthesised
    ''' parameter are built. Formatted, Execute and FormattedWithAck carry the same values as
    ''' FormattedCommand, FormattedExecute and DLMSPDU. IDEPReadWrite has no case of its own, so it
    ''' falls to Case Else and gets R1 or W1.
    ''' </summary>
    Public Enum ReadWriteType
        UnformattedCommand
        FormattedCommand
        DLMSPDU
        FormattedExecute
        IDEPReadWrite
        UnformattedWithText
        Formatted = FormattedCommand
        Execute = FormattedExecute
        FormattedWithAck = DLMSPDU
    End Enum

    ''' <summary>
    ''' These are ordinal codes 0 to 10, not bit rates. SignOff translates some of them into a real
    ''' BaudRate; baud19200, baud38400 and baud57600 have no case there, so the port keeps its
    ''' current rate for them.
    ''' </summary>
    Public Enum BaudRates
        baud300 = 0
        baud600 = 1
        baud1200 = 2
        baud2400 = 3
        baud4800 = 4
        baud9600 = 5
        baud14400 = 6
        baud19200 = 7
        baud38400 = 8
        baud57600 = 9
        baudAutomatic = 10
        BaudSwitching = baudAutomatic
    End Enum

    Public Event Progress()
    Public Event Receive(ByVal rx As String)
    Public Event Transmit(ByVal tx As String)
    Public Event FlagSettingsChange()

    ''' <summary>
    ''' Every read and write in this class goes through this one port, so its BaudRate, open state
    ''' and buffers are shared by all calls.
    ''' </summary>
    Public WithEvents m_msc As SerialPort

    ''' <summary>
    ''' Send restarts this timer (disable, then enable) after each write, ReceiveData restarts it on
    ''' every poll, and SignOff stops it.
    ''' </summary>
    Public WithEvents tmrMeterTimeOut As System.Windows.Forms.Timer


    ''' <summary>
    ''' Set by Cancel and checked once per block by ReadData and WriteData, which clear it and
    ''' return True.
    ''' </summary>
    Protected m_blnCancel As Boolean
    ''' <summary>
    ''' While True, ReceiveData ends a reply on CR LF, trims anything before the first "/" and may
    ''' set the turnaround delay from the reply.
    ''' </summary>
    Protected m_blnSigningOn As Boolean
    ''' <summary>
    ''' Set by SignOff. While it is set, Send leaves m_strLastSend untouched and ReceiveData logs
    ''' nothing.
    ''' </summary>
    Protected m_blnSigningOff As Boolean
    ''' <summary>
    ''' Holds a one-shot copy of m_blnDisableAutoSignOff, taken just before an automatic sign-off.
    ''' SignOff consumes it: when it is True, SignOff clears it and returns without sending.
    ''' </summary>
    Protected m_blnDisableAutoSignOffBuffer As Boolean
    Protected m_blnThreeByteAddressing As Boolean
    ''' <summary>
    ''' Last telegram sent outside sign-off. ReceiveData uses its length to strip the echoed copy
    ''' and quotes it in error messages.
    ''' </summary>
    Protected m_strLastSend As String
    Protected m_strSeed As String
    ''' <summary>
    ''' Default reads ask for 16 bytes per request.
    ''' </summary>
    Protected m_ReadBlockSize As ReadWriteBlockSize = ReadWriteBlockSize.block16Bytes
    ''' <summary>
    ''' Default writes send 4 bytes, which is 8 hex characters, per telegram.
    ''' </summary>
    Protected m_WriteBlockSize As ReadWriteBlockSize = ReadWriteBlockSize.block4Bytes

    'Public Settable Properties------------------------------
    Protected m_objChars As Characters
    Protected m_blnDisableAutoSignOff As Boolean
    Protected m_blnDontCheckSignOnLength As Boolean
    Protected m_blnDontCheckSignOnResponseLength As Boolean
    Protected m_objErrorObject As ErrorObject
    Protected m_blnExtendedMode As Boolean

    Protected m_blnABNTLogic As Boolean
    Protected m_strFlagPassword As String
    ''' <summary>
    ''' Read only by SignOff, and only when m_blnForceSignOnAtCurrentBaudRate is True.
    ''' </summary>
    Protected m_ForceBaudRate As BaudRates
    Protected m_blnForceSignOnAtCurrentBaudRate As Boolean
    Protected m_intSignOnDelay As Integer
    ''' <summary>
    ''' Passed to GetChar as a timeout, which ReceiveData measures in seconds.
    ''' </summary>
    Protected m_intSignOffDelay As Integer
    Protected m_intValidSignOnLength As Integer
    Protected m_intValidSignOnResponseLength As Integer
    Protected m_intMeterTimeoutPeriod As Integer = -1
    ''' <summary>
    ''' Milliseconds that ReceiveData snoozes before returning, whenever the port is open. When
    ''' AutoTurnAroundDelay is on, the sign-on reply can set it to 200 or 20.
    ''' </summary>
    Protected m_intTurnAroundDelay As Integer
    Protected m_blnAutoTurnAroundDelay As Boolean
    ''' <summary>
    ''' When True, the bytes sent come back ahead of the reply. ReceiveData waits for and strips the
    ''' length of m_strLastSend before using the reply.
    ''' </summary>
    Protected m_blnWithEcho As Boolean = False
    Protected m_blnUseFixedBaudRate As Boolean = False
    Protected m_intFixedSignonBaudRate As Integer = 300
    ''' <summary>
    ''' Rate to which SignOff switches the port when no forced rate is in use.
    ''' </summary>
    Protected m_intSignonBaudRate As Integer = 300
    ''' <summary>
    ''' Address width in bytes. ReadData and WriteData map only 2, 3 and 4 to 4, 6 and 8 hex digits.
    ''' </summary>
    Protected m_intAddressSize As Integer = 2
    Protected m_intMaxBaudRate As Integer = 9600

    Protected m_strControlSeed As String
    ''' <summary>
    ''' OpenPort sets both of these flags to True itself before it tests them.
    ''' </summary>
    Public m_blnRunDLL As Boolean
    Public m_blnRunFlag As Boolean

    ''' <summary>
    ''' Seconds that WriteData waits for the ACK after each block.
    ''' </summary>
    Protected mdblAckTimeout As Double = 3
    Protected mblnSkipTurnAroundDelay As Boolean = False
    ''' <summary>
    ''' WriteFirmwareUpgrade clears this before each ACK wait. If it is still False after a missed
    ''' ACK, the next retry is delayed by m_intDelayAfterNAK.
    ''' </summary>
    Protected mblnResponseTimedOut As Boolean = False
    ''' <summary>
    ''' Seconds to wait for the ACK after each firmware chunk.
    ''' </summary>
    Protected m_dblResponseTimeout As Double = 0.6
    ''' <summary>
    ''' Milliseconds of pause between firmware retries.
    ''' </summary>
    Protected m_intDelayAfterNAK As Integer = 600
    Private blnErrorReceived As Boolean = False

    ''' <summary>
    ''' Builds the port with DTR raised, a 1024-byte input buffer and a 512-byte output buffer, and
    ''' makes the timer (45000 ms, disabled). The port stays closed until OpenPort is called.
    ''' </summary>
    Public Sub New()
        m_objChars = New Characters
        m_objErrorObject = New ErrorObject
        m_msc = New System.IO.Ports.SerialPort

        m_msc.DtrEnable = True
        m_msc.ReadBufferSize = 1024
        m_msc.WriteBufferSize = 512
        tmrMeterTimeOut = New System.Windows.Forms.Timer
        tmrMeterTimeOut.Interval = 45000
        tmrMeterTimeOut.Enabled = False
    End Sub


    ''' <summary>
    ''' Opens the port only when it is closed and returns True when it is already open. The ABNT
    ''' wait runs only on the call that actually opens the port. An exception is logged and turned
    ''' into False.
    ''' </summary>
    Public Function OpenPort() As Boolean
        'OPEN COMM PORT
        Try
            m_blnRunFlag = True
            m_blnRunDLL = True
            If m_blnRunDLL And m_blnRunFlag = True Then

                With m_msc
                    If .IsOpen = False Then
                        .Open()
                        If m_blnABNTLogic = True Then
                            Thread.Sleep(1500)
                        End If
                    End If
                    Return True
                End With
            Else
                LogError("Flag DLL Has Not Been Initialised", "BralerioFlag.Flag.OpenPort")
                Return False
            End If

        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.OpenPort")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when there is no port or it is already closed, so it can be called any number
    ''' of times.
    ''' </summary>
    Public Function ClosePort() As Boolean
        'Close The Comm Port
        Try
            If (m_msc Is Nothing) Then
                Return True
            Else
                With m_msc
                    If .IsOpen Then _
                       .Close()
                    Return True
                End With
            End If
        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.ClosePort")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns pairs of hex digits into characters: "4142" gives "AB".
    ''' </summary>
    Public Function ASCIIToChars(ByRef ASCII As String) As String
        'This Function Converts The Data Given From A String Of Values Into Their
        'Equivalent Character Values
        Dim intCounter As Integer
        Dim strTemp As String
        strTemp = ""
        Try
            ' Steps by two characters. With an odd-length input the last Substring throws, the
            ' Catch runs and the whole result is "".
            For intCounter = 1 To ASCII.Length Step 2
                If ASCII.Substring(intCounter - 1, 2).Length = 2 Then
                    strTemp = strTemp & Chr(Val("&H" & ASCII.Substring(intCounter - 1, 2)))
                End If
            Next
            Return strTemp

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Each character becomes two uppercase hex digits, padded with zero: "A" and a line feed give
    ''' "410A".
    ''' </summary>
    Public Function CharsToASCII(ByRef Chars As String) As String
        'This Function Converts The Data Given From Their Character Values Into
        'Their Equivalent String/ASCII Values
        Dim intCounter As Integer
        Dim strTemp As String
        strTemp = ""
        Try
            For intCounter = 1 To Chars.Length
                strTemp = strTemp & Hex(Asc(Chars.Substring(intCounter - 1, 1))).ToString.PadLeft(2, "0")
            Next

            Return strTemp
        Catch
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' XORs every character from the second to the second-last and compares the result with the
    ''' last character, so the leading SOH or STX and the BCC itself are left out. For SOH "B0" ETX,
    ''' 0x42 XOR 0x30 XOR 0x03 = 0x71, so the last character must be "q". An empty string makes
    ''' Substring throw, and the Catch returns False.
    ''' </summary>
    Public Function CheckBCC(ByRef data As String) As Boolean
        'This Function Checks If The BCC Is Correct On a Received Telegram
        Dim intCounter As Integer
        Dim lngTemp As Long
        Try
            lngTemp = 0
            For intCounter = 2 To Len(data) - 1
                lngTemp = lngTemp Xor Asc(data.Substring(intCounter - 1, 1))
            Next intCounter
            Console.WriteLine(Char.ConvertToUtf32(data.Substring(data.Length - 1, 1), 0))
            Console.WriteLine(lngTemp)
            Return (data.Substring(data.Length - 1, 1) = Chr(lngTemp))

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads a single character through ReceiveData with CharCount 1 and TimeOut in seconds.
    ''' Returns True only when exactly that one character arrives, so a longer reply or a different
    ''' byte gives False.
    ''' </summary>
    Public Function GetChar(ByRef Character As String, Optional ByRef TimeOut As Double = 1) As Boolean
        'Reads A Byte From The Serial Port And Checks Whether It Is A Certain Character
        Dim strRX As String = ""
        If ReceiveData(strRX, 1, TimeOut) = True Then
            If strRX.Length = 1 Then
                If strRX = Character Then
                    Return True
                Else
                    Return False
                End If
            Else

                Return False
            End If

        Else

            Return False
        End If

    End Function

    ''' <summary>
    ''' Uppercases the whole telegram first, so lowercase hex in addresses or data is sent uppercase
    ''' and the BCC covers the uppercased text. It then XORs from the second character to the end
    ''' and appends the result, leaving SOH out, as CheckBCC expects on replies.
    ''' </summary>
    Public Sub AddBCC(ByRef data As String, Optional ByRef GenerateRandomBCC As Boolean = False)
        'This Function Computes And Adds The BCC To The End Of A Given String To Send
        Dim lngTemp As Integer
        Dim intCounter As Integer
        Dim intRand As Integer
        Try
            data = data.ToUpper

            lngTemp = 0
            For intCounter = 2 To Len(data)
                lngTemp = lngTemp Xor Asc(data.Substring(intCounter - 1, 1))
            Next intCounter
            'If we are going into program mode, 
            'like when we are sending ack passwords,
            'he actually expects what BCC he receices to be
            'wrong
            If GenerateRandomBCC = True Then
                ' Draws random values from 0 to 255 until one differs from the correct BCC, so the
                ' appended check byte is always wrong.
                Do
                    Randomize()
                    intRand = CInt(Int(256 * Rnd()))
                Loop Until intRand <> lngTemp
                lngTemp = intRand
            End If
            data = data & Chr(lngTemp)
            Exit Sub
        Catch ex As Exception
            LogError(ex.Message, ex.Source)
        End Try

    End Sub

    ''' <summary>
    ''' Has no immediate effect. The next block loop in ReadData or WriteData sees the flag, clears
    ''' it and returns True. If no transfer is running, the flag stays set and the next ReadData or
    ''' WriteData returns True before sending anything.
    ''' </summary>
    Public Sub Cancel()
        'Sets The Cancelling Variable To True To Cancel The Current Communication
        m_blnCancel = True
    End Sub

    ''' <summary>
    ''' The overload chain fills in its defaults: no automatic sign-off, one attempt,
    ''' UnformattedCommand and an empty command parameter.
    ''' </summary>
    Public Function ReadData(ByVal Address As String, ByVal Length As Integer, _
        ByRef Reply As String) As Boolean
        'For those in the analog data type
        Return ReadData(Address, Length, Reply, False)
    End Function
    Public Function ReadData(ByVal Address As String, ByVal Length As Integer, _
     ByRef Reply As String, ByVal AutoSignOff As Boolean) As Boolean
        'For those in the analog data type
        Return ReadData(Address, Length, Reply, AutoSignOff, 1)
    End Function
    Public Function ReadData(ByVal Address As String, ByVal Length As Integer, _
ByRef Reply As String, ByVal AutoSignOff As Boolean, ByVal NumberAttempts As Integer) As Boolean
        Return ReadData(Address, Length, Reply, AutoSignOff, NumberAttempts, ReadWriteType.UnformattedCommand)
    End Function
    Public Function ReadData(ByVal Address As String, ByVal Length As Integer, _
ByRef Reply As String, ByVal AutoSignOff As Boolean, ByVal NumberAttempts As Integer, _
ByVal enuReadType As ReadWriteType) As Boolean
        Return ReadData(Address, Length, Reply, AutoSignOff, NumberAttempts, enuReadType, "")
    End Function
    ''' <summary>
    ''' Checks the arguments, opens the port and builds one telegram per block, then hands each
    ''' telegram to ReadAddressData and appends its result to Reply. Only UnformattedCommand is
    ''' split into blocks; every other type makes a single request. When AutoSignOff is True,
    ''' SignOff runs on both success and failure, and its result is returned on success.
    ''' </summary>
    Public Function ReadData(ByVal Address As String, ByVal Length As Integer, _
ByRef Reply As String, ByVal AutoSignOff As Boolean, ByVal NumberAttempts As Integer, _
ByVal enuReadType As ReadWriteType, _
        ByVal strReadCommandParameter As String) As Boolean
        'Sends And Reads Data From The Meter
        'Function That Sends And Receives Data From The Meter And Handles Echo
        Dim j As Integer
        Dim strTemp As String
        Dim strCommand As String = ""
        Dim strRep As String
        strRep = ""
        Dim intNumOfDigits As Integer
        Dim intCharCount As Integer
        Dim lngAddress As Long
        Dim strAddr As String

        Dim blnMoreData As Boolean

        Try
            ' strTemp holds the read command code (R1, R2, R4 or E4) used in the telegram.
            strTemp = FormatIECCommand(enuReadType, True)

            If Not OpenPort() Then
                Return False
            End If

            If Address.Length = 0 Then
                LogError("The Address To Read From Is Invalid", "BralerioFlag.Flag.ReadData")
                Return False
            End If
            ' A zero Length is accepted only for UnformattedWithText and DLMSPDU, whose replies
            ' are not sized by the caller.
            If enuReadType <> ReadWriteType.UnformattedWithText And
                enuReadType <> ReadWriteType.DLMSPDU Then
                If Length = 0 Then

                    LogError("The Length Of Data To Read Is Invalid", "BralerioFlag.Flag.ReadData")
                    Return False
                End If
            End If
            Reply = ""
            ' A negative Length passes here only for DLMSPDU, FormattedCommand and
            ' UnformattedWithText; for UnformattedCommand it reaches the "Read Length Is Invalid"
            ' branch.
            If Length > 0 Or enuReadType = ReadWriteType.DLMSPDU Or enuReadType = ReadWriteType.FormattedCommand _
            Or enuReadType = ReadWriteType.UnformattedWithText Then
                If enuReadType <> ReadWriteType.UnformattedWithText Then
                    ' The trailing "&" makes Val return a Long, so "FFFF" gives 65535 rather than
                    ' -1. Text reads keep Address as a string and never parse it.
                    lngAddress = Val("&H" & Address & "&")

                End If

                ' With Length 40 and blocks of 16, the loop asks for 16, 16 and then 8 bytes at
                ' Address, Address+16 and Address+32.
                If Length > CInt(m_ReadBlockSize) And enuReadType = ReadWriteType.UnformattedCommand Then
                    intCharCount = CInt(m_ReadBlockSize)
                Else
                    intCharCount = Length
                End If

                Do
                    ' Pumps messages so a Cancel click can be handled between blocks.
                    Application.DoEvents()
                    If m_blnCancel = True Then
                        m_blnCancel = False
                        Return True
                    End If

                    ' Only unformatted and execute-style requests use the configured address
                    ' width; formatted, text and DLMSPDU requests always use 4 hex digits.
                    If enuReadType <> ReadWriteType.FormattedCommand And _
                    enuReadType <> ReadWriteType.UnformattedWithText And
                        enuReadType <> ReadWriteType.DLMSPDU Then

                        Select Case m_intAddressSize
                            Case 2
                                intNumOfDigits = 4
                            Case 3
                                intNumOfDigits = 6
                            Case 4
                                intNumOfDigits = 8
                        End Select
                    Else
                        intNumOfDigits = 4
                    End If
                    With m_objChars


                        ' In extended mode the address and count go in an NL telegram that must be
                        ' ACKed first, and the R1 that follows carries a fixed parameter instead
                        ' of the block address.
                        If m_blnExtendedMode = True Then

                            If SendNLCommand(Hex(lngAddress).PadLeft(intNumOfDigits, "0"), Hex(intCharCount).PadLeft(2, "0")) = False Then

                                Return False
                            End If

                            strCommand = .SOH & "R1" & .STX & "02(0001)" & .ETX
                        Else

                            If enuReadType = ReadWriteType.UnformattedWithText Then
                                ' Text reads send Address as written, with the trimmed parameter
                                ' in the parentheses.
                                strCommand = .SOH & strTemp & .STX & Address & "(" & strReadCommandParameter.Trim & ")" & .ETX

                            Else
                                ' Keeps only the low hex digits: with 4 digits, address 12345 hex
                                ' becomes "2345".
                                strAddr = Hex(lngAddress).ToString
                                If strAddr.Length > intNumOfDigits Then
                                    strAddr = strAddr.Substring(strAddr.Length - intNumOfDigits)
                                End If
                                ' The parentheses normally hold the byte count as two hex digits
                                ' (16 becomes "10"). DLMSPDU with a non-empty parameter sends the
                                ' parameter instead.
                                If strReadCommandParameter = "" Or enuReadType <> ReadWriteType.DLMSPDU Then
                                    strCommand = .SOH & strTemp & .STX & strAddr.PadLeft(intNumOfDigits, "0") & "(" & Hex(intCharCount).PadLeft(2, "0") & ")" & .ETX
                                Else
                                    strCommand = .SOH & strTemp & .STX & strAddr.PadLeft(intNumOfDigits, "0") & "(" & strReadCommandParameter.Trim() & ")" & .ETX
                                End If
                            End If

                        End If
                    End With
                    ' The BCC is added after the telegram is complete because AddBCC uppercases
                    ' and covers every character after SOH.
                    AddBCC(strCommand)

                    ' On failure, copying m_blnDisableAutoSignOff into the one-shot buffer lets
                    ' SignOff skip the sending when auto sign-off is disabled.
                    If ReadAddressData(strCommand, strRep, NumberAttempts, intCharCount, enuReadType) = False Then
                        If AutoSignOff = True Then
                            m_blnDisableAutoSignOffBuffer = m_blnDisableAutoSignOff
                            SignOff()
                        End If

                        Return False
                    End If

                    Reply = Reply & strRep

                    ' Worked trace for Length 40 and block 16: after the first block j=1, 24 bytes
                    ' remain and the count stays 16; after the second j=2 and 32+16 >= 40, so the
                    ' count becomes 40-32 = 8; after the third, 40-48 is not above zero and the
                    ' loop ends.
                    If enuReadType = ReadWriteType.UnformattedCommand Then
                        lngAddress += CInt(m_ReadBlockSize)
                        j += 1
                        blnMoreData = (Length - (j * CInt(m_ReadBlockSize))) > 0
                        If CInt(m_ReadBlockSize) * j + CInt(m_ReadBlockSize) >= Length Then
                            intCharCount = Length - (CInt(m_ReadBlockSize) * j)
                        Else
                            intCharCount = CInt(m_ReadBlockSize)
                        End If
                    Else
                        blnMoreData = False
                    End If
                Loop While blnMoreData = True

                If AutoSignOff = True Then
                    m_blnDisableAutoSignOffBuffer = m_blnDisableAutoSignOff
                    Return SignOff()
                Else

                    Return True
                End If
            Else
                LogError("Read Length Is Invalid", "BralerioFlag.Flag.ReadData")
                Return False
            End If

        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.ReadData")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends the B0 sign-off telegram. If the one-shot buffer is set, it is cleared and True is
    ''' returned without sending. Otherwise the telegram is sent at the current rate and, unless the
    ''' meter answers NAK, again at the forced rate or at the sign-on rate. Returns False if the port
    ''' cannot be opened.
    ''' </summary>
    Public Function SignOff() As Boolean
        'Sends The End-Of-Transmission Character To Terminate The Current Session
        Dim strSend As String
        Try

            ' The buffer is consumed here, so only the first SignOff after it was set is skipped.
            If m_blnDisableAutoSignOffBuffer = True Then
                m_blnDisableAutoSignOffBuffer = False
                Return True
            End If

            ' While this is set, m_strLastSend still names the last real command and ReceiveData
            ' returns only whether a complete reply arrived, without logging.
            m_blnSigningOff = True

            If OpenPort() Then
                With m_objChars
                    strSend = .SOH & "B0" & .ETX
                End With

                AddBCC(strSend)


                Send(strSend, 5)

                ' A NAK to the B0 telegram within m_intSignOffDelay seconds ends the session here,
                ' and the port is closed.
                If (GetChar(m_objChars.NAK, m_intSignOffDelay) = True) Then
                    ClosePort()
                    m_blnSigningOff = False
                    Return True
                End If

                With m_msc
                    ' With forcing on, the rate changes on the open port without reopening it;
                    ' codes that have no case leave the rate as it is.
                    If m_blnForceSignOnAtCurrentBaudRate = True Then

                        Select Case m_ForceBaudRate
                            Case BaudRates.baud300, BaudRates.baudAutomatic
                                .BaudRate = 300

                            Case BaudRates.baud2400
                                .BaudRate = 2400
                            Case BaudRates.baud600
                                .BaudRate = 600
                            Case BaudRates.baud4800
                                .BaudRate = 4800
                            Case BaudRates.baud9600
                                .BaudRate = 9600
                            Case BaudRates.baud1200
                                .BaudRate = 1200
                            Case BaudRates.baud14400
                                .BaudRate = 14400
                        End Select
                    Else
                        ' The port is closed and reopened at the sign-on rate so the second B0
                        ' goes out at that rate, and listeners are told the settings changed.
                        .Close()
                        .BaudRate = m_intSignonBaudRate
                        .Open()
                        RaiseEvent FlagSettingsChange()
                    End If

                    Send(strSend, 5)
                    If (GetChar(m_objChars.NAK, m_intSignOffDelay) = True) Then
                        ClosePort()
                        m_blnSigningOff = False
                        Return True
                    End If

                    ' Reached when neither attempt drew a NAK. The port is still closed, the timer
                    ' stopped and True returned.
                    ClosePort()
                    SignOff = True
                    tmrMeterTimeOut.Enabled = False
                    Application.DoEvents()
                End With

            End If
            ' Also reached when OpenPort fails, in which case the function result keeps its
            ' default of False.
            m_blnSigningOff = False


        Catch ex As Exception
            m_blnSigningOff = False
            LogError(ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the raw bytes but records and reports strData as the text sent, so Transmit and later
    ''' error messages show that text rather than the bytes.
    ''' </summary>
    Public Function Send(ByRef data() As Byte, ByVal strData As String, Optional ByRef TimeOutSeconds As Integer = 5) As Boolean
        'Sends A Byte Array To The Meter
        Dim lngTicks As Double

        Try
            With m_msc
                If .IsOpen = True Then
                    If m_blnSigningOff = False Then _
                    m_strLastSend = strData

                    lngTicks = Now.Ticks
                    ' Stale input is thrown away before writing, so ReceiveData cannot take
                    ' leftover bytes as the reply to this telegram.
                    .DiscardInBuffer()
                    .Write(data, 0, data.Length)
                    With tmrMeterTimeOut
                        .Enabled = False
                        .Enabled = True
                    End With
                    ' Waits until the output buffer drains or TimeOutSeconds pass; 5 seconds is
                    ' 50,000,000 ticks. The result is set to True after this loop either way, so
                    ' it reports that Write returned, not that every byte left the buffer.
                    Do While .BytesToWrite > 0 And (Now.Ticks - lngTicks < TimeOutSeconds * TimeSpan.TicksPerSecond)
                        Application.DoEvents()
                        Application.DoEvents()
                    Loop

                    RaiseEvent Transmit(strData)

                    Send = True

                Else
                    LogError("Port Closed", "BralerioFlag.Flag.Send")
                End If

            End With
            RaiseEvent Progress()
        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.Send")
        End Try

    End Function


    ''' <summary>
    ''' Same sequence as the byte overload. SerialPort.Write(String) encodes with the port's
    ''' Encoding, which is ASCII by default. A closed port is logged, False is returned and Progress
    ''' is still raised.
    ''' </summary>
    Public Function Send(ByRef data As String, Optional ByRef TimeOutSeconds As Integer = 5) As Boolean
        'Sends A String Of Data To The Meter
        Dim lngTicks As Double

        Try
            With m_msc
                If .IsOpen = True Then
                    If m_blnSigningOff = False Then _
                    m_strLastSend = data

                    lngTicks = Now.Ticks
                    .DiscardInBuffer()
                    .Write(data)
                    With tmrMeterTimeOut
                        .Enabled = False
                        .Enabled = True
                    End With
                    Do While .BytesToWrite > 0 And (Now.Ticks - lngTicks < TimeOutSeconds * TimeSpan.TicksPerSecond)
                        Application.DoEvents()
                        Application.DoEvents()
                    Loop

                    RaiseEvent Transmit(data)

                    Send = True

                Else
                    LogError("Port Closed", "BralerioFlag.Flag.Send")
                End If

            End With
            RaiseEvent Progress()
        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.Send")
        End Try

    End Function


    ''' <summary>
    ''' Polls the port one byte at a time until a reply is complete or the gap since the last byte
    ''' exceeds TimeOutSeconds. It then strips the echo and sign-on prefixes, raises Receive and
    ''' decides the result. Completion is detected by CR LF during sign-on, by ETX or EOT just
    ''' before the final BCC, or by reaching CharCount. A reply that merely stops arriving counts as
    ''' incomplete.
    ''' </summary>
    Public Function ReceiveData(ByRef data As String, Optional ByRef CharCount As Integer = 0, Optional ByRef TimeOutSeconds As Double = -1, Optional ByVal ReadLength As Integer = -1) As Boolean
        'Receives Data From The Serial Port, If No TimeOut Is Set,
        'The Function Checks For The End Of The Message Respectively
        Dim lngTemp As Integer
        Dim blnMoreData As Boolean
        Dim blnFirstChar As Boolean
        Dim intCountZeros As Integer = 0
        Dim intTempNum As Integer
        Dim strBuff As String

        Try
            If m_msc.IsOpen Then

                ' At 9600 baud or below, the default gap follows the read block size: 2 and 4
                ' bytes give 2 s, 8 and 16 give 4 s, and 32 and more give 6 s.
                If (TimeOutSeconds = -1 And m_msc.BaudRate <= 9600) Then
                    Select Case m_ReadBlockSize
                        Case ReadWriteBlockSize.block2Bytes, ReadWriteBlockSize.block4Bytes

                            TimeOutSeconds = 2
                        Case ReadWriteBlockSize.block8Bytes, ReadWriteBlockSize.block16Bytes

                            TimeOutSeconds = 4
                        Case ReadWriteBlockSize.block32Bytes, ReadWriteBlockSize.block64Bytes, ReadWriteBlockSize.block128Bytes, ReadWriteBlockSize.block256Bytes
                            TimeOutSeconds = 6
                    End Select

                Else
                    ' Above 9600 baud the default gap follows ReadLength: 20 bytes gives 1 s and
                    ' 40 gives 2 s. With ReadLength below 1 it stays -1, so the loop ends as soon
                    ' as no byte is waiting.
                    If TimeOutSeconds = -1 Then
                        If ReadLength >= 1 Then
                            TimeOutSeconds = 0.5
                        End If

                        If ReadLength > 16 Then
                            TimeOutSeconds = 1
                        End If

                        If ReadLength > 32 Then
                            TimeOutSeconds = 2
                        End If
                    End If
                End If

                data = ""
                strBuff = ""
                Dim dtNowTicks As DateTime = Now

                blnFirstChar = True
                blnMoreData = True

                Do

                    Application.DoEvents()
                    If m_msc.BytesToRead <> 0 Then
                        ' The gap clock restarts on every byte, so TimeOutSeconds limits silence
                        ' between bytes, not the whole reply.
                        dtNowTicks = Now


                        Application.DoEvents()
                        lngTemp = m_msc.ReadByte
                        Application.DoEvents()
                        ' A NUL as the very first byte is dropped, while later NULs are kept. Each
                        ' byte value becomes the character with that code.
                        If blnFirstChar = False Or (blnFirstChar = True And lngTemp <> 0) Then
                            strBuff = Char.ConvertFromUtf32(lngTemp).ToString
                        End If
                        blnFirstChar = False
                    Else

                        ' Sleeps 1 ms after every ten empty polls so an idle wait does not spin
                        ' flat out.
                        intCountZeros = intCountZeros + 1
                        Application.DoEvents()
                        If intCountZeros = 10 Then
                            intCountZeros = 0

                            Application.DoEvents()
                            System.Threading.Thread.Sleep(1)
                            Application.DoEvents()

                        End If
                        Application.DoEvents()
                        strBuff = ""
                    End If

                    With tmrMeterTimeOut
                        .Enabled = False
                        .Enabled = True
                    End With
                    If (strBuff <> "") Then
                        data = data & strBuff

                        ' A sign-on reply ends on CR LF. With echo on, it must also be more than
                        ' two characters longer than the echoed telegram. The search for "/"
                        ' starts at index 2 so the echo's own "/" is skipped.
                        If m_blnSigningOn = True Then
                            If (Right(data, 2) = vbCrLf And m_blnWithEcho = False) Or
                            (Right(data, 2) = vbCrLf And m_blnWithEcho = True And data.Length > m_strLastSend.Length + 2) Then

                                If m_blnWithEcho = True Then
                                    intTempNum = data.IndexOf("/", 2)
                                    If intTempNum <> -1 Then
                                        data = data.Substring(intTempNum)
                                    End If
                                Else
                                    If (data.IndexOf("/") <> 0 And data.IndexOf("/") <> -1) Then
                                        data = data.Substring(data.IndexOf("/"))
                                    End If
                                End If

                                ' Index 3 of the trimmed reply picks the delay: "/ABc" has a
                                ' lowercase "c", so 20 ms; an uppercase letter gives 200 ms.
                                If m_blnAutoTurnAroundDelay = True Then
                                    intTempNum = Asc(data.Substring(3, 1))
                                    If intTempNum >= Asc("A") AndAlso intTempNum <= Asc("Z") Then
                                        m_intTurnAroundDelay = 200
                                    ElseIf intTempNum >= Asc("a") AndAlso intTempNum <= Asc("z") Then
                                        m_intTurnAroundDelay = 20
                                    End If
                                End If

                                blnMoreData = False
                                Exit Do
                            End If
                        End If

                        ' The character before the last is tested because the last one is the BCC.
                        ' With echo on, the echo is assumed to lead the data and is cut by length
                        ' only if the data contains m_strLastSend.
                        If m_blnWithEcho = True Then
                            If Left(Right(data, 2), 1) = m_objChars.ETX And data.Length > m_strLastSend.Length Then
                                If data.Contains(m_strLastSend) Then
                                    data = data.Substring(m_strLastSend.Length)
                                    blnMoreData = False
                                    Exit Do
                                Else
                                    blnMoreData = False
                                    Exit Do
                                End If
                            End If
                        Else
                            If Left(Right(data, 2), 1) = m_objChars.ETX Or Left(Right(data, 2), 1) = m_objChars.EOT Then
                                blnMoreData = False
                                Exit Do
                            End If
                        End If


                        ' GetChar passes CharCount 1, so without echo a single byte ends the wait;
                        ' with echo the echoed telegram plus CharCount characters must arrive.
                        If CharCount > 0 Then

                            If m_blnWithEcho = True Then
                                If data.Length >= CharCount + m_strLastSend.Length Then
                                    If data.Contains(m_strLastSend) Then
                                        data = data.Substring(m_strLastSend.Length)

                                        blnMoreData = False
                                        Exit Do
                                    Else

                                        blnMoreData = False
                                        Exit Do
                                    End If
                                End If

                            Else
                                If data.Length >= CharCount Then

                                    blnMoreData = False
                                    Exit Do
                                End If
                            End If
                        End If
                    End If

                    Application.DoEvents()
                Loop While ((Now.Subtract(dtNowTicks).TotalSeconds < TimeOutSeconds) Or m_msc.BytesToRead <> 0)
                ' A reply that is only the echo of what was sent counts as no reply.
                If data = m_strLastSend Then
                    data = ""
                End If

                ' During sign-on everything before the first "/AMP" is dropped. If there is none,
                ' IndexOf gives -1, Right asks for more characters than exist and the data is left
                ' whole.
                If m_blnSigningOn = True And data.Length > 5 Then
                    If data.Substring(0, 4) <> "/AMP" Then
                        intTempNum = data.IndexOf("/AMP") - 1
                        data = Right(data, data.Length - intTempNum - 1)

                    End If
                End If

                If data <> "" Then
                    RaiseEvent Receive(data)
                End If

                ' While signing off, nothing is logged, and a complete reply (the meter's NAK)
                ' returns True.
                If m_blnSigningOff = False Then
                    ' Outside sign-off, an empty reply and a lone NAK are logged and return False.
                    ' Any other data returns True only if a terminator or CharCount ended the
                    ' loop; otherwise it is logged as invalid.
                    Select Case data

                        Case ""

                            LogError("No response to command: " & m_strLastSend, "BralerioFlag.Flag.Receive")

                        Case m_objChars.NAK

                            LogError("NAK received from command: " & m_strLastSend, "BralerioFlag.Flag.Receive")
                        Case Else
                            If blnMoreData Then
                                LogError("Invalid Response response to command: " & m_strLastSend & vbCrLf & " Data Received: " & data, "BralerioFlag.Flag.Receive")
                            Else

                                ReceiveData = True
                            End If

                    End Select
                Else
                    ReceiveData = Not blnMoreData
                End If

                ' The turnaround pause runs after every receive on an open port, success or not,
                ' before the caller can send again.
                Snooze(m_intTurnAroundDelay)

            Else

                LogError("Comm Port Is Closed", "BralerioFlag.Flag.Receive")

            End If
            RaiseEvent Progress()
        Catch ex As Exception

            LogError(ex.Message, "BralerioFlag.Flag.Receive")

        End Try

    End Function

    ''' <summary>
    ''' The overload chain fills in its defaults: one attempt, no automatic sign-off,
    ''' UnformattedCommand and an empty parameter.
    ''' </summary>
    Public Function WriteData(ByVal Address As String, ByVal strWriteData As String) As Boolean
        'For Those Not In The Analog Data Table
        Return WriteData(Address, strWriteData, 1, False)
    End Function

    Public Function WriteData(ByVal Address As String, ByVal strWriteData As String, ByVal AutoSignOff As Boolean) As Boolean
        'For Those Not In The Analog Data Table
        Return WriteData(Address, strWriteData, 1, AutoSignOff)
    End Function

    Public Function WriteData(ByVal Address As String, ByVal strWriteData As String, ByVal WriteAttempts As Short) As Boolean
        'For Those Not In The Analog Data Table
        Return WriteData(Address, strWriteData, WriteAttempts, False)
    End Function

    Public Function WriteData(ByVal Address As String, ByVal strWriteData As String, ByVal WriteAttempts As Short, ByVal AutoSignOff As Boolean) As Boolean
        'For Those Not In The Analog Data Table
        Return WriteData(Address, strWriteData, WriteAttempts, AutoSignOff, ReadWriteType.UnformattedCommand)
    End Function


    Public Function WriteData(ByVal Address As String, ByVal strWriteData As String, ByVal WriteAttempts As Short, ByVal AutoSignOff As Boolean, ByVal enuWriteType As ReadWriteType) As Boolean
        'For Those Not In The Analog Data Table
        Return WriteData(Address, strWriteData, WriteAttempts, AutoSignOff, enuWriteType, "")
    End Function


    ''' <summary>
    ''' Validates the arguments, then sends the data block by block. Each block must be ACKed within
    ''' mdblAckTimeout seconds and is retried up to WriteAttempts times. The first block that is
    ''' never ACKed ends the call with False without signing off, and blocks already ACKed stay
    ''' written. Automatic sign-off runs only after every block succeeds.
    ''' </summary>
    Public Function WriteData(ByVal Address As String, ByVal strWriteData As String, ByVal WriteAttempts As Short, ByVal AutoSignOff As Boolean, ByVal enuWriteType As ReadWriteType, ByVal strWriteCommandParameter As String) As Boolean
        'Sends The Write Command And Data To The Meter

        Dim dblDataAddress As Double
        Dim intAttempt As Integer
        Dim blnAck As Boolean
        Dim blnMoreData As Boolean

        Dim strData2Tx As String
        Dim strTemp As String
        Dim strCurrentDataBlock As String
        Dim strCommand As String
        Dim intCharCountCurrentDataBlock As Integer
        Dim intNumOfDigits As Integer
        Dim intP1 As Integer
        Dim strAddr As String

        Try
            ' strData2Tx holds the write command code (W1, W2, W4 or E2).
            strData2Tx = FormatIECCommand(enuWriteType, False)

            If (OpenPort() = False) Then Return False

            intP1 = 1

            If Address.Length = 0 Then
                LogError("The Address To Write To Is Invalid", "BralerioFlag.Flag.WriteData")
                Return False
            End If

            ' Unformatted data is hex text, so it must be non-empty and of even length, two
            ' characters per byte.
            If enuWriteType = ReadWriteType.UnformattedCommand Then
                If strWriteData.Length = 0 Then
                    LogError("There Is No Data To Write", "BralerioFlag.Flag.WriteData")
                    Return False
                End If

                If strWriteData.Length Mod 2 <> 0 Then
                    LogError("The Data To Write Is Invalid In Length", "BralerioFlag.Flag.WriteData")
                    Return False
                End If
            End If

            If enuWriteType <> ReadWriteType.UnformattedWithText Then
                ' Parsed as hex into a Double, which is later passed to Hex for the telegram
                ' address.
                dblDataAddress = Val("&H" & Address & "&")

            End If

            strTemp = strWriteData


            ' With the default 4-byte blocks, 20 hex characters go out as pieces of 8, 8 and 4 at
            ' Address, Address+4 and Address+8.
            If strTemp.Length > CInt(m_WriteBlockSize) * 2 And enuWriteType = ReadWriteType.UnformattedCommand Then
                strCurrentDataBlock = strTemp.Substring(0, CInt(m_WriteBlockSize) * 2)
                strTemp = strTemp.Substring(CInt(m_WriteBlockSize) * 2)
            Else
                strCurrentDataBlock = strTemp
                strTemp = ""
            End If

            blnMoreData = True

            Do While blnMoreData = True
                Application.DoEvents() 'needed to allow progress bar to update
                ' Byte count of this piece, used only in the extended-mode NL telegram.
                intCharCountCurrentDataBlock = strCurrentDataBlock.Length \ 2

                If m_blnCancel = True Then
                    m_blnCancel = False
                    Return True
                End If

                If enuWriteType <> ReadWriteType.FormattedCommand And _
                   enuWriteType <> ReadWriteType.UnformattedWithText And
                    enuWriteType <> ReadWriteType.DLMSPDU Then

                    Select Case m_intAddressSize
                        Case 2
                            intNumOfDigits = 4
                        Case 3
                            intNumOfDigits = 6
                        Case 4
                            intNumOfDigits = 8
                    End Select
                Else
                    intNumOfDigits = 4
                End If

                With m_objChars
                    If m_blnExtendedMode = True Then
                        If SendNLCommand(Hex(dblDataAddress).PadLeft(intNumOfDigits, "0"), Hex(intCharCountCurrentDataBlock).PadLeft(2, "0")) = False Then

                            Return False
                        End If

                        ' In extended mode the NL telegram carries the address and count, and the
                        ' W1 telegram carries a fixed prefix followed by the data.
                        strCommand = .SOH & "W1" & .STX & "04(0001" & strCurrentDataBlock & ")" & .ETX
                    Else
                        If enuWriteType = ReadWriteType.UnformattedWithText Then
                            strCommand = .SOH & strData2Tx & .STX & Address & "(" & strCurrentDataBlock.Trim & ")" & .ETX
                        Else
                            strAddr = Hex(dblDataAddress).ToString
                            If strAddr.Length > intNumOfDigits Then
                                strAddr = strAddr.Substring(strAddr.Length - intNumOfDigits)
                            End If

                            ' DLMSPDU with a non-empty parameter sends the parameter in the
                            ' parentheses instead of the data block.
                            If strWriteCommandParameter = "" Or enuWriteType <> ReadWriteType.DLMSPDU Then
                                strCommand = .SOH & strData2Tx & .STX & strAddr.PadLeft(intNumOfDigits, "0") & "(" & strCurrentDataBlock & ")" & .ETX
                            Else
                                strCommand = .SOH & strData2Tx & .STX & strAddr.PadLeft(intNumOfDigits, "0") & "(" & strWriteCommandParameter.Trim() & ")" & .ETX
                            End If
                        End If
                    End If
                End With

                ' The address always advances by the full block size, even after a shorter final
                ' piece.
                If enuWriteType <> ReadWriteType.UnformattedWithText Then
                    dblDataAddress = dblDataAddress + CInt(m_WriteBlockSize)
                End If
                AddBCC(strCommand)

                intAttempt = 0

                ' The body always runs at least once, so a WriteAttempts of 0 or 1 both give a
                ' single try.
                Do

                    If Send(strCommand, 5) Then
                        blnAck = GetChar(m_objChars.ACK, mdblAckTimeout)
                    Else
                        blnAck = False
                    End If

                    intAttempt += 1

                Loop While intAttempt < WriteAttempts And blnAck = False

                If blnAck = False Then
                    Return False
                End If


                ' Takes the next full-size piece, or the shorter remainder. For non-unformatted
                ' types strTemp is already empty, so the loop ends after the first telegram.
                If strTemp.Length > CInt(m_WriteBlockSize) * 2 Then
                    strCurrentDataBlock = strTemp.Substring(0, CInt(m_WriteBlockSize) * 2)
                    strTemp = strTemp.Substring(CInt(m_WriteBlockSize) * 2)
                    blnMoreData = True
                ElseIf strTemp.Length <> 0 Then
                    strCurrentDataBlock = strTemp
                    strTemp = ""
                    blnMoreData = True
                Else
                    blnMoreData = False

                End If

            Loop
            If AutoSignOff = True Then
                m_blnDisableAutoSignOffBuffer = m_blnDisableAutoSignOff
                Return SignOff()
            Else
                Return True
            End If


        Catch ex As Exception
            LogError(ex.Message, "BralerioFlag.Flag.WriteData")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Converts the hex text to bytes and sends them raw, with no framing or BCC added. It waits
    ''' m_dblResponseTimeout seconds for an ACK and retries up to WriteAttempts times, pausing
    ''' between tries. An exception returns False without logging.
    ''' </summary>
    Public Function WriteFirmwareUpgrade(ByVal strWriteData As String, ByVal WriteAttempts As Short) As Boolean
        Dim blnAck As Boolean
        Dim intAttempt As Integer = 0
        Dim strData2Tx As String
        Dim strTemp As String
        Dim byteData() As Byte

        Try
            strData2Tx = FormatIECCommand(ReadWriteType.FormattedExecute, False)

            If (OpenPort() = False) Then
                Return False
            End If

            strTemp = strWriteData
            byteData = StrToByteArray(strWriteData)

            Do

                ' The hex text is passed as the recorded text, so Transmit and error messages show
                ' it rather than the bytes.
                If Send(byteData, strWriteData, 1) Then
                    mblnResponseTimedOut = False
                    blnAck = GetChar(m_objChars.ACK, m_dblResponseTimeout)

                Else
                    blnAck = False
                End If
                If blnAck = False And mblnResponseTimedOut = False Then
                    Snooze(m_intDelayAfterNAK)
                End If
                intAttempt += 1

            Loop While intAttempt < WriteAttempts And blnAck = False

            If blnAck = False Then

                LogError("Not An ACK", "BralerioFlag.Flag.WriteFirmwareUpgrade")

                Return False
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Parses two hex digits per byte: "0A1B" gives {&amp;H0A, &amp;H1B}. An odd length or a
    ''' non-hex pair throws, and there is no Try here, so the caller handles it.
    ''' </summary>
    Public Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim intByteIndex As Integer = 0
        Dim i As Integer
        Dim bytResult() As Byte
        ' Math.Round rounds halves to even, so a length of 5 sizes the array for 2 bytes.
        ReDim bytResult(CType(Math.Round(str.Length / 2), Integer) - 1)
        For i = 0 To str.Length - 1 Step 2

            bytResult(intByteIndex) = Byte.Parse(str.Substring(i, 2), System.Globalization.NumberStyles.HexNumber)
            intByteIndex += 1

        Next

        Return bytResult
    End Function

    ''' <summary>
    ''' Keeps only the most recent error, since each call overwrites the previous one. NUL
    ''' characters are shown as "[NUL]" so telegram text stays readable in the message.
    ''' </summary>
    Public Sub LogError(ByRef Message As String, ByRef Source As String)
        'Stores The Error In The Error Object
        With m_objErrorObject
            .Description = Replace(Message, vbNullChar, "[NUL]")
            .Source = Source
        End With

    End Sub

    ''' <summary>
    ''' Sends the NL telegram with the address and count and returns whether an ACK arrives within
    ''' GetChar's default 1 second. If Send fails, the result keeps its default of False.
    ''' </summary>
    Private Function SendNLCommand(ByRef Address As String, ByRef Length As String) As Boolean
        Dim strCommand As String
        With m_objChars
            strCommand = .SOH & "NL" & .STX & Address & "(" & Length & ")" & .ETX
            AddBCC(strCommand)

            If (Send(strCommand, 5)) Then
                Return GetChar(.ACK)
            End If
        End With

    End Function

    ''' <summary>
    ''' Waits by polling the clock, sleeping 1 ms and pumping messages on each pass. A zero or
    ''' negative value returns at once.
    ''' </summary>
    Public Sub Snooze(ByRef milliseconds As Integer)
        'Pauses The Thread Without Completely Freezing The Program, As Does The Sleep Function
        Dim dtDateStart As DateTime

        dtDateStart = Date.Now.AddMilliseconds(milliseconds)

        While (0 < dtDateStart.CompareTo(Date.Now))
            Application.DoEvents()
            Threading.Thread.Sleep(1)
            Application.DoEvents()

        End While

    End Sub

    ''' <summary>
    ''' Reports failure through strError instead of the ErrorObject and writes Enter and Exit trace
    ''' lines around the change.
    ''' </summary>
    Public Function SetDTRLine(ByVal blnLineHigh As Boolean, ByRef strError As String) As Boolean
        'Sets The DTR Line Of The Serial Port High Or Low - Used In Tx LED-Type Meters
        Trace.WriteLine("Public Function SignOn(blnLineHigh = " & blnLineHigh & " strError = " & strError, "Enter")
        Try

            m_msc.DtrEnable = blnLineHigh

            SetDTRLine = True

        Catch ex As Exception
            strError = ex.Message
            SetDTRLine = False
        End Try
        Trace.WriteLine("Public Function SignOn(blnLineHigh = " & blnLineHigh & " strError = " & strError, "Exit")

    End Function

    ''' <summary>
    ''' Maps each transfer type and direction to its two-character command code. FormattedExecute
    ''' gives E4 for reads and E2 for writes; unlisted types get R1 or W1.
    ''' </summary>
    Private Function FormatIECCommand(ByVal enuReadWrite As ReadWriteType, ByVal blnRead As Boolean) As String

        Select Case enuReadWrite
            Case ReadWriteType.UnformattedCommand
                If blnRead Then
                    Return ("R1")
                Else
                    Return ("W1")
                End If

            Case ReadWriteType.FormattedCommand
                If blnRead Then
                    Return ("R2")
                Else
                    Return ("W2")
                End If
            Case ReadWriteType.DLMSPDU
                If blnRead Then
                    Return ("R4")
                Else
                    Return ("W4")
                End If
            Case ReadWriteType.FormattedExecute
                If blnRead Then
                    Return ("E4")
                Else
                    Return ("E2")
                End If

            Case ReadWriteType.UnformattedWithText
                If blnRead Then
                    Return ("R1")
                Else
                    Return ("W1")
                End If

            Case Else
                If blnRead Then
                    Return ("R1")
                Else
                    Return ("W1")
                End If

        End Select


    End Function

    ''' <summary>
    ''' Sends strTx and collects the reply, resending while attempts remain. A non-DLMSPDU reply is
    ''' received once, its BCC checked and the framing removed. Only a BCC failure uses up an
    ''' attempt; a failed receive or send stops at once. DLMSPDU replies arrive as a series of
    ''' blocks, each answered with ACK or NAK.
    ''' </summary>
    Private Function ReadAddressData(ByVal strTx As String, _
     ByRef strRx As String, ByVal ReadAttempts As Integer, ByVal intReadLength As Integer, _
     ByVal enuReadWrite As ReadWriteType) As Boolean

        Dim intAttempt As Integer
        Dim blnAck As Boolean
        Dim blnErrorReceived As Boolean
        Dim strTemp As String
        Dim strRXLast As String = ""
        Dim strTempRXData As String = ""


        blnErrorReceived = False
        intAttempt = 0
        strTemp = ""
        strRx = ""
        Do
            If (Send(strTx, 5)) Then

                ' Blocks whose character before the BCC is EOT are intermediate. A good BCC gets
                ' an ACK and a bad one a NAK, which uses up an attempt. A block ending in ETX is
                ' the last; it is appended and ACKed, and blnErrorReceived then ends the loop.
                If enuReadWrite = ReadWriteType.DLMSPDU Then
                    Do
                        If ReceiveData(strTempRXData, 0, 5) Then
                            If Left(Right(strTempRXData, 2), 1) = m_objChars.EOT Then

                                blnAck = True
                                If CheckBCC(strTempRXData) Then
                                    ' Removes two leading and three trailing characters, leaving
                                    ' the body between the framing and the BCC.
                                    strRx = strRx & strTempRXData.Substring(2, strTempRXData.Length - 5)

                                    If Send(m_objChars.ACK) Then
                                        blnAck = True
                                    Else
                                        blnAck = False
                                        Exit Do
                                    End If
                                Else

                                    If Send(m_objChars.NAK) Then
                                        intAttempt = intAttempt + 1
                                        If intAttempt = ReadAttempts Then
                                            blnAck = False
                                            Exit Do
                                        End If

                                    Else
                                        blnAck = False
                                        Exit Do
                                    End If

                                End If

                                strTempRXData = ""

                            ElseIf Left(Right(strTempRXData, 2), 1) = m_objChars.ETX Then

                                strRx = strRx & strTempRXData.Substring(2, strTempRXData.Length - 5)
                                strTempRXData = ""
                                If Send(m_objChars.ACK) Then
                                    blnAck = True
                                    blnErrorReceived = True
                                Else
                                    blnAck = False
                                    blnErrorReceived = True
                                    Exit Do
                                End If

                            Else

                                blnAck = False
                                Exit Do
                            End If
                        Else
                            If Send(m_objChars.NAK) Then
                                intAttempt = intAttempt + 1
                                If intAttempt = ReadAttempts Then
                                    blnAck = False
                                End If

                            Else
                                blnAck = False
                                Exit Do

                            End If
                        End If

                    Loop While (Not blnErrorReceived) And blnAck = True
                Else


                    If ReceiveData(strRx, 0, -1, intReadLength) Then

                        If CheckBCC(strRx) = False Then
                            LogError("Invalid BCC In Response: <" & strRx & ">", "BralerioFlag.Flag.ReadAddressData")
                            blnAck = False
                            intAttempt = intAttempt + 1

                        ElseIf m_blnExtendedMode = True Then
                            'database updating wont work on extended mode,
                            'cause it doesnt read the address, this would have to be done manually
                            If strRx.Length >= 9 Then
                                ' Extended-mode replies carry two more leading characters, so four
                                ' are removed from the front.
                                strRx = strRx.Substring(4, strRx.Length - 7)
                            End If
                            blnAck = True
                        Else
                            If strRx.Length >= 7 Then
                                ' Removes STX and "(" at the start and ")", ETX and the BCC at the
                                ' end: STX "(0A1B)" ETX plus BCC is 9 characters and leaves
                                ' "0A1B".
                                strRx = strRx.Substring(2, strRx.Length - 5)

                            End If
                            blnAck = True
                        End If
                    Else
                        blnAck = False
                        Exit Do
                    End If


                End If

            Else
                blnAck = False
                Exit Do
            End If

        Loop While intAttempt < ReadAttempts And blnAck = False
        Return blnAck
    End Function

    ''' <summary>
    ''' Exposes the shared port itself, so outside changes to it affect every later call.
    ''' </summary>
    Public ReadOnly Property FlagSerialPort() As SerialPort
        Get
            Return Me.m_msc
        End Get
    End Property

    ''' <summary>
    ''' When True, OpenPort waits 1.5 s after actually opening the port.
    ''' </summary>
    Public Property ABNTLogic() As Boolean
        Get
            Return m_blnABNTLogic
        End Get
        Set(blnABNT As Boolean)
            m_blnABNTLogic = blnABNT
        End Set
    End Property

    ''' <summary>
    ''' When True, the next sign-on reply sets m_intTurnAroundDelay to 200 or 20 ms.
    ''' </summary>
    Public WriteOnly Property AutoTurnAroundDelay() As Boolean
        Set(blnAutoTurnAroundDelay As Boolean)
            m_blnAutoTurnAroundDelay = blnAutoTurnAroundDelay


        End Set
    End Property
    Public ReadOnly Property Chars() As Characters
        Get
            Return Me.m_objChars
        End Get

    End Property

    ''' <summary>
    ''' When True, ReadData and WriteData send an NL telegram before each block, and ReadAddressData
    ''' strips four leading characters.
    ''' </summary>
    Public Property ExtendedMode() As Boolean
        Get
            Return m_blnExtendedMode
        End Get
        Set(blnExtendedMode As Boolean)
            m_blnExtendedMode = blnExtendedMode
        End Set
    End Property

    Public Property ForceBaudRate() As BaudRates

        Get
            Return Me.m_ForceBaudRate
        End Get
        Set(newval As BaudRates)
            Me.m_ForceBaudRate = newval

        End Set
    End Property

    ''' <summary>
    ''' SerialPort refuses a new ReadBufferSize while the port is open, so set this while it is
    ''' closed.
    ''' </summary>
    Public Property InBufferSize() As Integer
        Get
            Return m_msc.ReadBufferSize
        End Get
        Set(intBufferSize As Integer)
            m_msc.ReadBufferSize = intBufferSize
        End Set
    End Property


    Public Property ReadBlockSize() As ReadWriteBlockSize
        Get
            Return m_ReadBlockSize
        End Get
        Set(enuReadBlockSize As ReadWriteBlockSize)
            m_ReadBlockSize = enuReadBlockSize
        End Set
    End Property

    Public Property WriteBlockSize() As ReadWriteBlockSize
        Get
            Return m_WriteBlockSize
        End Get
        Set(enuWriteBlockSize As ReadWriteBlockSize)
            m_WriteBlockSize = enuWriteBlockSize
        End Set
    End Property

    ''' <summary>
    ''' Closes an open port, renames it and reopens it. On any error the old name is put back and
    ''' the error raised again; if the reopen failed, the port stays closed.
    ''' </summary>
    Public Property CommPort() As String
        Get
            Return Me.m_msc.PortName
        End Get
        Set(strCommPort As String)
            On Error GoTo ErrorTrap
            Dim blnWasOpen As Boolean
            Dim strTemp As String
            With Me.m_msc
                strTemp = .PortName
                blnWasOpen = .IsOpen
                If blnWasOpen Then
                    .Close()
                End If
                .PortName = strCommPort
                If blnWasOpen Then
                    .Open()
                End If
            End With

            Exit Property
ErrorTrap:
            Me.m_msc.PortName = strTemp
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End Set

    End Property

    Public ReadOnly Property Version() As String
        Get
            Return CStr(My.Application.Info.Version.Major) & "." & CStr(My.Application.Info.Version.Minor) & "." & CStr(My.Application.Info.Version.Revision)
        End Get
    End Property

    ''' <summary>
    ''' Renders and parses "baud,parity,databits,stopbits", for example "9600,E,7,1". Space parity
    ''' and other stop-bit settings are not rendered, which leaves gaps in the text.
    ''' </summary>
    Public Property Settings() As String
        Get
            '9600,N,8,1
            Dim strTemp As String

            strTemp = m_msc.BaudRate & ","

            Select Case Me.m_msc.Parity
                Case IO.Ports.Parity.Even
                    strTemp &= "E,"
                Case IO.Ports.Parity.Mark
                    strTemp &= "M,"
                Case IO.Ports.Parity.None
                    strTemp &= "N,"
                Case IO.Ports.Parity.Odd
                    strTemp &= "O,"
            End Select

            strTemp &= m_msc.DataBits

            Select Case Me.m_msc.StopBits
                Case IO.Ports.StopBits.One
                    strTemp &= ",1"
                Case IO.Ports.StopBits.Two
                    strTemp &= ",2"
            End Select


            Return strTemp
        End Get
        Set(strValue As String)

            Dim intFirstComma As Integer
            Try
                intFirstComma = InStr(1, strValue, ",")
                ' Each field is cut at the next comma. A missing comma or a non-numeric rate or
                ' data-bits value throws and is replaced by one generic exception.
                Me.m_msc.BaudRate = Left(strValue, intFirstComma - 1)
                strValue = Right(strValue, Len(strValue) - intFirstComma)
                intFirstComma = InStr(1, strValue, ",")

                Dim strTemp As String
                strTemp = UCase(Left(strValue, intFirstComma - 1))

                ' Parity letters are matched in any case; an unknown letter leaves the parity
                ' unchanged.
                If strTemp = "E" Then
                    Me.m_msc.Parity = IO.Ports.Parity.Even
                ElseIf strTemp = "M" Then
                    Me.m_msc.Parity = IO.Ports.Parity.Mark
                ElseIf strTemp = "N" Then
                    Me.m_msc.Parity = IO.Ports.Parity.None
                ElseIf strTemp = "O" Then
                    Me.m_msc.Parity = IO.Ports.Parity.Odd
                End If

                strValue = Right(strValue, Len(strValue) - intFirstComma)
                intFirstComma = InStr(1, strValue, ",")
                Me.m_msc.DataBits = Left(strValue, intFirstComma - 1)

                strTemp = Right(strValue, Len(strValue) - intFirstComma)

                ' Only "1" and "2" are recognised; any other stop-bits text leaves the setting
                ' unchanged.
                If strTemp = "1" Then
                    Me.m_msc.StopBits = IO.Ports.StopBits.One
                ElseIf strTemp = "2" Then
                    Me.m_msc.StopBits = IO.Ports.StopBits.Two
                End If

            Catch objException As Exception
                Throw New Exception("Invalid Comm Port Settings")
            End Try

        End Set
    End Property


End Class
