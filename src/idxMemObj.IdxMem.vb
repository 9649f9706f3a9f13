' Holds one table in memory and exposes its records by position. The constructor connects a set of
' helper objects to this instance, and Read or ReadMerge loads rows through the engine. Index
' selects a row into CurrentRecord, and the Field properties read and write its columns, marking
' each changed row in ChangeLog. Write, InsertAll, InsertSQLAtIndex and WriteMerged send rows back
' through the same engine after Setup.ValidateAccess allows the call; most file operations also
' clear Engine._hasHeader and reset engine state first. With Debug._debugEnabled False, reads and
' the field and index properties rethrow failures as InvalidOperationException, while the write,
' insert and close methods store the exception in Debug.Exception and return -1 or False; with
' debugging on, failures are logged instead.
Option Strict On
Public Class IdxMem

    ''' <summary>
    ''' Performs all file and database I/O; its _hasHeader and _isOpen flags and its streams are
    ''' read and changed directly from this class.
    ''' </summary>
    Friend Engine As DataFileHandler
    ''' <summary>
    ''' Returned by Count; nothing in this class assigns it.
    ''' </summary>
    Friend RecordCount As Integer
    ''' <summary>
    ''' Position of the selected row in DataHolder, or -1 (eField.FieldIsNotDefined) when none is
    ''' selected; Read, ReadMerge, WriteMerged and Write reset it to -1.
    ''' </summary>
    Friend CurrentIndex As Integer
    ''' <summary>
    ''' A second cursor over DataHolder, independent of CurrentIndex and used by AsyncIndex and
    ''' AsyncField; any negative value means no row.
    ''' </summary>
    Friend CurrentAsyncIndex As Integer

    ''' <summary>
    ''' Holds the loaded rows; Index and AsyncIndex cast each item they select to a_idxMemSet.
    ''' </summary>
    Public DataHolder As a_idxMemSet
    Friend FilterSet As a_idxMemSet
    Friend SortSet As a_idxMemSet
    ''' <summary>
    ''' The other table of a merged read or write; set by ReadMerge and WriteMerged and cleared by
    ''' the matching close method, whose "No merge in effect" error depends on it.
    ''' </summary>
    Friend MergeSource As IdxMem
    ''' <summary>
    ''' Starts True; Read sets it False and ReadMerge sets it True before ReadAll runs.
    ''' </summary>
    Public Read_IsMerged As Boolean = True
    ''' <summary>
    ''' Read clears this at the start; nothing in this class sets it True.
    ''' </summary>
    Public ReadError As Boolean = False
    Friend ChangeLog As a_idxMemSet  'Keeps track of changed records
    ''' <summary>
    ''' The row chosen by the Index setter; it keeps the previous row when Index is set out of
    ''' range.
    ''' </summary>
    Friend CurrentRecord As a_idxMemSet
    Friend AsyncRecord As a_idxMemSet
    Friend SearchSet As a_idxMemSet
    Friend ResultSet As a_idxMemSet
    Friend Cache As ListViewItemComparer
    ''' <summary>
    ''' When True, FieldWithValidate, AsyncField and GetNamedField skip their reads and writes and
    ''' return empty or Nothing; the default Field property ignores it.
    ''' </summary>
    Friend IsSuspended As Boolean = False
    ''' <summary>
    ''' Set by the first insert so that later inserts skip the engine reset; no method in this class
    ''' clears it.
    ''' </summary>
    Friend IsInsertPrepared As Boolean = False

