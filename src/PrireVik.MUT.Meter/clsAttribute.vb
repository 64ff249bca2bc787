' Holds one named meter attribute: a display value, a raw FRAM value, IDs and display flags, plus
' a clsAttributeDetail that carries the attribute's address and decoding settings. The constructor
' creates the detail object, and it is never replaced. Text and FRAMText build display strings
' from the stored fields. Both return an empty string when their source value is empty, and
' FRAMText also reads Detail.Address.
Option Explicit On

Imports System
Imports PrireVik.General.Tools.mdlError

Public Class clsAttribute
  
  'Attributes
  Private mobjAttributeDetail As clsAttributeDetail
  ''' <summary>
  ''' Display value. clsAttributes.ActiveCount counts this attribute only when both this and the
  ''' FRAM value are non-empty.
  ''' </summary>
  Private mstrAttributeValue As String
  ''' <summary>
  ''' Raw FRAM value kept as a string and shown after the address in FRAMText. clsAttributes.Add
  ''' keeps the stored value when it is given an empty one.
  ''' </summary>
  Private mstrFRAMValue As String

  
  Private mstrName As String
  Private mstrAliasName As String
  Private mintAttributeID As Integer
  Private mintMeterAttributeID As Integer
  Private mblnShowInTTT As Boolean
  Private mblnConfigModeOnly As Boolean
  Private mstrTranslation As String
  Private mblnInvertBitMask As Boolean

  Public Property InvertBitMask() As Boolean
    Get
      Return mblnInvertBitMask
    End Get
    Set(ByVal Value As Boolean)
      mblnInvertBitMask = Value
    End Set
  End Property


  Public Property ConfigModeOnly() As Boolean
    Get
      Return mblnConfigModeOnly
    End Get
    Set(ByVal Value As Boolean)
      mblnConfigModeOnly = Value
    End Set
  End Property

  Public Property ShowInToolTip() As Boolean
    Get
      Return mblnShowInTTT
    End Get
    Set(ByVal Value As Boolean)
      mblnShowInTTT = Value
    End Set
  End Property

  Public Property MeterAttributeID() As Integer
    Get
      Return mintMeterAttributeID
    End Get
    Set(ByVal Value As Integer)
      mintMeterAttributeID = Value
    End Set
  End Property

  Public Property AttributeID() As Integer
    Get
      Return mintAttributeID
    End Get
    Set(ByVal Value As Integer)
      mintAttributeID = Value
    End Set
  End Property

  Public Property AliasName() As String
    Get
      Return mstrAliasName
    End Get
    Set(ByVal Value As String)
      mstrAliasName = Value
    End Set
  End Property


  Public Property Name() As String
    Get
      Return mstrName
    End Get
    Set(ByVal Value As String)
      mstrName = Value
    End Set
  End Property

  ''' <summary>
  ''' Read-only, so the detail object created in New stays the same. Callers change its properties
  ''' instead, as clsAttributes.Add does.
  ''' </summary>
  Public ReadOnly Property Detail() As clsAttributeDetail
    Get
      Return mobjAttributeDetail
    End Get
  End Property


  Public Property Value() As String
    Get
      Return mstrAttributeValue
    End Get
    Set(ByVal Value As String)
      mstrAttributeValue = Value
    End Set
  End Property

  Public ReadOnly Property Text() As String
    Get
      ' In VB, comparing Nothing to "" with = gives True, so an attribute whose value was never
      ' set also yields an empty Text.
      If mstrAttributeValue = "" Then
        Return ""
      Else
        ' Example: Name "Volume" and value "12" give "Volume: 12".
        Return mstrName & ": " & mstrAttributeValue
      End If
    End Get
  End Property

  Public Property FRAMValue() As String
    Get
      Return mstrFRAMValue
    End Get
    Set(ByVal Value As String)
      mstrFRAMValue = Value
    End Set
  End Property

  Public ReadOnly Property FRAMText() As String
    Get
      If mstrFRAMValue = "" Then
        Return ""
      Else
        ' Address and value are joined exactly as stored, with no number conversion; for example,
        ' address "1A" and value "FF" give "Byte 0x1A 0xFF".
        Return "Byte 0x" & mobjAttributeDetail.Address & " 0x" & mstrFRAMValue
      End If
    End Get
  End Property

  Public Property Translation() As String
    Get
      Return mstrTranslation
    End Get
    Set(ByVal Value As String)
      mstrTranslation = Value
    End Set
  End Property


  ''' <summary>
  ''' Creating the detail here means Detail and FRAMText never find it Nothing.
  ''' </summary>
  Sub New()


    'Create the Detail Object
    mobjAttributeDetail = New clsAttributeDetail()


  End Sub

End Class
