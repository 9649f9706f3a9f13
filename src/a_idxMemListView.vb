' Fills a WinForms ListView from the parent IdxMem's in-memory records and keeps the two in step.
' Load and LoadUsingKey reach PopulateView, which builds one ListViewItem per record through
' BuildItem into ListBuffer, appends a last column holding the record number, notes each record's
' row in _rowMap, and adds the buffered rows in one AddRange. Lookup and selection members read
' that key column back to turn a row into a record, and use the row map to turn a record into a
' row. SyncFromListView goes the other way and rebuilds the records from the rows. Most members
' run CheckReady first and raise a_idxMemHandlingEvent while they work. PopulateView refuses
' re-entry and polls Kill with a volatile read, so a stop set elsewhere is seen part way through a
' fill.
Option Compare Binary
Option Explicit On
Imports System.Windows.Forms
Public Class a_idxMemListView
#Region "Public Variables"
    ''' <summary>
    ''' Raised to True while most members of this class work and lowered when they complete; the
    ''' idxMemHandlingEvent property exposes it to other code.
    ''' </summary>
    Protected a_idxMemHandlingEvent As Boolean = False
    ''' <summary>
    ''' The listview being filled; assign it through MyListview so the column-width handler moves
    ''' with it.
    ''' </summary>
    Protected a_lvwView As Windows.Forms.ListView
    ''' <summary>
    ''' Walk position for GetSelectedIndexes among the selected items, where -1 means start over.
    ''' CheckReady called with CallResets True sets it to 0, which also rewinds that walk.
    ''' </summary>
    Private Index As Integer = -1
    ''' <summary>
    ''' Column of the record-number placeholder that PopulateView adds last; every row-to-record
    ''' lookup reads this column.
    ''' </summary>
    Friend _keyColumn As Integer = 0
    ''' <summary>
    ''' Width forced on the key column. At the default 0 the column is added with no width, and
    ''' OnColumnWidthChanging keeps it there.
    ''' </summary>
    Friend _lockedColumnWidth As Integer = 0
    ''' <summary>
    ''' True while PopulateView is filling. A second PopulateView call that arrives meanwhile sees
    ''' it and stops the running fill.
    ''' </summary>
    Private ReEntered As Boolean = False
    ''' <summary>
    ''' Set by a refused re-entrant call or a Kill exit; the fill loop checks it at the top of each
    ''' record and leaves the loop, still adding the rows already buffered.
    ''' </summary>
    Private VBStopCall As Boolean = False
    Private PopulateIdxMemUsingKey As Boolean = False
    Private a_LoadDoEvents As Boolean = False
    ''' <summary>
    ''' When True, the selection and lookup members throw until a Load, LoadUsingKey, clear or sync
    ''' sets it back to False.
    ''' </summary>
    Friend _isStale As Boolean = False
    ''' <summary>
    ''' Menu whose Enabled state KillPopulateList sets from the row count after each fill.
    ''' </summary>
    Private a_cxtMenu As Windows.Forms.ContextMenuStrip = Nothing
    ''' <summary>
    ''' When True, assigning MyListview attaches no ColumnWidthChanging handler, so it must be set
    ''' before the listview is assigned.
    ''' </summary>
    Private a_NoHandlers As Boolean = False
    ''' <summary>
    ''' Set to &H1 to cause the object to stop populating list with data
    ''' </summary>
    ''' <remarks>
    ''' Driver use only
    ''' </remarks>
    Public Kill As Byte = CByte(0)
#End Region
    ''' <summary>
    ''' Per-listview options. ForbidResize and CancelRequest are read from here, while PopulateView
    ''' reads MaxRecords and SkipFieldIsBlank through the parent's ListView.Setup.
    ''' </summary>
    Public Setup As a_idxMemLVSetup
    ''' <summary>
    ''' Indexed by record number; each entry holds the row position that record's item took, or -1
    ''' when the record was skipped. FindRow relies on it to turn a record number into a row.
    ''' </summary>
    Friend _rowMap As a_idxMemSet
    Private a_IdxMem As IdxMem
    ''' <summary>
    ''' Items built but not yet in the listview. BuildItem appends here, and the rows appear only
    ''' when PopulateView or AddFromidxMemDisplay adds the whole buffer at once.
    ''' </summary>
    Private ListBuffer As Generic.List(Of ListViewItem)
    ''' <summary>
    ''' Set by Sort when a view is attached: the records were reordered since the view was filled.
    ''' </summary>
    Friend HasSortOrder As Boolean = False

    ''' <summary>
    ''' Friend, so only code in the same assembly creates it, passing the IdxMem whose records and
    ''' schema it displays.
    ''' </summary>
    Friend Sub New(ByVal ParentIdxMem As IdxMem)
        Try
            a_IdxMem = ParentIdxMem
            Setup = New a_idxMemLVSetup(ParentIdxMem)
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

    Public Property NoHandlers() As Boolean
        Get
            Try
                Return a_NoHandlers
            Catch ex As Exception
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                a_NoHandlers = value
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Property MyListview() As Windows.Forms.ListView
        Get
            Try
                Return Me.a_lvwView
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return Me.a_lvwView
        End Get
        Set(ByVal value As Windows.Forms.ListView)
            Try
                ' Detaching from the previous listview first stops it from still forcing widths,
                ' and re-assigning the same listview leaves it with one handler, not two.
                If Me.a_lvwView IsNot Nothing Then RemoveHandler Me.a_lvwView.ColumnWidthChanging, AddressOf OnColumnWidthChanging
                Me.a_lvwView = value
                If value IsNot Nothing AndAlso Not Me.NoHandlers Then AddHandler value.ColumnWidthChanging, AddressOf OnColumnWidthChanging
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Used to sort external listviews
    ''' </summary>
    ''' <param name="lvw">Listview to sort</param>
    ''' <param name="e">System.Windows.Forms.ColumnClickEventArgs</param>
    ''' <remarks></remarks>
    Public Sub SortExternalListview(ByVal lvw As Windows.Forms.ListView, ByVal e As System.Windows.Forms.ColumnClickEventArgs)
        Try
            ' Sorting is delegated to the parent's engine, and the listview may be any one, not
            ' only the one this object fills.
            Me.a_IdxMem.Engine.lv_Sort_Listview(lvw, e)
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

    Public Property LoadDoEvents() As Boolean
        Get
            Return Me.a_LoadDoEvents
        End Get
        Set(ByVal value As Boolean)
            Me.a_LoadDoEvents = value
        End Set
    End Property

    Public Property idxMemHandlingEvent() As Boolean
        Get
            Try
                Return a_idxMemHandlingEvent
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                a_idxMemHandlingEvent = value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property ContextMenu() As Windows.Forms.ContextMenuStrip
        Get
            Dim ReturnMenu As Windows.Forms.ContextMenuStrip = Nothing
            Try
                Me.a_idxMemHandlingEvent = True
                If Me.a_cxtMenu IsNot Nothing Then
                    ReturnMenu = Me.a_cxtMenu
                    ' Reading the property disables the menu. KillPopulateList reads it this way
                    ' and then sets Enabled from the row count, so the menu ends enabled only when
                    ' rows exist.
                    Me.a_cxtMenu.Enabled = False
                End If
                Me.a_idxMemHandlingEvent = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return ReturnMenu
        End Get
        Set(ByVal Value As Windows.Forms.ContextMenuStrip)
            Try
                Me.a_idxMemHandlingEvent = True
                ' A Nothing value is ignored, so once a menu is assigned, this setter cannot clear
                ' it.
                If Value Is Nothing Then
                Else
                    Me.a_cxtMenu = Value
                End If
                Me.a_idxMemHandlingEvent = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Indexed by row position in the listview, not by record number; on an out-of-range row the
    ''' error is logged and the getter gives False.
    ''' </summary>
    Default Public Property Checked(ByVal ListViewItemNumber As Integer) As Boolean
        Get
            Try
                Me.a_idxMemHandlingEvent = True
                Checked = Me.MyListview.Items.Item(ListViewItemNumber).Checked
                Me.a_idxMemHandlingEvent = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                Me.a_idxMemHandlingEvent = True
                Me.MyListview.Items.Item(ListViewItemNumber).Checked = Value
                Me.a_idxMemHandlingEvent = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Fills the whole listview. Returns 0 when the fill runs and -1 when PopulateView reports a
    ''' stop, cancel or failure; the count that PopulateView returns is not passed on.
    ''' </summary>
    Public Function Load() As Integer
        Try
            ' Cleared before CheckReady, so its key-population check never blocks this call.
            a_IdxMem.Setup.isPopulatingListViewViaKey = False
            CheckReady("Load", True)
            Me.a_idxMemHandlingEvent = True
            Me.PopulateIdxMemUsingKey = False
            ' FieldEnumKey -1 with an empty key turns the key filter off. StartIndex 0 renews the
            ' row map and clears the rows, and MaxRecords 0 means no paging.
            If Me.PopulateView(-1, String.Empty, 0, 0) = -1 Then
                Return -1
            End If
            ' _isStale is cleared only after a fill that did not return -1.
            Me._isStale = False
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            ' With debugging off, the error is stored on Debug.Exception and raised again as an
            ' InvalidOperationException; with it on, it is only logged and -1 is returned. The
            ' same pattern recurs through this class.
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fills one page. StartIndex 0 starts afresh, while a later StartIndex keeps the rows and row
    ''' map already present and appends after them.
    ''' </summary>
    Public Function Load(ByVal StartIndex As Integer, ByVal MaxRecords As Integer) As Integer
        Try
            a_IdxMem.Setup.isPopulatingListViewViaKey = False
            CheckReady("Load", True)
            Me.a_idxMemHandlingEvent = True
            Me.PopulateIdxMemUsingKey = False
            If Me.PopulateView(-1, String.Empty, StartIndex, MaxRecords) = -1 Then
                Return -1
            End If
            Me._isStale = False
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the row position of the first selected item, or -1 when nothing is selected or an
    ''' error was logged.
    ''' </summary>
    Public ReadOnly Property GetSelectedPosition() As Integer
        Get
            Dim RetIdx As Integer = -1
            Try
                Me.CheckReady("GetSelectedPosition", False)
                If Me.MyListview Is Nothing Then
                    Throw New InvalidOperationException("There was no listview specified to populate the idxMem record from.")
                End If
                If MyListview.SelectedItems.Count = 0 Then
                    RetIdx = -1
                    Return RetIdx
                Else
                    If MyListview.SelectedItems.Count > 0 Then
                        RetIdx = MyListview.SelectedItems(0).Index
                    End If
                End If
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Me.Index = -1
            End Try
            Return RetIdx
        End Get
    End Property

    ''' <summary>
    ''' Walks the selected items one call at a time and returns the record number read from the key
    ''' column of the item at Index, or -1. With three selected rows whose key columns read 4, 9 and
    ''' 11 and a type other than Single_Selection, calls return 4, 9, 11, then -1 with Index reset
    ''' to -1, and the next call starts again at 4. CheckReady runs with CallResets False so it does
    ''' not rewind the walk.
    ''' </summary>
    Public Function GetSelectedIndexes(ByVal SelectionType As IdxMem.Selection_Type) As Integer
        Dim RetIdx As Integer = -1
        Try
            Call CheckReady("GetSelectedIndexes", False)
            If Me.MyListview Is Nothing Then
                Throw New InvalidOperationException("There was no listview specified to populate the idxMem record from.")
            End If
            If Me.MyListview.SelectedItems.Count = 0 Then
                Me.Index = -1
                GoTo ExitSub
            End If
            ' Past the last selected item: the walk ends, and Index goes back to -1 so the next
            ' call restarts it.
            If Me.Index > Me.MyListview.SelectedItems.Count - 1 Then
                Me.Index = -1
                GoTo ExitSub
            End If
            If Index = -1 Then
                Me.Index = 0
            End If
            RetIdx = CInt(Val(Me.MyListview.SelectedItems.Item(Me.Index).SubItems(_keyColumn).Text))
            Me.Index = Me.Index + 1
            ' A single selection always rewinds, so each call returns the first selected item's
            ' record.
            If SelectionType = IdxMem.Selection_Type.Single_Selection Then Me.Index = -1
ExitSub:
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Me.Index = -1
        End Try
        Return RetIdx
    End Function

    ''' <summary>
    ''' Fills only the records whose field FieldEnumKey equals KeyValue exactly, case included. An
    ''' empty KeyValue or a FieldEnumKey of -1 turns the filter off and loads every record. Rows
    ''' keep record order, and skipped records leave -1 in the row map.
    ''' </summary>
    Public Function LoadUsingKey(ByVal FieldEnumKey As Integer, ByVal KeyValue As String) As Integer
        Try
            a_IdxMem.Setup.isPopulatingListViewViaKey = False
            Call CheckReady("LoadUsingKey", True)
            Me.a_idxMemHandlingEvent = True
            If Me.PopulateView(FieldEnumKey, KeyValue, 0, 0) = -1 Then
                Return -1
            End If
            Me.PopulateIdxMemUsingKey = True
            Me._isStale = False
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

