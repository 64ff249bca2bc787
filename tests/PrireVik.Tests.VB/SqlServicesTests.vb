Imports System.Data.SqlClient
Imports PrireVik.General.Encrypt_Decrypt
Imports PrireVik.MUT.RLC_SQL_Services

''' <summary>
''' The SQL services' jobs (clsSQL) against the SQL Server stand-in with MU_NET.mdf built from
''' database/MU_NET.sql. Every test uses a new clsSQL; writers work on keys of their own, so the seed
''' rows stay as the file gives them.
''' </summary>
<Collection("SQL")>
Public Class SqlServicesTests

    ''' <summary>
    ''' One fixture, and so one server and one attached MU_NET, is shared by every test class in the
    ''' "SQL" collection.
    ''' </summary>
    Private ReadOnly mobjFixture As SqlServerFixture

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
    End Sub

    ''' <summary>
    ''' Each call builds a fresh clsSQL pointed at the fixture's server and database as sa, so no
    ''' CurrentError or other state carries over from one test to the next.
    ''' </summary>
    Private Function NewSQL() As clsSQL
        Dim objSQL As New clsSQL
        objSQL.ServerName = mobjFixture.Server
        objSQL.Database = SqlServerFixture.Database
        objSQL.DatabaseUsername = "sa"
        objSQL.DatabasePassword = SqlServerFixture.Password
        Return objSQL
    End Function

    ''' <summary>
    ''' Reads the reader to the end, taking column 0 of each row as text, and disposes it through
    ''' Using, so callers can pass a reader straight from a clsSQL call.
    ''' </summary>
    Private Shared Function FirstColumn(ByVal objReader As SqlDataReader) As List(Of String)
        Dim colValues As New List(Of String)
        Using objReader
            While objReader.Read()
                colValues.Add(objReader.GetValue(0).ToString)
            End While
        End Using
        Return colValues
    End Function

#Region "Users"

    <Fact>
    Public Sub ValidateUserGivesTheStoredUserAndNoRowForAnUnknownOne()
        Dim objSQL = NewSQL()
        ' The lookup is made with "Admin" and still finds the seed admin row. The stored password
        ' is encrypted, and clsEncDec.Decrypt turns it back into "admin".
        Dim drUser = objSQL.ValidateUser("Admin").Tables(0).Rows(0)
        Assert.Equal("admin", New clsEncDec().Decrypt(drUser("password").ToString))
        Assert.Equal(3, CInt(drUser("user level id")))
        ' The access description ends in the user's meter access level number; admin's is 1.
        Assert.EndsWith("1", drUser("MeterAccessDesc").ToString)

        ' An unknown name gives a table with no rows rather than an error, and CurrentError stays
        ' Nothing.
        Assert.Equal(0, objSQL.ValidateUser("nobody").Tables(0).Rows.Count)
        Assert.Null(objSQL.CurrentError)
    End Sub

    <Fact>
    Public Sub FetchUsersHidesTheDeveloperExceptFromTheDeveloper()
        Dim objSQL = NewSQL()
        ' Passing False leaves out the developer row. Column 4 of the result is MeterAccessDesc,
        ' and the test pins that position.
        Dim dtUsers = objSQL.FetchUsers(False).Tables(0)
        Assert.Equal("MeterAccessDesc", dtUsers.Columns(4).ColumnName)
        Dim colNames = dtUsers.Rows.Cast(Of DataRow).Select(Function(r) r("username").ToString).ToList
        Assert.Contains("admin", colNames)
        Assert.DoesNotContain("developer", colNames)
        Assert.Equal("Level 1", dtUsers.Select("username = 'operator'")(0)("levelname"))
        ' Passing True brings the developer row back, exactly once.
        Assert.Single(objSQL.FetchUsers(True).Tables(0).Select("username = 'developer'"))
    End Sub

    <Fact>
    Public Sub FetchUserLevelsListsLevelsInIdOrderWithOmnipotenceLastForTheDeveloper()
        Dim objSQL = NewSQL()
        ' Without the flag there are three levels in id order; with it, Omnipotence is added as
        ' the last row.
        Assert.Equal({"Level 1", "Level 2", "Level 3"}, objSQL.FetchUserLevels(False).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("level name").ToString))
        Dim dtLevels = objSQL.FetchUserLevels(True).Tables(0)
        Assert.Equal("Omnipotence", dtLevels.Rows(dtLevels.Rows.Count - 1)("level name"))
    End Sub

    <Fact>
    Public Sub FetchUserAccessLevelsGivesOwnAndLowerLevelsOrAllForAdmin()
        Dim objSQL = NewSQL()
        ' The last character of each description is the level number. Access level 2 with 0 gives
        ' levels 2, 3 and 4, while 1 as the second argument gives all four rows.
        Assert.Equal({"2", "3", "4"}, objSQL.FetchUserAccessLevels(2, 0).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("MeterAccessDesc").ToString.Substring(r("MeterAccessDesc").ToString.Length - 1)))
        Assert.Equal(4, objSQL.FetchUserAccessLevels(2, 1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveUserInsertsThenUpdatesAndDeleteUserRemoves()
        Dim objSQL = NewSQL()
        Dim objEncDec As New clsEncDec
        ' SaveUser takes the password already encrypted. For a new name it inserts a row with
        ' level 1 and access level 4.
        Assert.True(objSQL.SaveUser("tester1", objEncDec.Encrypt("first"), 1, 4))
        Dim drUser = objSQL.ValidateUser("tester1").Tables(0).Rows(0)
        Assert.Equal("first", objEncDec.Decrypt(drUser("password").ToString))
        Assert.EndsWith("4", drUser("MeterAccessDesc").ToString)

        ' Saving the same name again updates the row: new password, level 2, access level 3. After
        ' both saves the user still has exactly one options row.
        Assert.True(objSQL.SaveUser("tester1", objEncDec.Encrypt("second"), 2, 3))
        drUser = objSQL.ValidateUser("tester1").Tables(0).Rows(0)
        Assert.Equal("second", objEncDec.Decrypt(drUser("password").ToString))
        Assert.Equal(2, CInt(drUser("user level id")))
        Assert.Equal(1, objSQL.FetchUserOptions("tester1").Tables(0).Rows.Count)

        Assert.True(objSQL.DeleteUser("tester1"))
        Assert.Equal(0, objSQL.ValidateUser("tester1").Tables(0).Rows.Count)
        ' Deleting a name that is already gone still returns True.
        Assert.True(objSQL.DeleteUser("tester1"))
    End Sub

#End Region

#Region "Options and window positions"

    <Fact>
    Public Sub FetchUserOptionsGivesTheSeedRowAndNoRowForAnUnknownUser()
        Dim objSQL = NewSQL()
        ' These values come from the seed row for operator in database/MU_NET.sql.
        Dim drOptions = objSQL.FetchUserOptions("operator").Tables(0).Rows(0)
        Assert.Equal("ABCD123", drOptions("Flag Password"))
        Assert.Equal(99, CInt(drOptions("Baud Rate")))
        Assert.True(CBool(drOptions("InfoTips")))
        Assert.Equal(-31, CInt(drOptions("Infotip Back Colour")))
        Assert.Equal(0, objSQL.FetchUserOptions("nobody").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveUserOptionsIsSeenByFetchUserOptions()
        Dim objSQL = NewSQL()
        ' Options are saved for tester2, a name with no user row. The arguments map in order onto
        ' the columns checked below, and SaveUserOptions followed by FetchUserOptions gives back
        ' each value that was written.
        Assert.True(objSQL.SaveUserOptions("tester2", True, False, 1, -16776961, -1, 3, 9600, "PW12345", 100, True, "dd/mm/yyyy", "hh:nn:ss", False))
        Dim drOptions = objSQL.FetchUserOptions("tester2").Tables(0).Rows(0)
        Assert.True(CBool(drOptions("Always On Top")))
        Assert.False(CBool(drOptions("InfoTips")))
        Assert.Equal(1, CShort(drOptions("Infotip Style")))
        Assert.Equal(-16776961, CInt(drOptions("Infotip Fore Colour")))
        Assert.Equal(3, CShort(drOptions("COMM Port")))
        Assert.Equal(9600, CShort(drOptions("Baud Rate")))
        Assert.Equal("PW12345", drOptions("Flag Password"))
        Assert.Equal(100, CInt(drOptions("Sign On Delay")))
        Assert.False(CBool(drOptions("Sticky Window Position")))
    End Sub

    <Fact>
    Public Sub FormValuesAreReadAndWritten()
        Dim objSQL = NewSQL()
        ' Seed window positions and paths for admin; an unknown user gives no row.
        Dim drValues = objSQL.FetchFormValues("admin").Tables(0).Rows(0)
        Assert.Equal(100, CInt(drValues("main left")))
        Assert.Equal("C:\MUT\cbm", drValues("cbm path"))
        Assert.Equal(0, objSQL.FetchFormValues("nobody").Tables(0).Rows.Count)

        ' Passing Nothing for the muc path reads back as an empty string, not DBNull.
        Assert.True(objSQL.SaveFormValues("tester3", 1, 2, 3, 4, 5, 6, "cbm", Nothing, "a.cbm"))
        drValues = objSQL.FetchFormValues("tester3").Tables(0).Rows(0)
        Assert.Equal({1, 2, 3, 4, 5, 6}, {"main top", "main left", "io top", "io left", "object top", "object left"}.Select(Function(s) CInt(drValues(s))))
        Assert.Equal("", drValues("muc path"))
        Assert.Equal("a.cbm", drValues("Recent Files"))
    End Sub

#End Region

#Region "Languages and texts"

    <Fact>
    Public Sub LanguagesAndTheUsersLanguage()
        Dim objSQL = NewSQL()
        ' FetchLanguages lists the two seed locales in this order, and operator's saved language
        ' is de-DE.
        Assert.Equal({"en-GB", "de-DE"}, objSQL.FetchLanguages().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Locale").ToString))
        Assert.Equal("de-DE", objSQL.FetchUserLanguage("operator").Tables(0).Rows(0)("Locale"))
        Assert.Equal(0, objSQL.FetchUserLanguage("nobody").Tables(0).Rows.Count)

        Assert.True(objSQL.SaveUser("tester4", "x", 1, 4))
        ' Language id 2 gives the de-DE locale here, the second entry of FetchLanguages.
        Assert.True(objSQL.SaveUserLanguage("tester4", 2))
        Assert.Equal("de-DE", objSQL.FetchUserLanguage("tester4").Tables(0).Rows(0)("Locale"))
        Assert.True(objSQL.DeleteUser("tester4"))
    End Sub

    <Fact>
    Public Sub PageAndItemTextsFollowTheLocale()
        Dim objSQL = NewSQL()
        ' GetPageLanguageText gives every text of one page in one locale, looked up by
        ' IdentifierID; an unknown page gives no rows.
        Dim dtPage = objSQL.GetPageLanguageText("ucManageUsers", "de-DE").Tables(0)
        Assert.Equal("Benutzername:", dtPage.Select("IdentifierID = 'lblGuiUsername'")(0)("DisplayText"))
        Assert.Equal("Username:", objSQL.GetPageLanguageText("ucManageUsers", "en-GB").Tables(0).Select("IdentifierID = 'lblGuiUsername'")(0)("DisplayText"))
        Assert.Equal(0, objSQL.GetPageLanguageText("ucNothing", "en-GB").Tables(0).Rows.Count)

        ' GetItemLanguageText takes a page, a locale and one item. A locale with no texts (fr-FR)
        ' gives no rows, not an English fallback.
        Assert.Equal("Schließen", objSQL.GetItemLanguageText("ucBase", "de-DE", "tsbClose").Tables(0).Rows(0)("DisplayText"))
        Assert.Equal("Save Changes?", objSQL.GetItemLanguageText("msgsavechanges", "en-GB", "information").Tables(0).Rows(0)("DisplayText"))
        Assert.Equal(0, objSQL.GetItemLanguageText("ucBase", "fr-FR", "tsbClose").Tables(0).Rows.Count)
        Assert.Equal("Schema-ID", objSQL.GetAttribItemLanguageText("attItems", "de-DE", "Scheme ID").Tables(0).Rows(0)("DisplayText"))
    End Sub

    <Fact>
    Public Sub UpdateLangIsSeenByGetItemLanguageText()
        Dim objSQL = NewSQL()
        ' Two UpdateLang calls for the same page, item and language leave a single row that holds
        ' the later text, so the second call overwrites rather than adds.
        Assert.True(objSQL.UpdateLang("ucTest", "lblTest", 2, "Erster"))
        Assert.True(objSQL.UpdateLang("ucTest", "lblTest", 2, "Zweiter"))
        Dim dtText = objSQL.GetItemLanguageText("ucTest", "de-DE", "lblTest").Tables(0)
        Assert.Equal(1, dtText.Rows.Count)
        Assert.Equal("Zweiter", dtText.Rows(0)("DisplayText"))
    End Sub

    <Fact>
    Public Sub CategoryAndAttributeTranslations()
        Dim objSQL = NewSQL()
        ' Translations are keyed by English category name; a locale with none gives an empty
        ' table.
        Dim dtCategories = objSQL.FetchCategoryTranslation("de-DE").Tables(0)
        Assert.Equal("Konfigurationsoptionen", dtCategories.Select("EngCatName = 'Config Options'")(0)("Translation"))
        Assert.Equal(0, objSQL.FetchCategoryTranslation("fr-FR").Tables(0).Rows.Count)
        Assert.Equal("Schema-ID", objSQL.FetchAttributeTranslation("de-DE", "Scheme ID").Tables(0).Rows(0)("Translation"))
        Assert.Equal(0, objSQL.FetchAttributeTranslation("de-DE", "No Such Attribute").Tables(0).Rows.Count)
    End Sub

#End Region

#Region "Meter definitions"

    ''' <summary>
    ''' The sign-on of the seed meter; ScreenBaseTests expects the same value after a full download.
    ''' </summary>
    Private Const SIGNON As String = "SxM4x0x.B01"

    <Fact>
    Public Sub ConfigBytesAddressesForAKnownAndAnUnknownSignOn()
        Dim objSQL = NewSQL()
        ' The outputs are ByRef. blnRLC starts True, so the False asserted below proves the call
        ' wrote it.
        Dim strHW As String = "", strSW As String = "", blnRLC As Boolean = True, intHWLen, intSWLen As Integer
        Assert.True(objSQL.GetConfigBytesAddressInfo(SIGNON, strHW, strSW, blnRLC, intHWLen, intSWLen))
        Assert.Equal({"0100", "0102"}, {strHW, strSW})
        Assert.False(blnRLC)
        Assert.Equal({2, 2}, {intHWLen, intSWLen})

        ' An unknown sign-on returns False. The two address methods put different CurrentError
        ' texts, and both texts are pinned exactly.
        Assert.False(objSQL.GetConfigBytesAddressInfo("XYZ", strHW, strSW, blnRLC, intHWLen, intSWLen))
        Assert.Equal("msgUnknownSignOn,Unknown SignOn,XYZ : CONFIG200: GetConfigBytesAddressInfo", objSQL.CurrentError)

        Assert.True(objSQL.GetConfigBytesAddress(SIGNON, strHW, strSW))
        Assert.Equal("0100", strHW)
        Assert.False(objSQL.GetConfigBytesAddress("XYZ", strHW, strSW))
        Assert.Equal("CONFIG200:GetConfigBytesAddress:", objSQL.CurrentError)
    End Sub

    <Fact>
    Public Sub HardwareAndSoftwareVariantsAndCrossReference()
        Dim objSQL = NewSQL()
        ' There is one row per minor hardware version. Joining the core version with the
        ' concatenated minor versions gives "SIM4-AB", which is the key GetCrossReference looks
        ' up.
        Dim dtHW = objSQL.MeterOptionsGetMeterHWVariants(SIGNON, "0541").Tables(0)
        Assert.Equal(1, CInt(dtHW.Rows(0)("Meter Family ID")))
        Assert.Equal(5, CInt(dtHW.Rows(0)("Core H/W OptionId")))
        Assert.False(CBool(dtHW.Rows(0)("NPREnabled")))
        Dim strHardware = dtHW.Rows(0)("Core H/W Version").ToString & "-" & String.Concat(dtHW.Rows.Cast(Of DataRow).Select(Function(r) r("Minor H/W Version").ToString))
        Assert.Equal("SIM4-AB", strHardware)
        ' Another hardware code for the same sign-on matches no variant rows.
        Assert.Equal(0, objSQL.MeterOptionsGetMeterHWVariants(SIGNON, "0542").Tables(0).Rows.Count)

        Assert.Equal({"Maximum Demand", "kVArh"}, objSQL.MeterOptionsGetMeterSWVariants(SIGNON, "0003").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("S/W Description").ToString))
        Assert.Equal({"SIM4 twin-relay"}, FirstColumn(objSQL.GetCrossReference(strHardware)))
        Assert.Empty(FirstColumn(objSQL.GetCrossReference("X-Y")))
    End Sub

    <Fact>
    Public Sub GetAttributesGivesCategoriesInOrderWithTheirAttributes()
        Dim objSQL = NewSQL()
        ' There is one row per attribute, each carrying its category. Distinct keeps the order of
        ' first appearance, so the assertion checks the category order as well as the set.
        Dim colRows = objSQL.GetAttributes(5, 1, "0541", "0003", False, True, "0541").Tables(0).Rows.Cast(Of DataRow).ToList
        Assert.Equal({"Config Options", "System Options", "Energy Registration", "Maximum Demand", "Displays", "Security", "Daylight Saving"},
                     colRows.Select(Function(r) r("Category Name").ToString).Distinct)
        Dim drDST = colRows.Single(Function(r) r("Attribute").ToString = "DISABLE_DAYLIGHT_SAVING")
        Assert.Equal("0700", drDST("Address"))
        Assert.Equal(1, CLng(drDST("Bit Mask")))
        Assert.Equal(-1, CLng(colRows.Single(Function(r) r("Attribute").ToString = "Scheme ID")("Bit Mask")))
        Assert.False(CBool(colRows.Single(Function(r) r("Attribute").ToString = "Backlight Timeout")("Supported Under Current HW")))
        ' ALR2_SetSchemeID sits at address 0204, the same address as the METERALR2 row returned by
        ' GetMiscAttributes.
        Assert.Contains(colRows, Function(r) r("Attribute").ToString = "ALR2_SetSchemeID" AndAlso r("Address").ToString = "0204")
        Assert.True(colRows.All(Function(r) r("Alias").ToString <> ""))

        ' With "0000" in place of "0003", the Maximum Demand rows are flagged as unsupported under
        ' the current software. A second argument of 2 gives no attributes at all.
        Assert.False(CBool(objSQL.GetAttributes(5, 1, "0541", "0000", True, True, "0541").Tables(0).Select("[Category Name] = 'Maximum Demand'")(0)("Supported Under Current SW")))
        Assert.Equal(0, objSQL.GetAttributes(5, 2, "0541", "0003", False, True, "0541").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub MiscAttributesAndMiscOptions()
        Dim objSQL = NewSQL()
        Dim dtMisc = objSQL.GetMiscAttributes(5, 1).Tables(0)
        ' The METERALR rows hold the access-right words that ScreenBaseTests reads through the
        ' Security category.
        Dim drALR = dtMisc.Select("Attribute = 'METERALR2'")(0)
        Assert.Equal({"0204", "0808"}, {drALR("Address").ToString, drALR("Default FRAM Value").ToString})
        For Each strName In {"METERALR1a", "METERALR4a", "Meter Refresh", "CALC CSUM", "Last Configuration Change", "Clear Billing Log", "Reset Tamper/Event Log", "Reset Load Profile", "PROGRAMMING_TAG"}
            Assert.Single(dtMisc.Select("Attribute = '" & strName & "'"))
        Next
        Assert.Equal(0, objSQL.GetMiscAttributes(5, 2).Tables(0).Rows.Count)
        ' Option 5 has two misc options, and option 6 has none.
        Assert.Equal(2, objSQL.GetMiscOptions(5).Tables(0).Rows.Count)
        Assert.Equal(0, objSQL.GetMiscOptions(6).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ChannelDescriptionsDisplayMessagesLegendsAccessLevelsAndMeterList()
        Dim objSQL = NewSQL()
        Assert.Equal({"Reactive Energy Import (kVArh)"}, FirstColumn(objSQL.GetERChannelDescriptions(3, 3)))
        Assert.Empty(FirstColumn(objSQL.GetERChannelDescriptions(1, 3)))
        Assert.Equal({"C001", "C099"}, FirstColumn(objSQL.GetDisplaysMsgs(5, 1, 3, &H541, 0, False, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1)))
        Assert.Equal({"1.8.0.255"}, FirstColumn(objSQL.GetLegendPresets("1", "1", True)))
        Assert.Equal(4, FirstColumn(objSQL.GetAccessLevelsAttributes()).Count)
        ' GetMeterList is declared as returning something other than DataSet, so it is cast; its
        ' first row is the seed meter.
        Assert.Equal(SIGNON, CType(objSQL.GetMeterList(), DataSet).Tables(0).Rows(0)("Sign On"))
    End Sub

#End Region

#Region "Logs"

    <Fact>
    Public Sub AddLoginLogIsSeenByFetchLogginLogAndAddLogDataSucceeds()
        Dim objSQL = NewSQL()
        ' AddLogData only reports success here. FetchLogginLog lists the newest login first, so
        ' row 0 is the one just added. The five-minute window allows for clock difference between
        ' the server and the test.
        Assert.True(objSQL.AddLogData("ucTest", "test entry", 1, "Admin"))
        Assert.True(objSQL.AddLoginLog("tester5"))
        Dim drNewest = objSQL.FetchLogginLog().Tables(0).Rows(0)
        Assert.Equal("tester5", drNewest("UserName"))
        Assert.True(Math.Abs((CDate(drNewest("LoginTime")) - Now).TotalMinutes) < 5)
    End Sub

#End Region

End Class
