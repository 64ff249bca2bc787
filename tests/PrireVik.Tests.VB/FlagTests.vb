Imports PrireVik.Communications.Flag

''' <summary>
''' The flag on its own against the meter stand-in: clsFlag's sign-on and access, clsFlagBase's
''' reads, writes, extended mode, firmware frames, sign-off and cancel, and clsMPPCFlag's MPPC calls.
''' </summary>
Public Class FlagTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new FlagTests for each test, so each test starts its own meter process on a
    ''' fresh copy of the image and gets the memory the image defines. Dispose stops it again.
    ''' </summary>
    Private ReadOnly mobjMeter As New MeterFixture

    ''' <summary>
    ''' Signs on with baud switching and fails the test, showing the flag's error description, if
    ''' sign-on is refused. Callers get a flag with its port open and must end with SignOff.
    ''' </summary>
    Private Function SignedOnFlag() As clsFlag
        Dim objFlag As New clsFlag
        Dim strIdent As String = ""
        Dim strSeed As String = ""
        objFlag.CommPort = mobjMeter.PortName
        objFlag.ForceBaudRate = clsFlagBase.BaudRates.BaudSwitching
        Assert.True(objFlag.SignOn(strIdent, strSeed, True), objFlag.ErrorObj.Description)
        Return objFlag
    End Function

    <Fact>
    Public Sub SignOnReadsTheIdentSwitchesToTheMeterRateAndKeepsTheSeed()
        Dim objFlag As New clsFlag
        Dim strIdent As String = ""
        Dim strSeed As String = ""
        Dim intChanges As Integer = 0
        ' The counter proves that sign-on raises SettingsChange exactly once, when the port moves
        ' from the sign-on rate to the rate the meter offered.
        AddHandler objFlag.SettingsChange, Sub() intChanges += 1
        objFlag.CommPort = mobjMeter.PortName
        objFlag.ForceBaudRate = clsFlagBase.BaudRates.BaudSwitching

        Assert.True(objFlag.SignOn(strIdent, strSeed, True), objFlag.ErrorObj.Description)
        ' The identification comes back with its trailing CR LF still attached.
        Assert.Equal("/LGZ5SIM4001.B01" & vbCrLf, strIdent)
        Assert.Matches("^[0-9A-F]{8}$", strSeed)
        Assert.Contains("option select: baud character 5, mode 1", mobjMeter.Text)
        Assert.Equal("9600,N,8,1", objFlag.Settings)
        Assert.Equal(1, intChanges)

        Assert.True(objFlag.GetPA(), objFlag.ErrorObj.Description)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub SignOnWithoutAnAnswerFailsWithNoResponse()
        ' A 10000 ms reaction time makes the meter answer too late for the flag. Sign-on therefore
        ' fails with the no-response error, which names the request that went unanswered.
        Using objSilent As New MeterFixture("--reaction-ms 10000")
            Dim objFlag As New clsFlag
            objFlag.CommPort = objSilent.PortName
            Assert.False(objFlag.SignOn("", "", True))
            Assert.StartsWith("No response to command: /?!", objFlag.ErrorObj.Description)
            ' SignOn failed, so there is no session to sign off. The port is closed directly so
            ' the fixture can be disposed.
            objFlag.ClosePort()
        End Using
    End Sub

    <Fact>
    Public Sub PasswordsGainAccessOnlyWhenTheMeterHasThem()
        Dim objFlag = SignedOnFlag()

        ' P1 access needs FlagPassword. The test checks three cases in order: unset gives its own
        ' message, a wrong value is refused by the meter, and the right value succeeds.
        Assert.False(objFlag.GetP1())
        Assert.Equal("Flag Password Is Not Set", objFlag.ErrorObj.Description)
        objFlag.FlagPassword = "wrong123"
        Assert.False(objFlag.GetP1())
        Assert.Equal("Failed To Gain P1 Access", objFlag.ErrorObj.Description)
        objFlag.FlagPassword = "abcd1234"
        Assert.True(objFlag.GetRLCP1(), objFlag.ErrorObj.Description)
        objFlag.SignOff()

        objFlag = New clsFlag
        Assert.False(objFlag.GetPA())
        Assert.Equal("Failed To Gain PA Access - No Password Seed Set", objFlag.ErrorObj.Description)
    End Sub

    <Fact>
    Public Sub WriteAndReadGoInBlocksOfTheBlockSize()
        Dim objFlag = SignedOnFlag()
        ' Forty bytes with values 0x10 to 0x37, as 80 hex characters, so that neither block size
        ' divides them evenly.
        Dim strData = String.Concat(Enumerable.Range(0, 40).Select(Function(i) (i + 16).ToString("X2")))
        Dim strRead As String = ""
        objFlag.WriteBlockSize = clsFlagBase.ReadWriteBlockSize.Block16
        objFlag.ReadBlockSize = clsFlagBase.ReadWriteBlockSize.Block32

        Assert.True(objFlag.WriteData("1000", strData), objFlag.ErrorObj.Description)
        Assert.True(objFlag.ReadData("1000", 40, strRead), objFlag.ErrorObj.Description)
        Assert.Equal(strData, strRead)
        ' With 16-byte write blocks, the third block starts at 0x1000 + 32 = 0x1020 and carries
        ' hex characters 64 onward, which are the last 8 bytes.
        Assert.Contains("W1<STX>1020(" & strData.Substring(64) & ")", mobjMeter.Text)
        ' With 32-byte read blocks, the first read asks for 0x20 bytes at 1000 and the second for
        ' the remaining 0x08 at 1020. Lengths go out as two hex digits.
        Assert.Contains("R1<STX>1000(20)", mobjMeter.Text)
        Assert.Contains("R1<STX>1020(08)", mobjMeter.Text)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub ReadWithABlockOf64BytesAt9600BaudWaitsForTheReply()
        Dim objFlag = SignedOnFlag()
        Dim strRead As String = ""
        ' 64-byte blocks at 9600 baud must still return a short read whole: 7 bytes give 14 hex
        ' characters.
        objFlag.ReadBlockSize = clsFlagBase.ReadWriteBlockSize.block64Bytes

        Assert.True(objFlag.ReadData("0800", 7, strRead), objFlag.ErrorObj.Description)
        Assert.Equal("53494D34303031", strRead)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub ExtendedModeSendsTheAddressInAnNLTelegram()
        Dim objFlag = SignedOnFlag()
        Dim strRead As String = ""
        ' In extended mode the plain R1 and W1 forms change. The read announces address 1000 and
        ' length 03 in an NL telegram, and the write goes to 04 with 0001 ahead of the data, as
        ' the log assertions below show.
        objFlag.ExtendedMode = True

        Assert.True(objFlag.WriteData("1000", "A1B2C3"), objFlag.ErrorObj.Description)
        Assert.True(objFlag.ReadData("1000", 3, strRead), objFlag.ErrorObj.Description)
        Assert.Equal("A1B2C3", strRead)
        Assert.Contains("NL<STX>1000(03)", mobjMeter.Text)
        Assert.Contains("W1<STX>04(0001A1B2C3)", mobjMeter.Text)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub AWriteTheMeterRefusesIsTriedWriteAttemptsTimesThenFailsWithTheNAK()
        Dim objFlag = SignedOnFlag()

        ' The third argument is the number of attempts. "ZZ" is not hex, so the meter refuses it
        ' each time and the same W1 telegram is sent exactly twice before WriteData gives up.
        Assert.False(objFlag.WriteData("1000", "ZZ", CShort(2)))
        Assert.StartsWith("NAK received from command: ", objFlag.ErrorObj.Description)
        ' Splitting on the telegram gives one more piece than there are occurrences, hence the
        ' minus one.
        Assert.Equal(2, mobjMeter.Text.Split({"W1<STX>1000(ZZ)"}, StringSplitOptions.None).Length - 1)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub FirmwareFrameIsAcknowledgedOrRetriedAfterANAK()
        ' Firmware frames need no sign-on. Only the port is set, which is why the test ends with
        ' ClosePort rather than SignOff.
        Dim objFlag As New clsFlag
        objFlag.CommPort = mobjMeter.PortName

        Assert.True(objFlag.WriteFirmwareUpgrade("7E10207E", 1), objFlag.ErrorObj.Description)
        ' With one attempt, any answer other than ACK fails the frame with "Not An ACK".
        Assert.False(objFlag.WriteFirmwareUpgrade("7E30407E", 1))
        Assert.Equal("Not An ACK", objFlag.ErrorObj.Description)
        ' With two attempts, the frame is sent again after the meter's first refusal, and the
        ' meter's log records that it was busy writing flash.
        Assert.True(objFlag.WriteFirmwareUpgrade("7E50607E", 2), objFlag.ErrorObj.Description)
        Assert.Contains("busy writing flash", mobjMeter.Text)
        objFlag.ClosePort()
    End Sub

    <Fact>
    Public Sub SignOffEndsAtTheMeterNAKToTheFirstB0()
        Dim objFlag = SignedOnFlag()
        Dim intChanges As Integer = 0
        AddHandler objFlag.SettingsChange, Sub() intChanges += 1
        objFlag.SignOffDelay = 100

        ' Sign-off succeeds and closes the port. It raises no SettingsChange, and it sends B0
        ' exactly once because the meter NAKs the first one and that ends the exchange.
        Assert.True(objFlag.SignOff())
        Assert.False(objFlag.FlagSerialPort.IsOpen)
        Assert.Equal(0, intChanges)
        Assert.Equal(1, mobjMeter.Text.Split({"<SOH>B0<ETX>"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub SignOnWorksAfterASignOffThatCouldNotReopenThePort()
        Dim objFlag = SignedOnFlag()
        ' Disposing the fixture stops the meter and removes its port link. SignOff then cannot
        ' reopen the port and returns False.
        mobjMeter.Dispose()

        Assert.False(objFlag.SignOff())
        ' A second fixture gets a different port number. Signing on there must not be blocked by
        ' what the failed sign-off left behind.
        Using objOther As New MeterFixture
            objFlag.CommPort = objOther.PortName
            Assert.True(objFlag.SignOn("", "", True), objFlag.ErrorObj.Description)
            objFlag.SignOff()
        End Using
    End Sub

    <Fact>
    Public Sub CancelEndsTheNextReadBeforeItsFirstBlock()
        Dim objFlag = SignedOnFlag()
        ' The value starts as "x" so the assertion can show that a cancelled read clears its
        ' output.
        Dim strRead As String = "x"

        ' Cancel set before the read makes ReadData return True with an empty result, and no R1
        ' telegram is sent. The cancel covers only that one read, because the next read returns
        ' data again.
        objFlag.Cancel()
        Assert.True(objFlag.ReadData("0100", 40, strRead))
        Assert.Equal("", strRead)
        Assert.DoesNotContain("R1<STX>", mobjMeter.Text)
        Assert.True(objFlag.ReadData("0100", 2, strRead))
        Assert.Equal("0541", strRead)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub MPPCBlockWrittenIsReadBack()
        ' clsMPPCFlag reports its errors through LastError rather than ErrorObj, and it needs no
        ' sign-on here.
        Dim objMPPC As New clsMPPCFlag
        Dim strData As String = ""
        objMPPC.CommPort = mobjMeter.PortName

        ' A read at 0E00 with offset 0000 returns a whole 16-byte block as 32 hex characters.
        Assert.True(objMPPC.ReadMPPCBlock("0E00", "0000", strData), objMPPC.LastError)
        Assert.Equal("4D505043000102030405060708090A0B", strData)
        ' Writes use 0E01 with a one-byte offset ("10"), while reads use 0E00 with a two-byte
        ' offset ("0010"). The read at 0010 starts with the three bytes just written.
        Assert.True(objMPPC.WriteMPPCBlock("0E01", "10", "A1B2C3"), objMPPC.LastError)
        Assert.True(objMPPC.ReadMPPCBlock("0E00", "0010", strData), objMPPC.LastError)
        Assert.StartsWith("A1B2C3", strData)
        objMPPC.ClosePort()
    End Sub

    <Fact>
    Public Sub MPPCCommandWrittenIsReadBack()
        Dim objMPPC As New clsMPPCFlag
        Dim strData As String = ""
        objMPPC.CommPort = mobjMeter.PortName

        ' A command written through 0E02 is read back through 0E03.
        Assert.True(objMPPC.WriteMPPCCommand("0E02", "5A"), objMPPC.LastError)
        Assert.True(objMPPC.ReadMPPCCommand("0E03", strData), objMPPC.LastError)
        Assert.Equal("5A", strData)
        objMPPC.ClosePort()
    End Sub

    ''' <summary>
    ''' Stops the meter process and deletes its port link, its image copy and its log.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mobjMeter.Dispose()
    End Sub

End Class