#Region "Sync Fucntions and Helpers"

    ''' <summary>
    ''' Discards the parent's records as well as the rows, because DataHolder is replaced by an
    ''' empty set. With ClearColumns True the headers go too, so the next fill rebuilds them from
    ''' the schema; otherwise the next fill reuses the existing headers and takes the last one as
    ''' the key column.
    ''' </summary>
    Public Function ClearListView(ByVal ClearColumns As Boolean) As Boolean
        Try
            ClearListView = True
            a_IdxMem.Setup.isPopulatingListViewViaKey = False
            CheckReady("ClearListView", True)
            Me.a_idxMemHandlingEvent = True
            a_IdxMem.DataHolder = New a_idxMemSet
            If ClearColumns = True Then
                Me.a_IdxMem.ListView.MyListview.Clear()
            Else
                Me.a_IdxMem.ListView.MyListview.Items.Clear()
            End If
            Me._isStale = False
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes only the rows; the records in DataHolder, the headers and the row map stay as they
    ''' are.
    ''' </summary>
    Public Function ClearListViewOnly() As Boolean
        Try
            ClearListViewOnly = True
            Me.a_IdxMem.Setup.isPopulatingListViewViaKey = False
            CheckReady("ClearListViewOnly", True)
            a_idxMemHandlingEvent = True
            Me.a_lvwView.Items.Clear()
            Me._isStale = False
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Use this method to load the idxMem records from an external listview
    ''' </summary>
    ''' <returns>
    ''' Returns the count of rows copied
    ''' </returns>
    ''' <remarks></remarks>
    Public Function SyncFromListView(ByVal ExternalListView As Windows.Forms.ListView) As Integer
        Try
            Call CheckReady("SyncFromListView", True)
            Me.a_idxMemHandlingEvent = True
            Me._isStale = False
            ' LoadRows replaces DataHolder and ChangeLog outright, so the records become exactly
            ' the rows of the given listview.
            SyncFromListView = Me.LoadRows(ExternalListView)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Use this method to load the idxMem records from the instance listview
    ''' </summary>
    ''' <returns>
    ''' Returns the count of rows copied
    ''' </returns>
    ''' <remarks></remarks>
    Public Function SyncFromListView() As Integer
        Try
            Call CheckReady("SyncFromListView", True)
            Me.a_idxMemHandlingEvent = True
            Me._isStale = False
            ' Each column becomes a field, so a listview filled by Load gives back records with
            ' one extra trailing field holding the record-number text.
            SyncFromListView = Me.LoadRows(Me.a_lvwView)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Syncs the instance to the listview
    ''' </summary>
    ''' <returns>
    ''' 0 when loaded, -1 on failure
    ''' </returns>
    ''' <remarks></remarks>
    Public Function SyncToListView() As Integer
        Try
            Call CheckReady("SyncToListView", True)
            Me.a_idxMemHandlingEvent = True
            Me._isStale = False
            ' Returns what Load returns: 0 after a fill, -1 on a stop or logged failure.
            SyncToListView = Me.Load()
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds an item from the parent's current record into ListBuffer without showing it;
    ''' AddFromidxMemDisplay afterwards adds the buffered rows. The row map gets the position the
    ''' item will take: with 10 rows shown and this the third buffered item, 10 + 3 - 1 = 12.
    ''' </summary>
    Public Function AddFromidxMem() As Boolean
        Try
            AddFromidxMem = True
            Me.CheckReady("AddFromidxMem", True)
            If Me.a_lvwView Is Nothing Then
                Throw New InvalidOperationException("There was no listview specified to add from idxMem to.")
            End If
            Me.a_idxMemHandlingEvent = True
            ' PopulateView drops its buffer when it finishes, so a new one is started here for the
            ' first item of a batch.
            If Me.ListBuffer Is Nothing Then
                Me.ListBuffer = New Generic.List(Of ListViewItem)
            End If
            If Me.BuildItem() = -1 Then
                Return Nothing
            End If
            ' The entry is appended, so it lines up with the current record number only when the
            ' map already holds one entry per earlier record.
            Me._rowMap.Add(Me.a_lvwView.Items.Count + Me.ListBuffer.Count - 1)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds every buffered item in one AddRange and drops the buffer, so the next AddFromidxMem
    ''' starts a new batch. With no buffer, it only returns True.
    ''' </summary>
    Public Function AddFromidxMemDisplay() As Boolean
        Try
            AddFromidxMemDisplay = True
            Me.CheckReady("AddFromidxMemDisplay", True)
            If Me.a_lvwView Is Nothing Then
                Throw New InvalidOperationException("There was no listview specified to add from idxMem to.")
            End If
            Me.a_idxMemHandlingEvent = True
            If Me.ListBuffer IsNot Nothing Then
                Me.MyListview.Items.AddRange(Me.ListBuffer.ToArray)
            End If
            Me.ListBuffer = Nothing
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes the row whose key column holds the parent's current record number. Returns True when
    ''' such a row was removed, and False otherwise, including when CurrentIndex is negative.
    ''' </summary>
    Public Function DeleteItemAtIndex() As Boolean
        Try
            CheckReady("DeleteItemAtIndex", True)
            Me.a_idxMemHandlingEvent = True
            If Me.a_IdxMem.CurrentIndex >= 0 Then
                Dim MyFind As Boolean = False
                Dim MyLVI As ListViewItem = Nothing
                Dim tmpStartIndex As Integer = 0
                Dim MyMemCount As Integer = Me.a_IdxMem.CurrentIndex
                While MyFind = False
                    ' With subitems included, FindItemWithText matches the first row where any
                    ' column starts with the text. For record 3, a row with a field such as "35"
                    ' can come first; the key-column check below rejects it, and the search
                    ' resumes from the next row.
                    MyLVI = Me.MyListview.FindItemWithText(MyMemCount.ToString, True, tmpStartIndex)
                    If MyLVI Is Nothing Then
                        MyFind = False
                        Exit While
                    End If
                    ' CDbl throws on a key column that is not numeric, which ends in the Catch
                    ' below.
                    If MyMemCount = CDbl(MyLVI.SubItems.Item(Me._keyColumn).Text) Then
                        MyFind = True
                        Exit While
                    End If
                    tmpStartIndex = MyLVI.Index + 1
                    ' Stops once the next start row would be past the last row, as no rows are
                    ' left to search.
                    If tmpStartIndex >= Me.MyListview.Items.Count Then
                        Exit While
                    End If
                End While
                If MyFind = True Then
                    Me.MyListview.Items.Remove(MyLVI)
                    DeleteItemAtIndex = True
                End If
            End If
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds the current record's row the same way as DeleteItemAtIndex and rewrites its leading
    ''' columns from the record. CheckReady runs with CallResets False, so a GetSelectedIndexes walk
    ''' is not rewound.
    ''' </summary>
    Public Function UpdateItemAtIndex() As Boolean
        Try
            CheckReady("UpdateItemAtIndex", False)
            Me.a_idxMemHandlingEvent = True
            If Me.a_IdxMem.CurrentIndex >= 0 Then
                Dim MyFind As Boolean = False
                Dim MyLVI As ListViewItem = Nothing
                Dim tmpStartIndex As Integer = 0
                Dim MyMemCount As Integer = Me.a_IdxMem.CurrentIndex
                While MyFind = False
                    MyLVI = Me.MyListview.FindItemWithText(MyMemCount.ToString, True, tmpStartIndex)
                    If MyLVI Is Nothing Then
                        MyFind = False
                        Exit While
                    End If
                    If MyMemCount = CDbl(MyLVI.SubItems.Item(Me._keyColumn).Text) Then
                        MyFind = True
                        Exit While
                    End If
                    tmpStartIndex = MyLVI.Index + 1
                    If tmpStartIndex >= Me.MyListview.Items.Count Then
                        Exit While
                    End If
                End While
                If MyFind = True Then
                    ' Fields are copied as plain text without the DisplayFormats that BuildItem
                    ' applies, and the key column after the last field is left as it was.
                    For idx As Integer = 0 To Me.a_IdxMem.CurrentRecord.Count - 1
                        MyLVI.SubItems(idx).Text = CStr(Me.a_IdxMem.CurrentRecord(idx))
                    Next
                    UpdateItemAtIndex = True
                End If
            End If
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

#End Region

#Region "Find Helper"

    ''' <summary>
    ''' Searches the filled listview for a row whose column FieldENum equals SearchString and
    ''' returns the row-map entry for that row's record, as FindRow works it out. IgnoreCase True
    ''' adds a case-blind full scan when no exact match is found.
    ''' </summary>
    Public Function FindIndex(ByVal FieldENum As Integer, ByVal SearchString As String, ByVal IgnoreCase As Boolean) As Integer
        Try
            Call CheckReady("FindIndex", True)
            ' -1, the 'UseCounter' value, is refused, as is any number past the last field; either
            ' error is logged and -1 returned rather than raised.
            If FieldENum = -1 Then
                Throw New InvalidOperationException("You must supply a valid field enum value.  'UseCounter' may not be specified for this method.")
            End If
            If FieldENum > Me.a_IdxMem.Setup.CurrentTable._primarySet.Count - 1 Then
                Throw New InvalidOperationException("You supplied an invalid field enum value to this method.  A field enum with a value of " & FieldENum.ToString & " was specified as the field column to look for.  The idxMem object only contains " & Me.a_IdxMem.Setup.CurrentTable._primarySet.Count)
            End If
            Me.a_idxMemHandlingEvent = True
            FindIndex = Me.FindRow(Me.a_lvwView, FieldENum, SearchString, False, IgnoreCase)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same search on a listview the caller supplies, always with the case-blind fallback. It still
    ''' reads that listview's column _keyColumn and maps the value through this object's _rowMap.
    ''' </summary>
    Public Function FindIndex(ByVal ExternalListView As Windows.Forms.ListView, ByVal FieldENum As Integer, ByVal SearchString As String) As Integer
        Try
            Call CheckReady("FindIndex", True)
            If FieldENum = -1 Then
                Throw New InvalidOperationException("You must supply a valid field enum value.  'UseCounter' may not be specified for this method.")
            End If
            If FieldENum > Me.a_IdxMem.Setup.CurrentTable._primarySet.Count - 1 Then
                Throw New InvalidOperationException("You supplied an invalid field enum value to this method.  A field enum with a value of " & FieldENum.ToString & " was specified as the field column to look for.  The idxMem object only contains " & Me.a_IdxMem.Setup.CurrentTable._primarySet.Count)
            End If
            Me.a_idxMemHandlingEvent = True
            FindIndex = Me.FindRow(ExternalListView, FieldENum, SearchString, False, True)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Like FindIndex, but returns the matched row's position in the listview itself instead of
    ''' going through the row map.
    ''' </summary>
    Public Function FindListViewIndex(ByVal FieldENum As Integer, ByVal SearchString As String, ByVal IgnoreCase As Boolean) As Integer
        Try
            Call CheckReady("FindListViewIndex", True)
            If FieldENum = -1 Then
                Throw New InvalidOperationException("You must supply a valid field enum value.  'UseCounter' may not be specified for this method.")
            End If
            If FieldENum > Me.a_IdxMem.Setup.CurrentTable._primarySet.Count - 1 Then
                Throw New InvalidOperationException("You supplied an invalid field enum value to this method.  A field enum with a value of " & FieldENum.ToString & " was specified as the field column to look for.  The idxMem object only contains " & Me.a_IdxMem.Setup.CurrentTable._primarySet.Count)
            End If
            Me.a_idxMemHandlingEvent = True
            FindListViewIndex = Me.FindRow(Me.a_lvwView, FieldENum, SearchString, True, IgnoreCase)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the matched row's position in the supplied listview, with the case-blind fallback
    ''' always on.
    ''' </summary>
    Public Function FindListViewIndex(ByVal ExternalListView As Windows.Forms.ListView, ByVal FieldENum As Integer, ByVal SearchString As String) As Integer
        Try
            Call CheckReady("FindListViewIndex", True)
            If FieldENum = -1 Then
                Throw New InvalidOperationException("You must supply a valid field enum value.  'UseCounter' may not be specified for this method.")
            End If
            If FieldENum > Me.a_IdxMem.Setup.CurrentTable._primarySet.Count - 1 Then
                Throw New InvalidOperationException("You supplied an invalid field enum value to this method.  A field enum with a value of " & FieldENum.ToString & " was specified as the field column to look for.  The idxMem object only contains " & Me.a_IdxMem.Setup.CurrentTable._primarySet.Count)
            End If
            Me.a_idxMemHandlingEvent = True
            FindListViewIndex = Me.FindRow(ExternalListView, FieldENum, SearchString, True, True)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the text of column FieldENum for the selected row; GetFieldText gives an empty
    ''' string unless exactly one row is selected.
    ''' </summary>
    Public Function GetSelectedField(ByVal FieldENum As Integer) As String
        GetSelectedField = String.Empty
        Try
            Call CheckReady("GetSelectedField", True)
            Me.a_idxMemHandlingEvent = True
            If FieldENum = -1 Then
                Throw New InvalidOperationException("You must supply a valid field enum value.  'UseCounter' may not be specified for this method.")
            End If
            If FieldENum > Me.a_IdxMem.Setup.CurrentTable._primarySet.Count - 1 Then
                Throw New InvalidOperationException("You supplied an invalid field enum value to this method.  A field enum with a value of " & FieldENum.ToString & " was specified as the field column to look for.  The idxMem object only contains " & Me.a_IdxMem.Setup.CurrentTable._primarySet.Count)
            End If
            GetSelectedField = Me.GetFieldText(Me.a_lvwView, FieldENum)
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Deselects every row and returns True. A failed ValidateAccess or a missing listview returns
    ''' False without touching the selection.
    ''' </summary>
    Public Function ClearSelection() As Boolean
        Try
            If Me.a_IdxMem.Setup.ValidateAccess("ClearSelection", False) = False Then
                Return Nothing
            End If
            ClearSelection = True
            Me.a_idxMemHandlingEvent = True
            Try
                If Me.MyListview Is Nothing Then
                    Throw New InvalidOperationException("There was no listview specified to populate the idxMem record from.")
                End If
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End Try
            Me.MyListview.SelectedItems.Clear()
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Selects and scrolls to the row of the parent's current record and returns its item, or
    ''' Nothing when no row holds that record. Single_Selection clears earlier selections first;
    ''' other types add to them.
    ''' </summary>
    Public Function SetSelectionAtIndex(ByVal SelectionType As IdxMem.Selection_Type) As ListViewItem
        Try
            Me.CheckReady("SetSelectionAtIndex", True)
            If Me.a_IdxMem.CurrentIndex > Me.a_IdxMem.Count - 1 Then
                Throw New InvalidOperationException("The record that was indexed was beyond the scope of this listview.")
            End If
            If SelectionType = IdxMem.Selection_Type.Single_Selection Then
                Me.ClearSelection()
            End If
            If Me._isStale = True Then
                Throw New InvalidOperationException("You must first perform a .load() or a .loadUsingKey() against this listview.  NOTE: You must first re-sync the object prior to setting its selection.")
            End If
            Me.a_idxMemHandlingEvent = True
            If Me.a_IdxMem.ListView.MyListview.Items.Count > 0 Then
                Dim FoundIdx As Integer
                ' Column number _primarySet.Count is the key column when every field name is
                ' non-empty, because PopulateView adds one header per named field and the
                ' placeholder after them: with 5 fields, the key column is 5. Passing True returns
                ' the row position, which is then selected directly.
                FoundIdx = Me.FindRow(Me.a_IdxMem.ListView.MyListview, Me.a_IdxMem.Setup.CurrentTable._primarySet.Count, Me.a_IdxMem.CurrentIndex.ToString, True, True)
                If FoundIdx > -1 Then
                    Me.MyListview.Items(FoundIdx).Selected = True
                    If Me.MyListview.SelectedItems.Count > 0 Then
                        ' EnsureVisible goes to the first selected item, which is the found row
                        ' under Single_Selection but may be an earlier row when other rows stay
                        ' selected.
                        Me.MyListview.SelectedItems.Item(0).EnsureVisible()
                        SetSelectionAtIndex = Me.MyListview.Items(FoundIdx)
                    End If
                End If
            End If
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects a row by position and makes its record current through GetIndex, returning that
    ''' record number. A position outside the rows returns -1 and changes nothing. Earlier
    ''' selections are not cleared.
    ''' </summary>
    Public Function SetSelectionAtListViewIndex(ByVal ListViewIndex As Integer) As Integer
        SetSelectionAtListViewIndex = -1
        Try
            CheckReady("SetSelectionAtListViewIndex", True)
            If Me._isStale = True Then
                Throw New InvalidOperationException("You must first perform a .load() or a .loadUsingKey() against this listview.  NOTE: You must first re-sync the object prior to setting its selection.")
            End If
            If ListViewIndex < 0 Or ListViewIndex > Me.Count - 1 Then
                Return -1
            End If
            Me.a_idxMemHandlingEvent = True
            Me.MyListview.Items.Item(ListViewIndex).Selected = True
            Me.GetIndex(ListViewIndex)
            SetSelectionAtListViewIndex = Me.a_IdxMem.CurrentIndex
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Uses the current record number directly as a row position. It returns the matching item only
    ''' when rows are in record order with no record skipped, as after a full Load without filters;
    ''' GetItemAtIndex searches instead.
    ''' </summary>
    Public ReadOnly Property GetItemAtIndexSyncronized() As ListViewItem
        Get
            GetItemAtIndexSyncronized = Nothing
            Try
                Call CheckReady("GetItemAtIndexSyncronized", True)
                If Me._isStale = True Then
                    Throw New InvalidOperationException("You must first perform a .load() or a .loadUsingKey() against this listview.  NOTE: You must first re-sync the object prior to setting its selection.")
                End If
                Me.a_idxMemHandlingEvent = True
                GetItemAtIndexSyncronized = Me.MyListview.Items(Me.a_IdxMem.CurrentIndex)
                Me.a_idxMemHandlingEvent = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Finds the row whose key column text equals the current record number. FindRow returns the
    ''' row-map entry for that row's record, which is the row position written during the fill, so
    ''' it indexes Items directly.
    ''' </summary>
    Public ReadOnly Property GetItemAtIndex() As ListViewItem
        Get
            GetItemAtIndex = Nothing
            Try
                Call CheckReady("GetItemAtIndex", True)
                If Me._isStale = True Then
                    Throw New InvalidOperationException("You must first perform a .load() or a .loadUsingKey() against this listview.  NOTE: You must first re-sync the object prior to setting its selection.")
                End If
                Me.a_idxMemHandlingEvent = True
                Dim FoundIndex As Integer
                FoundIndex = Me.FindRow(Me.MyListview, Me._keyColumn, Me.a_IdxMem.CurrentIndex.ToString, False, True)
                If FoundIndex > -1 Then
                    GetItemAtIndex = Me.MyListview.Items(FoundIndex)
                End If
                Me.a_idxMemHandlingEvent = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Determine idxMem's record index based on the listview row position
    '''  Exmaple: 4 rows are populated in a listview. if we wanted to populate idxMem with data
    '''  from the third row in the listview, we pass in "2" (the index of the third row in the listview)
    ''' </summary>
    ''' <param name="ListViewRow"></param>
    ''' <returns>Returns the index of idxMem's record table</returns>
    ''' <remarks></remarks>
    Public Function GetIndex(ByVal ListViewRow As Integer) As Integer
        Try
            Call CheckReady("GetIndex", True)
            If Me._isStale = True Then
                Throw New InvalidOperationException("You must first perform a .load() or a .loadUsingKey() against this listview.  NOTE: You must first re-sync the object prior to setting its selection.")
            End If
            ' Count is the listview's row count, so the bound checks a row position, not a record
            ' number.
            If ListViewRow < 0 Or ListViewRow > Me.Count - 1 Then
                Return -1
            End If
            Try
                ' Val reads the leading number of the key text and gives 0 for text that starts
                ' with none, so such a row maps to record 0. A key outside the records returns
                ' -1 and leaves the current record as it was.
                GetIndex = CInt(Val(Me.MyListview.Items.Item(ListViewRow).SubItems(Me._keyColumn).Text))
                Me.a_IdxMem.CurrentRecord = DirectCast(Me.a_IdxMem.DataHolder(GetIndex), a_idxMemSet) 'Update current record
                Me.a_IdxMem.CurrentIndex = GetIndex
            Catch ex As Exception
                Return -1
            End Try
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' True when some row's key column equals the current record number, found through FindRow. A
    ''' negative current record, or one at or past the row map's length, gives False.
    ''' </summary>
    Public Function CheckExists() As Boolean
        CheckExists = False
        Try
            Call CheckReady("CheckExists", True)
            If Me._isStale = True Then
                Throw New InvalidOperationException("You must first perform a .load() or a .loadUsingKey() against this listview.  NOTE: You must first re-sync the object prior to setting its selection.")
            End If
            Me.a_idxMemHandlingEvent = True
            Dim FoundIndex As Integer
            FoundIndex = Me.FindRow(Me.MyListview, Me._keyColumn, Me.a_IdxMem.CurrentIndex.ToString, False, True)
            If FoundIndex > -1 Then CheckExists = True
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Row count of the filled listview, not of the records; -1 when reading it fails.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Try
                Call CheckReady("Count", True)
                Count = Me.MyListview.Items.Count
                Return Count
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return -1
            End Try
        End Get
    End Property
