' Sorts the rows held by a parent IdxMem by a chosen set of fields, then writes pending changes
' back through the parent's engine. a_idxMemSort collects sort fields through Initialize and then
' Add or Slow_Add. Sort hands over to BuildKeys, which builds one fixed-width text key per row
' with KeySegment, sorts the keys, and reorders DataHolder and ChangeLog together using the row
' number carried at the end of each key. When lookup is switched on by SetLookup before sorting,
' the KeyLookup and KeyLookupWithIndex sets are kept afterwards and point at the new row
' positions. a_idxMemUpdate keeps a list of update key fields and runs the engine's update and
' completion steps with screen updates suspended.
Imports System.Windows.Forms

#Region "Sort & update objects"

''' <summary>
''' FieldIndexes, FieldSizes and FieldTypes are parallel lists: entry i of each describes the i-th
''' added sort field, and Slow_Add grows all three together.
''' </summary>
Public Class a_idxMemSort
    Friend FieldIndexes As a_idxMemSet
    Friend FieldSizes As a_idxMemSet
    Friend FieldTypes As a_idxMemSet
    ''' <summary>
    ''' BuildKeys sets this from the types of the sort fields; after its loop it holds the kind of
    ''' the last field only.
    ''' </summary>
    Friend KeyKind As IdxMem.SortKeyKind
    Protected a_CaseSensitive As Boolean = False
    Friend SortDirection As SortOrder ' ascending or descending
    Private m_isSorted As Boolean = False
    ''' <summary>
    ''' Initialize turns this off and SetLookup turns it on; when it is on, BuildKeys keeps the
    ''' lookup key sets after sorting instead of dropping them.
    ''' </summary>
    Friend _useLookup As Boolean = True
    ''' <summary>
    ''' True only between Initialize and Sort. Slow_Add refuses fields while it is False, so each
    ''' Sort needs a fresh Initialize before new fields can be added.
    ''' </summary>
    Private m_idxMemSort_Fixed As Boolean = False
    ''' <summary>
    ''' When lookup is on, each entry after BuildKeys is a key followed by the record's 20-digit
    ''' position in the reordered DataHolder.
    ''' </summary>
    Public KeyLookupWithIndex As a_idxMemSet
    ''' <summary>
    ''' Holds keys without the row suffix, each followed by a 20-digit count of earlier equal
    ''' neighbours so that duplicate keys stay distinct.
    ''' </summary>
    Public KeyLookup As a_idxMemSet
    Public KeyLookupIndex As Integer
    ''' <summary>
    ''' Any nonzero value makes BuildKeys shrink a single text sort field to its longest value;
    ''' Initialize sets it back to 0.
    ''' </summary>
    Public ShortenFields As Integer
    ''' <summary>
    ''' Width given to the next added field. Slow_Add sets it to 0 after use, and the next call
    ''' reads a 0 as 20.
    ''' </summary>
    Private DefaultDataSize As Integer = 20
    Private Mem As IdxMem
    Friend Sub New(ByVal Parent As IdxMem)
        Mem = Parent
        m_idxMemSort_Fixed = False
    End Sub
    ''' <summary>
    ''' Must run before fields are added. It replaces the three field lists with empty sets, clears
    ''' the lookup sets and the sort direction, and arms Slow_Add by setting the fixed flag. Returns
    ''' False when access is refused or an error is logged.
    ''' </summary>
    Public Function Initialize() As Boolean
        Try
            Initialize = True
            If Mem.Setup.ValidateAccess("13805", False) = False Then Initialize = False : Exit Function
            ShortenFields = 0
            If Not FieldIndexes Is Nothing Then FieldIndexes.Clear() : FieldIndexes = Nothing
            FieldIndexes = New a_idxMemSet
            If Not FieldSizes Is Nothing Then FieldSizes.Clear() : FieldSizes = Nothing
            FieldSizes = New a_idxMemSet
            If Not FieldTypes Is Nothing Then FieldTypes.Clear() : FieldTypes = Nothing
            FieldTypes = New a_idxMemSet
            ' The parent's lookup set is cleared as well, so a lookup set by an earlier SetLookup
            ' does not carry over into the new sort.
            If Not Mem.Lookup.LookupSet Is Nothing Then Mem.Lookup.LookupSet.Clear() : Mem.Lookup.LookupSet = Nothing
            Mem.Lookup.LookupSet = Nothing
            Sort_By = SortOrder.None
            If Not KeyLookup Is Nothing Then KeyLookup.Clear() : KeyLookup = Nothing
            If Not Me.KeyLookupWithIndex Is Nothing Then KeyLookupWithIndex.Clear() : KeyLookupWithIndex = Nothing
            m_isSorted = False
            _useLookup = False
            m_idxMemSort_Fixed = True
        Catch sysEx As Exception
            Utilities.LogException(sysEx, String.Empty)
            Initialize = False
        End Try
    End Function
    Public Property Sort_By() As SortOrder
        Get
            Sort_By = SortDirection
        End Get
        Set(ByVal Value As SortOrder)
            SortDirection = Value
        End Set
    End Property
    Public Property CaseSensitive() As Boolean
        Get
            Try
                CaseSensitive = a_CaseSensitive
            Catch sysEx As Exception
                Utilities.LogException(sysEx, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                a_CaseSensitive = Value
            Catch sysEx As Exception
                Utilities.LogException(sysEx, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Default property. The argument is a position in FieldSizes, that is, the order in which
    ''' fields were added, not a column number, so s(0) is the width of the first sort field.
    ''' </summary>
    Default Public Property SetLength(ByVal FieldEnum As Integer) As Object
        Get
            SetLength = FieldSizes.Item(FieldEnum)
        End Get
        Set(ByVal Value As Object)
            FieldSizes.Item(FieldEnum) = Value
        End Set
    End Property
    ''' <summary>
    ''' Runs the sort on the fields added since Initialize; on success, Slow_Add is locked again
    ''' until the next Initialize. Any failure, including a False from BuildKeys, is raised as an
    ''' InvalidOperationException.
    ''' </summary>
    Public Function Sort() As Boolean
        Try
            Sort = True
            Dim sLength, i As Integer
            If Mem.Setup.ValidateAccess("13806", False) = False Then Sort = False : Exit Function
            sLength = 0
            For i = 0 To FieldSizes.Count - 1
                sLength += FieldSizes.Item(i)
            Next
            ' Batch mode is turned off on the engine before the rows are reordered.
            Mem.Engine.BatchEnabled = False
            If BuildKeys() = False Then
                Throw New InvalidOperationException("Sort > SortProcess_Fast failed to run")
            End If
            m_idxMemSort_Fixed = False
        Catch ex As System.Exception
            ' A null reference shows a message box first. Every error is then rethrown with only
            ' its message kept.
            If ex.Message.Contains("Object reference not set to an instance of an object") Then
                MsgBox("Sort failed. This may have been caused by the use of the idxMemError object (if enabled), since the last value in the error object after Setcursor = DataHolder.count - 1 and -1 (the AddError method will always have a value for the last row in the error object and -1 for the rest). Please do not create_multiple idxMem objects in the same code source file.")
            End If
            Mem.Debug.Exception = ex
            Throw New InvalidOperationException(ex.Message)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Appends one column as a sort field: its type (the declared type unless the schema override
    ''' is other than -1), its column number and its width. Floating types always get width 30, even
    ''' when Add passed another size. Returns False if Initialize has not armed the instance or the
    ''' column number is beyond the table's primary set.
    ''' </summary>
    Public Function Slow_Add(ByVal FieldEnum As Integer) As Boolean
        Dim zTmp_FieldLength As Integer

        Slow_Add = True
        Try
            If Mem.Setup.ValidateAccess("13807", False) = False Then Slow_Add = False : Exit Function
            If DefaultDataSize = 0 Then DefaultDataSize = 20
            If m_idxMemSort_Fixed = False Then
                Throw New InvalidOperationException("Sort_AddFast > Cannot parse sorting instruction as this instance of idxMemSort has already been fixed through SortProcess_Fast")
            End If
            If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Sort_AddFast > Add > FieldEnum " & FieldEnum.ToString & AppConstants.DefaultText)
            zTmp_FieldLength = Mem.Setup.Schema.DeclaredTypes.Item(FieldEnum)
            If Mem.Setup.Schema.TypeOverrides(FieldEnum) <> -1 Then zTmp_FieldLength = Mem.Setup.Schema.TypeOverrides(FieldEnum)
            FieldTypes.Add(zTmp_FieldLength)
            FieldIndexes.Add(FieldEnum)
            Select Case Mem.Setup.Schema.DeclaredTypes(FieldEnum)
                Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_, IdxMem.DataType.Single_
                    DefaultDataSize = 30
            End Select
            FieldSizes.Add(DefaultDataSize)
            ' Setting this to 0 makes the next call fall back to 20 at the top, unless Add
            ' supplies a size first.
            DefaultDataSize = 0
        Catch sysEx As Exception
            Utilities.LogException(sysEx, String.Empty)
            Slow_Add = False
        End Try
    End Function
    ''' <summary>
    ''' Passes a width to Slow_Add through DefaultDataSize; a width of 0 means the default of 20.
    ''' </summary>
    Public Function Add(ByVal FieldEnum As Integer, ByVal DataSizeForSort As Integer) As Boolean
        Try
            If DataSizeForSort = 0 Then
                DefaultDataSize = 20
            Else
                DefaultDataSize = DataSizeForSort
            End If
            Add = Slow_Add(FieldEnum)
        Catch sysEx As Exception
            Utilities.LogException(sysEx, String.Empty)
            Add = False
        End Try
    End Function
    ' PRIVATE FUNCTIONS
    Friend Function BuildKeys() As Boolean
        ' Builds the sort keys, sorts them and reorders the rows. Each key is the KeySegment of
        ' every sort field joined in order, uppercased unless CaseSensitive, then followed by the
        ' row's original number zero-padded. The row number is read back at a fixed offset after
        ' sorting, so the field part of every key must be exactly the sum of FieldSizes wide.
        Dim rowCount As Double = Mem.DataHolder.Count
        Dim zTmp_i As Integer = 1
        ' The row count less one, as text, sets the width of the row-number suffix: with 1000
        ' rows, 999 has 3 digits, so the format is "000" and row 7 becomes "007". Equal-width
        ' numbers keep text order the same as row order when keys tie.
        Dim zTmp_RowCountStr As String = rowCount - zTmp_i.ToString
        Dim sTmp_RowCountStr As String = String.Empty
        zTmp_i = 0
        Dim zz As Integer = 0
        For zz = 0 To zTmp_RowCountStr.Length - 1
            sTmp_RowCountStr += "0"
        Next
        BuildKeys = True
        Try
            KeyKind = IdxMem.SortKeyKind.Text
            ' Integer types force widths that match the zero-padded digits KeySegment writes: 20
            ' for Numeric, 10 for SmallInt and 6 for Tiny.
            For i = 0 To FieldIndexes.Count - 1
                Select Case FieldTypes(i)
                    Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_, IdxMem.DataType.Single_
                        KeyKind = IdxMem.SortKeyKind.Floating
                    Case IdxMem.DataType.Numeric
                        FieldSizes(i) = 20
                        KeyKind = IdxMem.SortKeyKind.Numeric
                    Case IdxMem.DataType.SmallInt
                        FieldSizes(i) = 10
                        KeyKind = IdxMem.SortKeyKind.SmallInt
                    Case IdxMem.DataType.Tiny
                        FieldSizes(i) = 6
                        KeyKind = IdxMem.SortKeyKind.Tiny
                    Case IdxMem.DataType.DateTime, IdxMem.DataType.DateOnly, IdxMem.DataType.TimeOnly
                        KeyKind = IdxMem.SortKeyKind.DateTime
                    Case Else
                        KeyKind = IdxMem.SortKeyKind.Text
                End Select
            Next
            Dim iSearch As Integer
            If FieldIndexes.Count = 1 Then
                ' A nonzero ShortenFields forces this step. So does a single field wider than
                ' 256 on more than 5000 rows. The width shrinks to the longest value in the
                ' data plus one, and is never less than 11: a field of size 300 whose longest
                ' value is 42 becomes 43. Only a text key is its raw value; typed keys keep
                ' their formatted widths.
                If ((FieldSizes.Item(0) > 256 And Mem.DataHolder.Count > 5000) Or ShortenFields) And KeyKind = IdxMem.SortKeyKind.Text Then
                    iSearch = 10
                    For iSearchKey = 0 To Mem.DataHolder.Count - 1
                        Mem.CurrentIndex = iSearchKey
                        Mem.CurrentRecord = CType(Mem.DataHolder.Item(Mem.CurrentIndex), a_idxMemSet)
                        If Mem.CurrentRecord.Item(CInt(FieldIndexes(0))).ToString.Length > iSearch Then iSearch = Mem.CurrentRecord.Item(CInt(FieldIndexes(0))).ToString.Length
                    Next
                    FieldSizes.Item(0) = iSearch + 1
                End If
            End If

            Dim sTmp_SortDelim As String
            ' This must come after the shrink above, because all padding is cut from this
            ' string, so it is as wide as the widest field.
            sTmp_SortDelim = Space(FieldSizes.ToArray.Max(Function(w) CInt(w)))
            KeyLookup = Nothing
            ' The list view is told it has a sort order only when both it and its control exist.
            If Not Mem.ListView Is Nothing Then If Not Mem.ListView.MyListview Is Nothing Then Mem.ListView.HasSortOrder = True
            Dim outset As New a_idxMemSet
            Dim outChanges As New a_idxMemSet
            Me.KeyLookupWithIndex = New a_idxMemSet
            KeyLookup = New a_idxMemSet
            Try
                Dim strKey As String
                Dim AddKey As String
                Dim fldLen As Integer
                ' Row i's key ends with i at the width set above, so each row's origin travels
                ' with its key through the sort.
                For iKey = 0 To Mem.DataHolder.Count - 1
                    Mem.CurrentIndex = iKey
                    Mem.CurrentRecord = CType(Mem.DataHolder.Item(Mem.CurrentIndex), a_idxMemSet)
                    AddKey = String.Empty
                    For k = 0 To FieldIndexes.Count - 1
                        AddKey = AddKey & KeySegment(k, Mem.Field(CInt(FieldIndexes(k))))
                    Next 'FieldSizes
                    ' Uppercasing happens before the row suffix is added; the digits are
                    ' unaffected either way.
                    If CaseSensitive = False Then AddKey = AddKey.ToUpper
                    AddKey = AddKey & iKey.ToString(sTmp_RowCountStr)
                    KeyLookupWithIndex.Add(AddKey)
                Next 'datarow

                ' With a direction set, the comparer built from this instance orders the keys;
                ' with no direction, plain set sorting is used.
                If Not SortDirection = SortOrder.None Then
                    Dim mySortObject As New idxMemSortComp(Me)
                    KeyLookupWithIndex.Sort(mySortObject)
                Else
                    KeyLookup.Sort()
                    KeyLookupWithIndex.Sort()
                End If

                Dim strLocSort As Integer = 0

                ' strLocSort is the total field width, which is the offset where the row number
                ' starts in every key.
                For p = 0 To FieldSizes.Count - 1
                    strLocSort += FieldSizes.Item(p)
                Next
                Dim zTmp_KeyLookupWithIndex As Integer

                For r = 0 To KeyLookupWithIndex.Count - 1
                    ' Val of the fixed-width digit slice gives the row's position before sorting.
                    ' For example, with widths 20 and 10 and 1000 rows, it reads the characters at
                    ' offsets 30 to 32.
                    zTmp_KeyLookupWithIndex = CInt(Val(KeyLookupWithIndex.Item(r).ToString.Substring(strLocSort, sTmp_RowCountStr.Length)))
                    If zTmp_KeyLookupWithIndex >= 0 Then
                        Mem.CurrentIndex = zTmp_KeyLookupWithIndex
                        Mem.CurrentRecord = CType(Mem.DataHolder.Item(Mem.CurrentIndex), a_idxMemSet)
                        outset.Add(Mem.CurrentRecord)
                        outChanges.Add(Mem.ChangeLog(zTmp_KeyLookupWithIndex))
                        ' If the list view has a row map, it records for each new position which
                        ' old row now sits there, but only up to the map's size.
                        If Not Mem.ListView Is Nothing AndAlso Not Mem.ListView._rowMap Is Nothing AndAlso outset.Count <= Mem.ListView._rowMap.Count Then
                            Mem.ListView._rowMap(outset.Count - 1) = zTmp_KeyLookupWithIndex
                        End If
                        ' The row-number suffix is replaced by the record's new position in 20
                        ' digits, so the key points into the reordered DataHolder.
                        If _useLookup = True Then
                            zTmp_i = outset.Count - 1
                            KeyLookupWithIndex.Item(r) = (KeyLookupWithIndex.Item(r).ToString.Substring(0, strLocSort) & zTmp_i.ToString("00000000000000000000"))
                        End If
                    End If
                Next 'datarow

                ' CLEARING MAIN DATASET
                Mem.DataHolder = Nothing
                ' REFERENCING NEW SORTED
                Mem.DataHolder = outset
                ' Each record's change mark moves with it, so Update still finds it.
                Mem.ChangeLog = outChanges

                ' Without lookup, both key sets are dropped after sorting.
                If _useLookup = False Then
                    KeyLookupWithIndex = Nothing ' empty idxMemSet do not retain that reference
                    KeyLookup = Nothing
                Else
                    If Not Mem.Lookup.LookupSet Is Nothing Then
                        ' When the lookup uses a different number of fields from the sort, keys
                        ' are rebuilt from the lookup columns in the new row order. They use the
                        ' sort's widths by position and raw values, without KeySegment's type
                        ' formatting. KeyLookup gets the padded key, and KeyLookupWithIndex gets
                        ' the same key plus the row number in 20 digits.
                        If FieldIndexes.Count <> Mem.Lookup.LookupSet.Count Then
                            KeyLookupWithIndex = New a_idxMemSet
                            KeyLookup = New a_idxMemSet
                            For r = 0 To Mem.DataHolder.Count - 1

                                Mem.CurrentIndex = r
                                Mem.CurrentRecord = CType(Mem.DataHolder.Item(Mem.CurrentIndex), a_idxMemSet)
                                AddKey = String.Empty
                                For k = 0 To Mem.Lookup.LookupSet.Count - 1

                                    strKey = Mem.Field(CInt(Mem.Lookup.LookupSet.Item(k)))
                                    fldLen = FieldSizes.Item(k)
                                    ' Both branches yield exactly fldLen characters, either
                                    ' padding with spaces from sTmp_SortDelim or cutting the
                                    ' value.
                                    If fldLen = 20 Then
                                        If strKey.Length < 20 Then
                                            AddKey = AddKey & strKey & sTmp_SortDelim.Substring(0, 20 - strKey.Length)
                                        Else
                                            AddKey = AddKey & strKey.Substring(0, 20)
                                        End If
                                    Else
                                        If strKey.Length > fldLen Then strKey = strKey.Substring(0, fldLen)
                                        AddKey = AddKey & strKey
                                        AddKey = AddKey & sTmp_SortDelim.Substring(0, fldLen - strKey.Length)
                                    End If

                                Next 'FieldSizes

                                If CaseSensitive = False Then AddKey = AddKey.ToUpper
                                Me.KeyLookup.Add(AddKey)
                                AddKey = AddKey & r.ToString("00000000000000000000")
                                KeyLookupWithIndex.Add(AddKey)

                            Next 'datarow

                        Else ' same size equal to 'sort fields' so no need to parse
                            ' With the same field count, KeyLookup is just the key part of each
                            ' sorted KeyLookupWithIndex entry, cut at strLocSort.
                            If Not KeyLookup Is Nothing Then KeyLookup.Clear() : KeyLookup = Nothing
                            KeyLookup = New a_idxMemSet
                            For j = 0 To KeyLookupWithIndex.Count - 1
                                KeyLookup.Add(KeyLookupWithIndex.Item(j).ToString.Substring(0, strLocSort))
                            Next
                        End If
                    End If

                    ' Numbers runs of consecutive equal keys from 0: keys A, A, B become A plus 0,
                    ' A plus 1 and B plus 0, each count written in 20 digits.
                    Dim l_KeyLookupIndex As Integer = 0
                    ' tempStr starts as "0", converted from the Integer 0.
                    Dim tempStr As String = 0

                    For k = 0 To KeyLookup.Count - 1
                        If KeyLookup.Item(k).ToString = tempStr Then
                            l_KeyLookupIndex += 1
                        Else
                            tempStr = KeyLookup.Item(k).ToString
                            l_KeyLookupIndex = 0
                        End If
                        KeyLookup.Item(k) = KeyLookup.Item(k).ToString & l_KeyLookupIndex.ToString("00000000000000000000")
                    Next
                End If ' _useLookup
                ' The old row set is released for every sort, but a full garbage collection is
                ' forced only when there are more than 10000 rows.
                If outset.Count > 10000 Then
                    outset = Nothing
                    GC.Collect()
                Else
                    outset = Nothing
                End If
                Mem.RecordCount = Mem.DataHolder.Count
                m_isSorted = True
            Catch ex As Exception
                ' With debug off, the error is stored and rethrown. With debug on, it is logged
                ' and BuildKeys returns False, which Sort turns into its own exception.
                If Mem.Debug._debugEnabled = False Then Mem.Debug.Exception = ex : Throw New InvalidOperationException(ex.Message)
                BuildKeys = False
                Utilities.LogException(ex, String.Empty)
                Exit Function
            End Try
            ' The lookup is marked current only after the keys and rows have been rebuilt without
            ' error.
            Mem.Lookup.IsDirty = False
        Catch ex As Exception
            ' BuildKeys is still True for errors raised outside the inner Try, such as in the
            ' type loop or the width scan, and for the inner Try's rethrow.
            If BuildKeys = True Then Mem.Debug.Exception = ex : BuildKeys = False : Throw New InvalidOperationException(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Formats field k of a key: by the sort field's type, then cut or padded to its width.
    ''' Lookups format their values here too, so they meet the keys as BuildKeys made them.
    ''' </summary>
    Friend Function KeySegment(ByVal k As Integer, ByVal strKey As String) As String
        Dim dTmpCurrency As Double
        Dim dTmpDateTime As Date
        Dim fldLen As Integer
        ' Fields whose type is not greater than 0 skip formatting and go straight to padding.
        If FieldTypes(k) > 0 Then
            dTmpCurrency = 0.0
            Select Case FieldTypes(k)
                Case IdxMem.DataType.Currency, IdxMem.DataType.Decimal_, IdxMem.DataType.Double_, IdxMem.DataType.Single_
                    If Double.TryParse(strKey, dTmpCurrency) = True Then
                        ' Values that do not parse sort as "0". Zeros on the left make text
                        ' order match numeric order for non-negative values.
                        strKey = dTmpCurrency.ToString("F2").PadLeft(FieldSizes.Item(k), "0"c)
                    Else
                        strKey = "0"
                    End If
                Case IdxMem.DataType.Numeric
                    ' Empty integer values sort as all zeros. Non-empty text is converted with
                    ' CInt, so non-numeric text raises an error here.
                    If strKey <> String.Empty Then
                        Dim zTmp_i As Integer = CInt(strKey)
                        strKey = zTmp_i.ToString("00000000000000000000")
                    Else
                        strKey = "00000000000000000000"
                    End If
                Case IdxMem.DataType.SmallInt
                    If strKey <> String.Empty Then
                        Dim zTmp_i As Integer = CInt(strKey)
                        strKey = zTmp_i.ToString("0000000000")
                    Else
                        strKey = "0000000000"
                    End If
                Case IdxMem.DataType.Tiny
                    If strKey <> String.Empty Then
                        Dim zTmp_i As Integer = CInt(strKey)
                        strKey = zTmp_i.ToString("000000")
                    Else
                        strKey = "000000"
                    End If
                Case IdxMem.DataType.DateTime, IdxMem.DataType.DateOnly, IdxMem.DataType.TimeOnly
                    If Date.TryParse(strKey, dTmpDateTime) = True Then
                        ' Year first with zero-padded parts makes text order follow time order,
                        ' and dates that do not parse become blank. At the default width of 20,
                        ' this 23-character text is cut, which drops the milliseconds.
                        strKey = Format(CDate(strKey), "yyyy-MM-dd HH:mm:ss:fff")
                    Else
                        strKey = String.Empty
                    End If
            End Select
        End If
        fldLen = FieldSizes.Item(k)
        ' Both branches cut or pad with spaces to exactly fldLen, which BuildKeys relies on to
        ' find the row number.
        If fldLen = 20 Then
            If strKey.Length < 20 Then
                KeySegment = strKey & Space(20 - strKey.Length)
            Else
                KeySegment = strKey.Substring(0, 20)
            End If
        Else
            If strKey.Length > fldLen Then strKey = strKey.Substring(0, fldLen)
            KeySegment = strKey & Space(fldLen - strKey.Length)
        End If
    End Function
    ''' <summary>
    ''' Copies the sort's column numbers and types into the parent's lookup so that keys are kept
    ''' after sorting. Must be called after fields are added and before Sort; once the rows are
    ''' sorted, it returns False.
    ''' </summary>
    Public Function SetLookup() As Boolean
        Try
            Dim tmp_pos As Integer
            SetLookup = True
            If Mem.Setup.ValidateAccess("13808", False) = False Then SetLookup = False : Exit Function
            If m_isSorted = True Then
                Throw New InvalidOperationException("SetLookup > Addlookup cannot be used once sort has been completed")
            End If
            _useLookup = True
            ' Both sets must not be Nothing at the same time; Initialize sets FieldIndexes.
            If Mem.Lookup.LookupSet Is Nothing And Mem.Sort.FieldIndexes Is Nothing Then
                Throw New InvalidOperationException("SetLookup > Neither idxMemSort nor idxMemSearch have been initialized. To set lookup (for indexing only), idxMemSort or idxMemSearch Setlookupkey function must already have been called.")
            End If
            ' Each call replaces the lookup sets rather than appending to them.
            Mem.Lookup.LookupSet = New a_idxMemSet
            Mem.Lookup.SpecialKeyLookup = New a_idxMemSet
            For j = 0 To Mem.Sort.FieldIndexes.Count - 1
                Mem.Lookup.LookupSet.Add(Mem.Sort.FieldIndexes.Item(j))
                tmp_pos = Mem.Sort.FieldTypes.Item(j)
                Mem.Lookup.SpecialKeyLookup.Add(tmp_pos)
            Next
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            SetLookup = False
        End Try
    End Function
End Class

''' <summary>
''' Keeps the update key fields and drives the parent's engine to write changes.
''' </summary>
Public Class a_idxMemUpdate
    Friend UpdateKeys As a_idxMemSet

    Private Mem As IdxMem
    Friend Sub New(ByRef Parent As IdxMem)
        Try
            Mem = Parent
            UpdateKeys = New a_idxMemSet
        Catch sysEx As Exception
            Utilities.LogException(sysEx, String.Empty)
        End Try
    End Sub

    Public Function AddUpdateKey(ByVal FieldEnum As Integer) As Boolean
        Try
            AddUpdateKey = True
            If Mem.Setup.ValidateAccess("13810", False) = False Then AddUpdateKey = False : Exit Function
            If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Update > AddUpdateKey " & FieldEnum.ToString & AppConstants.DefaultText)
            ' Columns are stored as their number in text; the check above limits them to the
            ' table's primary set.
            UpdateKeys.Add(FieldEnum.ToString)
        Catch sysEx As Exception
            If Mem.Debug._debugEnabled = False Then Mem.Debug.Exception = sysEx : Throw New InvalidOperationException(sysEx.Message)
            Utilities.LogException(sysEx, String.Empty)
            AddUpdateKey = False : Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Drops all update keys by replacing the set with an empty one.
    ''' </summary>
    Public Function ResetUpdateKeys() As Boolean
        Try
            ResetUpdateKeys = True
            If Mem.Setup.ValidateAccess("13809", False) = False Then ResetUpdateKeys = False : Exit Function
            UpdateKeys = New a_idxMemSet
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            ResetUpdateKeys = False
        End Try
    End Function
    ''' <summary>
    ''' Writes pending changes. It prepares the insert on the engine once per parent, then runs
    ''' FastUpdate and FastComplete(False). Returns FastComplete's result, or -1 when access is
    ''' refused, FastUpdate returns False or an error is logged; with debug off, errors are rethrown
    ''' instead.
    ''' </summary>
    Public Function Update() As Integer
        Try
            If Mem.Setup.ValidateAccess("13924", False) = False Then Update = -1 : Exit Function

            If Mem.IsInsertPrepared = False Then
                Mem.Engine.BatchEnabled = False
                Mem.Engine.Batch(False)
                Mem.IsInsertPrepared = True
            End If
            ' The Finally restores screen updates even when FastUpdate fails and the function
            ' exits early.
            Mem.Util.DisableScreenUpdate()
            Try
                If Mem.Engine.FastUpdate() = False Then Update = -1 : Exit Function
                Update = Mem.Engine.FastComplete(False)
            Finally
                Mem.Util.EnableScreenUpdate()
            End Try
            Exit Function
        Catch sysEx As Exception
            If Mem.Debug._debugEnabled = False Then Mem.Debug.Exception = sysEx : Throw New InvalidOperationException(sysEx.Message)
            Utilities.LogException(sysEx, String.Empty)
            Update = -1
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Same steps as Update, except that it passes True to FastComplete and does not check access
    ''' first.
    ''' </summary>
    Public Function UpdateAtIndex() As Integer
        Try
            If Mem.IsInsertPrepared = False Then
                Mem.Engine.BatchEnabled = False
                Mem.Engine.Batch(False)
                Mem.IsInsertPrepared = True
            End If
            Mem.Util.DisableScreenUpdate()
            Try
                If Mem.Engine.FastUpdate() = False Then UpdateAtIndex = -1 : Exit Function
                UpdateAtIndex = Mem.Engine.FastComplete(True)
            Finally
                Mem.Util.EnableScreenUpdate()
            End Try
        Catch sysEx As Exception
            If Mem.Debug._debugEnabled = False Then Mem.Debug.Exception = sysEx : Throw New InvalidOperationException(sysEx.Message)
            Utilities.LogException(sysEx, String.Empty)
            UpdateAtIndex = -1
            Exit Function
        End Try
    End Function
End Class

#End Region
