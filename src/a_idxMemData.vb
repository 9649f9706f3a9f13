''' <summary>
''' Holds the record-editing operations for one IdxMem, working on its DataHolder list of records
''' and the parallel ChangeLog list, which every add, insert and removal here updates at the same
''' position so the two stay the same length. Most methods first pass an operation key to
''' Setup.ValidateAccess and return False without changes when it refuses. Changes keep RecordCount
''' equal to DataHolder.Count, and most set Engine.Drawn to False and Lookup.IsDirty to True.
''' DeleteAtIndex only blanks a slot, and ReIndex later drops the blanks; SaveIndexedData and
''' RestoreIndexedData are a pair sharing _savedIndex and _savedIndexData. No method rethrows: each
''' returns False and either stores the exception in Debug.Exception or logs it, depending on the
''' debug flag.
''' </summary>
Public Class a_idxMemData

#Region "Private Variables"
    ''' <summary>
    ''' Owning instance whose lists, positions and helper objects every method here reads and
    ''' replaces.
    ''' </summary>
    Private _IdxMem As IdxMem
    ''' <summary>
    ''' Field values copied by SaveIndexedData; Nothing before the first save and again after
    ''' RestoreIndexedData, so a second restore without a new save throws.
    ''' </summary>
    Friend _savedIndexData As a_idxMemSet
    ''' <summary>
    ''' Position that was current at the last SaveIndexedData; RestoreIndexedData writes back to it.
    ''' </summary>
    Friend _savedIndex As Integer = 0
#End Region

#Region "Internal Use"
    Friend Sub New(ByVal IdxMem As IdxMem)
        _IdxMem = IdxMem
    End Sub
#End Region

