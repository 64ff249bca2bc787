' Describes where and how an attribute is stored: its address, length, bit mask, value range, and
' flags for byte swapping, reading at sign-on and configuring data. It is a plain set of
' properties with no checks between them. Each clsAttribute creates its own instance, and
' clsAttributes.Add overwrites every field on each call.
Option Explicit On



Public Class clsAttributeDetail
  'Constant Detail values

  Private mstrAddress As String
  ''' <summary>
  ''' VB Long is 64-bit, so the mask and the limits can hold values wider than Integer.
  ''' </summary>
  Private mlngBitMask As Long
  Private mlngMinValue As Long
  Private mlngMaxValue As Long
  Private mintLength As Integer
  Private mblnReadAtSignOn As Boolean
  Private mblnSwapBytes As Boolean
  Private mstrMatchingAttributes As String

  ''' <summary>
  ''' Starts as False; the ConfigureData setter logs each change.
  ''' </summary>
  Private mblnConfigureBytes As Boolean = False

  Public Property ConfigureData() As Boolean
    Get
      Return mblnConfigureBytes
    End Get
    Set(ByVal Value As Boolean)
      mblnConfigureBytes = Value
      ' Writes the new value to standard output on every assignment, even when the value does not
      ' change.
      Console.WriteLine(" Set ConfigureData:" & mblnConfigureBytes)
    End Set
  End Property

  Public Property MatchingAttributes() As String
    Get
      Return mstrMatchingAttributes
    End Get
    Set(ByVal Value As String)
      mstrMatchingAttributes = Value
    End Set
  End Property

  Public Property SwapBytes() As Boolean
    Get
      Return mblnSwapBytes
    End Get
    Set(ByVal Value As Boolean)
      mblnSwapBytes = Value
    End Set
  End Property

  Public Property Address() As String
    Get
      Return mstrAddress
    End Get
    Set(ByVal Value As String)
      mstrAddress = Value
    End Set
  End Property

  Public Property BitMask() As Long
    Get
      Return mlngBitMask
    End Get
    Set(ByVal Value As Long)
      mlngBitMask = Value
    End Set
  End Property

  Public Property MinValue() As Long
    Get
      Return mlngMinValue
    End Get
    Set(ByVal Value As Long)
      mlngMinValue = Value
    End Set
  End Property

  Public Property MaxValue() As Long
    Get
      Return mlngMaxValue
    End Get
    Set(ByVal Value As Long)
      mlngMaxValue = Value
    End Set
  End Property

  Public Property ReadAtSignOn() As Boolean
    Get
      Return mblnReadAtSignOn
    End Get
    Set(ByVal value As Boolean)
      mblnReadAtSignOn = value
    End Set
  End Property


  Public Property Length() As Integer
    Get
      Return mintLength
    End Get
    Set(ByVal value As Integer)
      mintLength = value
    End Set
  End Property


End Class
