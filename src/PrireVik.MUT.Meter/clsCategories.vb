' Keeps one meter's categories in a collection keyed by category name and fills them from the SQL
' service. RefreshAttributes creates categories and their attributes from rows filtered by the
' meter's hardware, software and config mode. RefreshMiscAttributes rebuilds a separate
' "Miscellaneous" category, and BuildAttributeCrossReference then links attributes that share a
' register address. SQL and Meter must be set before any refresh, and Culture before the
' translation calls. FetchCategoryTranslations and TranslateAttributes change only categories and
' attributes already loaded. The refresh methods report failure through CurrentError and a False
' result, while the two translation methods throw ApplicationException.
Imports PrireVik.MUT
Imports PrireVik.General.Tools

Public Class clsCategories
	
	'------------------------------------------------------------------------------------------------
	Private Const AttributeNameTag As String = "attItems"
	
	'------------------------------------------------------------------------------------------------
	Private objSQL As RLC_SQL_Services.clsSQL
	Private objMeter As clsMeterInformation
	''' <summary>
	''' Keyed by category name and created in the constructor, so Count and Items work before any
	''' refresh.
	''' </summary>
	Private colItems As clsCollectionX
	''' <summary>
	''' Cleared at the start of FetchCategoryTranslations and set again only once a whole
	''' translation dataset has been applied.
	''' </summary>
	Private blnHasTranslation As Boolean
	Private strCulture As String
	Private strLanguage As String
	Private strCountry As String
	''' <summary>
	''' Written by RefreshAttributes and RefreshMiscAttributes on every path that returns False.
	''' </summary>
	Private strCurrentError As String
	''' <summary>
	''' In RefreshAttributes this is passed to GetAttributes, marks every newly created category as
	''' supported, and selects the "Config" min/max columns.
	''' </summary>
	Private mblnConfigMode As Boolean
	Public AttributeAddressCrossReference As clsCollectionX
	
	''' <summary>
	''' Replaces only the first occurrence of strFind. For example, (",A,B,C,", ",B,", ",") gives
	''' ",A,C,". If strFind is absent or an exception occurs, the input is returned unchanged. As a
	''' class member, this version is the Replace that BuildAttributeCrossReference calls.
	''' </summary>
	Private Function Replace(ByVal strExpression As String, ByVal strFind As String, ByVal strReplace As String) As String
		Dim intPos As Integer
		Dim strTemp As String
		Dim strPre As String = ""
		Dim strPost As String = ""
		strTemp = ""
		Try
			If (strExpression.Contains(strFind)) Then
				intPos = strExpression.IndexOf(strFind)
				strPre = strExpression.Substring(0, intPos)
				strPost = strExpression.Substring(intPos + strFind.Length)
				strTemp = strPre + strReplace + strPost
			Else
				strTemp = strExpression
			End If
		Catch ex As Exception
			Console.WriteLine("replacex " + ex.Message.ToString)
			strTemp = strExpression
		End Try
		Replace = strTemp
	End Function
	
	''' <summary>
	''' Writes the local time and its millisecond part to the console, followed by the message.
	''' </summary>
	Private Sub timestamp(Optional ByVal strMessage As String = "")
		Console.Write(">>" & My.Computer.Clock.LocalTime.ToLongTimeString & " " & My.Computer.Clock.LocalTime.Millisecond)
		Console.WriteLine("   " + strMessage)
	End Sub
	
	Private Class clsLookup
		Public Attributes As String = ""
		Public Address As String = ""
	End Class
	
	Public Property Meter() As clsMeterInformation
		Get
			Meter = objMeter
		End Get
		Set(ByVal Value As clsMeterInformation)
			objMeter = Value
		End Set
	End Property
	
	Public Property ConfigMode() As Boolean
		Get
			ConfigMode = mblnConfigMode
		End Get
		Set(ByVal Value As Boolean)
			mblnConfigMode = Value
		End Set
	End Property
	
	Public ReadOnly Property CurrentError() As String
		Get
			CurrentError = strCurrentError
		End Get
	End Property
	
	Public Property Culture() As String
		Get
			Culture = strCulture
		End Get
		Set(ByVal Value As String)
			strCulture = Value
		End Set
	End Property
	
	Public Property SQL() As RLC_SQL_Services.clsSQL
		Get
			SQL = objSQL
		End Get
		Set(ByVal Value As RLC_SQL_Services.clsSQL)
			objSQL = Value
		End Set
	End Property
	
	Public ReadOnly Property Count() As Integer
		Get
			Return colItems.Count
		End Get
	End Property
	
	Public ReadOnly Property HasTranslation() As Boolean
		Get
			HasTranslation = blnHasTranslation
		End Get
	End Property
	
	Public ReadOnly Property Items() As clsCollectionX
		Get
			Items = colItems
		End Get
	End Property

	
	Public Function Exists(ByVal strItem As String) As Boolean
		Exists = colItems.Exists(strItem)
	End Function
	
	''' <summary>
	''' Adding a name that already exists returns the existing category untouched, so blnSupported
	''' is ignored in that case. Any exception returns Nothing. Clearing objItem in Finally does not
	''' affect the value already assigned to Add.
	''' </summary>
	Public Function Add(ByVal strItem As String, ByVal blnSupported As Boolean) As clsCategory
		Dim objItem As clsCategory
		Try
			objItem = colItems.Item(strItem) 'returns nothing if key doesn't exist
			If objItem Is Nothing Then
				objItem = New clsCategory
				colItems.Add(objItem, strItem)
				objItem.Name = strItem
				objItem.Supported = blnSupported
			End If
			Add = objItem
		Catch ex As Exception
			Add = Nothing
		Finally
			objItem = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Returns Nothing for an unknown name instead of throwing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal strItem As String) As clsCategory
		Get
		Try
			If colItems.Exists(strItem) Then
				Return colItems.Item(strItem)
			Else
				Return Nothing
			End If
		Catch ex As Exception
			Item = Nothing
		End Try
		End Get
	End Property
	
	''' <summary>
	''' This class calls it with indexes 0 to Count - 1. Any exception, such as an index out of
	''' range, returns Nothing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal intIndex As Integer) As clsCategory
		Get
		Try
			Item = colItems.Item(intIndex)
		Catch ex As Exception
			Item = Nothing
		End Try
		End Get
	End Property

	''' <summary>
	''' Matches rows to categories by their "EngCatName" column, so rows for categories that are not
	''' loaded are skipped. Call it after RefreshAttributes. There is no Catch, so SQL or row errors
	''' reach the caller. A Nothing dataset throws with the method name and the SQL error.
	''' </summary>
	Public Function FetchCategoryTranslations() As Boolean
		Dim objRow As System.Data.DataRow
		Dim dsData As System.Data.DataSet
		Dim objItem As clsCategory
		Dim strSource As String = "FetchCategoryTranslations:"
		Try
			' Reset first so that a throw partway through leaves HasTranslation False.
			blnHasTranslation = False
			dsData = objSQL.FetchCategoryTranslation(strCulture)
			If Not (dsData Is Nothing) Then
				For Each objRow In dsData.Tables(0).Rows
					Console.WriteLine("_" & objRow("EngCatName").ToString & "_")
					If colItems.Exists(objRow("EngCatName").ToString) Then
						objItem = colItems.Item(objRow("EngCatName").ToString)
					Else
						objItem = Nothing
					End If
					If objItem IsNot Nothing Then
						objItem.Translation = objRow("Translation").ToString
						Console.WriteLine(objItem.Name & " > " & objItem.Translation)
					End If
				Next
				blnHasTranslation = True
				FetchCategoryTranslations = True
			Else
				Throw New ApplicationException(strSource & objSQL.CurrentError)
			End If
		Finally
			objRow = Nothing
			dsData = Nothing
			objItem = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Only rows flagged "Supported Under Current HW" are used. A category is created from the
	''' first such row that names it, and its Supported flag is set only at creation. Rows are added
	''' to the category in dataset order, which BuildAttributeCrossReference depends on.
	''' </summary>
	Public Function RefreshAttributes(ByVal colAvailableConfigAttributes As clsCollectionX) As Boolean
		'Data returned will have 3 bitmasks, min/max values and default values for any hardware type that does
		'not have a specified MinorHWOption.
		Dim objRow As System.Data.DataRow
		Dim dsData, dsMiscData As System.Data.DataSet
		Dim lngMaxValue, lngMinValue As Long
		Dim objAttribute As clsAttribute
		Dim objItem As clsCategory = Nothing
		Dim strValue As String
		Dim strCategory As String
		Dim strHWOption As String
		
		strValue = ""
		
		Try
			'usage data
			dsMiscData = objSQL.GetMiscOptions(objMeter.CoreMeterID)
			' The misc options are fetched first. If they come back Nothing, GetAttributes is
			' never called and the method returns False.
			If dsMiscData IsNot Nothing Then
				dsData = objSQL.GetAttributes(objMeter.CoreMeterID, objMeter.MeterFamilyID, objMeter.HWBytes, objMeter.SWBytes, mblnConfigMode, objMeter.MeterLG_Type, objMeter.HWBytes)
				If Not (dsData Is Nothing) Then
					For Each objRow In dsData.Tables(0).Rows
						'********************************************************************
						Console.WriteLine("Check:" & objRow("Category Name").ToString.Trim.ToLower)
						
						If CBool(objRow("Supported Under Current HW")) Then
							strCategory = objRow("Category Name").ToString.Trim
							Console.WriteLine(strCategory)
							If colItems.Contains(strCategory) Then
								objItem = colItems.Item(strCategory)
							Else
								objItem = New clsCategory
								objItem.Name = strCategory
								objItem.Supported = CBool(objRow("Supported Under Current SW")) Or mblnConfigMode
								colItems.Add(objItem, strCategory)
							End If
							
							' Attributes in "config options" get "Enabled" or "Disabled" according
							' to whether their name appears in colAvailableConfigAttributes.
							' Attributes in other categories take the row's "Default Value".
							If strCategory.ToLower = "config options" Then
								Console.Write(objRow("Attribute").ToString & "1")
								If colAvailableConfigAttributes.Contains(objRow("Attribute").ToString) Then
									Console.Write(objRow("Attribute").ToString & "2")
									strValue = "Enabled"
								Else
									strValue = "Disabled"
								End If
							Else
								strValue = objRow("Default Value").ToString
							End If
							
							' searching for the enabled values
							
							If objRow("Minor HW Option").ToString = "" Then
								' Only the last character of Hardware is used. An empty Hardware
								' makes Substring throw, and the method returns False. Here the
								' option text is empty, and every string contains "", so the test
								' below passes.
								strHWOption = objMeter.Hardware.Substring(objMeter.Hardware.Length - 1)
								If strHWOption.Contains(objRow("Minor HW Option").ToString) Then 'if supported break out of loop
									If mblnConfigMode Then
										lngMinValue = CLng(objRow("Min Value Config"))
										lngMaxValue = CLng(objRow("Max Value Config"))
									Else
										lngMinValue = CLng(objRow("Min Value"))
										lngMaxValue = CLng(objRow("Max Value"))
									End If
									
									If objItem IsNot Nothing Then
										' The final argument comes from the "Attribute ID" column
										' in this branch and is 0 in the other branch.
										objItem.Attributes.Add(objRow("Attribute").ToString, _
									strValue, _
									objRow("Default FRAM Value").ToString, _
									objRow("Address").ToString.Trim, _
									CInt(objRow("Length")), _
									CLng(objRow("Bit Mask")), _
									lngMinValue, _
									lngMaxValue, _
									CBool(objRow("Read At Sign On")), _
									CInt(objRow("ID")), _
									objRow("Alias").ToString, _
									CBool(objRow("Show In Tooltip")), _
									CBool(objRow("Config Only")), _
									CBool(objRow("Swap Bytes")), _
									CBool(objRow("InvertBitMask")), _
									CBool(objRow("ConfigureData")), _
									CInt(objRow("Attribute ID")))
									End If
								End If
							Else
								' Rows that name a Minor HW Option are added here without
								' comparing it to the meter's hardware.
								If mblnConfigMode Then
									lngMinValue = CLng(objRow("Min Value Config"))
									lngMaxValue = CLng(objRow("Max Value Config"))
								Else
									lngMinValue = CLng(objRow("Min Value"))
									lngMaxValue = CLng(objRow("Max Value"))
								End If
								objItem.Attributes.Add(objRow("Attribute").ToString, _
							strValue, _
							objRow("Default FRAM Value").ToString, _
							objRow("Address").ToString.Trim, _
							CInt(objRow("Length")), _
							CLng(objRow("Bit Mask")), _
							lngMinValue, _
							lngMaxValue, _
							CBool(objRow("Read At Sign On")), _
							CInt(objRow("ID")), _
							objRow("Alias").ToString, _
							CBool(objRow("Show In Tooltip")), _
							CBool(objRow("Config Only")), _
							CBool(objRow("Swap Bytes")), _
							CBool(objRow("InvertBitMask")), _
							CBool(objRow("ConfigureData")), _
							0)
							End If
						End If
						'********************************************************************
					Next
					
					'checking misc_options
					For Each objRow In dsMiscData.Tables(0).Rows
						' The Nothing check skips options whose "Category Name" matched no
						' category created above.
						objItem = colItems.Item(objRow("Category Name").ToString)
						If objItem IsNot Nothing Then
							objItem.MiscOptions.Add(objRow("Option Name").ToString)
						End If
					Next
					RefreshAttributes = True
				Else
					strCurrentError = objSQL.CurrentError
					RefreshAttributes = False
				End If
			Else
				strCurrentError = objSQL.CurrentError
				RefreshAttributes = False
			End If
		Catch ex As Exception
			' Any exception, including a failed CBool or CLng on a DBNull column, ends the refresh
			' with False. Attributes added before the failure stay in the collection.
			strCurrentError = ex.Message.ToString
			Console.WriteLine("refresh attributes " + ex.Message.ToString)
			RefreshAttributes = False
		Finally
			objItem = Nothing
			objAttribute = Nothing
			dsData = Nothing
			dsMiscData = Nothing
			objRow = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Removes any existing "Miscellaneous" category and adds a new one, so repeated calls do not
	''' duplicate its attributes. The new category always goes at the end of the collection.
	''' </summary>
	Public Function RefreshMiscAttributes() As Boolean
		Dim objRow As System.Data.DataRow
		Dim dsData As System.Data.DataSet
		Dim objAttributes As clsAttributes
		Dim objItem As clsCategory = Nothing
		
		Try
			If colItems.Contains("Miscellaneous") Then
				objItem = colItems.Item("Miscellaneous")
				colItems.Remove(objItem)
				objItem = Nothing
			End If
			' Created afresh on every refresh, any earlier one having been removed above. Supported
			' keeps its default of False.
			If objItem Is Nothing Then
				objItem = New clsCategory
				objItem.Name = "Miscellaneous"
				objItem.Translation = ""
				colItems.Add(objItem, "Miscellaneous")
			End If
			objAttributes = objItem.Attributes
			dsData = objSQL.GetMiscAttributes(objMeter.CoreMeterID, objMeter.MeterFamilyID)
			' An empty Tables collection counts as failure. A Nothing dataset throws instead and
			' is reported as an "Internal Error".
			If (dsData.Tables.Count > 0) Then 'Success
				With dsData.Tables(0)
					For Each objRow In .Rows
						'                    Nothing for hardware options
						If objRow("Minor HW Option ID").ToString <> "" Then
							' Keeps the row only if the last character of Hardware contains the
							' option text. For Hardware "X12B", option "B" is kept and option "C"
							' is dropped.
							If objMeter.Hardware.Substring(objMeter.Hardware.Length - 1).Contains(objRow("Minor HW Option").ToString) Then
								objAttributes.Add(objRow("Attribute").ToString, objRow("Default Value").ToString, objRow("Default FRAM Value").ToString, objRow("Address").ToString, CInt(objRow("Length")), CLng(objRow("Bit Mask")), CLng(objRow("Min Value")), CLng(objRow("Max Value")), CBool(objRow("Read At Sign On")), 0, "", True, False, CBool(objRow("Swap Bytes")), CBool(objRow("InvertBitMask")), CBool(objRow("ConfigureData")), CInt(objRow("Attribute ID")))
							End If
						Else
							' Every misc attribute gets ID 0, an empty alias, tooltip True and
							' config-only False. It always uses the non-config min/max columns,
							' whatever ConfigMode is.
							objAttributes.Add(objRow("Attribute").ToString, objRow("Default Value").ToString, objRow("Default FRAM Value").ToString, objRow("Address").ToString, CInt(objRow("Length")), CLng(objRow("Bit Mask")), CLng(objRow("Min Value")), CLng(objRow("Max Value")), CBool(objRow("Read At Sign On")), 0, "", True, False, CBool(objRow("Swap Bytes")), CBool(objRow("InvertBitMask")), CBool(objRow("ConfigureData")), CInt(objRow("Attribute ID")))
						End If
					Next objRow
				End With
				RefreshMiscAttributes = True
			Else
				strCurrentError = objSQL.CurrentError
				RefreshMiscAttributes = False
			End If
		Catch objException As Exception
			strCurrentError = "Internal Error: " & objException.Message.ToString
			RefreshMiscAttributes = False
		Finally
			dsData = Nothing
			objRow = Nothing
			objItem = Nothing
			objAttributes = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Runs one GetItemLanguageText query per attribute across all categories, looking it up by
	''' AttributeID. When several rows return, the last row's text wins, and the alias is
	''' overwritten with it. An empty result leaves the attribute unchanged. A Nothing dataset
	''' throws, so the remaining attributes are not translated.
	''' </summary>
	Public Sub TranslateAttributes()
		Dim objRow As System.Data.DataRow
		Dim dsData As System.Data.DataSet
		Dim dsTable As System.Data.DataTable
		Dim objAttribute As clsAttribute
		Dim objItem As clsCategory
		Dim strAttributeToTranslate As String
		
		Dim strSource As String = "TranslateAttributes:"
		
		Try
			For Each objItem In colItems
				For Each objAttribute In objItem.Attributes.Items
					strAttributeToTranslate = objAttribute.AttributeID.ToString
					dsData = objSQL.GetItemLanguageText(AttributeNameTag, strCulture, strAttributeToTranslate)
					If Not (dsData Is Nothing) Then
						dsTable = dsData.Tables(0)
						For Each objRow In dsTable.Rows
							objAttribute.Translation = objRow("DisplayText").ToString
							objAttribute.AliasName = objAttribute.Translation
						Next
					Else
						Throw New ApplicationException(strSource & objSQL.CurrentError)
					End If
				Next objAttribute
			Next objItem
		Finally
			dsTable = Nothing
			objRow = Nothing
			dsData = Nothing
			objAttribute = Nothing
			objItem = Nothing
		End Try
	End Sub
	
	''' <summary>
	''' Returns -1 on any exception. ActiveCount or Count comes from each category's attribute
	''' collection.
	''' </summary>
	Public Function TotalAttributeCount(Optional ByVal blnActiveOnly As Boolean = True) As Long
		'------------------------------------------------------------------------------------------------
		'Counts all attributes except for misc. attributes
		'------------------------------------------------------------------------------------------------
		Dim intCounter As Integer
		Dim objItem As clsCategory
		Dim lngAttributes As Long
		
		Try
			For intCounter = 0 To colItems.Count - 1
				objItem = colItems.Item(intCounter)
				If objItem.Name <> "Miscellaneous" Then
					If blnActiveOnly Then
						lngAttributes = lngAttributes + objItem.Attributes.ActiveCount
					Else
						lngAttributes = lngAttributes + objItem.Attributes.Count
					End If
				End If
			Next intCounter
			TotalAttributeCount = lngAttributes
		Catch ex As Exception
			TotalAttributeCount = -1
		Finally
			objItem = Nothing
		End Try
	End Function
	
	''' <summary>
	''' Counts changes of FRAMText between consecutive attributes and skips empty ones.
	''' strPreviousText carries over from one category to the next. For texts "A","A","","A","B" the
	''' count is 3, because the empty text resets the comparison. Returns -1 on an exception.
	''' </summary>
	Public Function TotalFRAMDataCount() As Long
		'------------------------------------------------------------------------------------------------
		'Counts all FRAM text except for misc. attributes
		'------------------------------------------------------------------------------------------------
		Dim intCounter As Integer
		Dim intAttCounter As Integer
		Dim objItem As clsCategory
		Dim lngAttributes As Long
		Dim strPreviousText As String = ""
		
		Try
			For intCounter = 0 To colItems.Count - 1
				objItem = colItems.Item(intCounter)
				If objItem.Name <> "Miscellaneous" Then
					For intAttCounter = 0 To objItem.Attributes.Count - 1
						If (objItem.Attributes.Item(intAttCounter).FRAMText <> strPreviousText) And (objItem.Attributes.Item(intAttCounter).FRAMText <> "") Then lngAttributes = lngAttributes + 1
						strPreviousText = objItem.Attributes.Item(intAttCounter).FRAMText
					Next
				End If
			Next intCounter
			Return lngAttributes
		Catch ex As Exception
			Console.WriteLine("totalframdatacount " + ex.Message.ToString)
			TotalFRAMDataCount = -1
		Finally
			objItem = Nothing
		End Try
	End Function

	''' <summary>
	''' Walks all attributes in collection order and groups consecutive attributes that share a hex
	''' Address into runs. Each attribute then gets MatchingAttributes set to the names of the other
	''' attributes in its run. An address that reappears after a different one starts a new run. Any
	''' exception stops the build and is only logged.
	''' </summary>
	Public Sub BuildAttributeCrossReference()
		' Starts at -1 so that an ordinary first address differs from it and opens run 1.
		Dim intAddr As Integer = -1
		Dim intCnt As Integer
		Dim intCnt2 As Integer
		Dim astrRunCategory() As String
		Dim astrAttributes() As String
		Dim astrRunAttributes() As String
		Dim intCntAddr As Integer
		Dim objAttribute As clsAttribute
		Dim objItem As clsCategory
		Dim strCategory As String
		Dim strAttribute As String
		Dim strXR As String
		Dim strAddr As String = ""
		
		' Slot 0 is never used, so at most 2000 runs fit. A further run throws, and the build
		' stops there.
		ReDim astrRunAttributes(2000)
		ReDim astrRunCategory(2000)
		Try
			intCntAddr = 0
			For Each objItem In colItems
				strCategory = objItem.Name
				For Each objAttribute In objItem.Attributes.Items
					With objAttribute
						strAttribute = .Name.ToString
						' The address is parsed as hexadecimal, so " 1A " gives 26. A non-hex
						' address throws.
						If (intAddr <> CInt("&H" & .Detail.Address.Trim)) Then
							intCntAddr = intCntAddr + 1
							astrRunCategory(intCntAddr) = strCategory
							intAddr = CInt("&H" & .Detail.Address.Trim)
						End If
						If astrRunAttributes(intCntAddr) Is Nothing Then
							astrRunAttributes(intCntAddr) = ""
						End If
						' Each run string lists its names, each followed by a comma, for example
						' "A,B,C,".
						astrRunAttributes(intCntAddr) = astrRunAttributes(intCntAddr) & strAttribute & ","
					End With
				Next objAttribute
			Next objItem
			
			For intCnt = 1 To intCntAddr
				' A run is looked up in the category of its first attribute.
				objItem = colItems.Item(astrRunCategory(intCnt))
				astrAttributes = astrRunAttributes(intCnt).Split(","c)
				' Splitting "A,B,C," yields four elements, the last one empty, so the loop stops
				' one short of the upper bound.
				For intCnt2 = 0 To astrAttributes.GetUpperBound(0) - 1
					objAttribute = objItem.Attributes.Item(astrAttributes(intCnt2))
					strXR = astrRunAttributes(intCnt)
					' Removing ",B," from ",A,B,C," leaves ",A,C,", so "A,C," once its leading comma
					' goes, and the trim below gives "A,C". A single-name run leaves "", which is
					' not trimmed.
					strXR = Mid(Replace("," & strXR, "," & astrAttributes(intCnt2) & ",", ","), 2)
					If (strXR.Length > 1) Then strXR = strXR.Substring(0, strXR.Length - 1)
					objAttribute.Detail.MatchingAttributes = strXR
					' Logs each attribute's value and name to the console.
					Console.WriteLine("(" & objAttribute.Value & "):" & objAttribute.Name)
				Next
			Next
		Catch ex As Exception
			Console.WriteLine("BuildAttributeCrossReference " + ex.Message.ToString)
		Finally
			objItem = Nothing
			objAttribute = Nothing
		End Try
	End Sub

	Public Sub New()
		MyBase.New()
		colItems = New clsCollectionX()
	End Sub
	
End Class
