Imports System.Windows.Forms

Public Class TableTests
    ''' <summary>
    ''' Three-field table with three records; after AddRows the current record is the last one,
    ''' index 2.
    ''' </summary>
    Private Shared Function People() As IdxMem
        Dim t As New IdxMem
        t.Setup(0) = "Name" : t.Setup(1) = "Age" : t.Setup(2) = "City"
        t.Setup.Close()
        AddRows(t, "Ann|31|Lisbon", "Bob|7|Porto", "Cid|44|Faro")
        Return t
    End Function

    <Fact>
    Public Sub DefinesATableAndRefusesChangesOutOfTurn()
        Dim t As New IdxMem
        t.Setup(0) = "Name"
        t.Setup(1) = "Age"
        t.Setup.SetFieldType(1) = IdxMem.DataType.Numeric
        Assert.True(t.Setup.Close())
        ' A type set before Close reads back as Text afterwards.
        Assert.Equal(IdxMem.DataType.Text, t.Setup.SetFieldType(1))
        t.Setup(2) = "Late"
        t.Setup.SetFieldType(1) = IdxMem.DataType.Numeric
        t.Setup.SetFieldStringFormat(1) = "000"
        Assert.Equal(IdxMem.DataType.Numeric, t.Setup.SetFieldType(1))
        Assert.Equal("000", t.Setup.SetFieldStringFormat(1))
        ' Once a further field is named after Close, type and format settings hold, but the second
        ' Close gives False.
        Assert.False(t.Setup.Close())
        Assert.True(t.Data.Add())
        t.Debug.DebugMode = False
        Assert.Throws(Of InvalidOperationException)(Function() t(2))
    End Sub

    <Fact>
    Public Sub EditsRecordsInMemory()
        Dim t = People()
        Assert.Equal(3, t.Count)
        Assert.Equal(2, t.Index)
        t.Index = 0
        Assert.True(t.Data.InsertBeforeIndex(True))
        Assert.Equal("Ann,Ann,Bob,Cid", Column(t, 0))
        t.Index = 1
        ' Deleting only marks the record: Count stays 4 until ReIndex drops it.
        Assert.True(t.Data.DeleteAtIndex())
        Assert.Equal(4, t.Count)
        Assert.True(t.Data.ReIndex())
        Assert.Equal("Ann,Bob,Cid", Column(t, 0))
        Assert.True(t.Data.DeleteLastEntry())
        t.Index = 1
        Assert.True(t.Data.CopyAndAdd())
        ' CopyAndAdd appends a copy of the current record and makes the copy current.
        Assert.Equal(2, t.Index)
        Assert.Equal("Ann,Bob,Bob", Column(t, 0))
        t.Index = 0
        Assert.True(t.Data.SaveIndexedData())
        t(0) = "Changed"
        t.Index = 2
        ' The saved copy goes back to the record it was taken from, record 0, while Index stays at
        ' 2; a second restore finds nothing saved.
        Assert.True(t.Data.RestoreIndexedData())
        Assert.Equal(2, t.Index)
        Assert.Equal("Ann,Bob,Bob", Column(t, 0))
        Assert.False(t.Data.RestoreIndexedData())
        t.Index = 0
        ' AsyncAdd appends through AsyncIndex, so the new record is 3 and Index stays at 0.
        Assert.True(t.Data.AsyncAdd())
        Assert.Equal(3, t.AsyncIndex)
        Assert.Equal(0, t.Index)
        t.AsyncField(0) = "Dee"
        Assert.Equal("Ann,Bob,Bob,Dee", Column(t, 0))
        t.Data.ClearDataOnly()
        Assert.Equal(0, t.Count)
    End Sub

    <Fact>
    Public Sub RefusesRecordEditsWithoutACurrentRecord()
        Dim t As New IdxMem
        t.Setup(0) = "Name"
        ' Add is refused before Close; with no current record, inserting, copying and copying from
        ' no table are refused.
        Assert.False(t.Data.Add())
        t.Setup.Close()
        Assert.False(t.Data.InsertBeforeIndex(False))
        Assert.False(t.Data.CopyAndAdd())
        Assert.False(t.Data.CopyFieldsSameName(Nothing))
    End Sub

    <Fact>
    Public Sub CopiesFieldsOfTheSameName()
        Dim t = People()
        Dim other As New IdxMem
        other.Setup(0) = "city" : other.Setup(1) = "Other"
        other.Setup.Close()
        other.Data.Add()
        other(0) = "Madrid" : other(1) = "x"
        t.Index = 2
        ' "city" matches "City" regardless of case, and "Other" has no match; both the current and
        ' the async record get "Madrid".
        Assert.True(t.Data.CopyFieldsSameName(other))
        t.AsyncIndex = 0
        other.AsyncIndex = 0
        Assert.True(t.Data.AsyncCopyFieldsSameName(other))
        Assert.Equal("Madrid,Porto,Madrid", Column(t, 2))
        Assert.Equal("Ann,Bob,Cid", Column(t, 0))
    End Sub

    <Fact>
    Public Sub ReadsAndWritesFieldsByNumberAndName()
        Dim t = People()
        t.Index = 1
        Assert.Equal("7", t.FieldWithValidate(1))
        ' FieldWithValidate gives an empty string for a field that does not exist, even with
        ' DebugMode off, where the plain indexer throws.
        Assert.Equal("", t.FieldWithValidate(5))
        t.Setup.SetDataField("city", "Braga")
        Assert.Equal("Braga", t(2))
        ' Field names match regardless of case; an unknown name gives an empty string.
        Assert.Equal("Braga", t.GetNamedField("CITY"))
        Assert.Equal("", t.GetNamedField("Nope"))
        t.Index = 9
        ' An Index past the last record leaves no current record, -1.
        Assert.Equal(-1, t.Index)
        t.AsyncIndex = 0
        Assert.Equal("Ann", t.AsyncField(0))
        t.Debug.DebugMode = False
        t.Index = 0
        Assert.Throws(Of InvalidOperationException)(Function() t(7))
        Assert.Equal("", t.FieldWithValidate(7))
    End Sub

    <Fact>
    Public Sub UtilHelpersTransformText()
        Assert.Equal("a b c", a_idxMemUtil.StripTab("aýbþc"))
        ' PadString pads or cuts to exactly the given width.
        Assert.Equal("ab   ", a_idxMemUtil.PadString("ab  ", 5))
        Assert.Equal("abcde", a_idxMemUtil.PadString("abcdefg", 5))
        ' The outer quotes are removed and the doubled quote inside is kept.
        Assert.Equal("O''Brien", a_idxMemUtil.RemoveSingleQuotes("'O''Brien'"))
        Assert.Equal("&Rampersand&D", a_idxMemUtil.TranslateDBFieldToIdxMemFormat("R&D"))
        Assert.Equal("plain", a_idxMemUtil.TranslateDBFieldToIdxMemFormat("plain"))
    End Sub

    <Fact>
    Public Sub MyMsgBoxShowsATopmostBox()
        Dim title As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The timer takes the title of the newest open form and closes
                                   ' it, so Show returns and the title can be checked.
                                   Dim box = Application.OpenForms.Cast(Of Form).LastOrDefault
                                   If box IsNot Nothing AndAlso box.Text <> "" Then title = box.Text : box.Close()
                               End Sub
        timer.Start()
        MyMsgBox.Show("hello")
        timer.Stop()
        Assert.Equal("Msg", title)
    End Sub
End Class
