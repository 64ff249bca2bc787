' Keeps meter attributes in a clsCollectionX keyed by attribute name, with add-or-update, lookup
' by name or index, removal and counting. Add is the main path: it reuses the attribute already
' stored under the name or creates and stores a new one. It then overwrites the value, IDs, flags
' and detail, but keeps the stored FRAM value and alias when the new ones are empty. Item, Remove
' and Add catch exceptions and return Nothing or False instead of throwing. Add also records the
' exception message in a private error string.
Option Explicit On

Imports System
Imports PrireVik.General.Tools.mdlError

Public Class clsAttributes


  'Constructor
  Sub New()
  End Sub


#Region "Attributes"

  ''' <summary>
  ''' Holds the message of the last exception caught in Add.
  ''' </summary>
  Private mstrCurrentError As String
  Private mcolItems As New PrireVik.General.Tools.clsCollectionX

  Public ReadOnly Property ActiveCount() As Integer
    Get
      '--------------------------------------------------------------------------------------
      'Routine function to return the number of active meter attributes in a collection object
      '--------------------------------------------------------------------------------------

      Dim lintCount As Integer
      Dim lobjAttrib As clsAttribute
      Try
        ' An attribute is active only when both its display value and its FRAM value are
        ' non-empty. Any exception during the loop makes the count 0.
        For Each lobjAttrib In mcolItems
          ' And does not short-circuit in VB, so both comparisons are evaluated for every item.
          If lobjAttrib.Value <> "" And lobjAttrib.FRAMValue <> "" Then
            lintCount = lintCount + 1
          End If
        Next
        Return lintCount
      Catch ex As Exception
        Return 0
      End Try
    End Get
  End Property
  Public ReadOnly Property Count() As Integer
    Get
      Return mcolItems.Count
    End Get
  End Property
  Public ReadOnly Property Items() As PrireVik.General.Tools.clsCollectionX
    Get
      Return mcolItems
    End Get
  End Property

  Public Function Exists(ByVal strItem As String) As Boolean
    Return mcolItems.Exists(strItem)
  End Function


  Public Function Add(ByVal strName As String,
                     Optional ByVal strAttributeValue As String = "",
                     Optional ByVal strFRAMValue As String = "",
                     Optional ByVal strAddress As String = "",
                     Optional ByVal intLength As Integer = 1,
                     Optional ByVal lngBitMask As Long = 0,
                     Optional ByVal lngMinValue As Long = 0,
                     Optional ByVal lngMaxValue As Long = 0,
                     Optional ByVal blnReadAtSignOn As Boolean = False,
                     Optional ByVal intID As Integer = 0,
                     Optional ByVal strAlias As String = "",
                     Optional ByVal blnShowAsToolTip As Boolean = True,
                     Optional ByVal blnConfigModeOnly As Boolean = False,
                     Optional ByVal blnSwapBytes As Boolean = False,
                     Optional ByVal blnInvertBitMask As Boolean = False,
                     Optional ByVal blnConfigureData As Boolean = False,
                     Optional intAttributeID As Integer = 0) As clsAttribute

    Dim lobjAttribute As clsAttribute

    Try
      ' The name is the key, so a second Add with the same name updates the existing object rather
      ' than storing a duplicate.
      If mcolItems.Contains(strName) Then
        lobjAttribute = mcolItems.Item(strName)
      Else
        lobjAttribute = New clsAttribute()
        lobjAttribute.Name = strName
        mcolItems.Add(lobjAttribute, strName)
      End If

      'Populate the value object
      With lobjAttribute
        ' These fields are overwritten on every call, so omitted optional arguments reset them to
        ' their defaults; for example, ShowInToolTip goes back to True and Address to "".
        .Value = strAttributeValue
        .MeterAttributeID = intID
        .AttributeID = intAttributeID

        'Only update some of the Original Value
        'The Original Value should not be reset when it is not returned from the Db
        If Not strFRAMValue = "" Then
          .FRAMValue = strFRAMValue
        End If
        If Not strAlias = "" Then
          .AliasName = strAlias
        End If
        .ShowInToolTip = blnShowAsToolTip
        .ConfigModeOnly = blnConfigModeOnly
        .InvertBitMask = blnInvertBitMask
        'Populate the detail 

        With .Detail
          .Address = strAddress
          .BitMask = lngBitMask
          .MinValue = lngMinValue
          .MaxValue = lngMaxValue
          .ReadAtSignOn = blnReadAtSignOn
          .Length = intLength
          .SwapBytes = blnSwapBytes
          .ConfigureData = blnConfigureData
        End With
      End With

      ' The returned object is the one held in the collection, so later changes made through it
      ' affect the stored attribute.
      Add = lobjAttribute

    Catch ex As Exception
      mstrCurrentError = "Internal Error: " & ex.Message.ToString()
      Add = Nothing
    Finally
      ' Clearing the local reference does not change the result, because Add was already assigned
      ' before Finally runs.
      lobjAttribute = Nothing
    End Try

  End Function

  ''' <summary>
  ''' A missing key makes this return Nothing instead of throwing, so callers must check the result.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal strItem As String) As clsAttribute
    Get
    Try
      Item = mcolItems.Item(strItem)
    Catch ex As Exception
      Item = Nothing
    End Try
    End Get
  End Property

  ''' <summary>
  ''' An index the collection rejects also yields Nothing rather than an exception.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal intIndex As Integer) As clsAttribute
    Get
    Try
      Item = mcolItems.Item(intIndex)
    Catch ex As Exception
      Item = Nothing
    End Try
    End Get
  End Property
  ''' <summary>
  ''' Returns False instead of throwing when the collection cannot remove the given index.
  ''' </summary>
  Public Function Remove(ByVal intIndex As Integer) As Boolean
    Try
      mcolItems.Remove(intIndex)
      Remove = True
    Catch ex As Exception
      Remove = False
    End Try
  End Function
  Public Sub Clear()
    ' Replaces the collection rather than emptying it, so a reference obtained earlier from Items
    ' still holds the old attributes.
    mcolItems = New PrireVik.General.Tools.clsCollectionX
  End Sub
#End Region


End Class