#End Region

#Region "Listview I'mplementation and Helpers"

#Region "Listview Properties"

    ''' <summary>
    ''' Keeps the key column at _lockedColumnWidth on every drag. With Setup.ForbidResize, other
    ''' columns snap back to their schema width. NewWidth is set together with Cancel so the column
    ''' is held at that width.
    ''' </summary>
    Friend Sub OnColumnWidthChanging(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangingEventArgs)
        Try
            Me.a_idxMemHandlingEvent = True
            If e.ColumnIndex = Me._keyColumn Then
                e.NewWidth = Me._lockedColumnWidth
                e.Cancel = True
            ElseIf Me.Setup.ForbidResize Then
                e.NewWidth = CInt(Me.a_IdxMem.Setup.Schema.ColumnWidths.Item(e.ColumnIndex))
                e.Cancel = True
            End If
            Me.a_idxMemHandlingEvent = False
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Shared search behind the Find, selection and lookup members. A FindItemWithText pass, which
    ''' matches on the start of any column, is confirmed by an exact compare in column
    ''' SearchFieldEnum; failing that, IgnoreCase adds a case-blind scan. Nothing is searched and -1
    ''' is returned when the parent's current record number is negative or not below _rowMap.Count,
    ''' or when the listview is empty.
    ''' </summary>
    Friend Function FindRow(ByVal lvw As Windows.Forms.ListView, ByVal SearchFieldEnum As Integer, ByVal SearchString As String, ByVal UseListviewIndex As Boolean, ByVal IgnoreCase As Boolean) As Integer
        Try
            FindRow = -1
            If Me.a_IdxMem.CurrentIndex >= 0 Then
                Dim MyFind As Boolean = False
                Dim MyLVI As ListViewItem = Nothing
                Dim tmpStartIndex As Integer = 0
                If Me.a_IdxMem.CurrentIndex < Me._rowMap.Count And lvw.Items.Count > 0 Then
                    While MyFind = False
                        MyLVI = lvw.FindItemWithText(SearchString, True, tmpStartIndex)
                        If MyLVI Is Nothing Then Exit While
                        ' A candidate counts only if the requested column equals the text exactly;
                        ' a match in another column, or on a prefix only, moves the search on to
                        ' the next row.
                        If SearchString = MyLVI.SubItems.Item(SearchFieldEnum).Text Then
                            MyFind = True
                            Exit While
                        End If
                        tmpStartIndex = MyLVI.Index + 1
                        If tmpStartIndex >= lvw.Items.Count Then Exit While
                    End While
                    ' When no exact match was found and IgnoreCase is True, every row is scanned
                    ' comparing upper-cased text. This pass therefore matches regardless of case.
                    If MyFind = False And IgnoreCase = True Then 'Fallback on full scan
                        For idx As Integer = 0 To lvw.Items.Count - 1
                            If UCase(lvw.Items.Item(idx).SubItems.Item(SearchFieldEnum).Text) = UCase(SearchString) Then
                                MyLVI = lvw.Items.Item(idx)
                                MyFind = True
                                Exit For
                            End If
                        Next
                    End If
                    If MyFind = True Then
                        If UseListviewIndex = False Then 'Return idxMem Counter
                            ' The matched row's key column gives the record number, and the row
                            ' map gives its row: with key text "12" and _rowMap(12) equal to 5,
                            ' the result is 5. A record number beyond the map raises into the
                            ' Catch below.
                            FindRow = CInt(Val(MyLVI.SubItems.Item(_keyColumn).Text))
                            FindRow = CInt(Me._rowMap(FindRow))
                        Else 'Return LVI Index
                            FindRow = MyLVI.Index
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string unless exactly one row is selected, so a multiple selection reads
    ''' nothing.
    ''' </summary>
    Friend Function GetFieldText(ByRef lvw As Windows.Forms.ListView, ByVal SearchFieldEnum As Integer) As String
        Dim RetVal As String = String.Empty
        Try
            Dim MyLVI As ListViewItem
            Dim lviCollection As Windows.Forms.ListView.SelectedListViewItemCollection = lvw.SelectedItems()
            If lviCollection.Count <> 1 Then
                'DO NOTHING
            Else
                MyLVI = lviCollection.Item(0)
                RetVal = MyLVI.SubItems.Item(SearchFieldEnum).Text
            End If

        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
        Return RetVal
    End Function

