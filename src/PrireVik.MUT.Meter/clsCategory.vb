''' <summary>
''' Holds one category's name, an optional translated name, a supported flag, and its own attribute
''' and misc-option collections. Both collections are created in the constructor and are never
''' replaced afterwards. The clsCategories class fills the attributes and options during its refresh
''' calls and sets Translation from the database. The ten energy-channel values and the channel
''' status are plain stored numbers with no logic in this class. Translation falls back to Name
''' while no translation has been stored.
''' </summary>
Public Class clsCategory
	
	Private mobjAttributes As clsAttributes
	Private mstrName As String
	Private mstrTranslation As String
	Private mblnSupported As Boolean
	Private mobjMiscOptions As clsMiscOptions
	Private mChannels As Integer
	Private mChannel1, mChannel2, mChannel3, mChannel4, mChannel5 As Long
	Private mChannel6, mChannel7, mChannel8, mChannel9, mChannel10 As Long
	
	Public Property EnergyChannel1() As Long
		Get
			Return mChannel1
		End Get
		Set(ByVal value As Long)
			mChannel1 = value
		End Set
	End Property
	
	Public Property EnergyChannel2() As Long
		Get
			Return mChannel2
		End Get
		Set(ByVal value As Long)
			mChannel2 = value
		End Set
	End Property
	
	Public Property EnergyChannel3() As Long
		Get
			Return mChannel3
		End Get
		Set(ByVal value As Long)
			mChannel3 = value
		End Set
	End Property
	
	Public Property EnergyChannel4() As Long
		Get
			Return mChannel4
		End Get
		Set(ByVal value As Long)
			mChannel4 = value
		End Set
	End Property
	
	Public Property EnergyChannel5() As Long
		Get
			Return mChannel5
		End Get
		Set(ByVal value As Long)
			mChannel5 = value
		End Set
	End Property
	
	Public Property EnergyChannel6() As Long
		Get
			Return mChannel6
		End Get
		Set(ByVal value As Long)
			mChannel6 = value
		End Set
	End Property
	Public Property EnergyChannel7() As Long
		Get
			Return mChannel7
		End Get
		Set(ByVal value As Long)
			mChannel7 = value
		End Set
	End Property
	Public Property EnergyChannel8() As Long
		Get
			Return mChannel8
		End Get
		Set(ByVal value As Long)
			mChannel8 = value
		End Set
	End Property
	Public Property EnergyChannel9() As Long
		Get
			Return mChannel9
		End Get
		Set(ByVal value As Long)
			mChannel9 = value
		End Set
	End Property
	Public Property EnergyChannel10() As Long
		Get
			Return mChannel10
		End Get
		Set(ByVal value As Long)
			mChannel10 = value
		End Set
	End Property
	Public Property EnergyChannelsStatus() As Integer
		Get
			Return mChannels
		End Get
		Set(ByVal value As Integer)
			mChannels = value
		End Set
	End Property
	
	''' <summary>
	''' clsCategories keys its collection by the name passed to Add, not by this property. Renaming
	''' a category after it has been added does not change its key.
	''' </summary>
	Public Property Name() As String
		Get
			Name = mstrName
		End Get
		Set(ByVal Value As String)
			mstrName = Value
		End Set
	End Property
	
	Public Property Translation() As String
		Get
			' The constructor sets the field to "", so reads before any assignment return Name.
			' Assigning Nothing would make this Length check throw on the next read.
			If mstrTranslation.Length = 0 Then
				Translation = mstrName
			Else
				Translation = mstrTranslation
			End If
		End Get
		Set(ByVal Value As String)
			mstrTranslation = Value
		End Set
	End Property
	
	Public ReadOnly Property Attributes() As clsAttributes
		Get
			Attributes = mobjAttributes
		End Get
	End Property
	
	Public Property Supported() As Boolean
		Get
			Supported = mblnSupported
		End Get
		Set(ByVal Value As Boolean)
			mblnSupported = Value
		End Set
	End Property
	Public ReadOnly Property MiscOptions() As clsMiscOptions
		Get
			MiscOptions = mobjMiscOptions
		End Get
	End Property
	
	''' <summary>
	''' Creating both collections here lets callers add attributes and options without null checks.
	''' </summary>
	Public Sub New()
		MyBase.New()
		mstrTranslation = ""
		mobjAttributes = New clsAttributes
		mobjMiscOptions = New clsMiscOptions
	End Sub
	
End Class
