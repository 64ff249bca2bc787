Imports PrireVik.Communications.Flag
Imports PrireVik.MUT.Communications
Imports PrireVik.MUT.Meter

''' <summary>
''' The meter jobs of clsCommunications as the program runs them: one clsCommunications on the
''' program's clsData, a user logged on to the SQL Server stand-in with the seeded options (COM port
''' aside, which names the meter stand-in's port), against the meter stand-in holding the seed's SIM4.
''' </summary>
<Collection("SQL")>
Public Class CommunicationsTests
    Implements IDisposable

    Private ReadOnly mobjFixture As SqlServerFixture
    ''' <summary>
    ''' Because xUnit creates an instance per test, each test gets its own meter, which Dispose
    ''' releases.
    ''' </summary>
    Private ReadOnly mobjMeter As New MeterFixture

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
    End Sub

    ''' <summary>
    ''' Logs on with the password equal to the user name and fetches that user's options. The
    ''' communications object uses the given meter's port, or this class's meter when objMeter is
    ''' Nothing.
    ''' </summary>
    Private Function NewCommunications(ByVal strUser As String, Optional ByVal objMeter As MeterFixture = Nothing) As clsCommunications
        Dim objData = MeterModelTests.NewData(mobjFixture)
        Dim objComms As New clsCommunications
        objData.User.UserName = strUser
        objData.User.Password = strUser
        Assert.True(objData.User.ValidateUser())
        Assert.True(objData.User.FetchUserOptions())
        objComms.Data = objData
        ' If(a, b) returns objMeter unless it is Nothing, in which case it returns mobjMeter.
        objComms.CommPort = If(objMeter, mobjMeter).Port
        ' SignOnDelay is copied from the user's options, as the program does.
        objComms.SignOnDelay = objData.User.UserOptions.SignOnDelay
        Return objComms
    End Function

    Private Function InterrogatedCommunications() As clsCommunications
        Dim objComms = NewCommunications("admin")
        Assert.True(objComms.InterrogateMeter(), objComms.ErrorDescription)
        Return objComms
    End Function

    ''' <summary>
    ''' Reads the meter's memory with a flag of its own, as another program would.
    ''' </summary>
    Private Function MeterBytes(ByVal strAddress As String, ByVal intLength As Integer) As String
        ' A separate clsFlag works on PortName, unlike clsCommunications, which is given Port. It
        ' signs off before returning, and the data comes back as hex text: reading 1 byte at 0300
        ' after configuring gives "2A".
        Dim objFlag As New clsFlag
        Dim strData As String = ""
        objFlag.CommPort = mobjMeter.PortName
        Assert.True(objFlag.SignOn("", "", True), objFlag.ErrorObj.Description)
        Assert.True(objFlag.ReadData(strAddress, intLength, strData), objFlag.ErrorObj.Description)
        objFlag.SignOff()
        Return strData
    End Function

    Private Sub WriteMeter(ByVal strAddress As String, ByVal strData As String)
        Dim objFlag As New clsFlag
        objFlag.CommPort = mobjMeter.PortName
        Assert.True(objFlag.SignOn("", "", True), objFlag.ErrorObj.Description)
        Assert.True(objFlag.WriteData(strAddress, strData), objFlag.ErrorObj.Description)
        objFlag.SignOff()
    End Sub

    <Fact>
    Public Sub InterrogateMeterTakesEveryReadAtSignOnValueFromTheMeter()
        ' Writing 07 to 0300 before interrogating is why Scheme ID reads back as Value "7".
        WriteMeter("0300", "07")
        Dim objComms = InterrogatedCommunications()
        Dim objData = objComms.Data
        Dim objFlag As New clsFlag
        Dim strData As String = ""
        Dim intRead As Integer = 0

        Assert.Equal("SxM4x0x.B01", objData.Meter.MeterSignOn)
        Assert.Equal("0541", objData.Meter.HWBytes)
        Assert.Equal("7", objData.Categories("System Options").Attributes("Scheme ID").Value)
        Assert.Equal("Disabled", objData.Categories("Maximum Demand").Attributes("MD Sliding Window").Value)
        Assert.Equal("Enabled", objData.Categories("Security").Attributes("ALR1_AllowDSTDisable").Value)

        objFlag.CommPort = mobjMeter.PortName
        Assert.True(objFlag.SignOn("", "", True), objFlag.ErrorObj.Description)
        ' Each ReadAtSignOn attribute is read again straight from the meter, at its own address
        ' and length, and must equal the FRAMValue that InterrogateMeter stored.
        For Each objCategory As clsCategory In objData.Categories.Items
            For Each objAttribute As clsAttribute In objCategory.Attributes.Items
                If objAttribute.Detail.ReadAtSignOn Then
                    Assert.True(objFlag.ReadData(objAttribute.Detail.Address, objAttribute.Detail.Length, strData), objFlag.ErrorObj.Description)
                    Assert.Equal(strData, objAttribute.FRAMValue)
                    intRead += 1
                End If
            Next
        Next
        objFlag.SignOff()
        ' The count confirms that every one of the seeded ReadAtSignOn attributes was visited.
        Assert.Equal(131, intRead)
    End Sub

    <Fact>
    Public Sub InterrogateMeterRecordsTheHWAndSWByteLengths()
        Dim objData = InterrogatedCommunications().Data
        Assert.Equal(2, objData.Meter.MeterHWByteLen)
        Assert.Equal(2, objData.Meter.MeterSWByteLen)
    End Sub

    <Fact>
    Public Sub InterrogateMeterWithoutSignOffReportsAFailedRead()
        Dim objComms = NewCommunications("admin")
        ' A zero-length attribute at 0900 marked ReadAtSignOn makes the read fail. With False
        ' passed, the test signs the flag off itself afterwards.
        objComms.Data.Categories.Add("Extra", True).Attributes.Add("Unread", strAddress:="0900", intLength:=0, blnReadAtSignOn:=True, strAlias:="Unread")
        Assert.False(objComms.InterrogateMeter(False))
        Assert.StartsWith("msgLengthInvalid", objComms.ErrorDescription)
        objComms.Flag.SignOff()
    End Sub

    <Fact>
    Public Sub InterrogateMeterRefusesAMeterTheDatabaseDoesNotKnow()
        ' Using disposes the second meter even when an assertion fails.
        Using objOther As New MeterFixture(strIdent:="/LGZ5XYZ9001.B01")
            Dim objComms = NewCommunications("admin", objOther)
            Assert.False(objComms.InterrogateMeter())
            Assert.StartsWith("msgUnknownSignOn,Unknown SignOn,XxZ9x0x.B01", objComms.ErrorDescription)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureMeterWritesTheChangedValuesAndFinalises()
        Dim objComms = InterrogatedCommunications()
        With objComms.Data.Categories("System Options").Attributes("Scheme ID")
            ' Value and FRAMValue are set together; decimal 42 is hex 2A, which is what must land
            ' at 0300.
            .Value = "42"
            .FRAMValue = "2A"
        End With
        With objComms.Data.Categories("Daylight Saving").Attributes("DISABLE_DAYLIGHT_SAVING")
            .Value = "Enabled"
            .FRAMValue = "01"
        End With
        objComms.Data.MiscAttributes("Reset Load Profile").Value = "01"

        Assert.True(objComms.ConfigureMeter(), objComms.ErrorDescription)
        ' Besides the two changed bytes at 0300 and 0700, the meter afterwards holds set bytes at
        ' 0F00 and 0F10, and its log shows 01 written at 0F04.
        Assert.Equal("2A", MeterBytes("0300", 1))
        Assert.Equal("01", MeterBytes("0700", 1))
        Assert.Equal("0101", MeterBytes("0F00", 2))
        Assert.Equal("20202061646D696E", MeterBytes("0F10", 8))
        Assert.Contains("W2<STX>0F04(01)", mobjMeter.Text)
    End Sub

    ''' <summary>
    ''' Interrogates as strUser, adds strCategory with strAttribute at 0900 to the data, configures,
    ''' and returns the byte the meter then holds at 0900.
    ''' </summary>
    Private Function ConfigureAddedAttribute(ByVal strUser As String, ByVal strCategory As String, ByVal strAttribute As String) As String
        Dim objComms = NewCommunications(strUser)
        Assert.True(objComms.InterrogateMeter(), objComms.ErrorDescription)
        ' The added attribute carries Value 5, FRAMValue 05, address 0900 and ConfigureData. A
        ' returned "05" means ConfigureMeter wrote it for this user and category.
        objComms.Data.Categories.Add(strCategory, True).Attributes.Add(strAttribute, "5", "05", "0900", blnConfigureData:=True)
        Assert.True(objComms.ConfigureMeter(), objComms.ErrorDescription)
        Return MeterBytes("0900", 1)
    End Function

    <Fact>
    Public Sub ConfigureMeterWritesCommunicationOptionsTheUserMaySet()
        Assert.Equal("05", ConfigureAddedAttribute("admin", "Communication Options", "Optical Baud Rate"))
    End Sub

    <Fact>
    Public Sub ConfigureMeterGatesDisplayLegendsByTheDisplaysKey()
        ' As operator, an attribute in Display Legends is still written.
        Assert.Equal("05", ConfigureAddedAttribute("operator", "Display Legends", "Legend 1"))
    End Sub

    <Fact>
    Public Sub ConfigureMeterAcceptsTheSameMeterOfAnotherMaker()
        ' The meter's identity differs from the seeded one in its leading letters, yet both
        ' interrogation and configuration succeed.
        Using objOther As New MeterFixture(strIdent:="/ABC5SIM4001.B01")
            Dim objComms = NewCommunications("admin", objOther)
            Assert.True(objComms.InterrogateMeter(), objComms.ErrorDescription)
            Assert.True(objComms.ConfigureMeter(), objComms.ErrorDescription)
        End Using
    End Sub

    <Fact>
    Public Sub CompareAcceptsTheSameMeter()
        Dim objComms = InterrogatedCommunications()
        Assert.True(objComms.Compare(), objComms.ErrorDescription)
        ' The test signs off itself after Compare.
        objComms.Flag.SignOff()
    End Sub

    ''' <summary>
    ''' A file saved after Interrogate, opened in a new run of the program (new clsData and
    ''' clsCategories), is compared against the meter it came from.
    ''' </summary>
    <Fact>
    Public Sub CompareAcceptsTheMeterAnOpenedFileCameFrom()
        Dim strPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".muc")
        Dim objFile As New PrireVik.MUT.File_Services.clsFile
        Assert.True(objFile.SaveFile(strPath, InterrogatedCommunications().Data), objFile.ErrorDescription)
        Dim objComms = NewCommunications("admin")
        ' A fresh clsCategories is set before opening, as a new run of the program starts with
        ' one.
        objComms.Data.Categories = New clsCategories
        Assert.True(objFile.OpenFile(strPath, objComms.Data), objFile.ErrorDescription)
        IO.File.Delete(strPath)
        Assert.True(objComms.Compare(), objComms.ErrorDescription)
        objComms.Flag.SignOff()
    End Sub

    <Fact>
    Public Sub CompareRefusesAMeterWithOtherHWBytes()
        Dim objComms = InterrogatedCommunications()
        ' Reading 4 bytes at 0100 gives "05410003", and the first two bytes are HWBytes "0541".
        ' Changing them to 0542 after interrogation makes Compare fail.
        WriteMeter("0100", "0542")
        Assert.False(objComms.Compare())
        Assert.StartsWith("This meter configuration is not supported", objComms.ErrorDescription)
    End Sub

    <Fact>
    Public Sub BillingReadOutReturnsTheReadOutBlock()
        Dim objComms = NewCommunications("operator")
        Dim strBlock As String = ""
        ' No interrogation is needed first. The block comes back as CRLF-ended lines ending with
        ' "!", and the meter's log shows mode 0.
        Assert.True(objComms.BillingReadOut(strBlock), objComms.ErrorDescription)
        Assert.Equal("0.0.0(SIM4001)" & vbCrLf & "1.8.0(00012345*kWh)" & vbCrLf & "2.8.0(00000678*kWh)" & vbCrLf & "F.F(00000000)" & vbCrLf & "!" & vbCrLf, strBlock)
        Assert.Contains("mode 0", mobjMeter.Text)
    End Sub

    <Fact>
    Public Sub ReadDataWithAckAcknowledgesEveryBlockAtTheSignOnRate()
        Dim objComms = NewCommunications("operator")
        Dim strData As String = ""
        Assert.True(objComms.ReadDataWithAck("0810", strData, 1), objComms.ErrorDescription)
        ' 128 hex characters are 64 bytes; the data read is followed by zeros up to that length.
        Assert.Equal("0001234500000678".PadRight(128, "0"c), strData)
        Assert.Contains("R4<STX>0810()", mobjMeter.Text)
        Assert.Contains("option select: baud character 0", mobjMeter.Text)
    End Sub

    <Fact>
    Public Sub SendUnformattedReadCommandReadsAndStaysSignedOn()
        Dim objComms = NewCommunications("operator")
        Dim strData As String = ""
        ' Four bytes come back as eight hex characters, and the serial port is still open
        ' afterwards.
        Assert.True(objComms.SendUnformattedReadCommand("0100", 4, strData), objComms.ErrorDescription)
        Assert.Equal("05410003", strData)
        Assert.True(objComms.Flag.FlagSerialPort.IsOpen)
        objComms.Flag.SignOff()
    End Sub

    <Fact>
    Public Sub FormattedWriteIsReadBackByAFormattedRead()
        Dim objComms = InterrogatedCommunications()
        Dim strData As String = ""
        Assert.True(objComms.SendFormattedWriteCommand("0F04", "1234", False, True), objComms.ErrorDescription)
        ' The formatted read at the same address returns exactly what the formatted write sent.
        Assert.True(objComms.SendFormattedReadCommand("0F04", strData), objComms.ErrorDescription)
        Assert.Equal("1234", strData)
    End Sub

    <Fact>
    Public Sub SendExecuteCommandComparesThenExecutes()
        Dim objComms = InterrogatedCommunications()
        Assert.True(objComms.SendExecuteCommand("0F00", True, "01"), objComms.ErrorDescription)
        ' The meter's log must show the execute at 0F00 with data 01.
        Assert.Contains("execute 0F00(01)", mobjMeter.Text)
    End Sub

    <Fact>
    Public Sub WriteAttributeDataWritesTheAttributesFRAMValue()
        Dim objComms = InterrogatedCommunications()
        Dim objAttribute = objComms.Data.Categories("Displays").Attributes("Display Scroll Time")
        ' Display Scroll Time sits at 0600, so the 0C written here is read back from that address.
        objAttribute.FRAMValue = "0C"
        Assert.True(objComms.WriteAttributeData(objAttribute, "Display Scroll Time"), objComms.ErrorDescription)
        Assert.Equal("0C", MeterBytes("0600", 1))
    End Sub

    <Fact>
    Public Sub SetBaudRateMapsTheUsersOption()
        Dim objComms = NewCommunications("developer")
        ' The developer's seeded option maps to baud9600, 99 maps to BaudSwitching, and 1234 gives
        ' baud300.
        Assert.Equal(clsFlagBase.BaudRates.baud9600, objComms.SetBaudRate())
        objComms.Data.User.UserOptions.BaudRate = 99
        Assert.Equal(clsFlagBase.BaudRates.BaudSwitching, objComms.SetBaudRate())
        objComms.Data.User.UserOptions.BaudRate = 1234
        Assert.Equal(clsFlagBase.BaudRates.baud300, objComms.SetBaudRate())
    End Sub

    <Fact>
    Public Sub AccessLevelUsesTheUsersFlagPassword()
        Dim objComms = NewCommunications("operator")
        Assert.True(objComms.InterrogateMeter(), objComms.ErrorDescription)
        Assert.Contains("password P2 accepted: access 2", mobjMeter.Text)

        ' This meter is started with another level-1 password, so admin's flag password is refused
        ' with a P1 access error.
        Using objOther As New MeterFixture("--password-level1 ZZZZ9999")
            objComms = NewCommunications("admin", objOther)
            Assert.False(objComms.InterrogateMeter())
            Assert.StartsWith("msgP1AccessFailed, Failed To Gain P1 Access", objComms.ErrorDescription)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mobjMeter.Dispose()
    End Sub

End Class
