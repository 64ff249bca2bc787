Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Meter

''' <summary>
''' The meter model on one clsData, joined as the program joins them: the program's
''' clsData on the SQL Server stand-in, a user logged on, then a meter's definition loaded for its
''' sign-on and HW/SW bytes as clsCommunications does after reading them from the meter. The meter is
''' the seed's SIM4 (sign-on /LGZ5SIM4001.B01, HW bytes 0541, SW bytes 0003).
''' </summary>
<Collection("SQL")>
Public Class MeterModelTests

    ''' <summary>
    ''' The seed SIM4's sign-on as read from the meter, which LoadMeter stores in MeterRawSignon.
    ''' </summary>
    Public Const RawSignOn As String = "/LGZ5SIM4001.B01"

    Private ReadOnly mobjFixture As SqlServerFixture

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
    End Sub

    ''' <summary>
    ''' A clsData set up as the program's start sets it up, and not yet logged on.
    ''' </summary>
    Public Shared Function NewData(ByVal objFixture As SqlServerFixture) As clsData
        ' The sa login and en-GB culture match what the program's start sets. The user is left
        ' empty.
        Dim objData As New clsData
        With objData.SQL
            .ServerName = objFixture.Server
            .Database = SqlServerFixture.Database
            .DatabaseUsername = "sa"
            .DatabasePassword = SqlServerFixture.Password
        End With
        objData.Culture = "en-GB"
        Return objData
    End Function

    Public Shared Function LoggedOnData(ByVal objFixture As SqlServerFixture) As clsData
        Dim objData = NewData(objFixture)
        objData.User.UserName = "admin"
        objData.User.Password = "admin"
        ' The seed admin user must validate, or every test built on this data fails here.
        Assert.True(objData.User.ValidateUser())
        Return objData
    End Function

    ''' <summary>
    ''' What clsCommunications.InterrogateMeter does with the sign-on and the bytes it has read.
    ''' </summary>
    Public Shared Function LoadMeter(ByVal objData As clsData, ByVal strHWBytes As String, ByVal strSWBytes As String) As Boolean
        Dim strSignOn = "SxM4x0x.B01"
        objData.Meter.MeterLG_Type = True
        objData.Meter.MeterRawSignon = RawSignOn
        If Not objData.Meter.RefreshMeterInfo(strSignOn, strHWBytes, strSWBytes, False) Then Return False
        ' And, not AndAlso, so the misc attributes are refreshed even when the main refresh fails.
        If Not (objData.Categories.RefreshAttributes(objData.Meter.ConfigAttributes) And objData.Categories.RefreshMiscAttributes) Then Return False
        ' The cross reference is built only after both attribute sets are in place.
        objData.Categories.BuildAttributeCrossReference()
        Return True
    End Function

    <Fact>
    Public Sub LogOnRefusesAWrongPasswordWithItsMessageThenTakesTheRightOne()
        Dim objData = NewData(mobjFixture)
        objData.User.UserName = "operator"
        objData.User.Password = "wrong"
        Assert.False(objData.User.ValidateUser())
        ' A refused log on leaves its reason in CurrentError.
        Assert.Equal("Invalid Username or Password", objData.CurrentError)

        objData.User.Password = "operator"
        Assert.True(objData.User.ValidateUser())
        Assert.True(objData.SQL.AddLoginLog(objData.User.UserName))
        Assert.Equal("operator", objData.SQL.FetchLogginLog().Tables(0).Rows(0)("UserName"))
        Assert.True(objData.User.FetchUserOptions())
        ' The user options, read after the log on, carry the flag password stored for that user.
        Assert.Equal("ABCD123", objData.User.UserOptions.FlagPassword)
        Assert.True(objData.User.FetchFormValues())
        Assert.Equal(80, objData.User.FormValues.MainLeft)
    End Sub

    <Fact>
    Public Sub LoadMeterDefinitionFromItsSignOnAndBytes()
        Dim objData = LoggedOnData(mobjFixture)

        Assert.True(LoadMeter(objData, "0541", "0003"), objData.CurrentError)

        With objData.Meter
            Assert.Equal(5, .CoreMeterID)
            Assert.Equal(1, .MeterFamilyID)
            Assert.Equal("SxM4x0x", .MeterNo)
            Assert.Equal("SIM4-AB", .Hardware)
            Assert.Equal("-B01", .Software)
            Assert.Equal("SIM4 single-phase meter core" & Environment.NewLine & "Optical port" & Environment.NewLine & "Disconnect relay", .HardwareDescription)
            Assert.Equal("Maximum Demand" & Environment.NewLine & "kVArh", .SoftwareDescription)
            Assert.Equal("SIM4 twin-relay", .CrossReferenceHardware)
        End With

        With objData.Categories
            Assert.Equal({"Config Options", "System Options", "Energy Registration", "Maximum Demand", "Displays", "Security", "Daylight Saving", "Miscellaneous"},
                         .Items.Cast(Of clsCategory).Select(Function(c) c.Name))
            Assert.Equal("Enabled", .Item("Config Options").Attributes("kVArh").Value)
            ' The cross reference ties Maximum Demand to kVArh. The two tests further down show
            ' that such matches come from attributes sharing an address.
            Assert.Equal("kVArh", .Item("Config Options").Attributes("Maximum Demand").Detail.MatchingAttributes)
            Assert.False(.Item("Displays").Attributes.Exists("Backlight Timeout"))
            Assert.True(.Item("Maximum Demand").MiscOptions.Exists("Sliding Window"))
            ' The attribute counts are checked as one total over all categories, and the FRAM data
            ' count separately.
            Assert.Equal(125, .TotalAttributeCount())
            Assert.Equal(21, .TotalFRAMDataCount())
        End With

        Dim objSchemeID = objData.Categories("System Options").Attributes("Scheme ID")
        Assert.Equal("Scheme ID: 1", objSchemeID.Text)
        ' FRAMText gives the data type, the address and the value in hex.
        Assert.Equal("Byte 0x0300 0x01", objSchemeID.FRAMText)
        Assert.Equal("1FFF", objData.MiscAttributes("METERALR1").FRAMValue)
    End Sub

    <Fact>
    Public Sub TranslationsComeInTheSecondLanguage()
        Dim objData = LoggedOnData(mobjFixture)
        ' The culture is set before loading, and translations are fetched and then applied in that
        ' order. Applying them also replaces each attribute's AliasName.
        objData.Culture = "de-DE"
        Assert.True(LoadMeter(objData, "0541", "0003"), objData.CurrentError)

        Assert.True(objData.Categories.FetchCategoryTranslations())
        objData.Categories.TranslateAttributes()

        Assert.True(objData.Categories.HasTranslation)
        Assert.Equal("Systemoptionen", objData.Categories("System Options").Translation)
        Assert.Equal("Schema-ID", objData.Categories("System Options").Attributes("Scheme ID").Translation)
        Assert.Equal("Schema-ID", objData.Categories("System Options").Attributes("Scheme ID").AliasName)
    End Sub

    <Fact>
    Public Sub ASecondMeterLoadsIntoTheSameData()
        Dim objData = LoggedOnData(mobjFixture)
        Assert.True(LoadMeter(objData, "0541", "0003"), objData.CurrentError)

        ' The same meter with software bytes that enable no option.
        Assert.True(LoadMeter(objData, "0541", "0001"), objData.CurrentError)

        ' A second load replaces the first rather than adding to it: still 8 categories, no
        ' software description with bytes 0001, kVArh disabled, and 15 misc attributes.
        Assert.Equal(8, objData.Categories.Count)
        Assert.Equal("", objData.Meter.SoftwareDescription)
        Assert.Equal("Disabled", objData.Categories("Config Options").Attributes("kVArh").Value)
        Assert.Equal(15, objData.MiscAttributes.Count)
        ' MiscAttributes is the same collection object as the Miscellaneous category's attributes,
        ' not a copy.
        Assert.Same(objData.Categories("Miscellaneous").Attributes, objData.MiscAttributes)
    End Sub

    <Fact>
    Public Sub CrossReferenceTakesAttributesAtAddressZero()
        ' The cross reference needs no database: categories and attributes built by hand are
        ' enough.
        Dim objCategories As New clsCategories
        With objCategories.Add("Displays", True).Attributes
            ' Address 0000 still counts as an address, so the two legends match each other.
            .Add("Legend 1", strAddress:="0000")
            .Add("Legend 2", strAddress:="0000")
        End With
        objCategories.BuildAttributeCrossReference()
        Assert.Equal("Legend 2", objCategories("Displays").Attributes("Legend 1").Detail.MatchingAttributes)
    End Sub

    <Fact>
    Public Sub CrossReferenceKeepsANameThatAnotherEndsWith()
        Dim objCategories As New clsCategories
        With objCategories.Add("Maximum Demand", True).Attributes
            ' "Rate" lists both other attributes, separated by a comma without a space, even
            ' though "Max Rate" ends with "Rate".
            .Add("Max Rate", strAddress:="0010")
            .Add("MD Period", strAddress:="0010")
            .Add("Rate", strAddress:="0010")
        End With
        objCategories.BuildAttributeCrossReference()
        Assert.Equal("Max Rate,MD Period", objCategories("Maximum Demand").Attributes("Rate").Detail.MatchingAttributes)
    End Sub

    <Fact>
    Public Sub AnUnknownHardwareIsRefusedWithTheMetersError()
        Dim objData = LoggedOnData(mobjFixture)

        ' Hardware bytes 0599 match no configuration, so RefreshMeterInfo fails with the meter's
        ' own error text.
        Assert.False(LoadMeter(objData, "0599", "0003"))

        Assert.StartsWith("This meter configuration is not supported", objData.CurrentError)
        Assert.Equal(0, objData.MiscAttributes.Count)
    End Sub

End Class
