Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' xUnit builds a new instance of this class for each test and calls Dispose after it, so every
''' test starts with its own form, view and freshly built table.
''' </summary>
Public Class ListViewTests
    Implements IDisposable

    Private ReadOnly form As New Form
    Private ReadOnly view As New ListView With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The table behind every test: its twelve records fill the view, and tests that need another
    ''' table build one themselves.
    ''' </summary>
    Private ReadOnly t As IdxMem = Fruit()

    Public Sub New()
        form.Controls.Add(view)
        ' Showing the form creates the control handles before the table is bound, so the view is
        ' exercised as a live control rather than an unshown one.
        form.Show()
        t.ListView.MyListview = view
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Joins one column's text over all rows in their display order, e.g. "pear,apple,Fig", so
    ''' whole-column order can be checked with one assertion.
    ''' </summary>
    Private Function Texts(ByVal column As Integer) As String
        Return String.Join(",", view.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(column).Text))
    End Function

    ''' <summary>
    ''' Acts like a user dragging a column edge: it raises ColumnWidthChanging through the view's
    ''' protected raiser and returns the width and cancel flag that the table's handler left in the
    ''' event arguments.
    ''' </summary>
    Private Sub UserResizes(ByVal column As Integer, ByVal width As Integer, ByRef newWidth As Integer, ByRef cancelled As Boolean)
        Dim e As New ColumnWidthChangingEventArgs(column, width)
        GetType(ListView).GetMethod("OnColumnWidthChanging", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(view, {e})
        newWidth = e.NewWidth
        cancelled = e.Cancel
    End Sub

    <Fact>
    Public Sub LoadsRecordsInTheSetupsLayout()
        t.ListView.Setup.DefaultWidth = 90
        t.ListView.Setup.SetColumnWidth(0) = 120
        t.ListView.Setup.ColAlias(1) = "Quantity"
        t.ListView.Setup(2) = "0.000"
        t.ListView.Setup(3) = "dd/MM/yyyy"
        Assert.Equal("0.000", t.ListView.Setup(2))
        Assert.Equal(0, t.ListView.Load())
        ' The alias replaces the header text of column 1, every column without its own width gets
        ' 90, and a trailing "idxMem Record" column of width 0 holds each row's record number.
        Assert.Equal({"Name:120", "Quantity:90", "Price:90", "When:90", "idxMem Record:0"}, view.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text & ":" & c.Width).ToArray)
        Assert.Equal(12, view.Items.Count)
        ' Row 1 shows the price through "0.000" and the date through "dd/MM/yyyy", and its last
        ' cell is its record number "1".
        Assert.Equal({"apple", "3", "10.250", "01/03/2024", "1"}, view.Items(1).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray)
        ' Load(start, count) appends a block of records to the rows already shown, so two calls of
        ' three give six rows in record order.
        t.ListView.Load(0, 3)
        t.ListView.Load(3, 3)
        Assert.Equal("pear,apple,Fig,apple,kiwi,banana", Texts(0))
        t.ListView.Load(6, 3)
        ' Asking for five records from record 9 adds only the three that remain, ending at twelve
        ' rows.
        t.ListView.Load(9, 5)
        Assert.Equal("pear,apple,Fig,apple,kiwi,banana,Apple,date,fig,cherry,grape,lemon", Texts(0))
        ' Only records whose field 0 is exactly "apple" are shown, records 1 and 3; "Apple" at
        ' record 6 is left out.
        t.ListView.LoadUsingKey(0, "apple")
        Assert.Equal("1,3", Texts(4))
        t.ListView.Setup.MaxRecords = 4
        t.ListView.Load()
        Assert.Equal(4, view.Items.Count)
        t.ListView.Setup.MaxRecords = 0
        t.Index = 5
        t(1) = ""
        ' With field 1 of record 5 blanked, the next load skips that record, so "banana" has no
        ' row.
        t.ListView.Setup.SkipFieldIsBlank = 1
        t.ListView.Load()
        Assert.DoesNotContain("banana", Texts(0))
        ' A width for a column that does not exist is accepted without an exception.
        t.ListView.Setup.SetColumnWidth(9) = 10
        Assert.False(t.ListView.idxMemHandlingEvent)
        Dim menu As New ContextMenuStrip
        t.ListView.ContextMenu = menu
        Assert.Same(menu, t.ListView.ContextMenu)
    End Sub

    <Fact>
    Public Sub ShowsTypedValuesInTheirFormats()
        t.Index = 0
        t(1) = "5200000000"
        t.ListView.Setup(1) = "#,##0"
        t(0) = "True"
        t.Setup.SetFieldType(0) = IdxMem.DataType.Boolean_
        t.ListView.Setup(0) = "Yes/No"
        Assert.Equal(0, t.ListView.Load())
        Assert.Equal("5,200,000,000", view.Items(0).SubItems(1).Text)
        Assert.Equal("Yes", view.Items(0).Text)
    End Sub

    <Fact>
    Public Sub ForbidResizeUndoesAUserResize()
        Dim width As Integer, cancelled As Boolean
        ' The load builds the columns the simulated resizes act on.
        t.ListView.Load()
        UserResizes(1, 300, width, cancelled)
        Assert.Equal(300, width)
        Assert.False(cancelled)
        ' Column 4 is the width-0 record column; its resize is cancelled and kept at 0, so it
        ' stays hidden.
        UserResizes(4, 50, width, cancelled)
        Assert.Equal(0, width)
        Assert.True(cancelled)
        t.ListView.Setup.ForbidResize = True
        UserResizes(1, 300, width, cancelled)
        ' With ForbidResize on, the handler cancels the drag and hands back 80 instead of the 300
        ' asked for.
        Assert.Equal(80, width)
        Assert.True(cancelled)
    End Sub

    <Fact>
    Public Sub SelectsRowsByRecordOrRow()
        t.ListView.Load()
        t.Index = 4
        Assert.Equal("kiwi", t.ListView.SetSelectionAtIndex(IdxMem.Selection_Type.Single_Selection).Text)
        Assert.Equal(4, t.ListView.GetSelectedPosition)
        Assert.Equal("kiwi", t.ListView.GetSelectedField(0))
        ' Selecting view row 6 also makes record 6 current, which is why field 0 then reads
        ' "Apple".
        Assert.Equal(6, t.ListView.SetSelectionAtListViewIndex(6))
        Assert.Equal("Apple", t(0))
        Assert.Equal(-1, t.ListView.SetSelectionAtListViewIndex(40))
        ' Each call hands back the next selected record, 4 and then 6, and -1 once none are left.
        Assert.Equal({4, 6, -1}, Enumerable.Range(0, 3).Select(Function(i) t.ListView.GetSelectedIndexes(IdxMem.Selection_Type.Multiple_Selection)).ToArray)
        Assert.Equal(4, t.ListView.GetSelectedIndexes(IdxMem.Selection_Type.Single_Selection))
        ' With rows 4 and 6 both selected this gives an empty string, where with only kiwi
        ' selected it gave the name.
        Assert.Equal("", t.ListView.GetSelectedField(0))
        Assert.True(t.ListView.ClearSelection())
        Assert.Equal(-1, t.ListView.GetSelectedPosition)
        ' GetIndex maps view row 2 to its record and makes that record current.
        Assert.Equal(2, t.ListView.GetIndex(2))
        Assert.Equal("Fig", t(0))
        t.Index = 5
        Assert.Equal("banana", t.ListView.GetItemAtIndex.Text)
        Assert.Equal("banana", t.ListView.GetItemAtIndexSyncronized.Text)
        Assert.True(t.ListView.CheckExists())
        Assert.Equal(12, t.ListView.Count)
        t.ListView(1) = True
        Assert.True(t.ListView(1))
    End Sub

    <Fact>
    Public Sub FindsRowsInItsOwnAndExternalViews()
        t.ListView.Load()
        t.Index = 0
        ' A True third argument ignores case, so "KIWI" matches only in that mode; a column that
        ' does not exist gives -1.
        Assert.Equal(4, t.ListView.FindIndex(0, "kiwi", True))
        Assert.Equal(4, t.ListView.FindListViewIndex(0, "kiwi", True))
        Assert.Equal(4, t.ListView.FindIndex(0, "KIWI", True))
        Assert.Equal(-1, t.ListView.FindIndex(0, "KIWI", False))
        Assert.Equal(-1, t.ListView.FindIndex(9, "kiwi", False))
        Dim external As New ListView With {.View = System.Windows.Forms.View.Details}
        ' The last cell of each row holds a record number, as in the table's own fill, so a find
        ' in this view can report the record.
        For Each row In {({"x", "", "", "", "7"}), ({"kiwi", "", "", "", "4"})}
            external.Items.Add(New ListViewItem(row))
        Next
        ' In the other view, the row is 1 while FindIndex reports 4, the record number stored in
        ' that row.
        Assert.Equal(1, t.ListView.FindListViewIndex(external, 0, "kiwi"))
        Assert.Equal(4, t.ListView.FindIndex(external, 0, "kiwi"))
        Assert.Equal(1, t.ListView.FindListViewIndex(external, 0, "KIWI"))
    End Sub

    <Fact>
    Public Sub AnAddedRowMapsToItsRowAfterAFilteredFill()
        t.ListView.LoadUsingKey(0, "apple")
        t.Index = 3
        t.Data.CopyAndAdd()
        t(0) = "zed"
        Assert.True(t.ListView.AddFromidxMem())
        Assert.True(t.ListView.AddFromidxMemDisplay())
        ' After the filtered fill of two rows, the added record is found at 2, not at its record
        ' number 12.
        Assert.Equal(2, t.ListView.FindIndex(0, "zed", False))
    End Sub

    <Fact>
    Public Sub SyncsBetweenRecordsAndRows()
        Assert.Equal(0, t.ListView.SyncToListView())
        Assert.Equal(12, view.Items.Count)
        t.Index = 3
        t.Data.CopyAndAdd()
        ' AddFromidxMem succeeds without adding a row; the row appears only with
        ' AddFromidxMemDisplay, carrying record number "12".
        Assert.True(t.ListView.AddFromidxMem())
        Assert.Equal(12, view.Items.Count)
        Assert.True(t.ListView.AddFromidxMemDisplay())
        Assert.Equal("12", view.Items(12).SubItems(4).Text)
        t.Index = 2
        t(0) = "FIG!"
        Assert.True(t.ListView.UpdateItemAtIndex())
        Assert.Equal("FIG!", view.Items(2).Text)
        Assert.True(t.ListView.DeleteItemAtIndex())
        Assert.Equal(12, view.Items.Count)
        ' The table is rebuilt from the view's rows, so the record count follows the rows; one row
        ' in another view leaves one record.
        Assert.Equal(12, t.ListView.SyncFromListView())
        Assert.Equal(12, t.Count)
        Dim external As New ListView
        external.Items.Add(New ListViewItem({"a", "b"}))
        Assert.Equal(1, t.ListView.SyncFromListView(external))
        Assert.Equal(1, t.Count)
        t.ListView.Load()
        Assert.True(t.ListView.ClearListViewOnly())
        Assert.Equal(0, view.Items.Count)
        Assert.Equal(5, view.Columns.Count)
        t.ListView.Load()
        Assert.True(t.ListView.ClearListView(False))
        Assert.Equal(5, view.Columns.Count)
        Assert.Equal(0, t.DataHolder.Count)
        ' A second table bound to the same view takes over its columns, and its Clear(True) also
        ' removes them.
        Dim other = Fruit()
        other.ListView.MyListview = view
        other.ListView.Load()
        other.Data.Clear(True)
        Assert.Equal(0, view.Columns.Count)
        Assert.Equal(0, other.Count)
    End Sub

    <Fact>
    Public Sub ProgressFollowsTheFill()
        Dim bar As New ProgressBar, label As New Label, box As New GroupBox
        form.Controls.Add(bar)
        t.Progress.ProgressForm = form
        t.Progress.ProgressBar = bar
        t.Progress.ProgressLabel = label
        t.Progress.ProgressGroupBox = box
        t.ListView.Load()
        ' Twelve records are counted from 0, so the bar's maximum and final value are 11 and the
        ' label reads "11 / 11".
        Assert.Equal(11, bar.Maximum)
        Assert.Equal(11, bar.Value)
        Assert.Equal("11 / 11", label.Text)
        Assert.Equal("100%", box.Text)
        t.Progress.ClearProgressBar()
        t.Progress.ClearProgressLabel()
        t.Progress.ClearProgressGroupBox()
        Assert.Equal(0, bar.Value)
        Assert.Equal("", label.Text)
        Assert.Equal("", box.Text)
    End Sub

    <Fact>
    Public Sub SortsAnExternalListViewByColumnType()
        t.ListView.Load()
        t.ListView.SortExternalListview(view, New ColumnClickEventArgs(1))
        ' Column 1 sorts as numbers, so 100 comes last, not after 1 as in text order; a second
        ' click on the same column reverses it.
        Assert.Equal("1,2,3,3,3,7,8,9,12,40,55,100", Texts(1))
        t.ListView.SortExternalListview(view, New ColumnClickEventArgs(1))
        Assert.Equal("100,55,40,12,9,8,7,3,3,3,2,1", Texts(1))
        t.ListView.SortExternalListview(view, New ColumnClickEventArgs(2))
        Assert.Equal("0.5,0.99,1.25,1.5,1.5,2,2.5,3.75,4,7,10.25,12", Texts(2))
    End Sub

    <Fact>
    Public Sub CancelAndKillStopAFill()
        ' A cancel set before the fill does not stop it; all twelve rows still load.
        t.ListView.Setup.CancelRequest = True
        t.ListView.Load()
        Assert.Equal(12, view.Items.Count)
        Dim label As New Label
        t.Progress.ProgressForm = form
        t.Progress.ProgressLabel = label
        ' A cancel raised while the fill updates its progress label stops it: Load gives -1 and
        ' the view is left empty.
        AddHandler label.TextChanged, Sub() t.ListView.Setup.CancelRequest = True
        Assert.Equal(-1, t.ListView.Load())
        Assert.Equal(0, view.Items.Count)
        t.ListView.Kill = 1
        Assert.Equal(-1, t.ListView.Load())
        t.ListView.Kill = 0
        ' Without a progress form the label is not changed during the fill, so the cancelling
        ' handler never runs and the fill completes.
        t.Progress.ProgressForm = Nothing
        t.ListView.Load()
        Assert.Equal(12, view.Items.Count)
    End Sub

    <Fact>
    Public Sub ALoadAfterAReEntryOrAnErrorFills()
        Dim label As New Label
        t.Progress.ProgressForm = form
        t.Progress.ProgressLabel = label
        Dim inner As Integer = 0, changes As Integer = 0
        Dim reEnter As EventHandler = Sub()
                                          changes += 1
                                          ' The third label change starts a nested Load inside the
                                          ' running fill; that nested call gives -1 while the
                                          ' outer fill goes on.
                                          If changes = 3 Then inner = t.ListView.Load()
                                      End Sub
        AddHandler label.TextChanged, reEnter
        Assert.NotEqual(-1, t.ListView.Load())
        Assert.Equal(-1, inner)
        RemoveHandler label.TextChanged, reEnter
        Dim fail As EventHandler = Sub() Throw New ArgumentException("handler")
        AddHandler label.TextChanged, fail
        t.Debug.DebugMode = False
        ' With DebugMode off, the handler's ArgumentException surfaces from Load as an
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() t.ListView.Load())
        RemoveHandler label.TextChanged, fail
        ' Neither the refused nested call nor the failure leaves the table unable to fill again.
        Assert.NotEqual(-1, t.ListView.Load())
        Assert.Equal(12, view.Items.Count)
    End Sub
End Class
