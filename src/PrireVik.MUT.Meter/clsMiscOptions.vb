' Keeps a set of named options, each a name/value pair, in a clsCollectionX keyed by the option
' name. Lookups by name or by index return "" rather than raising when an item is absent or cannot
' be read. Add and Remove swallow exceptions, so callers are not told when either fails.
Imports PrireVik.General.Tools

Public Class clsMiscOptions
    ''' <summary>
    ''' Private pair type; outside code sees only its name and value, as strings.
    ''' </summary>
    Private Class clsOption
        Private mstrName As String
        Private mstrValue As String
        Public Property Name() As String
            Get
                Return mstrName
            End Get
            Set(ByVal Value As String)
                mstrName = Value
            End Set
        End Property
        Public Property Value() As String
            Get
                Return mstrValue
            End Get
            Set(ByVal Value As String)
                mstrValue = Value
            End Set
        End Property
    End Class
    Private mcolItems As clsCollectionX
    Public ReadOnly Property Count() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property
    Public Function Exists(ByVal strItem As String) As Boolean
        Return mcolItems.Exists(strItem)
    End Function
    ''' <summary>
    ''' Adds a name only when the lookup finds no item with that key, so duplicate names are
    ''' ignored. The new item's Value stays unset, and any exception is discarded silently.
    ''' </summary>
    Public Sub Add(ByVal strItem As String)
        Dim oItem As clsOption
        Try
            oItem = mcolItems.Item(strItem)
            If oItem Is Nothing Then
                oItem = New clsOption
                oItem.Name = strItem
                mcolItems.Add(oItem, strItem)
            End If
        Catch ex As Exception
        Finally
            oItem = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns the value for a name. While Value is unset, ToString on Nothing raises, and the
    ''' catch turns that into "".
    ''' </summary>
    Public Function Item(ByVal strItem As String) As String
        Dim oItem As clsOption
        Try
            oItem = mcolItems.Item(strItem)
            If oItem Is Nothing Then Return ""
            Return oItem.Value.ToString
        Catch ex As Exception
            Console.WriteLine("Item " & ex.Message.ToString)
            Return ""
        Finally
            oItem = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Index lookup uses whatever indexing clsCollectionX applies; a miss or an error gives "".
    ''' </summary>
    Public Function Item(ByVal intIndex As Integer) As String
        Dim oItem As clsOption
        Try
            oItem = mcolItems.Item(intIndex)
            If oItem Is Nothing Then Return ""
            Return oItem.Value.ToString
        Catch ex As Exception
            Console.WriteLine("Item " & ex.Message.ToString)
            Return ""
        Finally
            oItem = Nothing
        End Try
    End Function
    Public Function ItemName(ByVal strItem As String) As String
        Dim oItem As clsOption
        Try
            oItem = mcolItems.Item(strItem)
            If oItem Is Nothing Then Return ""
            Return oItem.Name
        Catch ex As Exception
            Console.WriteLine("Item " & ex.Message.ToString)
            Return ""
        Finally
            oItem = Nothing
        End Try
    End Function
    Public Function ItemName(ByVal intIndex As Integer) As String
        Dim oItem As clsOption
        Try
            oItem = mcolItems.Item(intIndex)
            If oItem Is Nothing Then Return ""
            Return oItem.Name
        Catch ex As Exception
            Console.WriteLine("Item " & ex.Message.ToString)
            Return ""
        Finally
            oItem = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Removes the found item object rather than removing by key; a name that is not found changes
    ''' nothing.
    ''' </summary>
    Public Sub Remove(ByVal strItem As String)
        Dim oItem As clsOption
        Try
            oItem = mcolItems.Item(strItem)
            If Not oItem Is Nothing Then
                mcolItems.Remove(oItem)
            End If
        Catch ex As Exception
            Console.WriteLine("Item " & ex.Message.ToString)
        Finally
            oItem = Nothing
        End Try
    End Sub
    Public Sub Clear()
        ' Drops every option by starting a new empty collection.
        mcolItems = New clsCollectionX
    End Sub
    Public Sub New()
        mcolItems = New clsCollectionX
    End Sub
End Class
