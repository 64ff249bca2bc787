Imports System.IO
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.File_Services
Imports PrireVik.MUT.Meter

''' <summary>
''' Meter files (clsFile) on the program's clsData: a loaded meter saved and opened again into a
''' new clsData, as the File menu does, and the files it refuses.
''' </summary>
<Collection("SQL")>
Public Class FileServicesTests
    Implements IDisposable

    Private ReadOnly mobjFixture As SqlServerFixture
    ''' <summary>
    ''' Each instance gets its own temp folder, which Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly mstrFolder As String = Path.Combine(Path.GetTempPath(), "mut-files-" & Guid.NewGuid().ToString("N"))

    Public Sub New(ByVal objFixture As SqlServerFixture)
        mobjFixture = objFixture
        Directory.CreateDirectory(mstrFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mstrFolder, True)
    End Sub

    Private Function LoadedData(ByVal blnConfigMode As Boolean) As clsData
        Dim objData = MeterModelTests.LoggedOnData(mobjFixture)
        ' ConfigMode is set before LoadMeter. Scheme ID is then given 7/07 so that the round trip
        ' of a changed value can be checked.
        objData.ConfigMode = blnConfigMode
        Assert.True(MeterModelTests.LoadMeter(objData, "0541", "0003"), objData.CurrentError)
        With objData.Categories("System Options").Attributes("Scheme ID")
            .Value = "7"
            .FRAMValue = "07"
        End With
        Return objData
    End Function

    ''' <summary>
    ''' Opens the file into a new, logged-on clsData as the File menu does, with a new clsCategories.
    ''' </summary>
    Private Function OpenInNewData(ByVal strPath As String, ByVal blnConfigMode As Boolean, ByVal blnFileEncrypt As Boolean, ByRef strError As String) As clsData
        ' A fresh logged-on clsData with its own categories is used, and the mode and encryption
        ' flags are set before OpenFile. On failure it returns Nothing and passes the error out
        ' through strError.
        Dim objFile As New clsFile
        Dim objData = MeterModelTests.LoggedOnData(mobjFixture)
        objData.ConfigMode = blnConfigMode
        objData.FileEncrypt = blnFileEncrypt
        objData.Categories = New clsCategories
        If objFile.OpenFile(strPath, objData) Then Return objData
        strError = objFile.ErrorDescription
        Return Nothing
    End Function

    <Fact>
    Public Sub AnEncryptedMeterFileOpensWithTheSavedValues()
        Dim strPath = Path.Combine(mstrFolder, "sim4.muc")
        Dim objData = LoadedData(False)
        objData.FileEncrypt = True
        Dim objFile As New clsFile

        Assert.True(objFile.SaveFile(strPath, objData), objFile.ErrorDescription)
        ' A plain file starts with ";Meter_Utility_NET", so its absence shows the saved text is
        ' encrypted.
        Assert.False(File.ReadAllText(strPath).Contains("Meter_Utility_NET"))

        Dim strError As String = ""
        ' The file opens only into data with FileEncrypt set to True as well.
        Dim objOpened = OpenInNewData(strPath, False, True, strError)
        Assert.True(objOpened IsNot Nothing, strError)
        Assert.Equal(MeterModelTests.RawSignOn, objOpened.Meter.MeterRawSignon)
        Assert.Equal("SIM4-AB", objOpened.Meter.Hardware)
        Assert.Equal("7", objOpened.Categories("System Options").Attributes("Scheme ID").Value)
        Assert.Equal("07", objOpened.Categories("System Options").Attributes("Scheme ID").FRAMValue)
        Assert.Equal("7FFF", objOpened.MiscAttributes("METERALR1a").FRAMValue)
    End Sub

    <Fact>
    Public Sub AConfigFileCarriesItsChecksumAndOpensOnlyInConfigMode()
        Dim strPath = Path.Combine(mstrFolder, "sim4.cbm")
        Dim objFile As New clsFile

        Assert.True(objFile.SaveFile(strPath, LoadedData(True)), objFile.ErrorDescription)
        ' Splitting with None keeps empty entries, so the checksum being the last entry means no
        ' CRLF follows it.
        Dim astrLines = File.ReadAllText(strPath).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(";Meter_Utility_NET - Config file", astrLines(0))
        ' Each data line pairs an address with its FRAMValue; Scheme ID at 0300 with FRAMValue 07
        ' gives this line.
        Assert.Contains("Byte 0x0300 0x07", astrLines)
        Assert.Equal("Checksum 0x453F", astrLines.Last())

        Dim strError As String = ""
        Dim objOpened = OpenInNewData(strPath, True, False, strError)
        Assert.True(objOpened IsNot Nothing, strError)
        Assert.Equal("7", objOpened.Categories("System Options").Attributes("Scheme ID").Value)
        Assert.Equal("07", objOpened.Categories("System Options").Attributes("Scheme ID").FRAMValue)

        ' The same config file is refused when not in config mode. This message shows the path
        ' without quotes, whereas the bad-header message below wraps it in quotes.
        Assert.Null(OpenInNewData(strPath, False, False, strError))
        Assert.Equal("Invalid file: " & strPath, strError)
    End Sub

    <Fact>
    Public Sub AMissingFileABadHeaderAndAnotherMetersFileAreRefused()
        Dim strError As String = ""
        Dim strPath = Path.Combine(mstrFolder, "sim4.muc")
        Dim objFile As New clsFile
        Assert.True(objFile.SaveFile(strPath, LoadedData(False)), objFile.ErrorDescription)
        Dim strText = File.ReadAllText(strPath)

        Assert.Null(OpenInNewData(Path.Combine(mstrFolder, "none.muc"), False, False, strError))
        Assert.Equal("The Selected File Does Not Exist", strError)

        Dim strBadHeader = Path.Combine(mstrFolder, "header.muc")
        File.WriteAllText(strBadHeader, strText.Replace(";Meter_Utility_NET", ";Some Other Tool"))
        Assert.Null(OpenInNewData(strBadHeader, False, False, strError))
        Assert.Equal("Invalid file: '" & strBadHeader & "'", strError)

        Dim strOtherMeter = Path.Combine(mstrFolder, "other.muc")
        ' Replacing the raw sign-on makes the file belong to a meter the database does not know.
        File.WriteAllText(strOtherMeter, strText.Replace(MeterModelTests.RawSignOn, "/XYZ5ABC1234.C02"))
        Assert.Null(OpenInNewData(strOtherMeter, False, False, strError))
        Assert.StartsWith("msgUnknownSignOn,Unknown SignOn,AxC1x3x.C02", strError)
    End Sub

    <Fact>
    Public Sub AFileOfAnotherTypeIsRefusedAndLeftUnlocked()
        Dim strError As String = ""
        Dim strPath = Path.Combine(mstrFolder, "sim4.txt")
        File.WriteAllText(strPath, ";Meter_Utility_NET")

        Assert.Null(OpenInNewData(strPath, False, False, strError))
        Assert.Equal("Invalid file: " & strPath, strError)
        ' Opening with FileShare.None throws if any handle on the file is still open, so success
        ' shows OpenFile let go of it.
        File.Open(strPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub AConfigFileWithNothingToConfigureLeavesTheFileSavedBefore()
        Dim strPath = Path.Combine(mstrFolder, "sim4.cbm")
        File.WriteAllText(strPath, "saved before")
        Dim objData = LoadedData(True)
        ' Every attribute Value and the Meter Refresh FRAMValue are emptied, leaving nothing to
        ' configure.
        For intCategory = 0 To objData.Categories.Count - 1
            For intAttribute = 0 To objData.Categories(intCategory).Attributes.Count - 1
                objData.Categories(intCategory).Attributes(intAttribute).Value = ""
            Next
        Next
        objData.MiscAttributes("Meter Refresh").FRAMValue = ""
        Dim objFile As New clsFile

        Assert.False(objFile.SaveFile(strPath, objData))
        Assert.Equal("Error Calculating Checksum. Please Check Configuration Attributes", objFile.ErrorDescription)
        ' SaveFile fails before touching the existing file, so its earlier contents remain.
        Assert.Equal("saved before", File.ReadAllText(strPath))
    End Sub

    <Fact>
    Public Sub MiscOptionsInAFileSetTheMiscAttributes()
        Dim strPath = Path.Combine(mstrFolder, "sim4.muc")
        Dim objFile As New clsFile
        Assert.True(objFile.SaveFile(strPath, LoadedData(False)), objFile.ErrorDescription)
        ' The appended section follows the file's own layout: an attributes line "NAME: value" and
        ' a data line "Byte address value". Opening it fills that misc attribute's Value and
        ' FRAMValue.
        File.AppendAllText(strPath, ";BeginCategory Misc. Options" & vbCrLf & ";" & vbTab & "BeginAttributes" & vbCrLf &
                           ";" & vbTab & vbTab & "PROGRAMMING_TAG: Enabled" & vbCrLf & ";" & vbTab & "EndAttributes" & vbCrLf &
                           ";" & vbTab & "BeginData" & vbCrLf & vbTab & vbTab & "Byte 0x0F05 0x07" & vbCrLf & ";" & vbTab & "EndData" & vbCrLf & ";EndCategory" & vbCrLf)

        Dim strError As String = ""
        Dim objOpened = OpenInNewData(strPath, False, False, strError)
        Assert.True(objOpened IsNot Nothing, strError)
        Assert.Equal("Enabled", objOpened.MiscAttributes("PROGRAMMING_TAG").Value)
        Assert.Equal("07", objOpened.MiscAttributes("PROGRAMMING_TAG").FRAMValue)
    End Sub

End Class
