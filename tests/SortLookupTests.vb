Imports System.Windows.Forms

Public Class SortLookupTests
    ''' <summary>
    ''' Sorts a fresh table on the given fields: field 0 is added with 10 as its second argument and
    ''' every other field with 0, a lookup is set up on request, and Sort must succeed.
    ''' </summary>
    Private Shared Function Sorted(ByVal direction As SortOrder, ByVal lookup As Boolean, ParamArray fields As Integer()) As IdxMem
        Dim t = Fruit()
        t.Sort.Initialize()
        For Each f In fields
            t.Sort.Add(f, If(f = 0, 10, 0))
        Next
        If lookup Then t.Sort.SetLookup()
        t.Sort.Sort_By = direction
        Assert.True(t.Sort.Sort())
        Return t
    End Function

    <Fact>
    Public Sub SortsOnOneOrTwoFields()
        Dim t = Sorted(SortOrder.None, False, 0, 1)
        ' Text compares without case, and a tie goes to field 1 as a number: apple 1, apple 3,
        ' Apple 9.
        Assert.Equal("apple,apple,Apple,banana,cherry,date,fig,Fig,grape,kiwi,lemon,pear", Column(t, 0))
        Assert.Equal("1,3,9,3,55,100,2,7,3,40,8,12", Column(t, 1))
    End Sub

    <Fact>
    Public Sub SortsTypedFieldsInTheirOwnOrder()
        Assert.Equal("1,2,3,3,3,7,8,9,12,40,55,100", Column(Sorted(SortOrder.None, False, 1), 1))
        Assert.Equal("0.5,0.99,1.25,1.5,1.5,2,2.5,3.75,4,7,10.25,12", Column(Sorted(SortOrder.None, False, 2), 2))
        ' Dates with and without a time sort by their full value, 09:30 before 12:00 on the same
        ' day.
        Assert.Equal("2020-02-29,2021-01-01,2022-05-05,2023-12-31 23:59,2024-01-15,2024-02-01,2024-03-01 01:00," &
                     "2024-03-01 09:30,2024-03-01 12:00,2024-03-01 13:01,2024-03-01 13:05,2024-06-30", Column(Sorted(SortOrder.None, False, 3), 3))
        ' A date key keeps its seconds: three times in one minute sort by them.
        Dim times = Fruit()
        AddRows(times, "plum|1|1|2024-03-01 09:30:40", "quince|1|1|2024-03-01 09:30:05")
        times.Sort.Initialize()
        times.Sort.Add(3, 0)
        Assert.True(times.Sort.Sort())
        ' "apple" appears just before the two new rows, at 09:30 with no seconds.
        Assert.Contains("apple,quince,plum", Column(times, 0))
        ' ShortenFields narrows only a text key; a numeric key keeps its width.
        Dim t = Fruit()
        t.Sort.Initialize()
        t.Sort.ShortenFields = 1
        t.Sort.Add(1, 0)
        Assert.True(t.Sort.Sort())
        Assert.Equal("1,2,3,3,3,7,8,9,12,40,55,100", Column(t, 1))
    End Sub

    <Fact>
    Public Sub SortWithoutInitializeThrowsAndTheProcessGoesOn()
        Dim t = Fruit()
        ' The failing Sort opens a message box; the timer closes any titled open form so the call
        ' can return and the throw be seen.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text <> "").ToList
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        Assert.Throws(Of InvalidOperationException)(Function() t.Sort.Sort())
        timer.Stop()
    End Sub

    <Fact>
    Public Sub SortsAscendingOrDescending()
        ' Equal keys keep record order ascending (Fig before fig), and descending is the exact
        ' reverse (fig before Fig).
        Assert.Equal("apple,apple,Apple,banana,cherry,date,Fig,fig,grape,kiwi,lemon,pear", Column(Sorted(SortOrder.Ascending, False, 0), 0))
        Assert.Equal("pear,lemon,kiwi,grape,fig,Fig,date,cherry,banana,Apple,apple,apple", Column(Sorted(SortOrder.Descending, False, 0), 0))
        Assert.Equal("100,55,40,12,9,8,7,3,3,3,2,1", Column(Sorted(SortOrder.Descending, False, 1), 1))
        Dim comparer As Collections.IComparer = New idxMemSortComp(Fruit().Sort)
        ' An empty string sorts before any text.
        Assert.True(comparer.Compare("", "apple") < 0)
    End Sub

    <Fact>
    Public Sub LookupMakesTheFirstEqualKeyCurrent()
        Dim t = Sorted(SortOrder.None, True, 0, 1)
        Assert.True(t.Lookup.Lookup("APPLE"))
        ' The search ignores case and stops at the first of the equal keys in sorted order, the
        ' apple with quantity 1.
        Assert.Equal(0, t.Index)
        Assert.Equal("1", t(1))
        Assert.False(t.Lookup.Lookup("zzz"))
        ' A key that is not found leaves no current record.
        Assert.Equal(-1, t.Index)
        t.Lookup.Initialize()
        Assert.True(t.Lookup.LookupMultiKey("apple"))
        ' Each LookupMultiKey call supplies the next key field, so "apple" then "9" finds Apple at
        ' sorted row 2.
        Assert.True(t.Lookup.LookupMultiKey("9"))
        Assert.Equal(2, t.Index)
        Assert.False(t.Lookup.LookupMultiKey("x"))
        t.Lookup.Initialize()
        Assert.True(t.Lookup.LookupMultiKey("fig"))
        ' No fig has quantity 3, so the second part fails; Initialize starts a new multi-key
        ' search.
        Assert.False(t.Lookup.LookupMultiKey("3"))
    End Sub

    <Fact>
    Public Sub LookupFollowsTheSortDirection()
        Dim t = Sorted(SortOrder.Descending, True, 0)
        Assert.True(t.Lookup.Lookup("apple"))
        ' Sorted descending, the first equal key for "apple" is Apple at row 9, ahead of the two
        ' lowercase rows.
        Assert.Equal(9, t.Index)
        Assert.True(t.Lookup.Lookup("pear"))
        Assert.Equal(0, t.Index)
        Assert.False(t.Lookup.Lookup("mango"))
        Dim n = Sorted(SortOrder.None, True, 1)
        Assert.True(n.Lookup.Lookup("3"))
        ' On a numeric key, "3" first matches row 2, after 1 and 2.
        Assert.Equal(2, n.Index)
    End Sub

    <Fact>
    Public Sub LookupTakesTheOtherTablesValuesByName()
        Dim t = Sorted(SortOrder.None, True, 0, 1)
        Dim other As New IdxMem
        other.Setup(0) = "qty" : other.Setup(1) = "name"
        other.Setup.Close()
        other.Data.Add()
        other(0) = "3" : other(1) = "banana"
        ' The key values are taken from the other table's fields by name, not position: qty is
        ' first there and name second.
        Assert.True(t.Lookup.Lookup(other))
        Assert.Equal("banana", t(0))
        t.Lookup.Initialize()
        Assert.True(t.Lookup.LookupMultiKey(other))
        Assert.Equal("banana", t(0))
    End Sub

    <Fact>
    Public Sub AsyncLookupMovesOnlyTheSecondCursor()
        Dim t = Sorted(SortOrder.None, True, 0, 1)
        t.Index = 0
        Assert.True(t.Lookup.AsyncLookup("kiwi"))
        Assert.Equal("kiwi", t.AsyncField(0))
        ' The async forms move only AsyncIndex; Index stays at 0 even when the search fails.
        Assert.Equal(0, t.Index)
        t.Lookup.AsyncInitialize()
        Assert.True(t.Lookup.AsyncLookupMultiKey("grape"))
        Assert.True(t.Lookup.AsyncLookupMultiKey("3"))
        Assert.Equal("grape", t.AsyncField(0))
        Assert.False(t.Lookup.AsyncLookup("nope"))
        Assert.Equal(-1, t.AsyncIndex)
        Assert.Equal(0, t.Index)
    End Sub

    <Fact>
    Public Sub CaseSensitiveKeysKeepCase()
        Dim t = Fruit()
        t.Sort.Initialize()
        t.Sort.CaseSensitive = True
        t.Sort.Add(0, 10)
        t.Sort.SetLookup()
        t.Sort.Sort()
        Assert.True(t.Lookup.Lookup("Apple"))
        Assert.Equal("Apple", t(0))
        ' With CaseSensitive set, "Apple" is found and "APPLE" is not.
        Assert.False(t.Lookup.Lookup("APPLE"))
    End Sub

    <Fact>
    Public Sub RefusesSortChangesOutOfTurn()
        Dim t = Sorted(SortOrder.None, False, 0)
        ' After a sort, adding keys or a lookup is refused until Initialize, and a key on field 9,
        ' which the table lacks, is refused too.
        Assert.False(t.Sort.Add(1, 0))
        Assert.False(t.Sort.SetLookup())
        t.Sort.Initialize()
        Assert.False(t.Sort.Add(9, 5))
    End Sub

    <Fact>
    Public Sub LookupWithoutKeysFailsByTheErrorRule()
        Dim t = Fruit()
        ' Without sort keys the lookup gives False; with DebugMode off it throws and keeps the
        ' cause.
        Assert.False(t.Lookup.Lookup("apple"))
        t.Debug.DebugMode = False
        Assert.Throws(Of InvalidOperationException)(Function() t.Lookup.Lookup("apple"))
        Assert.NotNull(t.Debug.Exception)
    End Sub
End Class
