' Holds what is known about a meter and an optional second meter used for comparison, and fills
' both from database lookups. Most properties take an optional blnCompare flag that picks between
' a primary field and its compare twin, so one object carries two meters side by side.
' RefreshMeterInfo is the only method that loads data: it parses the sign-on, queries hardware and
' software variants through the clsSQL assigned to SQL, and writes either the primary or the
' compare fields. SQL must be set before RefreshMeterInfo is called, and so must MeterLG_Type,
' because it changes both the lookup key and the cross-reference step. Failures come back as a
' False return with the text in CurrentError rather than as exceptions.
Imports PrireVik.MUT.RLC_SQL_Services
Imports PrireVik.General.Tools


Public Class clsMeterInformation
    Private CRLF As String = System.Environment.NewLine
    Private mintCoreMeterId As Int32
    Private mintMeterFamilyID As Int32
    Private mstrMeterNo As String
    Private mstrMeterSignOn As String = ""
    Private mstrHWBytes As String = ""
    Private mstrHardware As String = ""
    Private mstrHardwareDescription As String = ""
    Private mstrSWBytes As String = ""
    Private mstrSoftware As String = ""
    Private mstrSoftwareDescription As String = ""
    Private mblnUsePAForConfig As Boolean
    Private mstrManufacturer As String = ""
    Private mstrCurrentError As String = ""
    ''' <summary>
    ''' Holds one entry per software-variant description from the last primary refresh.
    ''' RefreshMeterInfo replaces it with a fresh empty collection at the start of every call,
    ''' including compare-mode calls.
    ''' </summary>
    Private mcolConfigAttributes As clsCollectionX
    Private mstrCrossReferenceHardware As String
    Private mstrCompareCrossReferenceHardware As String
    ''' <summary>
    ''' Manufacturer code for which MeterNo returns the stored design number instead of deriving it
    ''' from the sign-on.
    ''' </summary>
    Private AMPBrand As String = "AMP"
    Private mblnMeterRLCType As Boolean = False
    ''' <summary>
    ''' When True, RefreshMeterInfo masks three sign-on characters before the variant lookups and
    ''' also fetches the cross-reference hardware.
    ''' </summary>
    Private mblnMeterLG_Type As Boolean = False
    Private mintHWByteLen As Int32 = 0
    Private mintSWByteLen As Int32 = 0
    '*****************************
    'Added for Compare Meter Options process
    Private mintCompareCoreMeterId As Int32
    Private mintCompareMeterFamilyID As Int32
    Private mstrCompareManufacturer As String
    Private mstrCompareMeterNo As String
    Private mstrCompareMeterSignOn As String
    Private mstrCompareHardware As String
    Private mstrCompareHardwareDescription As String
    Private mstrCompareSWBytes As String
    Private mstrCompareHWBytes As String
    Private mstrCompareSoftware As String
    Private mstrCompareSoftwareDescription As String
    Private mstrMeterType As String
    'Added for calling the Connect API from Compare Meter Options
    Private mstrMeterRawSignon As String
    Private mobjSql As clsSQL
    'To enable the Next Prior Read button in SEAL3.0 Meter Screen
    Private mblnCompareNPREnabled As Boolean
    Private mblnNPREnabled As Boolean

    Public Property MeterType() As String
        Get
            ' Returns the first five characters plus a dash, so the stored value must have at
            ' least five characters or Substring raises; e.g. "ABCDEFG" gives "ABCDE-".
            Return mstrMeterType.Substring(0, 5) & "-"
        End Get
        Set(ByVal value As String)
            mstrMeterType = value
        End Set
    End Property
    Public Property MeterRawSignon() As String
        Get
            Return mstrMeterRawSignon
        End Get
        Set(ByVal value As String)
            mstrMeterRawSignon = value
        End Set
    End Property
    '****************************

    Public ReadOnly Property ConfigAttributes() As clsCollectionX
        Get
            Return mcolConfigAttributes
        End Get
    End Property
    Public Property SQL() As clsSQL
        Get
            Return mobjSql
        End Get
        Set(ByVal Value As clsSQL)
            mobjSql = Value
        End Set
    End Property
    Public ReadOnly Property CurrentError() As String
        Get
            Return mstrCurrentError
        End Get
    End Property
    Public Property Manufacturer() As String
        Get
            Return mstrManufacturer
        End Get
        Set(ByVal Value As String)
            mstrManufacturer = Value
        End Set
    End Property
    'Added to enable the Next Prior Read Button
    Public Property NPREnabledCompare() As Boolean
        Get
            Return mblnCompareNPREnabled
        End Get
        Set(ByVal Value As Boolean)
            mblnCompareNPREnabled = Value
        End Set
    End Property
    Public Property NPREnabled() As Boolean
        Get
            Return mblnNPREnabled
        End Get
        Set(ByVal Value As Boolean)
            mblnNPREnabled = Value
        End Set
    End Property

    'Added for Compare Meter Options process
    Public Property ManufacturerCompare() As String
        Get
            Return mstrCompareManufacturer
        End Get
        Set(ByVal Value As String)
            mstrCompareManufacturer = Value
        End Set
    End Property
    Public Property MeterRLCType() As Boolean
        Get
            Return mblnMeterRLCType
        End Get
        Set(ByVal value As Boolean)
            mblnMeterRLCType = value
        End Set
    End Property

    Public Property MeterLG_Type() As Boolean
        Get
            Return mblnMeterLG_Type
        End Get
        Set(ByVal value As Boolean)
            mblnMeterLG_Type = value
        End Set
    End Property
    Public Property MeterHWByteLen() As Int32
        Get
            Return mintHWByteLen
        End Get
        Set(ByVal value As Int32)
            mintHWByteLen = value
        End Set
    End Property
    Public Property MeterSWByteLen() As Int32
        Get
            Return mintSWByteLen
        End Get
        Set(ByVal value As Int32)
            mintSWByteLen = value
        End Set
    End Property
    ''' <summary>
    ''' Like the properties after it, the optional blnCompare argument selects the compare field
    ''' when True and the primary field otherwise, for both get and set.
    ''' </summary>
    Public Property MeterFamilyID(Optional ByVal blnCompare As Boolean = False) As Int32
        Get
            If blnCompare = False Then
                Return mintMeterFamilyID
            Else
                Return mintCompareMeterFamilyID
            End If
        End Get
        Set(ByVal Value As Int32)
            If blnCompare = False Then
                mintMeterFamilyID = Value
            Else
                mintCompareMeterFamilyID = Value
            End If
        End Set
    End Property
    Public Property CoreMeterID(Optional ByVal blnCompare As Boolean = False) As Int32
        Get
            If blnCompare = False Then
                Return mintCoreMeterId
            Else
                Return mintCompareCoreMeterId
            End If
        End Get
        Set(ByVal Value As Int32)
            If blnCompare = False Then
                mintCoreMeterId = Value
            Else
                mintCompareCoreMeterId = Value
            End If
        End Set
    End Property
    Public Property MeterSignOn(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrMeterSignOn
            Else
                Return mstrCompareMeterSignOn
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrMeterSignOn = Value
            Else
                mstrCompareMeterSignOn = Value
            End If
        End Set
    End Property
    Public Property MeterNo(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                ' For the AMP manufacturer the number is the stored design. For any other
                ' manufacturer it is the sign-on up to the first '.', so such a sign-on must
                ' contain a '.' or Substring raises; e.g. "1234.56" gives "1234". The setter
                ' always writes the stored field, which the non-AMP getter ignores.
                If mstrManufacturer = AMPBrand Then
                    Return mstrMeterNo
                Else
                    Return mstrMeterSignOn.Substring(0, mstrMeterSignOn.IndexOf("."))
                End If
            Else
                If mstrCompareManufacturer = AMPBrand Then
                    Return mstrCompareMeterNo
                Else
                    Return mstrCompareMeterSignOn.Substring(0, mstrCompareMeterSignOn.IndexOf("."))
                End If
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrMeterNo = Value
            Else
                mstrCompareMeterNo = Value
            End If
        End Set
    End Property
    Public Property HWBytes(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrHWBytes
            Else
                Return mstrCompareHWBytes
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrHWBytes = Value
            Else
                mstrCompareHWBytes = Value
            End If
        End Set
    End Property
    Public Property Hardware(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrHardware
            Else
                Return mstrCompareHardware
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrHardware = Value
            Else
                mstrCompareHardware = Value
            End If
        End Set
    End Property
    Public Property CrossReferenceHardware(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrCrossReferenceHardware
            Else
                Return mstrCompareCrossReferenceHardware
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrCrossReferenceHardware = Value
            Else
                mstrCompareCrossReferenceHardware = Value
            End If
        End Set
    End Property
    Public Property HardwareDescription(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrHardwareDescription
            Else
                Return mstrCompareHardwareDescription
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrHardwareDescription = Value
            Else
                mstrCompareHardwareDescription = Value
            End If
        End Set
    End Property
    Public Property SWBytes(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrSWBytes
            Else
                Return mstrCompareSWBytes
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrSWBytes = Value
            Else
                mstrCompareSWBytes = Value
            End If
        End Set
    End Property
    Public Property Software(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrSoftware
            Else
                Return mstrCompareSoftware
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrSoftware = Value
            Else
                mstrCompareSoftware = Value
            End If
        End Set
    End Property
    Public Property SoftwareDescription(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                Return mstrSoftwareDescription
            Else
                Return mstrCompareSoftwareDescription
            End If
        End Get
        Set(ByVal Value As String)
            If blnCompare = False Then
                mstrSoftwareDescription = Value
            Else
                mstrCompareSoftwareDescription = Value
            End If
        End Set
    End Property
    'Added for Compare meter options
    Public ReadOnly Property Description(Optional ByVal blnCompare As Boolean = False) As String
        Get
            If blnCompare = False Then
                ' Built from the stored design number rather than from the MeterNo getter. An
                ' unset (Nothing) string compares equal to "" in VB, so a missing design, hardware
                ' or software yields "". E.g. design "D1", hardware "12-AB" and software "56" give
                ' "D112-AB 56".
                If mstrMeterNo <> "" And mstrHardware <> "" And mstrSoftware <> "" Then
                    Return mstrMeterNo & mstrHardware & " " & mstrSoftware
                Else
                    Return ""
                End If
            Else
                If mstrCompareMeterNo <> "" And mstrCompareHardware <> "" And mstrCompareSoftware <> "" Then
                    Return mstrCompareMeterNo & mstrCompareHardware & " " & mstrCompareSoftware
                Else
                    Return ""
                End If
            End If
        End Get
    End Property
    Public Property UsePAForConfig() As Boolean
        Get
            Return mblnUsePAForConfig
        End Get
        Set(ByVal Value As Boolean)
            mblnUsePAForConfig = Value
        End Set
    End Property

    ''' <summary>
    ''' Looks up hardware and software variants for a sign-on and its byte strings. It stores the
    ''' result in the primary fields, or in the compare fields when blnRetrieveSignOnOnly is True.
    ''' Returns True on success. On False, CurrentError holds the reason, and any fields written
    ''' before the failure keep their new values.
    ''' </summary>
    Public Function RefreshMeterInfo(ByRef strSignOn As String, _
                                        ByVal strHWBytes As String, _
                                        ByVal strSWBytes As String, _
                                        Optional ByVal blnRetrieveSignOnOnly As Boolean = False) _
                                        As Boolean
        Dim oRow As DataRow
        Dim dsHWVariants As DataSet
        Dim dsSWVariants As DataSet
        Dim strLookupSignOn As String = ""
        Dim oDataReader As Object
        Try

            ' Reset even in compare mode, so a compare refresh leaves ConfigAttributes empty,
            ' because software rows are read only for the primary meter.
            mcolConfigAttributes = New clsCollectionX
            ' A leading '/' carries a three-character manufacturer code at positions 1-3. The
            ' first five characters are then stripped, and because strSignOn is ByRef the caller
            ' sees the shortened sign-on; e.g. "/AMP 1234.56" sets manufacturer "AMP" and leaves
            ' "1234.56". An empty sign-on raises here, and the catch returns False.
            If strSignOn.Substring(0, 1) = "/" Then
                If blnRetrieveSignOnOnly Then
                    mstrCompareManufacturer = strSignOn.Substring(1, 3)
                    strSignOn = strSignOn.Substring(5)
                Else
                    mstrManufacturer = strSignOn.Substring(1, 3)
                    strSignOn = strSignOn.Substring(5)
                End If
            End If
            strLookupSignOn = strSignOn
            If mblnMeterLG_Type Then
                ' Replaces the characters at positions 1, 4 and 6 with 'x'; e.g. "ABCDEFGH"
                ' becomes "AxCDxFxH". The sign-on needs at least seven characters. The masked key
                ' feeds only the two variant queries; the stored sign-on keeps the original
                ' characters.
                strLookupSignOn = strLookupSignOn.Remove(1, 1).Insert(1, "x").Remove(4, 1).Insert(4, "x").Remove(6, 1).Insert(6, "x")
                Console.WriteLine("RefreshMeterInfo:" & strLookupSignOn)
            End If

            dsHWVariants = mobjSql.MeterOptionsGetMeterHWVariants(strLookupSignOn, strHWBytes)
            dsSWVariants = mobjSql.MeterOptionsGetMeterSWVariants(strLookupSignOn, strSWBytes)
            ' Both queries must return at least one table, otherwise the error text is taken from
            ' the SQL object. If either query returns Nothing, reading Tables raises and the catch
            ' reports it instead.
            If dsHWVariants.Tables.Count > 0 And dsSWVariants.Tables.Count > 0 Then
                With dsHWVariants.Tables(0)
                    ' No hardware rows means the configuration is not supported. The message
                    ' echoes the sign-on and both byte strings joined together.
                    If .Rows.Count > 0 Then
                        If blnRetrieveSignOnOnly Then
                            ' Identity fields come from the first row only. The column values are
                            ' converted implicitly, so a null in these columns raises and ends in
                            ' the catch.
                            mintCompareMeterFamilyID = .Rows(0)("Meter Family ID")
                            mintCompareCoreMeterId = .Rows(0)("Core H/W OptionId")
                            mstrCompareMeterNo = .Rows(0)("Meter Design").ToString()
                            mstrCompareMeterSignOn = strSignOn
                            mstrCompareHWBytes = strHWBytes
                            mstrCompareHardware = .Rows(0)("Core H/W Version").ToString & "-"
                            mstrCompareHardwareDescription = .Rows(0)("Core H/W Description").ToString()
                            mstrCompareSWBytes = strSWBytes
                            mblnCompareNPREnabled = .Rows(0)("NPREnabled")
                            ' Same software-version parsing as in the primary branch below.
                            If strSignOn.Contains("-") Then
                                mstrCompareSoftware = strSignOn.Substring(strSignOn.IndexOf("-") + 1)
                            ElseIf strSignOn.Contains(".") Then
                                mstrCompareSoftware = "-" & strSignOn.Substring(strSignOn.IndexOf(".") + 1)
                            Else
                                mstrCompareSoftware = strSignOn.Substring(5)
                            End If
                            ' Every row, including the first, appends its minor version to the
                            ' core version and adds its minor description on a new line; e.g. core
                            ' "12" with minor versions "A" and "B" gives "12-AB".
                            For Each oRow In .Rows
                                mstrCompareHardware = mstrCompareHardware & oRow("Minor H/W Version").ToString()
                                mstrCompareHardwareDescription = mstrCompareHardwareDescription & CRLF & _
                                            oRow("Minor H/W Description").ToString()
                            Next
                        Else
                            mintMeterFamilyID = .Rows(0)("Meter Family ID")
                            mintCoreMeterId = .Rows(0)("Core H/W OptionId")
                            mstrMeterNo = .Rows(0)("Meter Design").ToString()
                            mstrMeterSignOn = strSignOn
                            mstrHWBytes = strHWBytes
                            mstrHardware = .Rows(0)("Core H/W Version").ToString & "-"
                            mstrHardwareDescription = .Rows(0)("Core H/W Description").ToString()
                            mstrSWBytes = strSWBytes
                            mblnNPREnabled = .Rows(0)("NPREnabled")
                            ' The software version is the text after the first '-'; failing that,
                            ' '-' plus the text after the first '.'; failing both, everything from
                            ' position 5. E.g. "1234-56" gives "56" and "1234.56" gives "-56".
                            If strSignOn.Contains("-") Then
                                mstrSoftware = strSignOn.Substring(strSignOn.IndexOf("-") + 1)
                            ElseIf strSignOn.Contains(".") Then
                                mstrSoftware = "-" & strSignOn.Substring(strSignOn.IndexOf(".") + 1)
                            Else
                                mstrSoftware = strSignOn.Substring(5)
                            End If
                            ' A null column reads as "" through ToString, which defaults the flag
                            ' to True; any other value is converted to Boolean. Only the primary
                            ' branch sets this flag.
                            If .Rows(0)("Use PA For Config").ToString() = "" Then
                                mblnUsePAForConfig = True
                            Else
                                mblnUsePAForConfig = .Rows(0)("Use PA For Config")
                            End If
                            For Each oRow In .Rows
                                mstrHardware = mstrHardware & oRow("Minor H/W Version").ToString()
                                mstrHardwareDescription = mstrHardwareDescription & CRLF & _
                                            oRow("Minor H/W Description").ToString()
                            Next
                        End If
                    Else
                        mstrCurrentError = "This meter configuration is not supported" & _
                                            CRLF & "(" & strSignOn & strHWBytes & strSWBytes & ")"
                        Return False
                    End If
                End With
                ' Software rows are read only for the primary meter, so the compare software
                ' description and attributes are not filled by this method.
                If Not blnRetrieveSignOnOnly Then
                    With dsSWVariants.Tables(0)
                        mcolConfigAttributes.Clear()
                        mstrSoftwareDescription = ""
                        For Each oRow In .Rows
                            ' Each software row's description is one line of the description and
                            ' one config attribute, in row order.
                            If mstrSoftwareDescription = "" Then
                                mstrSoftwareDescription = oRow("S/W Description").ToString()
                            Else
                                mstrSoftwareDescription = mstrSoftwareDescription & CRLF & _
                                           oRow("S/W Description").ToString()
                            End If
                            mcolConfigAttributes.Add(oRow("S/W Description").ToString())
                        Next
                    End With
                Else
                End If
            Else
                mstrCurrentError = "RefreshMeterInfo failed:" & CRLF & _
                                 mobjSql.CurrentError
                Return False
            End If
            ' Runs only for LG-type meters. It looks up the primary hardware string, even after a
            ' compare refresh, and keeps the trimmed first column of the last row read. When no
            ' rows come back, the value stays empty.
            If mblnMeterLG_Type Then
                mstrCrossReferenceHardware = ""
                oDataReader = mobjSql.GetCrossReference(mstrHardware)
                If oDataReader IsNot Nothing Then
                    While oDataReader.Read()
                        mstrCrossReferenceHardware = oDataReader.GetValue(0).ToString.Trim
                    End While
                    oDataReader.Close()
                    oDataReader = Nothing
                End If
            Else
                mstrCrossReferenceHardware = ""
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including Substring range errors from short sign-ons and failed
            ' column conversions, ends here and is reported through CurrentError and a False
            ' return.
            mstrCurrentError = "refresh meter info " & ex.Message.ToString
            Console.WriteLine("refreshmeterinfo " & ex.Message.ToString)
            Return False
        Finally
            ' Runs on every exit path, including the early False returns.
            Console.WriteLine(mstrHardware)
            dsHWVariants = Nothing
            dsSWVariants = Nothing
            oRow = Nothing
        End Try
    End Function

    Public Sub New()
        ' Ensures ConfigAttributes is an empty collection rather than Nothing before the first
        ' refresh.
        mcolConfigAttributes = New clsCollectionX
    End Sub
End Class
