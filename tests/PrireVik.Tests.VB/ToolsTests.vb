Imports PrireVik.General.Tools

''' <summary>
''' The rules the meter classes rest on in clsCollectionX: an unknown key gives Nothing, indexes are
''' 0-based in insertion order, Contains finds keys and unkeyed strings, Remove works by index and by
''' object.
''' </summary>
Public Class ToolsTests

    <Fact>
    Public Sub LookupsGiveNothingForAnUnknownKeyAndIndexInInsertionOrder()
        Dim colItems As New clsCollectionX
        Dim objFirst As New Object, objSecond As New Object
        colItems.Add(objFirst, "Security")
        colItems.Add(objSecond, "Daylight Saving")

        ' Looking up "security" finds the item added under "Security", so keys are matched without
        ' regard to letter case.
        Assert.Same(objFirst, colItems.Item("security"))
        Assert.Null(colItems.Item("Miscellaneous"))
        Assert.True(colItems.Exists("DAYLIGHT SAVING"))
        ' An Integer argument selects by position rather than by key, and the first item added is
        ' at 0.
        Assert.Same(objFirst, colItems.Item(0))
        Assert.Same(objSecond, colItems.Item(1))
        ' Index 2 equals Count, so it is one past the last item.
        Assert.ThrowsAny(Of ArgumentOutOfRangeException)(Function() colItems.Item(2))
        ' Enumerating gives the items in the order they were added.
        Assert.Equal({objFirst, objSecond}, colItems.Cast(Of Object))
        ' "SECURITY" clashes with "Security" because keys ignore case, and the refused Add leaves
        ' Count at 2.
        Assert.Throws(Of ArgumentException)(Sub() colItems.Add(New Object, "SECURITY"))
        Assert.Equal(2, colItems.Count)
    End Sub

    <Fact>
    Public Sub ContainsFindsKeysAndStringsAddedWithoutAKey()
        Dim colItems As New clsCollectionX
        colItems.Add("Maximum Demand")
        colItems.Add(New Object, "Config Options")

        ' A string added without a key is found by Contains as a value.
        Assert.True(colItems.Contains("Maximum Demand"))
        ' Exists checks keys only, so the same unkeyed string gives False here.
        Assert.False(colItems.Exists("Maximum Demand"))
        Assert.True(colItems.Contains("Config Options"))
        Assert.False(colItems.Contains("kVArh"))
    End Sub

    <Fact>
    Public Sub RemoveWorksByIndexAndByTheObjectItself()
        Dim colItems As New clsCollectionX
        Dim objA As New Object, objB As New Object, objC As New Object
        colItems.Add(objA, "A")
        colItems.Add(objB, "B")
        colItems.Add(objC, "C")

        ' Removing by the object itself also frees its key "B".
        colItems.Remove(objB)
        Assert.False(colItems.Exists("B"))
        ' With B gone, A is at 0, so removing index 0 moves C to 0, and its key still finds it.
        colItems.Remove(0)
        Assert.Same(objC, colItems.Item(0))
        Assert.Same(objC, colItems.Item("C"))
        ' "B" can be added again because the earlier removal freed the key.
        colItems.Add(objB, "B")
        colItems.Clear()
        Assert.Equal(0, colItems.Count)
    End Sub

End Class
