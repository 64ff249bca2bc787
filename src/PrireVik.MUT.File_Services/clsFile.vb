Imports PrireVik.General.Encrypt_Decrypt
Imports PrireVik.MUT.Data_Services
Imports PrireVik.MUT.Meter
Imports System.IO

Public Class clsFile

#Region " Declarations "

    Public Event SetupProgressBar(ByVal intMax As Integer)

    Public Event Progress()

    Private CRLF As String = vbCrLf

    Private TAB As String = Chr(9)

    Private mstrErrorDescription As String

    Private mstrFilePath As String

    Dim marlDuplicateCheck As ArrayList
    Dim mArrDuplicateCheck(0) As String

    Private mintFRAMDataStart As Integer

    Private mintFRAMDataCount As Integer

    Private mblnIsDirty As Boolean

    Private Const AMPBrand As String = "AMP"

#End Region

#Region " Properties "

    Public ReadOnly Property ErrorDescription() As String
        Get
            Return mstrErrorDescription
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return mstrFilePath
        End Get
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return mblnIsDirty
        End Get
        Set(ByVal value As Boolean)
            mblnIsDirty = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Function OpenFile(ByVal strPath As String, ByRef objData As clsData) As Boolean

        Dim objStreamReader As StreamReader = Nothing

        Dim strData As String = ""

        Dim colData As ArrayList

        Dim objEncrypter As clsEncDec = Nothing

        Try

            RaiseEvent SetupProgressBar(150)

            colData = New ArrayList

            objEncrypter = New clsEncDec

            mstrFilePath = strPath

            If Not File.Exists(mstrFilePath) Then
                mstrErrorDescription = "The Selected File Does Not Exist"
                Return False
            End If

            objStreamReader = New StreamReader(mstrFilePath)

            If Not objStreamReader Is Nothing Then

                With objStreamReader

                    While (Not .EndOfStream)

                        'Added for AMP
                        Dim strFileExt As String = strPath.Substring(strPath.Length - 4)
                        If strFileExt = ".muc" Then
                            If objData.FileEncrypt = True Then
                                colData.Add(objEncrypter.Decrypt(.ReadToEnd))
                                StringToCollection(colData(0).ToString, colData)
                            Else
                                colData.Add(.ReadToEnd())
                                StringToCollection(colData(0).ToString, colData)
                            End If
                        ElseIf strFileExt = ".cbm" Then
                            colData.Add(.ReadLine())
                            If Not objData.ConfigMode Then
                                mstrErrorDescription = "Invalid file: " & strPath
                                Return False
                            End If
                        Else
                            mstrErrorDescription = "Invalid file: " & strPath
                            Return False
                        End If

                    End While

                    RaiseEvent Progress()

                    .DiscardBufferedData()

                    .Close()

                    .Dispose()

                    Return readData(colData, objData)

                End With

            Else
                mstrErrorDescription = "Could not open file " & mstrFilePath
                mblnIsDirty = False
            End If

        Catch ex As Exception
            mstrErrorDescription = "Error Opening File" & CRLF & ex.Message.ToString
        Finally
            If Not objStreamReader Is Nothing Then objStreamReader.Dispose()
            objStreamReader = Nothing
            objEncrypter = Nothing
        End Try

    End Function

    Public Function SaveFile(ByVal strPath As String, ByRef objData As clsData) As Boolean

        Dim objStreamWriter As StreamWriter = Nothing

        Dim objEncrypter As clsEncDec

        Dim strData As String

        Dim strCheckSum As String

        strData = ""

        strCheckSum = ""

        Try

            RaiseEvent SetupProgressBar(objData.Categories.Items.Count() * 5)

            objEncrypter = New clsEncDec

            ' The file is opened without truncating it; it is emptied only when the data is ready,
            ' so a failed save leaves the existing file as it was.
            objStreamWriter = New StreamWriter(New FileStream(strPath.Trim, FileMode.OpenOrCreate))

            If Not objStreamWriter Is Nothing Then

                With objStreamWriter

                    If writeData(objData, strData) Then
                        If objData.ConfigMode Then
                            strCheckSum = padHex(checkSum(strData), 4)
                            If strCheckSum = "0000" Then
                                mstrErrorDescription = "Error Calculating Checksum. Please Check Configuration Attributes"
                                .Dispose()
                                Return False
                            Else
                                strData = strData & CRLF & "Checksum 0x" & strCheckSum
                            End If
                        Else
                            If objData.FileEncrypt = True Then
                                strData = objEncrypter.Encrypt(strData)
                            Else
                                strData = strData
                            End If
                        End If

                        RaiseEvent Progress()

                        .BaseStream.SetLength(0)

                        .Write(strData)

                        .Flush()

                        .Close()

                        mstrFilePath = strPath

                        RaiseEvent Progress()

                    Else
                        mstrErrorDescription = "Error writing file " & strPath
                        Return False
                    End If

                End With

            Else
                mstrErrorDescription = "Error writing file " & strPath
                Return False
            End If

            mblnIsDirty = False

            Return True

        Catch ex As Exception
            mstrErrorDescription = "Internal error"
            Console.WriteLine("SaveFile: " & ex.Message.ToString)
        Finally
            If Not objStreamWriter Is Nothing Then objStreamWriter.Dispose()
            objStreamWriter = Nothing
            objEncrypter = Nothing
        End Try

    End Function