#End Region

#Region "Sync Functions"

    ''' <summary>
    ''' Rebuilds the parent's records from the rows: one record per row, and one text field per
    ''' column, including any key column. A Nothing ChangeLog entry is added per record, so
    ''' ChangeLog and DataHolder keep the same length. Three rows of four columns give three records
    ''' of four strings and return 3. The row map is not touched.
    ''' </summary>
    Friend Function LoadRows(ByRef lvw As Windows.Forms.ListView) As Integer
        Try
            Me.a_IdxMem.DataHolder = New a_idxMemSet
            Me.a_IdxMem.ChangeLog = New a_idxMemSet
            Dim MyLVI As ListViewItem
            For idx As Integer = 0 To lvw.Items.Count - 1
                Dim tmpSet As New a_idxMemSet
                MyLVI = lvw.Items(idx)
                For SubItemIdx As Integer = 0 To MyLVI.SubItems.Count - 1
                    tmpSet.Add(MyLVI.SubItems.Item(SubItemIdx).Text)
                Next
                Me.a_IdxMem.DataHolder.Add(tmpSet)
                Me.a_IdxMem.ChangeLog.Add(Nothing)
            Next
            LoadRows = Me.a_IdxMem.DataHolder.Count
            Me.a_IdxMem.RecordCount = Me.a_IdxMem.DataHolder.Count
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