#Region "Defines"
    Public DB As a_idxMem_DB
    Public Sort As a_idxMemSort
    Public ListView As a_idxMemListView
    Public Lookup As a_idxMemLookup
    Public Debug As a_idxMemDebug
    Public Update As a_idxMemUpdate
    Public Data As a_idxMemData
    Public Setup As a_idxMemSetup
    Public Schema As a_idxMemSchema
    Public Progress As a_idxMemProgress
    Public Report As a_idxMemReport
    Public Util As a_idxMemUtil


    Public Enum Selection_Type
        Single_Selection
        Multiple_Selection
    End Enum

    Public Enum Report_FontSize
        Size8
        F8Bold
        Size8Underlined
        Size10
        F10Bold
        Size10Underlined
        Size12
        F12Bold
        Size12Underlined
        Size14
        F14Bold
        Size14Underlined
    End Enum

    Public Enum Schema_Is_Indexed
        NotIndexed
        Indexed_NoDups
        Indexed_AllowDups
    End Enum

    Public Enum Schema_Allow_Nulls
        NullAllowed
        NoNullsAllowed
    End Enum

    Public Enum DataType
        Text
        DateTime
        DateOnly
        TimeOnly
        Currency
        Numeric
        Tiny
        Boolean_
        Single_
        SmallInt
        Decimal_
        Double_
        Binary
    End Enum

    ''' <summary>
    ''' IsLocked probes the file only for CSV, Dbf, TAB, TEXT and Xls; the other values are not
    ''' probed and give False.
    ''' </summary>
    Public Enum dbFormat
        Unknown = 0
        CSV
        Dbf
        Jet
        Mdb
        MySql
        TAB
        TEXT
        Xls
    End Enum

    ''' <summary>
    ''' -1 is used both for an undefined field and as the no-row value of CurrentIndex and
    ''' CurrentAsyncIndex.
    ''' </summary>
    Public Enum eField
        FieldIsNotDefined = -1
        None = 0
    End Enum

    ''' <summary>
    ''' How a_idxMemSort builds the key of a sort field: as text, as a fixed two-decimal number, as
    ''' zero-padded integers of 20, 10 or 6 digits, or as a date.
    ''' </summary>
    Public Enum SortKeyKind
        Text
        Floating
        Numeric
        SmallInt
        Tiny
        DateTime
    End Enum

    ''' <summary>
    ''' What ListViewItemComparer compares in place of a blank number.
    ''' </summary>
    Friend Const msgDATA_NULL As String = "0"
    ''' <summary>
    ''' Setup and Engine are created first, then the helpers, each receiving this instance. A
    ''' failure in any constructor is logged, not thrown, and leaves every member assigned after it
    ''' as Nothing. FilterSet, SortSet, CurrentRecord and the other sets are not created here.
    ''' </summary>
    Public Sub New()
        Try
            Setup = New a_idxMemSetup(Me)
            Engine = New DataFileHandler(Me)

            Util = New a_idxMemUtil(Me)
            Progress = New a_idxMemProgress(Me)
            DB = New a_idxMem_DB(Me)
            ListView = New a_idxMemListView(Me)
            Sort = New a_idxMemSort(Me)
            Lookup = New a_idxMemLookup(Me)
            Debug = New a_idxMemDebug
            Update = New a_idxMemUpdate(Me)
            Data = New a_idxMemData(Me)
            Schema = New a_idxMemSchema(Me)
            DataHolder = New a_idxMemSet
            ChangeLog = New a_idxMemSet
            Report = New a_idxMemReport(Me)
        Catch ey As Exception
            Utilities.LogException(ey, String.Empty)
        End Try
    End Sub
    ''' <summary>
    ''' Shared, so DecodeKey runs once when the type is initialized and every instance sees the same
    ''' value.
    ''' </summary>
    Public Shared encryptkey As String = DataFileHandler.DecodeKey("ENCRYPTION_KEY_PLACEHOLDER")


    ''' <summary>
    ''' Releases the engine's streams, command and connection.
    ''' </summary>
    Public Sub Dispose()
        ' Exceptions from Engine.Dispose are logged, not passed to the caller.
        Try
            Engine.Dispose()
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Try
                Return RecordCount
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Reads and writes a column of whatever row CurrentRecord last held, without the field-number,
    ''' IsSuspended or selection checks of FieldWithValidate. DoThrow and pbThrow stay False, so
    ''' with debugging off every failure is rethrown; with debugging on, the getter logs the failure
    ''' and returns an empty string.
    ''' </summary>
    Default Public Property Field(FieldEnum As Integer) As String
        Get
            Dim DoThrow As Boolean = False
            Try
                Return CStr(CurrentRecord(FieldEnum))

            Catch ex As Exception
                If Debug._debugEnabled = False And DoThrow = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                Return String.Empty
            End Try
        End Get
        Set(value As String)
            Dim pbThrow As Boolean = False
            Try
                CurrentRecord(FieldEnum) = value
                ' Each successful column write marks the selected row's slot in ChangeLog.
                ChangeLog(CurrentIndex) = AppConstants.NoIndex

            Catch ex As Exception
                If Debug._debugEnabled = False And pbThrow = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                value = String.Empty
            End Try
            value = String.Empty
        End Set
    End Property


    ''' <summary>
    ''' Checks the field number before touching CurrentRecord. With 5 columns in
    ''' Setup.CurrentTable._primarySet, 4 passes and 5 fails because 5 &gt; 5 - 1. Only -1 is
    ''' rejected at the low end, so other negative numbers reach CurrentRecord.
    ''' </summary>
    Public Property FieldWithValidate(FieldEnum As Integer) As String
        Get
            Dim DoThrow As Boolean = False
            Try
                If CurrentIndex >= 0 And IsSuspended = False Then
                    If FieldEnum = eField.FieldIsNotDefined Then
                        ' DoThrow marks a validation error, so the Catch logs it and returns an
                        ' empty string instead of rethrowing, even with debugging off.
                        DoThrow = True
                        Throw New InvalidOperationException("Field is not defined")
                    End If

                    If FieldEnum > Setup.CurrentTable._primarySet.Count - 1 Then
                        DoThrow = True
                        Throw New InvalidOperationException("Field number " & FieldEnum.ToString & " is invalid, must be between 0 and " & CStr(Setup.CurrentTable._primarySet.Count))
                    End If

                    Dim value As String
                    value = CStr(CurrentRecord(FieldEnum))
                    Return value
                End If

            Catch ex As Exception
                If Debug._debugEnabled = False And DoThrow = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                Return String.Empty
            End Try
            ' Reached when no row is selected or IsSuspended is True.
            Return String.Empty
        End Get
        Set(value As String)
            Dim pbThrow As Boolean = False
            Try
                ' Blocks writes while the engine reports a header but no open file; the getter has
                ' no such check.
                If Engine._hasHeader = True And Engine._isOpen = False Then
                    pbThrow = True
                    Throw New InvalidOperationException("You must issue a Read(,1) first")
                End If

                If CurrentIndex >= 0 And IsSuspended = False Then
                    If FieldEnum = eField.FieldIsNotDefined Then
                        pbThrow = True
                        Throw New InvalidOperationException("Field is not defined")
                    End If

                    If FieldEnum > Setup.CurrentTable._primarySet.Count - 1 Then
                        pbThrow = True
                        Throw New InvalidOperationException("Field number " & FieldEnum.ToString & " is invalid, must be between 0 and " & CStr(Setup.CurrentTable._primarySet.Count))
                    End If

                    If CurrentIndex < 0 Then
                        value = String.Empty
                        Exit Property
                    End If

                    CurrentRecord(FieldEnum) = value
                    ChangeLog(CurrentIndex) = AppConstants.NoIndex
                End If
            Catch ex As Exception
                If Debug._debugEnabled = False And pbThrow = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                value = String.Empty
            End Try
            value = String.Empty
        End Set
    End Property


    ''' <summary>
    ''' Applies the same checks as FieldWithValidate to AsyncRecord through CurrentAsyncIndex, so a
    ''' second row can be read and changed without moving Index.
    ''' </summary>
    Public Property AsyncField(FieldEnum As Integer) As String
        Get
            Dim DoThrow As Boolean = False
            Try
                ' Any negative cursor, not only -1, returns empty here.
                If CurrentAsyncIndex < 0 Then
                    Return String.Empty
                End If

                If CurrentAsyncIndex >= 0 And IsSuspended = False Then
                    If FieldEnum = eField.FieldIsNotDefined Then
                        DoThrow = True
                        Throw New InvalidOperationException("Field is not defined")
                    End If

                    If FieldEnum > Setup.CurrentTable._primarySet.Count - 1 Then
                        DoThrow = True
                        Throw New InvalidOperationException("Field number " & FieldEnum.ToString & " is invalid, must be between 0 and " & CStr(Setup.CurrentTable._primarySet.Count))
                    End If

                    Return CStr(AsyncRecord(FieldEnum))
                End If
            Catch ex As Exception
                If Debug._debugEnabled = False And DoThrow = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                Return String.Empty
            End Try
            ' Reached only when the cursor is valid but IsSuspended is True, and this path returns
            ' Nothing rather than an empty string.
            Return Nothing
        End Get
        Set(value As String)
            Dim pbThrow As Boolean = False
            Try
                If CurrentAsyncIndex >= 0 And IsSuspended = False Then
                    If FieldEnum = eField.FieldIsNotDefined Then
                        pbThrow = True
                        Throw New InvalidOperationException("Field is not defined")
                    End If

                    If FieldEnum > Setup.CurrentTable._primarySet.Count - 1 Then
                        pbThrow = True
                        Throw New InvalidOperationException("Field number " & FieldEnum.ToString & " is invalid, must be between 0 and " & CStr(Setup.CurrentTable._primarySet.Count))
                    End If

                    If CurrentAsyncIndex < 0 Then
                        value = String.Empty
                        Exit Property
                    End If

                    AsyncRecord(FieldEnum) = value
                    ' Changes made through the async cursor are marked in ChangeLog at
                    ' CurrentAsyncIndex.
                    ChangeLog(CurrentAsyncIndex) = AppConstants.NoIndex
                End If
            Catch ex As Exception
                If Debug._debugEnabled = False And pbThrow = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                value = String.Empty
            End Try
            value = String.Empty
        End Set
    End Property


    ''' <summary>
    ''' Reading the index has a side effect: it clears Engine._hasHeader, which the header checks in
    ''' the FieldWithValidate setter and GetNamedField test.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Try
                Index = CurrentIndex
                Engine._hasHeader = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Index = eField.FieldIsNotDefined
            End Try
        End Get
        Set(value As Integer)
            Try
                Engine._hasHeader = False
                CurrentIndex = value
                ' With 3 rows, the values 0 to 2 select DataHolder items 0 to 2. A value of 3 or
                ' more, any negative value, or any value on an empty DataHolder sets CurrentIndex
                ' to -1 and leaves CurrentRecord unchanged.
                If CurrentIndex >= DataHolder.Count Then
                    CurrentIndex = eField.FieldIsNotDefined
                ElseIf CurrentIndex >= 0 And DataHolder.Count > 0 Then
                    CurrentRecord = CType(DataHolder.Item(value), a_idxMemSet)
                Else
                    CurrentIndex = eField.FieldIsNotDefined
                End If

            Catch ex As Exception
                ' With debugging on, the failure is only logged, and CurrentIndex keeps whatever
                ' was assigned before the failure.
                If Debug._debugEnabled = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                Else
                    Utilities.LogException(ex, String.Empty)
                End If
            End Try
        End Set
    End Property

    Public Property AsyncIndex() As Integer
        Get
            Try
                AsyncIndex = CurrentAsyncIndex
                Engine._hasHeader = False
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                AsyncIndex = eField.FieldIsNotDefined
            End Try
        End Get
        Set(value As Integer)
            Try
                Engine._hasHeader = False
                CurrentAsyncIndex = value
                ' Unlike Index, there is no Else branch, so a negative value is stored as given:
                ' -5 stays -5, and AsyncField treats it as no row. AsyncRecord is left unchanged
                ' for out-of-range values.
                If CurrentAsyncIndex >= DataHolder.Count Then
                    CurrentAsyncIndex = eField.FieldIsNotDefined
                ElseIf CurrentAsyncIndex >= 0 And DataHolder.Count > 0 Then
                    AsyncRecord = CType(DataHolder.Item(value), a_idxMemSet)
                End If

            Catch ex As Exception
                If Debug._debugEnabled = False Then
                    Debug.Exception = ex
                    Throw New InvalidOperationException(ex.Message)
                Else
                    Utilities.LogException(ex, String.Empty)
                End If
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no row is selected, when IsSuspended is True or when any step fails;
    ''' failures, including the header check, are logged and not passed to the caller.
    ''' </summary>
    Friend Function GetNamedField(ByVal FieldName As String) As String
        Dim Ret As String = Nothing
        Try
            If Engine._hasHeader = True And Engine._isOpen = False Then
                Throw New InvalidOperationException("Internal error, contact support")
            End If

            If CurrentIndex >= 0 And IsSuspended = False Then
                Ret = Setup.ResolveFieldValue(FieldName)
            End If

        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Reports a file as locked when opening it for reading throws, for example while another
    ''' process holds it exclusively. A missing file, a database format or a refused ValidateAccess
    ''' gives False, and any other failure gives True.
    ''' </summary>
    Public Function IsLocked() As Boolean
        Try
            If Me.Setup.ValidateAccess("IsLocked", False) = False Then
                Return False
            End If

            Select Case DB.DBFormat
                Case IdxMem.dbFormat.CSV, IdxMem.dbFormat.Dbf, IdxMem.dbFormat.TAB, IdxMem.dbFormat.TEXT, IdxMem.dbFormat.Xls
                    Try
                        ' The reader is closed at once, because only whether the open succeeds
                        ' matters.
                        If My.Computer.FileSystem.FileExists(System.IO.Path.Combine(DB.PathName, DB.FileName)) Then
                            Dim myFile As New System.IO.StreamReader(System.IO.Path.Combine(DB.PathName, DB.FileName))
                            myFile.Close()
                        End If
                    Catch
                        Return True
                    End Try
                Case Else

            End Select
        Catch ex As Exception
            Return True
        End Try
    End Function

    Public Function Read() As Integer
        Try
            ReadError = False
            If Me.Setup.ValidateAccess("Read", False) = False Then
                Return -1
            End If

            Dim FileToReadName As String = DB.PathName & "\" & DB.FileName

            ' Write leaves a .SaveStart copy behind when WriteAll fails, and that copy is taken as
            ' the good file. The file written in its place is deleted and the copy renamed back
            ' before reading, whatever the format.
            If My.Computer.FileSystem.FileExists(FileToReadName & ".SaveStart") Then
                ' DeleteFile is called with UICancelOption because Mono's three-argument overload
                ' deletes a directory instead of the file.
                If My.Computer.FileSystem.FileExists(FileToReadName) Then
                    My.Computer.FileSystem.DeleteFile(FileToReadName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
                End If
                My.Computer.FileSystem.RenameFile(FileToReadName & ".SaveStart", DB.FileName)
            End If

            Engine._hasHeader = False
            Engine.ResetState(False)

            Read_IsMerged = False

            ' Returns ReadAll's result; afterwards no row is selected, so callers must set Index
            ' before using Field.
            Read = Engine.ReadAll()
            CurrentIndex = -1
        Catch ex As Exception
            ' With debugging off the failure is rethrown, and the -1 below is not reached.
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
            End If
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Ends a merged read. Unlike Read, every failure here returns False: with debugging off the
    ''' exception is stored in Debug.Exception, and with debugging on it is logged.
    ''' </summary>
    Public Function ReadMergeClose() As Boolean
        Try
            If Me.Setup.ValidateAccess("ReadMergeClose", False) = False Then
                Return False
            End If

            Engine._hasHeader = False
            Engine.ResetState(False)
            If Not MergeSource Is Nothing Then
                ' The reader, gzip and file streams are each closed and then set to Nothing.
                Engine._fileReader.Close()
                Engine._gzipStream.Close()
                Engine._fileStream.Close()
                Engine._fileReader = Nothing
                Engine._gzipStream = Nothing
                Engine._fileStream = Nothing
                ' The merge ends here, so the next Write writes this table to its own file.
                MergeSource = Nothing
                Return True
            Else
                ' Calling this without a preceding ReadMerge, or a second time, lands in the Catch
                ' and returns False.
                Throw New InvalidOperationException("No merge in effect")
            End If
        Catch ex As Exception
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Return False
            Else
                Utilities.LogException(ex, String.Empty)
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' A merged read is always compressed. MergeSource stays set after the call, and ReadMergeClose
    ''' relies on it to release the streams, then clears it.
    ''' </summary>
    Public Function ReadMerge(ByVal TableToRead As IdxMem) As Integer
        Try
            If Me.Setup.ValidateAccess("ReadMerge", False) = False Then
                Return -1
            End If

            Engine._hasHeader = False
            ' Sets UseCompression on the shared DB settings; nothing in this class turns it back
            ' off after the merge.
            DB.UseCompression = True
            Read_IsMerged = True
            Engine.ResetState(False)
            MergeSource = TableToRead
            ReadMerge = Engine.ReadAll()
            CurrentIndex = -1
        Catch ex As Exception
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
            End If
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Appends rows. AppendRecords is True only for the duration of the call and is reset on every
    ''' exit after it is set. The value set is loaded before the engine prepares the insert and
    ''' saved after the write; when PrepareInsert returns False, -1 is returned and SaveValueSet is
    ''' skipped.
    ''' </summary>
    Public Function InsertAll() As Integer
        Try
            If Me.Setup.ValidateAccess("InsertAll", False) = False Then
                Return -1
            End If

            DB.WriteOptions.AppendRecords = True
            ' The engine reset runs only on the first insert of this instance, so later inserts
            ' continue from the engine's current state.
            If IsInsertPrepared = False Then
                Engine._hasHeader = False
                Engine.ResetState(False)
                IsInsertPrepared = True
            End If

            Util.LoadValueSet()
            If Engine.PrepareInsert() = False Then
                DB.WriteOptions.AppendRecords = False
                Return -1
            Else
                ' InsertSQLAtIndex passes True here; apart from that and the order of the last two
                ' steps, the two methods are the same.
                InsertAll = Engine.WriteAll(False)
            End If
            DB.WriteOptions.AppendRecords = False
            Util.SaveValueSet()
        Catch ex As Exception
            DB.WriteOptions.AppendRecords = False
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Return -1
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Failures return -1 in both debug modes; only where the exception is recorded differs.
    ''' </summary>
    Public Function InsertSQLAtIndex() As Integer
        Try
            If Me.Setup.ValidateAccess("InsertSQLAtIndex", False) = False Then
                Return -1
            End If

            DB.WriteOptions.AppendRecords = True
            If IsInsertPrepared = False Then
                Engine._hasHeader = False
                Engine.ResetState(False)
                IsInsertPrepared = True
            End If

            Util.LoadValueSet()
            If Engine.PrepareInsert() = False Then
                DB.WriteOptions.AppendRecords = False
                Return -1
            Else
                InsertSQLAtIndex = Engine.WriteAll(True)
            End If
            Util.SaveValueSet()
            DB.WriteOptions.AppendRecords = False
        Catch ex As Exception
            DB.WriteOptions.AppendRecords = False
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Return -1
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets MergeSource and writes. The writer, gzip and file streams are released by
    ''' WriteMergeClose, which then clears MergeSource.
    ''' </summary>
    Public Function WriteMerged(ByVal TabToWrite As IdxMem) As Integer
        Try
            If Me.Setup.ValidateAccess("WriteMerged", False) = False Then
                Return -1
            End If

            Engine._hasHeader = False
            Engine.ResetState(False)
            MergeSource = TabToWrite
            WriteMerged = Engine.WriteAll(False)
            ' As after Read and Write, no row is selected after the merged write.
            CurrentIndex = -1
        Catch ex As Exception
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Return -1
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mirrors ReadMergeClose on the writer side and returns False when no merge is in effect.
    ''' </summary>
    Public Function WriteMergeClose() As Boolean
        Try
            If Me.Setup.ValidateAccess("WriteMergeClose", False) = False Then
                Return False
            End If

            Engine._hasHeader = False
            Engine.ResetState(False)
            If Not MergeSource Is Nothing Then
                ' The writer, gzip and file streams are closed in that order and then set to
                ' Nothing.
                Engine._fileWriter.Close()
                Engine._gzipStream.Close()
                Engine._fileStream.Close()
                Engine._fileWriter = Nothing
                Engine._gzipStream = Nothing
                Engine._fileStream = Nothing
                ' The merge ends here, so the next Write writes this table to its own file.
                MergeSource = Nothing
                Return True
            Else
                Throw New InvalidOperationException("No merge in effect")
            End If
        Catch ex As Exception
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Return False
            Else
                Utilities.LogException(ex, String.Empty)
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Write protocol for TAB, CSV and TEXT: rename the current file to .SaveStart, write a new one,
    ''' then delete .SaveStart. If WriteAll throws, the .SaveStart copy survives and the next Read
    ''' restores it. A database format leaves its file in place and goes straight to the INSERT.
    ''' </summary>
    Public Function Write() As Integer
        Try
            If Me.Setup.ValidateAccess("Write", False) = False Then
                Return -1
            End If

            Engine._hasHeader = False
            Engine.ResetState(False)

            'Save it as a temporary file
            Dim SaveName As String = DB.PathName & "\" & DB.FileName

            ' A leftover .SaveStart is removed first, because RenameFile below throws when the
            ' target name already exists.
            If Engine.IsFileFormat() AndAlso My.Computer.FileSystem.FileExists(SaveName & ".SaveStart") Then
                My.Computer.FileSystem.DeleteFile(SaveName & ".SaveStart", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
            End If

            If Engine.IsFileFormat() AndAlso My.Computer.FileSystem.FileExists(SaveName) Then
                ' RenameFile takes a bare name without a folder, so the copy stays in the same
                ' folder as the original.
                My.Computer.FileSystem.RenameFile(SaveName, DB.FileName & ".SaveStart")
            End If

            Write = Engine.WriteAll(False)

            ' This cleanup is not limited to file formats, so a .SaveStart beside a database file
            ' is removed as well.
            If My.Computer.FileSystem.FileExists(SaveName & ".SaveStart") Then
                My.Computer.FileSystem.DeleteFile(SaveName & ".SaveStart", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
            End If

            ' No row is selected after a write; callers must set Index again.
            CurrentIndex = -1
            Return Write
        Catch ex As Exception
            If Debug._debugEnabled = False Then
                Debug.Exception = ex
                Return -1
            Else
                Utilities.LogException(ex, String.Empty)
                Return -1
            End If
        Finally

        End Try
    End Function

#End Region

End Class