#End Region

#Region " Private Methods "

    Private Function removeCrlf(ByVal strData As String) As String

        Try
            Dim strCr As String = Chr(13)

            Dim strLf As String = Chr(10)

            strData = strData.Replace(strCr, "")

            strData = strData.Replace(strLf, "")

            Return strData

        Catch ex As Exception
            Console.WriteLine(ex.Message.ToString)
            Return strData
        End Try

    End Function

    Private Function Chr(ByVal lngValue As Long) As String
        Try
            Return Convert.ToChar(lngValue)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function padHex(ByVal strValue As String, ByVal intNumChars As Integer) As String

        padHex = padHex(CLng(strValue), intNumChars)

    End Function

    Private Function padHex(ByVal lngValue As Long, ByVal intNumChars As Integer) As String

        Dim intIndex As Integer

        Dim strPad As String = ""

        Try
            For intIndex = 1 To intNumChars
                strPad = strPad & "0"
            Next

            padHex = strPad & lngValue.ToString("X")

            padHex = padHex.Substring(padHex.Length - intNumChars)

            Return padHex

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function Replace(ByVal strValue As String, ByVal strFind As String, ByVal strReplace As String) As String

        Dim strLeft As String = ""

        Dim strRight As String = ""

        Try
            While strValue.Contains(strFind)
                strLeft = strValue.Substring(0, strValue.IndexOf(strFind))

                strRight = strValue.Substring(strValue.IndexOf(strFind) + strFind.Length)

                strValue = strLeft & strReplace & strRight
            End While

            Return strValue

        Catch ex As Exception
            Return strValue
        End Try

    End Function

    Private Function readData(ByVal colData As ArrayList, _
                              ByRef objData As clsData) As Boolean

        Dim strRawSignon As String = ""

        Dim intIndex As Integer

        Dim blnRLCType As Boolean = False

        Dim strLGSignon As String = ""

        Dim strHWBytes As String

        Dim strSWBytes As String

        Dim strHWBytesAddress As String = ""

        Dim strSWBytesAddress As String = ""

        Dim strALR1 As String = ""

        Dim strALR2 As String = ""

        Dim strALR3 As String = ""

        Dim strALR4 As String = ""

        Dim blnMiscOptions As Boolean

        Dim blnAttributeBlock As Boolean

        Dim blnData As Boolean

        Dim blnAttributes As Boolean

        Dim objCategory As clsCategory

        Dim intHWByteLen As Integer = 0

        Dim intSWByteLen As Integer = 0

        Dim strFRAMData As String = ""

        Try

            objCategory = New clsCategory

            If colData(0).ToString = ";Meter_Utility_NET" Or _
            colData(0).ToString = ";Meter_Utility_NET - Config file" Or _
            colData(0).ToString = ";Meter Utility 2003" Or _
            colData(0).ToString = ";Meter Utility 2003 - Config file" Then
                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Invalid file: '" & mstrFilePath & "'"
                Return False
            End If

            If colData(2).ToString.Contains(";CoreMeterId: ") Then

                objData.Meter.CoreMeterID(False) = CInt(colData(2).ToString.Substring(14))

                RaiseEvent Progress()

            Else
                mstrErrorDescription = "Unable to locate the MeterId in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(3).ToString.Contains(";MeterFamilyID: ") Then

                objData.Meter.MeterFamilyID(False) = CInt(colData(3).ToString.Substring(15))

                RaiseEvent Progress()

            Else
                mstrErrorDescription = "Unable to locate the MeterFamilyId in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(4).ToString.Contains(";SignOn: ") Then

                strRawSignon = colData(4).ToString.Substring(9)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the SignOn in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(5).ToString.Contains(";HWBytes: ") Then

                strHWBytes = colData(5).ToString.Substring(10)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the Hardware Configuration in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(6).ToString.Contains(";SWBytes: ") Then

                strSWBytes = colData(6).ToString.Substring(10)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the Software Configuration in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(7).ToString.Contains(";ALR1Bytes: ") Then

                strALR1 = colData(7).ToString.Substring(12)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the ALR1 Configuration in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(8).ToString.Contains(";ALR2Bytes: ") Then

                strALR2 = colData(8).ToString.Substring(12)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the ALR2 Configuration in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(9).ToString.Contains(";ALR3Bytes: ") Then

                strALR3 = colData(9).ToString.Substring(12)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the ALR3 Configuration in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If colData(10).ToString.Contains(";ALR4Bytes: ") Then

                strALR4 = colData(10).ToString.Substring(12)

                RaiseEvent Progress()
            Else
                mstrErrorDescription = "Unable to locate the ALR4 Configuration in the file: '" & mstrFilePath & "'" & CRLF & "This file may be corrupt"
                Return False
            End If

            If Not strRawSignon.Contains("x") Then
                strLGSignon = removeCrlf(strRawSignon.Substring(5))
            Else
                strLGSignon = strRawSignon
            End If

            If strRawSignon.IndexOf(AMPBrand) > 0 Then
                objData.Meter.MeterLG_Type = False
            Else
                objData.Meter.MeterLG_Type = True
                If Not strLGSignon.Contains("x") Then
                    strLGSignon = strLGSignon.Remove(1, 1).Insert(1, "x").Remove(4, 1).Insert(4, "x").Remove(6, 1).Insert(6, "x")
                End If
                Console.WriteLine("ReadData:" & strLGSignon)
            End If

            If Not objData.SQL.GetConfigBytesAddressInfo(strLGSignon, strHWBytesAddress, strSWBytesAddress, blnRLCType, intHWByteLen, intSWByteLen) Then
                mstrErrorDescription = objData.SQL.CurrentError
                Return False
            End If

            objData.Meter.MeterRLCType() = blnRLCType

            objData.Meter.MeterHWByteLen() = intHWByteLen
            objData.Meter.MeterSWByteLen() = intSWByteLen

            'Can have duplicate Sign On's across meter families so we need the RLC
            objData.Meter.MeterRawSignon() = strRawSignon

            If objData.Meter.RefreshMeterInfo(strLGSignon, strHWBytes, strSWBytes, False) And _
                objData.Categories.RefreshAttributes(objData.Meter.ConfigAttributes) And _
                objData.Categories.RefreshMiscAttributes() Then

                objData.Categories.BuildAttributeCrossReference()

                RaiseEvent Progress()

            Else
                mstrErrorDescription = "Unable to Find This Meter SignOn And/Or Hardware Bytes In The Database."
                Return False
            End If

            If objData.MiscAttributes.Exists("METERALR1") Then
                If objData.MiscAttributes.Exists("METERALR1a") Then
                    objData.MiscAttributes.Item("METERALR1").FRAMValue() = strALR1.Substring(0, objData.MiscAttributes.Item("METERALR1").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR1").Value() = "Enabled"
                    objData.MiscAttributes.Item("METERALR1a").FRAMValue() = strALR1.Substring(objData.MiscAttributes.Item("METERALR1").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR1a").Value() = "Enabled"
                Else
                    objData.MiscAttributes.Item("METERALR1").FRAMValue() = strALR1
                    objData.MiscAttributes.Item("METERALR1").Value() = "Enabled"
                End If
            End If

            If objData.MiscAttributes.Exists("METERALR2") Then
                If objData.MiscAttributes.Exists("METERALR2a") Then
                    objData.MiscAttributes.Item("METERALR2").FRAMValue() = strALR2.Substring(0, objData.MiscAttributes.Item("METERALR2").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR2").Value() = "Enabled"
                    objData.MiscAttributes.Item("METERALR2a").FRAMValue() = strALR2.Substring(objData.MiscAttributes.Item("METERALR2").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR2a").Value() = "Enabled"
                Else
                    objData.MiscAttributes.Item("METERALR2").FRAMValue() = strALR2
                    objData.MiscAttributes.Item("METERALR2").Value() = "Enabled"
                End If
            End If

            If objData.MiscAttributes.Exists("METERALR3") Then
                If objData.MiscAttributes.Exists("METERALR3a") Then
                    objData.MiscAttributes.Item("METERALR3").FRAMValue() = strALR3.Substring(0, objData.MiscAttributes.Item("METERALR3").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR3").Value() = "Enabled"
                    objData.MiscAttributes.Item("METERALR3a").FRAMValue() = strALR3.Substring(objData.MiscAttributes.Item("METERALR3").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR3a").Value() = "Enabled"
                Else
                    objData.MiscAttributes.Item("METERALR3").FRAMValue() = strALR3
                    objData.MiscAttributes.Item("METERALR3").Value() = "Enabled"
                End If
            End If

            If objData.MiscAttributes.Exists("METERALR4") Then
                If objData.MiscAttributes.Exists("METERALR4a") Then
                    objData.MiscAttributes.Item("METERALR4").FRAMValue() = strALR4.Substring(0, objData.MiscAttributes.Item("METERALR4").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR4").Value() = "Enabled"
                    objData.MiscAttributes.Item("METERALR4a").FRAMValue() = strALR4.Substring(objData.MiscAttributes.Item("METERALR4").Detail.Length * 2)
                    objData.MiscAttributes.Item("METERALR4a").Value() = "Enabled"
                Else
                    objData.MiscAttributes.Item("METERALR4").FRAMValue() = strALR4
                    objData.MiscAttributes.Item("METERALR4").Value() = "Enabled"
                End If
            End If


            For intIndex = 7 To colData.Count - 1

                Console.WriteLine("ReadData(" & colData(intIndex).ToString & ")")

                RaiseEvent Progress()

                If colData(intIndex).ToString.Contains(";BeginCategory") Then
                    If objData.Categories.Exists(colData(intIndex).ToString.Substring(15)) Then
                        objCategory = objData.Categories.Item(colData(intIndex).ToString.Substring(15).Trim)
                        'Initialise the Energy Channels
                        'The status of the energy channels are determined whilst reading the attributes
                        objCategory.EnergyChannelsStatus = 0
                        objCategory.EnergyChannel1 = 0
                        objCategory.EnergyChannel2 = 0
                        objCategory.EnergyChannel3 = 0
                        objCategory.EnergyChannel4 = 0
                        objCategory.EnergyChannel5 = 0
                        objCategory.EnergyChannel6 = 0
                        objCategory.EnergyChannel7 = 0
                        objCategory.EnergyChannel8 = 0
                        objCategory.EnergyChannel9 = 0
                        objCategory.EnergyChannel10 = 0
                        mintFRAMDataStart = 1
                        mintFRAMDataCount = 1
                    Else
                        If colData(intIndex).ToString.Substring(15).Trim = "Misc. Options" Then
                            blnMiscOptions = True
                        Else
                            While Not colData(intIndex).ToString.Contains(";EndCategory") And intIndex < colData.Count()
                                intIndex += 1
                            End While
                        End If
                    End If
                End If

                If colData(intIndex).ToString.Contains("EndAttributes") Then
                    blnAttributes = False
                End If

                If colData(intIndex).ToString.Contains("EndData") Then
                    blnData = False
                End If

                If colData(intIndex).ToString.Contains("EndAttributeBlock") Then
                    blnAttributeBlock = False
                End If

                If blnAttributes Then
                    If blnMiscOptions Then
                        If Not addMiscAttribute(colData(intIndex).ToString, objData.MiscAttributes) Then
                            Return False
                        End If
                    Else
                        If Not addAttribute(colData(intIndex).ToString, objCategory) Then
                            Return False
                        End If
                    End If
                End If

                If blnData Then

                    RaiseEvent Progress()

                    If blnMiscOptions Then
                        addMiscOptionsFRAMData(colData(intIndex).ToString, objData.MiscAttributes)
                    Else
                        If blnAttributeBlock Then
                            If strFRAMData = "" Then
                                strFRAMData = colData(intIndex).ToString
                            Else
                                strFRAMData += colData(intIndex).ToString.Substring(colData(intIndex).ToString.Length - 2)
                            End If
                        Else
                            If Not colData(intIndex).ToString.Trim = ";BeginAttributeBlock" Then
                                If strFRAMData = "" Then
                                    strFRAMData = colData(intIndex).ToString
                                End If
                                addFRAMData(strFRAMData, objCategory)
                                strFRAMData = ""
                            End If
                        End If
                    End If

                End If

                If colData(intIndex).ToString.Contains("BeginAttributes") Then
                    blnAttributes = True
                End If


                If colData(intIndex).ToString.Contains("BeginData") Then
                    blnData = True
                End If

                If colData(intIndex).ToString.Contains("BeginAttributeBlock") Then
                    blnAttributeBlock = True
                End If

            Next

            Return True

        Catch ex As Exception
            Console.WriteLine("ReadData:" & ex.Message)
            mstrErrorDescription = "readData Internal error"
        Finally
            objCategory = Nothing
        End Try

        Return False

    End Function

    Private Sub ValidateEnergyChannels(ByRef objAttribute As clsAttribute, ByRef objCategory As clsCategory)
        Dim blnCh1 As Boolean = False
        Dim blnCh10 As Boolean
        Dim blnCh2 As Boolean = False
        Dim blnCh3 As Boolean = False
        Dim blnCh4 As Boolean = False
        Dim blnCh5 As Boolean = False
        Dim blnCh6 As Boolean = False
        Dim blnCh7 As Boolean = False
        Dim blnCh8 As Boolean = False
        Dim blnCh9 As Boolean = False
        blnCh10 = False
        Dim intIndex As Integer = 0

        Console.WriteLine("ClsFile:ValidateEnergyChannels:" & objAttribute.AliasName & ":" & objAttribute.Value & ":" & objAttribute.FRAMValue)

        Select Case True
            Case objAttribute.AliasName.IndexOf("H1") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel1 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh1 = True
                        objCategory.EnergyChannel1 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H2") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel2 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh2 = True
                        objCategory.EnergyChannel2 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H3") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel3 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh3 = True
                        objCategory.EnergyChannel3 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H4") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel4 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh4 = True
                        objCategory.EnergyChannel4 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H5") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel5 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh5 = True
                        objCategory.EnergyChannel5 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H6") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel6 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh6 = True
                        objCategory.EnergyChannel6 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H7") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel7 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh7 = True
                        objCategory.EnergyChannel7 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H8") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel8 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh8 = True
                        objCategory.EnergyChannel8 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("H9") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel9 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh9 = True
                        objCategory.EnergyChannel9 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
            Case objAttribute.AliasName.IndexOf("h10") > 0 And objAttribute.AliasName.IndexOf("Ignore") <= 0 And objAttribute.AliasName.IndexOf("Energy Type") <= 0 And objAttribute.AliasName.IndexOf("LED") <= 0
                If objCategory.EnergyChannel10 = 0 Then
                    If objAttribute.Value = "Enabled" Then
                        blnCh10 = True
                        objCategory.EnergyChannel10 = CLng("&H" & objAttribute.FRAMValue)
                    End If
                Else
                    Exit Select
                End If
        End Select

        If blnCh1 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H1
        End If

        If blnCh2 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H2
        End If

        If blnCh3 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H4
        End If

        If blnCh4 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H8
        End If

        If blnCh5 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H10
        End If

        If blnCh6 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H20
        End If

        If blnCh7 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H40
        End If

        If blnCh8 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H80
        End If

        If blnCh9 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H100
        End If

        If blnCh10 Then
            objCategory.EnergyChannelsStatus = objCategory.EnergyChannelsStatus Or &H200
        End If

        Console.WriteLine("clsCommunications:ValidateEnergyChannels:" & objCategory.EnergyChannelsStatus)

    End Sub

    Private Function addAttribute(ByVal strData As String, ByRef objCategory As clsCategory) As Boolean

        Static strLastAddress As String

        Dim intOffset As Integer

        Dim strName As String

        Dim strValue As String

        Try

            If strData.Length <= 1 Then
                Return True
            End If

            intOffset = 1

            Do
                intOffset += 1
            Loop Until Not (strData.Substring(intOffset - 1, 1) = " " Or strData.Substring(intOffset - 1) = TAB)

            strValue = strData.Substring(intOffset - 1)

            RaiseEvent Progress()

            intOffset = strValue.IndexOf(":") + 1

            strName = strValue.Substring(1, intOffset - 2).Trim

            strValue = strValue.Substring(intOffset).Trim

            If objCategory.Attributes.Exists(strName) Then

                With objCategory.Attributes.Item(strName)

                    Console.WriteLine("clsFileAddAttributeName:" & objCategory.Attributes.Item(strName.Trim).Name)

                    If strName = .Name Then
                        If strLastAddress = .Detail.Address Then
                            mintFRAMDataStart = 1
                            mintFRAMDataCount += 1
                        End If
                        strLastAddress = .Detail.Address

                        .Value() = strValue
                        If .Value = "Not Used" Then
                            Console.WriteLine("ClsFile:AddAttribute:Name:" & .Name & ":Value:" & .Value & ":ConfigureData:" & .Detail.ConfigureData)
                            .Detail.ConfigureData = False
                        End If
                        If .Name.ToLower = "access password" Or .Name.ToLower = "access password 1" Or .Name.ToLower = "access password 2" Then
                            If .Value.Trim.Length > 0 Then
                                System.Console.WriteLine("*************** Access Password *************")
                                Console.WriteLine("ClsFile:AddAttribute:Name:" & .Name & ":Value:" & "********" & ":ConfigureData:" & .Detail.ConfigureData)
                                .Detail.ConfigureData = True
                                Console.WriteLine("ClsFile:AddAttribute:Name:" & .Name & ":Value:" & "********" & ":ConfigureData:" & .Detail.ConfigureData)
                                System.Console.WriteLine("*************** Access Password *************")
                            End If
                        End If
                    End If

                End With

            End If

            Return True

        Catch ex As Exception

            mstrErrorDescription = "AddAttribute:" & ex.Message

        Finally

        End Try

    End Function

    Private Function addMiscAttribute(ByVal strData As String, _
                                      ByRef objMiscAttribute As clsAttributes) As Boolean

        Dim intOffset As Integer

        Dim strName As String

        Dim strValue As String

        Try

            intOffset = 1

            Do
                intOffset += 1
            Loop Until Not (strData.Substring(intOffset - 1, 1) = " " Or strData.Substring(intOffset - 1, 1) = TAB)

            strValue = strData.Substring(intOffset - 1)

            intOffset = strValue.IndexOf(":") + 1

            strName = strValue.Substring(0, intOffset - 1)

            strValue = strValue.Substring(intOffset).Trim

            If objMiscAttribute.Exists(strName) Then
                objMiscAttribute.Item(strName).Value() = strValue
            End If

            Return True

        Catch ex As Exception

            mstrErrorDescription = "AddMiscAttribute:" & ex.Message
            Console.WriteLine("AddMiscAttribute: " & ex.Message.ToString)

        End Try

    End Function

    Private Function writeData(ByRef objData As clsData, _
                                ByRef strData As String) As Boolean

        Dim blnConfigMode As Boolean

        Dim intIndex As Integer

        Dim intValueIndex As Integer

        Dim intAttributeCount As Integer

        Dim intValueCount As Integer

        Dim lngAddress As Long

        Dim strFRAMText As String

        Try

            With objData

                blnConfigMode = .ConfigMode

                strData = ";Meter_Utility_NET"

                If blnConfigMode Then
                    strData = strData & " - Config file"
                End If

                strData = strData & CRLF

                strData = strData & ";DateTime: " & My.Computer.Clock.LocalTime.ToShortDateString & " " _
                                                & My.Computer.Clock.LocalTime.ToShortTimeString & CRLF

                strData = strData & ";CoreMeterId: " & .Meter.CoreMeterID(False) & CRLF

                strData = strData & ";MeterFamilyID: " & .Meter.MeterFamilyID(False) & CRLF

                strData = strData & ";SignOn: " & .Meter.MeterRawSignon & CRLF

                strData = strData & ";HWBytes: " & .Meter.HWBytes(False) & CRLF

                strData = strData & ";SWBytes: " & .Meter.SWBytes(False) & CRLF

                If .MiscAttributes.Exists("METERALR1") Then
                    If .MiscAttributes.Exists("METERALR1a") Then
                        strData = strData & ";ALR1Bytes: " & .MiscAttributes.Item("METERALR1").FRAMValue & .MiscAttributes.Item("METERALR1a").FRAMValue & CRLF
                    Else
                        strData = strData & ";ALR1Bytes: " & .MiscAttributes.Item("METERALR1").FRAMValue & CRLF
                    End If
                Else
                    strData = strData & ";ALR1Bytes: 00000000" & CRLF
                End If

                If .MiscAttributes.Exists("METERALR2") Then
                    If .MiscAttributes.Exists("METERALR2a") Then
                        strData = strData & ";ALR2Bytes: " & .MiscAttributes.Item("METERALR2").FRAMValue & .MiscAttributes.Item("METERALR2a").FRAMValue & CRLF
                    Else
                        strData = strData & ";ALR2Bytes: " & .MiscAttributes.Item("METERALR2").FRAMValue & CRLF
                    End If
                Else
                    strData = strData & ";ALR2Bytes: 00000000" & CRLF
                End If

                If .MiscAttributes.Exists("METERALR3") Then
                    If .MiscAttributes.Exists("METERALR3a") Then
                        strData = strData & ";ALR3Bytes: " & .MiscAttributes.Item("METERALR3").FRAMValue & .MiscAttributes.Item("METERALR3a").FRAMValue & CRLF
                    Else
                        strData = strData & ";ALR3Bytes: " & .MiscAttributes.Item("METERALR3").FRAMValue & CRLF
                    End If
                Else
                    strData = strData & ";ALR3Bytes: 00000000" & CRLF
                End If

                If .MiscAttributes.Exists("METERALR4") Then
                    If .MiscAttributes.Exists("METERALR4a") Then
                        strData = strData & ";ALR4Bytes: " & .MiscAttributes.Item("METERALR4").FRAMValue & .MiscAttributes.Item("METERALR4a").FRAMValue & CRLF
                    Else
                        strData = strData & ";ALR4Bytes: " & .MiscAttributes.Item("METERALR4").FRAMValue & CRLF
                    End If
                Else
                    strData = strData & ";ALR4Bytes: 00000000" & CRLF
                End If

                If blnConfigMode Then
                    strData = strData & CRLF & ";*** DO NOT EDIT THIS FILE BY HAND ***" & CRLF & CRLF
                End If

                With .Categories

                    For intIndex = 0 To .Count - 1

                        Console.WriteLine(.Item(intIndex).Name & ":Supported" & .Item(intIndex).Supported & ":Count:" & .Item(intIndex).Attributes.ActiveCount)

                        If .Item(intIndex).Supported And .Item(intIndex).Attributes.ActiveCount > 0 Then

                            strData = strData & ";BeginCategory " & .Item(intIndex).Name & CRLF

                            strData = strData & ";" & TAB & "BeginAttributes" & CRLF

                            For intAttributeCount = 0 To .Item(intIndex).Attributes.Count - 1

                                If Not .Item(intIndex).Attributes.Item(intAttributeCount).Value = "" _
                                And Not .Item(intIndex).Attributes.Item(intAttributeCount).FRAMValue = "" _
                                Then

                                    strData = strData & ";" & TAB & TAB & .Item(intIndex).Attributes.Item(intAttributeCount).Text & CRLF

                                    intValueCount += 1

                                End If
                            Next

                            strData = strData & ";" & TAB & "EndAttributes" & CRLF

                            strData = strData & ";" & TAB & "BeginData" & CRLF

                            marlDuplicateCheck = New ArrayList

                            For intAttributeCount = 0 To .Item(intIndex).Attributes.Count - 1

                                If Not .Item(intIndex).Attributes.Item(intAttributeCount).Value = "" _
                                And Not .Item(intIndex).Attributes.Item(intAttributeCount).FRAMValue = "" _
                                And .Item(intIndex).Attributes.Item(intAttributeCount).Detail.ConfigureData Then
                                    If Not fRAMTextDuplicated(.Item(intIndex).Attributes.Item(intAttributeCount).FRAMText) Then
                                        If blnConfigMode Then
                                            strFRAMText = .Item(intIndex).Attributes.Item(intAttributeCount).FRAMText
                                            If strFRAMText.Length > 16 Then
                                                strData = strData & ";BeginAttributeBlock" & CRLF
                                                lngAddress = CLng("&H" & strFRAMText.Substring(7, 4))
                                                For intValueIndex = 15 To strFRAMText.Length Step 2
                                                    Console.WriteLine("Byte 0x" & padHex(lngAddress, 4) & " 0x" & strFRAMText.Substring(intValueIndex - 1, 2))
                                                    strData = strData & "Byte 0x" & padHex(lngAddress, 4) & " 0x" & strFRAMText.Substring(intValueIndex - 1, 2) & CRLF
                                                    lngAddress = lngAddress + 1
                                                Next
                                                strData = strData & ";EndAttributeBlock" & CRLF
                                            Else
                                                strData = strData & strFRAMText & CRLF
                                            End If
                                        Else
                                            strData = strData & TAB & TAB & .Item(intIndex).Attributes.Item(intAttributeCount).FRAMText & CRLF
                                        End If
                                        intValueCount += 1
                                    End If
                                End If
                            Next

                            strData = strData & ";" & TAB & "EndData" & CRLF
                            strData = strData & ";EndCategory" & CRLF

                        End If

                        RaiseEvent Progress()

                    Next

                End With

                If .MiscAttributes.Exists("Meter Refresh") Then
                    strData = strData & CRLF & ";Initialise Meter" & CRLF
                    strData = strData & .MiscAttributes.Item("Meter Refresh").FRAMText() & CRLF
                End If

                If Not .ConfigMode Then

                    If .MiscAttributes.Exists("CALC CSUM") Then
                        If .MiscAttributes.Item("CALC CSUM").Detail.ConfigureData Then
                            strData = strData & CRLF & ";Calculate Check Sum" & CRLF
                            strData = strData & .MiscAttributes.Item("CALC CSUM").FRAMText & CRLF
                        End If
                    End If

                End If

            End With

            Return True

        Catch ex As Exception
            mstrErrorDescription = "Internal error"
            Console.WriteLine("WriteData: " & ex.Message.ToString)
        End Try

    End Function

    Private Sub addFRAMData(ByVal strData As String, ByVal objCategory As clsCategory)

        Dim intIndex As Integer

        Try

            strData = Replace(strData, TAB, "")

            With objCategory.Attributes

                For intIndex = 0 To .Count - 1
                    If .Item(intIndex).Detail.Address = strData.Substring(7, 4) Then
                        .Item(intIndex).FRAMValue() = strData.Substring(14)
                        If (.Item(intIndex).AliasName.IndexOf("H1") > 0 Or .Item(intIndex).AliasName.IndexOf("H2") > 0 Or .Item(intIndex).AliasName.IndexOf("H3") > 0 Or .Item(intIndex).AliasName.IndexOf("H4") > 0 Or .Item(intIndex).AliasName.IndexOf("H5") > 0 Or .Item(intIndex).AliasName.IndexOf("H6") > 0 Or .Item(intIndex).AliasName.IndexOf("H7") > 0 Or .Item(intIndex).AliasName.IndexOf("H8") > 0 Or .Item(intIndex).AliasName.IndexOf("H9") > 0 Or .Item(intIndex).AliasName.IndexOf("h10") > 0) And .Item(intIndex).AliasName.IndexOf("Ignore") <= 0 And .Item(intIndex).AliasName.IndexOf("Energy Type") <= 0 And .Item(intIndex).AliasName.IndexOf("LED") <= 0 And .Item(intIndex).Value = "Enabled" Then
                            Console.WriteLine(.Item(intIndex).AliasName)
                            ValidateEnergyChannels(objCategory.Attributes.Item(intIndex), objCategory)
                        End If
                    End If
                Next

            End With

        Catch ex As Exception
            Console.WriteLine("AddFRAMData: " & ex.Message.ToString)
        End Try

    End Sub

    Private Function addMiscOptionsFRAMData(ByVal strData As String, ByRef objMiscAttribute As clsAttributes) As Boolean

        Dim intIndex As Integer

        Try

            strData = Replace(strData, TAB, "")

            With objMiscAttribute

                For intIndex = 0 To .Count - 1
                    If .Item(intIndex).Detail.Address = strData.Substring(7, 4) Then
                        .Item(intIndex).FRAMValue() = strData.Substring(14)
                        System.Console.WriteLine(.Item(intIndex).Name)
                    End If
                Next

            End With

        Catch ex As Exception
            Console.WriteLine("addMiscOptionsFRAMData: " & ex.Message.ToString)
        End Try

    End Function

    Private Function fRAMTextDuplicated(ByVal FRAMText As String) As Boolean

        Dim intIndex As Integer

        Try
            For intIndex = 0 To marlDuplicateCheck.Count - 1
                If marlDuplicateCheck(intIndex).ToString = FRAMText Then
                    Return True
                End If
            Next
            marlDuplicateCheck.Add(FRAMText)
            Return False
        Catch ex As Exception
            Return True
        End Try

    End Function

    Private Sub StringToCollection(ByVal strSource As String, ByRef colData As ArrayList)

        Dim intIndex As Integer

        Dim intStart As Integer

        Try

            colData = New ArrayList

            intStart = 0

            For intIndex = 0 To strSource.Length - 2
                If strSource.Substring(intIndex, 2) = CRLF Then
                    Console.WriteLine("ReadFileStringToCollection:" & strSource.Substring(intStart, intIndex - intStart))
                    colData.Add(strSource.Substring(intStart, intIndex - intStart))
                    intStart = intIndex + 2
                End If
            Next

            RaiseEvent Progress()

            intStart = 0

        Catch ex As Exception
            Console.WriteLine("String to collection: " & ex.Message.ToString)
        End Try

    End Sub

    Private Function checkSum(ByVal strData As String) As Integer
        Dim colData As ArrayList
        Dim intIndex As Integer
        Dim intChkSum As Integer
        Try

            colData = New ArrayList

            Me.StringToCollection(strData, colData)

            For intIndex = 0 To colData.Count - 1
                Console.WriteLine(colData(intIndex).ToString)
                If colData(intIndex).ToString.Length > 7 Then
                    If colData(intIndex).ToString.Substring(0, 7) = "Byte 0x" Then
                        intChkSum = intChkSum + CInt("&H" & colData(intIndex).ToString.Substring(7, 4)) _
                                     + CInt("&H" & colData(intIndex).ToString.Substring(14, 2))

                        intChkSum = intChkSum And 65535
                    End If
                End If
            Next

            RaiseEvent Progress()

            Return intChkSum

        Catch ex As Exception
            Console.WriteLine("checksum " & ex.Message.ToString)
            mstrErrorDescription = "Internal error"

            Return 0
        End Try

    End Function

#End Region

End Class