#Region "Data Functions"
    ''' <summary>
    ''' Appends a record of default values and makes it current through Index. Field count comes
    ''' from the current table's _primarySet, so DefaultValues must have at least that many entries
    ''' or the loop throws and the method returns False.
    ''' </summary>
    Public Function Add() As Boolean
        Try
            Add = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236704), False) = False Then
                Add = False
                Exit Function
            End If
            _IdxMem.ResultSet = New a_idxMemSet
            Dim xx As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                ' A default whose text is empty is stored as String.Empty rather than as the
                ' original value; for defaults ("0", "", "N") the record holds "0", String.Empty,
                ' "N".
                If _IdxMem.Setup.Schema.DefaultValues(xx).ToString <> String.Empty Then
                    _IdxMem.ResultSet.Add(_IdxMem.Setup.Schema.DefaultValues(xx))
                Else
                    _IdxMem.ResultSet.Add(String.Empty)
                End If
            Next xx
            _IdxMem.DataHolder.Add(_IdxMem.ResultSet)
            ' Each new record gets a Nothing change mark at the matching position, keeping
            ' ChangeLog aligned with DataHolder.
            _IdxMem.ChangeLog.Add(Nothing)
            _IdxMem.RecordCount = _IdxMem.DataHolder.Count
            ' The new record is last, so with 4 records before the call Count becomes 5 and Index
            ' becomes 4.
            _IdxMem.Index = _IdxMem.DataHolder.Count - 1
            _IdxMem.Engine.Drawn = False
            _IdxMem.Lookup.IsDirty = True
        Catch ex As Exception
            ' With the flag False the exception is kept for the caller to read; with it True (the
            ' default) it is only logged.
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                Add = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                Add = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same record building as Add, but the new position goes to AsyncIndex instead of Index.
    ''' </summary>
    Public Function AsyncAdd() As Boolean
        Try
            AsyncAdd = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236704), False) = False Then
                AsyncAdd = False
                Exit Function
            End If
            _IdxMem.ResultSet = New a_idxMemSet
            Dim xx As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                If _IdxMem.Setup.Schema.DefaultValues(xx).ToString <> String.Empty Then
                    _IdxMem.ResultSet.Add(_IdxMem.Setup.Schema.DefaultValues(xx))
                Else
                    _IdxMem.ResultSet.Add(String.Empty)
                End If
            Next xx
            _IdxMem.DataHolder.Add(_IdxMem.ResultSet)
            _IdxMem.ChangeLog.Add(Nothing)
            _IdxMem.RecordCount = _IdxMem.DataHolder.Count
            _IdxMem.AsyncIndex = _IdxMem.DataHolder.Count - 1
            _IdxMem.Engine.Drawn = False
            _IdxMem.Lookup.IsDirty = True
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                AsyncAdd = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                AsyncAdd = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Marks the current record deleted by setting its slot to Nothing instead of removing it, so
    ''' later records keep their positions and ChangeLog stays aligned until ReIndex compacts.
    ''' RecordCount still counts the blank slot. With CurrentIndex at -1 nothing is blanked, yet the
    ''' flags below are still set.
    ''' </summary>
    Public Function DeleteAtIndex() As Boolean
        Try
            DeleteAtIndex = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236522), True) = False Then
                DeleteAtIndex = False
                Exit Function
            End If
            If _IdxMem.CurrentIndex > -1 Then
                _IdxMem.DataHolder(_IdxMem.CurrentIndex) = Nothing
            End If
            ' IsDeleting and IsDirty stay set until ReIndex clears them.
            _IdxMem.Setup.IsDeleting = True
            _IdxMem.Setup.IsDirty = True
            _IdxMem.Engine.Drawn = False
            _IdxMem.Lookup.IsDirty = True
            _IdxMem.RecordCount = _IdxMem.DataHolder.Count
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                DeleteAtIndex = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                DeleteAtIndex = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new record at CurrentIndex, pushing the current record and all later ones down one
    ''' place, then points CurrentRecord at the new one. CopyIndexedData True copies the current
    ''' record's fields; False uses schema defaults. An empty list or a negative CurrentIndex
    ''' throws, and the method returns False.
    ''' </summary>
    Public Function InsertBeforeIndex(ByVal CopyIndexedData As Boolean) As Boolean
        Try
            InsertBeforeIndex = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236490), True) = False Then
                InsertBeforeIndex = False
                Exit Function
            End If
            If _IdxMem.DataHolder.Count = 0 Then
                Throw New InvalidOperationException(StringLookup.GetString(-101236598))
            End If
            If (_IdxMem.CurrentIndex < 0) Or (_IdxMem.CurrentIndex > _IdxMem.Count) Then Throw New InvalidOperationException(StringLookup.GetString(-101236372))
            Dim myData As New a_idxMemSet
            Dim xx As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                If CopyIndexedData = True Then
                    ' Read before the insert, so values come from the record that was current, not
                    ' from the new one.
                    myData.Add(_IdxMem.CurrentRecord(xx))
                Else
                    If _IdxMem.Setup.Schema.DefaultValues(xx).ToString <> String.Empty Then
                        myData.Add(_IdxMem.Setup.Schema.DefaultValues(xx))
                    Else
                        myData.Add(String.Empty)
                    End If
                End If
            Next xx

            ' Both lists get the insert at the same position; with 5 records and CurrentIndex 2,
            ' the new record sits at 2, the old one moves to 3, and RecordCount becomes 6.
            _IdxMem.DataHolder.Insert(_IdxMem.CurrentIndex, myData)
            _IdxMem.ChangeLog.Insert(_IdxMem.CurrentIndex, Nothing)
            _IdxMem.RecordCount = _IdxMem.DataHolder.Count

            ' CurrentIndex is left unchanged, so it now refers to the inserted record rather than
            ' the one that was current.
            _IdxMem.CurrentRecord = _IdxMem.DataHolder(_IdxMem.CurrentIndex)

            _IdxMem.Setup.IsDirty = True
            _IdxMem.Engine.Drawn = False

            _IdxMem.Lookup.IsDirty = True

        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                InsertBeforeIndex = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                InsertBeforeIndex = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes the final record and its change mark; position variables are left alone. On an empty
    ''' list lastIndex is -1, RemoveAt throws, and the method returns False through the handler.
    ''' </summary>
    Public Function DeleteLastEntry() As Boolean
        Try
            DeleteLastEntry = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236271), False) = False Then
                DeleteLastEntry = False
                Exit Function
            End If
            Dim lastIndex As Integer = _IdxMem.DataHolder.Count - 1
            _IdxMem.DataHolder.RemoveAt(lastIndex)
            _IdxMem.ChangeLog.RemoveAt(lastIndex)

            _IdxMem.RecordCount = _IdxMem.DataHolder.Count
            _IdxMem.Engine.Drawn = False
            _IdxMem.Lookup.IsDirty = True
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                DeleteLastEntry = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                DeleteLastEntry = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Compacts the lists by dropping slots blanked by DeleteAtIndex and rebuilding ChangeLog as
    ''' all Nothing, so earlier change marks are discarded. Records A, Nothing, C become A, C with
    ''' ChangeLog Nothing, Nothing and RecordCount 2.
    ''' </summary>
    Public Function ReIndex() As Boolean
        Try
            ReIndex = True
            ' Flags are cleared before the access check, so they are reset even when access is
            ' refused.
            _IdxMem.Setup.IsDeleting = False
            _IdxMem.Setup.IsDirty = False
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236237), False) = False Then
                ReIndex = False
                Exit Function
            End If
            _IdxMem.FilterSet = New a_idxMemSet
            _IdxMem.SortSet = New a_idxMemSet
            Dim xx As Integer
            For xx = 0 To _IdxMem.DataHolder.Count - 1
                If _IdxMem.DataHolder(xx) IsNot Nothing Then
                    _IdxMem.FilterSet.Add(_IdxMem.DataHolder(xx))
                    _IdxMem.SortSet.Add(Nothing)
                End If
            Next
            ' DataHolder and FilterSet now refer to the same list, as do ChangeLog and SortSet.
            _IdxMem.DataHolder = _IdxMem.FilterSet
            _IdxMem.ChangeLog = _IdxMem.SortSet
            _IdxMem.RecordCount = _IdxMem.DataHolder.Count
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                ReIndex = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                ReIndex = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies the current record's fields into a new set and remembers Index. Only one snapshot is
    ''' kept; a second call replaces the first.
    ''' </summary>
    Public Function SaveIndexedData() As Boolean
        Try
            SaveIndexedData = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236323), False) = False Then
                SaveIndexedData = False
                Exit Function
            End If
            _savedIndex = _IdxMem.Index
            _savedIndexData = New a_idxMemSet
            Dim xx As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                _savedIndexData.Add(_IdxMem.CurrentRecord(xx))
            Next xx
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                SaveIndexedData = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                SaveIndexedData = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the snapshot back into the record at the saved position, then returns to the position
    ''' that was current, and clears the snapshot so each save allows one restore. Without a prior
    ''' save it throws and returns False.
    ''' </summary>
    Public Function RestoreIndexedData() As Boolean
        Try
            RestoreIndexedData = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236289), False) = False Then
                RestoreIndexedData = False
                Exit Function
            End If
            If _savedIndexData Is Nothing Then Throw New InvalidOperationException(StringLookup.GetString(-101236142))
            ' Read from CurrentIndex but restored through Index, so the caller ends at the same
            ' position it started from.
            Dim SaveTempIndex As Integer = _IdxMem.CurrentIndex
            _IdxMem.Index = _savedIndex
            Dim xx As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                _IdxMem.CurrentRecord(xx) = _savedIndexData(xx)
            Next xx
            _savedIndexData = Nothing
            _IdxMem.Index = SaveTempIndex
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                RestoreIndexedData = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                RestoreIndexedData = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Appends a duplicate of the current record and makes the duplicate current. Throws when there
    ''' is no current record (CurrentIndex -1).
    ''' </summary>
    Public Function CopyAndAdd() As Boolean
        Try

            CopyAndAdd = True
            If _IdxMem.Setup.ValidateAccess(StringLookup.GetString(-101236218), False) = False Then
                CopyAndAdd = False
                Exit Function
            End If
            If _IdxMem.CurrentIndex = -1 Then Throw New InvalidOperationException(StringLookup.GetString(-101236187))
            _IdxMem.ResultSet = New a_idxMemSet
            Dim xx As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                _IdxMem.ResultSet.Add(_IdxMem.CurrentRecord(xx))
            Next xx
            _IdxMem.DataHolder.Add(_IdxMem.ResultSet)
            _IdxMem.ChangeLog.Add(Nothing)
            _IdxMem.RecordCount = _IdxMem.DataHolder.Count
            ' The copy is last, so with 3 records before the call both indexes point at position
            ' 3.
            _IdxMem.CurrentIndex = _IdxMem.DataHolder.Count - 1

            _IdxMem.CurrentRecord = CType(_IdxMem.DataHolder(_IdxMem.CurrentIndex), a_idxMemSet)
            _IdxMem.Engine.Drawn = False

            _IdxMem.Lookup.IsDirty = True

        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                CopyAndAdd = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                CopyAndAdd = False
            End If

        End Try
    End Function

    ''' <summary>
    ''' For each field of this table, scans every field of FromTable and copies the value when the
    ''' names match ignoring case through ToUpper. With this table's fields "Name", "Qty" and
    ''' FromTable's "QTY", "Price", only Qty is set, from FromTable position 0 into position 1. If
    ''' FromTable has two names equal in upper case, the later one is written last and wins. Both
    ''' tables need a current record.
    ''' </summary>
    Public Function CopyFieldsSameName(ByVal FromTable As IdxMem) As Boolean
        Try
            CopyFieldsSameName = True
            If FromTable Is Nothing Then Throw New InvalidOperationException(StringLookup.GetString(-101236046))
            If FromTable.CurrentIndex = -1 Then Throw New InvalidOperationException(StringLookup.GetString(-101235943))
            If _IdxMem.CurrentIndex = -1 Then Throw New InvalidOperationException(StringLookup.GetString(-101235729))

            Dim cy As String
            Dim xx As Integer
            Dim i As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                cy = CType(_IdxMem.Setup.CurrentTable._primarySet(xx), String)
                For i = 0 To FromTable.Setup.CurrentTable._primarySet.Count - 1
                    If (cy.ToUpper = FromTable.Setup.CurrentTable._primarySet(i).ToString.ToUpper) Then _IdxMem(xx) = FromTable(i)
                Next i
            Next xx

        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                CopyFieldsSameName = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                CopyFieldsSameName = False
            End If

        End Try
    End Function

    ''' <summary>
    ''' Same name matching as CopyFieldsSameName, but works through the async positions: each
    ''' table's CurrentRecord is first pointed at its DataHolder entry at AsyncIndex, then values
    ''' move through AsyncField.
    ''' </summary>
    Public Function AsyncCopyFieldsSameName(ByVal FromTable As IdxMem) As Boolean
        Try
            AsyncCopyFieldsSameName = True
            If FromTable Is Nothing Then Throw New InvalidOperationException(StringLookup.GetString(-101236046))
            If FromTable.CurrentAsyncIndex = -1 Then Throw New InvalidOperationException(StringLookup.GetString(-101235943))
            If _IdxMem.CurrentAsyncIndex = -1 Then Throw New InvalidOperationException(StringLookup.GetString(-101235729))

            FromTable.CurrentRecord = CType(FromTable.DataHolder(FromTable.AsyncIndex), a_idxMemSet)
            _IdxMem.CurrentRecord = CType(_IdxMem.DataHolder(_IdxMem.AsyncIndex), a_idxMemSet)


            Dim cy As String
            Dim xx As Integer
            Dim i As Integer
            For xx = 0 To _IdxMem.Setup.CurrentTable._primarySet.Count - 1
                cy = CType(_IdxMem.Setup.CurrentTable._primarySet(xx), String)
                For i = 0 To FromTable.Setup.CurrentTable._primarySet.Count - 1
                    If (cy.ToUpper = FromTable.Setup.CurrentTable._primarySet(i).ToString.ToUpper) Then _IdxMem.AsyncField(xx) = FromTable.AsyncField(i)
                Next i
            Next xx

        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                AsyncCopyFieldsSameName = False
                Exit Try
            Else
                Utilities.LogException(ex, String.Empty)
                AsyncCopyFieldsSameName = False
            End If

        End Try
    End Function

    ''' <summary>
    ''' Replaces both lists with new empty ones and zeroes RecordCount; an attached list view is
    ''' also cleared, with ClearLvwColumns passed through. Positions and the saved snapshot are not
    ''' reset here.
    ''' </summary>
    Public Sub Clear(ByVal ClearLvwColumns As Boolean)
        Try
            _IdxMem.DataHolder = New a_idxMemSet
            _IdxMem.ChangeLog = New a_idxMemSet
            _IdxMem.RecordCount = 0
            If _IdxMem.ListView.MyListview IsNot Nothing Then _IdxMem.ListView.ClearListView(ClearLvwColumns)
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                Exit Sub
            Else
                Utilities.LogException(ex, String.Empty)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resets only the records, their change marks and the count. Any attached list view keeps
    ''' what it shows.
    ''' </summary>
    Public Sub ClearDataOnly()
        ' Failures follow the same pattern as the other members: stored or logged, never rethrown.
        Try
            _IdxMem.DataHolder = New a_idxMemSet
            _IdxMem.ChangeLog = New a_idxMemSet
            _IdxMem.RecordCount = 0
        Catch ex As Exception
            If _IdxMem.Debug._debugEnabled = False Then
                _IdxMem.Debug.Exception = ex
                Exit Sub
            Else
                Utilities.LogException(ex, String.Empty)
            End If
        End Try
    End Sub
#End Region
End Class

''' <summary>
''' Holds the last exception caught by a_idxMemData and the flag that decides whether caught
''' exceptions are stored here or only logged.
''' </summary>
Public Class a_idxMemDebug
#Region "Private Variables"
    Protected a_Exception As Exception
#End Region

#Region "Internal"
    ''' <summary>
    ''' True by default, so failures are logged through Utilities.LogException and Exception stays
    ''' unset; setting DebugMode to False makes the methods store the exception instead.
    ''' </summary>
    Friend _debugEnabled As Boolean = True
#End Region

#Region "Debug Functions"
    Public Property DebugMode() As Boolean
        Get
            Try
                DebugMode = Me._debugEnabled
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                Me._debugEnabled = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try

        End Set
    End Property

    Public Property Exception() As Exception
        'if the function fails, the exception information will be stored here
        'you can test this after a function has been called to see why it might have failed
        Get
            Exception = Nothing
            Try
                Exception = Me.a_Exception
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try

        End Get
        Set(ByVal Value As Exception)
            Try
                Me.a_Exception = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Reads Text as numbers split by the delimiter from StringLookup and turns each number n into
    ''' the character with code CInt((n + 100) * 2 / 20). A segment "550" gives 650, then 1300, then
    ''' 65, so Chr(65) is appended. CInt rounds halves to even, so "555" gives 65.5 and becomes 66.
    ''' A Text of length 0 or 1 returns an empty string. Text must be made only of digits and
    ''' delimiters, since CDbl on other text throws and nothing here catches it.
    ''' </summary>
    Public Function DecryptIt(ByVal Text As String) As Object
        Dim TempText As String = String.Empty
        Dim CharStart As Integer = 0
        Dim CharFound As Integer = 0
        Dim c2 As Integer
        Dim X As Integer = 0
        Dim temp As String = String.Empty
        DecryptIt = String.Empty
        For X = 1 To Text.Length
            ' A delimiter as the last character ends the loop here, so no empty segment is
            ' converted.
            If X = Text.Length Then Exit For
            c2 = 0
            c2 = InStr(X, Text, StringLookup.GetString(-101232118), CompareMethod.Binary)
            CharStart = X
            ' InStr positions count from 1 while Text(xx) counts from 0; this converts the segment
            ' start to zero-based.
            CharStart = (CharStart - 1)
            ' Jumping X to the delimiter lets Next X step past it, so the next pass starts on the
            ' following segment.
            X = c2
            ' No delimiter remains, so the rest of Text from CharStart to the end forms the last
            ' segment.
            If X = 0 Then
                Dim xx As Integer = CharStart
                For xx = xx To Text.Length
                    If xx = Text.Length Then Exit For
                    TempText &= Text(xx)
                Next xx
                Dim CharTrick As String = String.Empty
                TempText = CStr(CDbl(TempText) + 100)
                TempText = CDbl(TempText) * 2
                TempText = TempText / 20
                CharTrick = CStr(Chr(CInt(TempText)))
                temp += CharTrick
                DecryptIt = temp
                Exit For
            ElseIf CharStart > CharFound Then
                c2 = (c2 - 1)
                Dim xx As Integer = CharStart
                For xx = xx To c2
                    If xx = c2 Then Exit For
                    TempText &= Text(xx)
                Next xx
                TempText = CStr(CDbl(TempText) + 100)
                TempText = CDbl(TempText) * 2
                TempText = TempText / 20
                Dim CharTrick As String = CStr(Chr(CInt(TempText)))
                TempText = String.Empty
                temp += CharTrick
                DecryptIt = temp
            Else
                ' Only the first segment reaches here, because CharStart is 0 only on the first
                ' pass; it is read from position 0.
                CharFound = CharStart
                c2 = (c2 - 1)
                Dim xx As Integer = 0
                For xx = xx To c2
                    If xx = c2 Then Exit For
                    TempText &= Text(xx)
                Next xx
                TempText = CStr(CDbl(TempText) + 100)
                TempText = CDbl(TempText) * 2
                TempText = TempText / 20
                Dim CharTrick As String = CStr(Chr(CInt(TempText)))
                TempText = String.Empty
                temp += CharTrick
                DecryptIt = temp
            End If
        Next X
    End Function
#End Region
End Class
