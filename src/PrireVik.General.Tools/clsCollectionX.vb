''' <summary>
''' An ordered collection of items, each with an optional string key. Keys match without regard to
''' case, as in a VB Collection, and a key may be used once only. Indexes are 0-based in insertion
''' order, and For Each yields the items in that order. Looking up an unknown key gives Nothing.
''' </summary>
Public Class clsCollectionX
    Implements IEnumerable

#Region " Declarations "

    Private mcolItems As New List(Of Object)

    Private mcolKeys As New List(Of String)

#End Region

#Region " Properties "

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    ''' <summary>
    ''' Nothing for a key that is not in the collection.
    ''' </summary>
    Public ReadOnly Property Item(ByVal strKey As String) As Object
        Get
            Dim intIndex As Integer = indexOfKey(strKey)
            If intIndex < 0 Then
                Return Nothing
            End If
            Return mcolItems(intIndex)
        End Get
    End Property

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
    ''' </summary>
    Public ReadOnly Property Item(ByVal intIndex As Integer) As Object
        Get
            Return mcolItems(intIndex)
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Adds at the end. A key already in use throws ArgumentException and nothing is added.
    ''' </summary>
    Public Sub Add(ByVal objItem As Object, Optional ByVal strKey As String = Nothing)
        If strKey IsNot Nothing AndAlso indexOfKey(strKey) >= 0 Then
            Throw New ArgumentException("Key already in collection: " & strKey)
        End If
        mcolItems.Add(objItem)
        mcolKeys.Add(strKey)
    End Sub

    Public Function Exists(ByVal strKey As String) As Boolean
        Return indexOfKey(strKey) >= 0
    End Function

    ''' <summary>
    ''' True for a key, and for a string item that was added without a key.
    ''' </summary>
    Public Function Contains(ByVal strValue As String) As Boolean
        Dim intIndex As Integer
        If indexOfKey(strValue) >= 0 Then
            Return True
        End If
        For intIndex = 0 To mcolItems.Count - 1
            If mcolKeys(intIndex) Is Nothing AndAlso TypeOf mcolItems(intIndex) Is String _
                AndAlso String.Equals(CStr(mcolItems(intIndex)), strValue, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
    ''' </summary>
    Public Sub Remove(ByVal intIndex As Integer)
        mcolItems.RemoveAt(intIndex)
        mcolKeys.RemoveAt(intIndex)
    End Sub

    ''' <summary>
    ''' Removes the first entry holding this very object. An object not in the collection is ignored.
    ''' </summary>
    Public Sub Remove(ByVal objItem As Object)
        Dim intIndex As Integer
        For intIndex = 0 To mcolItems.Count - 1
            If mcolItems(intIndex) Is objItem Then
                Remove(intIndex)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub Clear()
        mcolItems.Clear()
        mcolKeys.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mcolItems.GetEnumerator()
    End Function

#End Region

#Region " Private Methods "

    Private Function indexOfKey(ByVal strKey As String) As Integer
        Dim intIndex As Integer
        If strKey Is Nothing Then
            Return -1
        End If
        For intIndex = 0 To mcolKeys.Count - 1
            If String.Equals(mcolKeys(intIndex), strKey, StringComparison.OrdinalIgnoreCase) Then
                Return intIndex
            End If
        Next
        Return -1
    End Function

#End Region

End Class