#End Region

#End Region

#Region "Listview populate functions"

    ''' <summary>
    ''' Core fill used by Load and LoadUsingKey. Returns -1 on a stop, cancel or logged failure;
    ''' otherwise it returns the running progress count, which stays 0 when no progress form is set.
    ''' </summary>
    Friend Function PopulateView(ByVal FieldEnumKey As Integer, ByVal KeyValue As String, ByVal StartIndex As Integer, ByVal MaxRecords As Integer) As Integer
        If Me.Setup.CancelRequest = True Then
            Me.Setup.CancelRequest = False
            PopulateView = -1
            Call KillPopulateList()
        End If
        ' Any earlier cancel request is cleared here, so a request raised while the loop runs is
        ' seen only at its every-500th-record check.
        Me.Setup.CancelRequest = False
        Dim MyLV As Windows.Forms.ListView = Me.MyListview
        Try
            ' Kill is read with a volatile read, so a value written by another thread is seen. A
            ' stop here leaves the listview as it was.
            If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                Me.VBStopCall = True
                PopulateView = -1
                Call KillPopulateList()
                Me.ReEntered = False
                Exit Function
            End If
            ' Reached when this call arrives while a fill is running, for instance through
            ' Application.DoEvents inside BuildItem. The running fill is told to stop through
            ' VBStopCall, this call returns -1, and ReEntered is lowered. The outer fill then
            ' leaves its loop at the next record and still adds the rows it has built.
            If Me.ReEntered = True Then
                Me.VBStopCall = True
                PopulateView = -1
                Call KillPopulateList()
                Me.ReEntered = False
                Exit Function
            End If
            Me.ReEntered = True
            ' A stop left by an earlier fill's Kill or re-entry does not carry into this one.
            Me.VBStopCall = False
            ' The map is renewed only here, after the re-entry check, so a call refused above
            ' leaves the running fill's map alone.
            If StartIndex = 0 Then
                ' The sorter is removed so added rows are not reordered and keep the positions
                ' written to _rowMap.
                MyLV.ListViewItemSorter = Nothing
                Me._rowMap = New a_idxMemSet
            End If
            ' Details view is needed for the column headers and subitems to show.
            MyLV.View = System.Windows.Forms.View.Details
            If StartIndex = 0 Then
                If MyLV.Items.Count > 0 Then
                    Try
                        MyLV.Items.Clear()
                    Catch
                    Finally
                    End Try
                End If
                ' Headers are built only for a listview without columns; existing headers, for
                ' example after ClearListView(False), are reused as they are.
                If MyLV.Columns.Count = 0 Then
                    Dim cHeader As DescendingColumnHeader
                    Dim MyString As String
                    Dim MyWidth As Integer
                    For idx As Integer = 0 To Me.a_IdxMem.Setup.CurrentTable._primarySet.Count - 1
                        MyString = CStr(Me.a_IdxMem.Setup.CurrentTable._primarySet.Item(idx))
                        If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                            Me.VBStopCall = True
                            PopulateView = -1
                            Call KillPopulateList()
                            Me.ReEntered = False
                            Exit Function
                        End If
                        ' Val gives 0 for width text that does not start with a number, which
                        ' makes a zero-width column.
                        MyWidth = CInt(Val(Me.a_IdxMem.Setup.Schema.ColumnWidths.Item(idx)))
                        ' A field with an empty name gets no header; a caption, when present,
                        ' replaces the field name as header text.
                        If MyString <> "" Then
                            cHeader = New DescendingColumnHeader
                            If Me.a_IdxMem.Setup.Schema.Captions.Item(idx) <> "" Then
                                cHeader.Text = CStr(Me.a_IdxMem.Setup.Schema.Captions.Item(idx))
                            Else
                                cHeader.Text = MyString
                            End If
                            cHeader.TextAlign = CType(Windows.Forms.HorizontalAlignment.Left, System.Windows.Forms.HorizontalAlignment)
                            cHeader.Width = MyWidth
                            MyLV.Columns.Add(cHeader)
                        End If
                    Next
                    'Place holder
                    Dim ColHead As DescendingColumnHeader = New DescendingColumnHeader
                    ColHead.Text = "idxMem Record"
                    ColHead.TextAlign = CType(Windows.Forms.HorizontalAlignment.Left, System.Windows.Forms.HorizontalAlignment)
                    ' This last header is the key column. BuildItem fills it with the record
                    ' number, and its width is the locked width that OnColumnWidthChanging
                    ' enforces.
                    ColHead.Width = Me._lockedColumnWidth
                    MyLV.Columns.Add(ColHead)
                End If
                ' The key column is taken to be the last column on every fresh fill, whether the
                ' headers were just built or reused: with 5 named fields it is column 5.
                Me._keyColumn = MyLV.Columns.Count - 1
            End If
            Dim MyCount As Integer = Me.a_IdxMem.DataHolder.Count
            Dim DefaultCount As Integer = MyCount
            If (Me.a_IdxMem.ListView.Setup.MaxRecords > 0) And (Me.a_IdxMem.ListView.Setup.MaxRecords < Me.a_IdxMem.DataHolder.Count) Then
                ' When the limit is below the record count, only MaxRecords records are
                ' visited. With MaxRecords 100 and 500 records, records 0 to 99 are read.
                MyCount = Me.a_IdxMem.ListView.Setup.MaxRecords
                DefaultCount = MyCount
            End If

            ' With SkipFieldIsBlank set to a field number, the records in range are first counted
            ' for that field being non-empty, so progress is sized by the rows that will show: 10
            ' records with 3 blank give MyCount 7. This pass moves the parent's current record as
            ' it goes.
            If Me.a_IdxMem.ListView.Setup.SkipFieldIsBlank > -1 Then
                Dim NotBlankCount As Integer = 0
                For SkipIdx As Integer = 0 To MyCount - 1
                    If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                        Me.VBStopCall = True
                        PopulateView = -1
                        Call KillPopulateList()
                        Me.ReEntered = False
                        Exit Function
                    End If
                    Me.a_IdxMem.CurrentIndex = SkipIdx
                    Me.a_IdxMem.CurrentRecord = DirectCast(Me.a_IdxMem.DataHolder(SkipIdx), a_idxMemSet)
                    If Me.a_IdxMem(Me.a_IdxMem.ListView.Setup.SkipFieldIsBlank) <> "" Then
                        NotBlankCount += 1
                    End If
                Next
                MyCount = NotBlankCount
            End If
            Dim PReportInterval As Integer = 0
            ' The engine returns how many rows pass between progress reports; with no progress
            ' form it stays 0 and SyncCount is never advanced.
            If Me.a_IdxMem.Progress.ProgressForm IsNot Nothing Then PReportInterval = Me.a_IdxMem.Engine.lv_Progress(MyCount - 1)
            Dim ActualStartIndex As Integer = -1
            Dim SyncCount As Integer = 0
            Dim RequestedCount As Integer = DefaultCount
            ' A page is StartIndex plus MaxRecords records. StartIndex 200 and MaxRecords 50 read
            ' records 200 to 249, and a last page stops at the last record. With MaxRecords 0, the
            ' loop runs from StartIndex up to the count worked out above.
            If MaxRecords > 0 Then RequestedCount = Math.Min(StartIndex + MaxRecords, Me.a_IdxMem.DataHolder.Count)
            ' A new buffer for each fill. Rows are built into it and reach the listview only in
            ' the single AddRange after the loop.
            Me.ListBuffer = New Generic.List(Of ListViewItem)
            'Loop on idxMem collection
            For idx As Integer = StartIndex To RequestedCount - 1
                ' Set by a re-entrant call. Leaving the loop here keeps the rows already buffered,
                ' and they are still added below.
                If Me.VBStopCall = True Then
                    Me.VBStopCall = False
                    Exit For
                End If
                If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                    Me.VBStopCall = True
                    PopulateView = -1
                    Call KillPopulateList()
                    Me.ReEntered = False
                    Exit Function
                End If
                Me.a_IdxMem.CurrentIndex = idx
                Me.a_IdxMem.CurrentRecord = DirectCast(Me.a_IdxMem.DataHolder(idx), a_idxMemSet)
                ' One entry for each visited record, -1 until the record is shown. The entry for
                ' record idx sits at position idx only when the map already holds idx entries, as
                ' on a fresh fill or when earlier pages were loaded in order.
                Me._rowMap.Add(-1)

                Dim DoTowItem As Boolean = False
                ' DoTowItem True skips the record: its SkipFieldIsBlank field is blank or, when a
                ' key is given, its key field differs from KeyValue. The key compare is exact.
                If Me.a_IdxMem.ListView.Setup.SkipFieldIsBlank > -1 Then
                    If Me.a_IdxMem(Me.a_IdxMem.ListView.Setup.SkipFieldIsBlank) = "" Then
                        DoTowItem = True
                    End If
                End If

                If FieldEnumKey <> -1 And KeyValue <> "" Then
                    If Me.a_IdxMem(FieldEnumKey) <> KeyValue Then
                        DoTowItem = True
                    End If
                End If

                If DoTowItem = False Then
                    ' The first record shown is kept, so the parent's current index is left on it
                    ' after the fill.
                    If ActualStartIndex = -1 Then ActualStartIndex = Me.a_IdxMem.CurrentIndex
                    If PReportInterval > 0 Then
                        SyncCount += 1
                        ' With an interval of 50, reports go out at the 50th, 100th and later rows
                        ' shown.
                        If SyncCount Mod PReportInterval = 0 Then
                            Me.a_IdxMem.Engine.lv_Progress(SyncCount, MyCount - 1, False)
                        End If
                    End If

                    If Me.a_IdxMem.CurrentRecord.Count > 0 Then
                        If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                            Me.VBStopCall = True
                            PopulateView = -1
                            Call KillPopulateList()
                            Me.ReEntered = False
                            Exit Function
                        End If
                        ' A -1 from BuildItem comes back only when debugging is on. The fill then
                        ' stops, the buffered rows are not added, and the current index returns to
                        ' the first record shown.
                        If BuildItem() = -1 Then
                            Call KillPopulateList()
                            PopulateView = -1
                            Me.a_IdxMem.CurrentIndex = ActualStartIndex
                            Call KillPopulateList()
                            Me.ReEntered = False
                            Exit Function
                        End If
                    End If
                    ' Position the item will take once the buffer is added: rows already in the
                    ' listview plus buffered items, minus one. On a fresh fill with 3 items
                    ' buffered, the record gets row 2.
                    Me._rowMap.Item(idx) = (MyLV.Items.Count + Me.ListBuffer.Count - 1)
                End If

                If idx = 40 Then
                    MyLV.Refresh()
                End If
                ' Cancel is only checked at records 0, 500, 1000 and so on. A cancel clears all
                ' rows, including those of earlier pages, and the buffered rows are never added.
                If idx Mod 500 = 0 Then
                    If Me.Setup.CancelRequest = True Then
                        Me.Setup.CancelRequest = False
                        PopulateView = -1
                        MyLV.Items.Clear()
                        Call KillPopulateList()
                        Me.ReEntered = False
                        Exit Function
                    End If
                End If

            Next
            ' A stop at this point discards the whole buffer, so none of this fill's rows are
            ' shown.
            If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                Me.VBStopCall = True
                PopulateView = -1
                Call KillPopulateList()
                Me.ReEntered = False
                Exit Function
            End If

            ' The rows built in the loop are added together here, in record order, at the
            ' positions stored in _rowMap.
            Me.MyListview.Items.AddRange(Me.ListBuffer.ToArray)
            Me.ListBuffer = Nothing

            If PReportInterval > 0 Then
                Me.a_IdxMem.Engine.lv_Progress((MyCount - 1), (MyCount - 1), True)
                ' Setup.MaxRecords is reset to 0 only when progress was reported, so the next fill
                ' goes back to every record.
                Me.a_IdxMem.ListView.Setup.MaxRecords = 0
            End If
            ' Stays -1 when no record passed the filters.
            Me.a_IdxMem.CurrentIndex = ActualStartIndex
            PopulateView = SyncCount
            Call KillPopulateList()
            Me.ReEntered = False
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Me.ReEntered = False
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Call KillPopulateList()
                PopulateView = -1
                Me.ReEntered = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs at every exit of PopulateView. It enables the context menu when the listview has rows
    ''' and disables it when the listview is empty; without a menu it does nothing.
    ''' </summary>
    Private Sub KillPopulateList()
        Try
            If Me.a_cxtMenu Is Nothing Then Exit Sub
            If Me.a_lvwView.Items.Count = 0 Then
                Me.ContextMenu.Enabled = False
            Else
                Me.ContextMenu.Enabled = True
            End If
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns the parent's current record into one ListViewItem. The first field is the item text,
    ''' each later field a subitem, and the record number is appended as the last subitem for the
    ''' key column. The item goes into ListBuffer, which the caller must have created, not into the
    ''' listview. Returns 0 when done or stopped by Kill, and -1 only on a logged failure with
    ''' debugging on.
    ''' </summary>
    Friend Function BuildItem() As Integer
        Dim NewLVI As ListViewItem = Nothing
        Dim FirstObject As Boolean = False
        Try
            For idx As Integer = 0 To Me.a_IdxMem.CurrentRecord.Count - 1
                Dim TmpVal As String = CStr(Me.a_IdxMem.CurrentRecord(idx))
                ' Only fields with a display format are reformatted. The type comes from
                ' TypeOverrides unless that holds -1, and then from DeclaredTypes. Text that does
                ' not parse as that type is shown unchanged. A Double field "1234.5" with format
                ' "N2" shows as "1,234.50" under a culture with comma grouping.
                If Me.a_IdxMem.Setup.Schema.DisplayFormats.Item(idx) <> "" Then
                    Dim MyAtt As IdxMem.DataType = CType(Me.a_IdxMem.Setup.Schema.TypeOverrides.Item(idx), IdxMem.DataType)
                    If MyAtt = CType(-1, IdxMem.DataType) Then
                        MyAtt = CType(Me.a_IdxMem.Setup.Schema.DeclaredTypes.Item(idx), IdxMem.DataType)
                    End If
                    Select Case MyAtt
                        Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_
                            Dim tmpDbl As Double
                            If Double.TryParse(TmpVal, tmpDbl) Then
                                TmpVal = tmpDbl.ToString(Me.a_IdxMem.Setup.Schema.DisplayFormats(idx))
                            End If
                        Case IdxMem.DataType.Boolean_
                            Dim tmpBit As Boolean
                            ' Format applies the display format to the parsed Boolean, not to the
                            ' original text.
                            If Boolean.TryParse(TmpVal, tmpBit) Then TmpVal = Format(tmpBit, Me.a_IdxMem.Setup.Schema.DisplayFormats(idx))
                        Case IdxMem.DataType.Tiny
                            Dim tmpTynInt As Byte
                            If Byte.TryParse(TmpVal, tmpTynInt) Then TmpVal = tmpTynInt.ToString(Me.a_IdxMem.Setup.Schema.DisplayFormats(idx))
                        Case IdxMem.DataType.Single_
                            Dim tmpSng As Single
                            If Single.TryParse(TmpVal, tmpSng) Then TmpVal = tmpSng.ToString(Me.a_IdxMem.Setup.Schema.DisplayFormats(idx))
                        Case IdxMem.DataType.SmallInt
                            Dim tmpSnglInt As Short
                            If Short.TryParse(TmpVal, tmpSnglInt) Then TmpVal = tmpSnglInt.ToString(Me.a_IdxMem.Setup.Schema.DisplayFormats(idx))
                        Case IdxMem.DataType.Numeric
                            Dim tmpInt As Int64
                            If Int64.TryParse(TmpVal, tmpInt) Then TmpVal = tmpInt.ToString(Me.a_IdxMem.Setup.Schema.DisplayFormats.Item(idx))
                        Case IdxMem.DataType.DateTime, IdxMem.DataType.DateOnly, IdxMem.DataType.TimeOnly
                            Dim TmpDate As Date
                            ' An empty date stays empty instead of being parsed.
                            If TmpVal <> "" Then
                                If DateTime.TryParse(TmpVal, TmpDate) Then
                                    TmpVal = TmpDate.ToString(Me.a_IdxMem.Setup.Schema.DisplayFormats.Item(idx))
                                End If
                            End If
                    End Select
                End If
                ' The first field creates the item. Empty text becomes String.Empty so the item
                ' and every subitem exist, keeping each value under its own column.
                If FirstObject = False Then
                    If TmpVal <> "" Then
                        NewLVI = New System.Windows.Forms.ListViewItem(TmpVal)
                    Else
                        NewLVI = New System.Windows.Forms.ListViewItem(String.Empty)
                    End If
                Else
                    If TmpVal <> "" Then
                        NewLVI.SubItems.Add(TmpVal)
                    Else
                        NewLVI.SubItems.Add(String.Empty)
                    End If
                End If
                ' A Kill stop returns 0 and lowers ReEntered; the item is buffered only if the
                ' stop comes after the Add.
                If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                    Me.ReEntered = False
                    Exit Function
                End If
                ' DoEvents lets the form handle messages between fields, which is how a second
                ' PopulateView call can arrive while this one runs.
                If Me.LoadDoEvents Then Application.DoEvents()
                FirstObject = True
            Next
            ' The record number as text; FindRow, GetIndex and GetSelectedIndexes read it back
            ' from the key column.
            NewLVI.SubItems.Add(Me.a_IdxMem.CurrentIndex.ToString)
            If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                Me.ReEntered = False
                Exit Function
            End If
            Me.ListBuffer.Add(NewLVI)
            If System.Threading.Thread.VolatileRead(Me.Kill) = &H1 Then
                Me.ReEntered = False
                Exit Function
            End If
        Catch ex As Exception
            If Me.a_IdxMem.Debug._debugEnabled = False Then
                a_IdxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message())
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Guard run at the start of most members: a listview must be set, Setup.IsClosed must be True,
    ''' and no key population may be in progress. A failed check throws inside the Try below and is
    ''' only logged, not passed to the caller. CallResets True sets Index to 0, which rewinds
    ''' GetSelectedIndexes.
    ''' </summary>
    Friend Sub CheckReady(ByVal ThisFunction As String, ByVal CallResets As Boolean)
        Try
            If Me.MyListview Is Nothing Then
                Throw New InvalidOperationException(ThisFunction & " : There was no listview specified to populate the idxMem record from.")
            End If
            If Me.a_IdxMem.Setup.IsClosed = False Then
                Throw New InvalidOperationException("You have not called '.Setup.Validate()' against this object.  Please call this function to Setup your object prior to calling '" & ThisFunction)
            End If
            If Me.a_IdxMem.Setup.isPopulatingListViewViaKey = True Then
                Throw New InvalidOperationException(ThisFunction & " : This object is being populated via the '.LoadUsingKey(Key As FieldENum,KeyValue As Object)' function.  Use this function to halt the sync by calling '.idxMemDone()'.")
            End If
            If CallResets = True Then
                Me.Index = 0
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub
#End Region


End Class
