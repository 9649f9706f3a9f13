Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' Configuração de importação/exportação
''' </summary>
Friend NotInheritable Class DataFileHandler : Implements IDisposable
    ''' <summary>
    ''' Block size is held as an Object with the value 250.
    ''' </summary>
    Private _blockSize As Object = 250
    Friend _connection As OleDb.OleDbConnection
    Private _reader As StreamReader
    Private _writer As StreamWriter

    Friend _rowCount As Integer = 0
    Friend _errorCount As Integer = 0
    Friend _isOpen As Boolean = False
    Friend _hasHeader As Boolean = False
    Friend _idxMem As idxMemObj.IdxMem

    Friend _isDirty As Boolean = False
    Friend _isBusy As Boolean = False
    Friend _isCanceled As Boolean = False
    Friend _isComplete As Boolean = False

    ''' <summary>
    ''' Chr maps codes 252, 251, 250 and 249 through the system ANSI code page. The Char fields
    ''' below are literal characters and do not depend on that code page.
    ''' </summary>
    Friend _delimiterSet As String = Chr(252) & Chr(251) & Chr(250) & Chr(249)

    Friend _umlautChar As Char = "ü"c
    Friend _circumflexChar As Char = "û"c
    Friend _acuteChar As Char = "ú"c
    Friend _graveChar As Char = "ù"c

    Private _sourceText As String = String.Empty
    Private _targetText As String = String.Empty
    Private _command As OleDbCommand
    Private _commandText As String = String.Empty

#Region " Descompressão "

    Friend _fileStream As FileStream = Nothing
    Friend _gzipStream As Compression.GZipStream = Nothing
    Friend _fileReader As StreamReader = Nothing
    Friend _fileWriter As StreamWriter = Nothing

#End Region

#Region " Construtores "

    ''' <summary>
    ''' When Debug._debugEnabled is False, the error is stored in Debug.Exception and rethrown as an
    ''' InvalidOperationException carrying only the message. Otherwise it is logged and the object
    ''' is still created.
    ''' </summary>
    Friend Sub New(ByVal owner As idxMemObj.IdxMem)
        Try
            _idxMem = owner
            _command = New OleDbCommand
        Catch ex As Exception
            If Not _idxMem.Debug._debugEnabled Then
                _idxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else : LogException(ex, String.Empty) : End If
        End Try
    End Sub

#End Region

#Region " Estado "

    ''' <summary>
    ''' Cleared by Data's methods whenever the records change.
    ''' </summary>
    Friend Drawn As Boolean = False
    ''' <summary>
    ''' While set, the file records that FastUpdate read are kept for the next update.
    ''' </summary>
    Friend BatchEnabled As Boolean = False
    Friend MultiKeyLookup As Boolean = False
    Friend LookupFieldCount As Integer = 0
    Friend LookupMultiKeyFlag As Boolean = False
    Friend AsyncIndexDeep As Integer = 0
    ''' <summary>
    ''' True when the connection was made from DB.JETConnectionString.
    ''' </summary>
    Friend a_UseConnectionString As Boolean = False
    Private _lookupValues As New List(Of String)
    Private _asyncLookupValues As New List(Of String)
    Private _batchNames As List(Of String)
    Private _batchRows As List(Of String())

#End Region

    ''' <summary>
    ''' Stand-in for the decoder of the hidden encryption key. It decodes nothing and gives back the
    ''' text it is handed.
    ''' </summary>
    Friend Shared Function DecodeKey(ByVal key As String) As String
        Return key
    End Function

    ''' <summary>
    ''' Clears the per-operation state before a read, write or insert; the dirty flag starts as
    ''' given.
    ''' </summary>
    Friend Sub ResetState(ByVal IsDirty As Boolean)
        _rowCount = 0
        _errorCount = 0
        _isOpen = False
        _hasHeader = False
        _isBusy = False
        _isCanceled = False
        _isComplete = False
        _isDirty = IsDirty
    End Sub

#Region " Pesquisa "

    ''' <summary>
    ''' Finds the first record, in sorted order, whose lookup key starts with the value (or, with
    ''' MultiKeyLookup, with every value given since Lookup.Initialize) and makes it current.
    ''' </summary>
    Friend Function Lookup(ByVal LookupString As String) As Boolean
        If Not MultiKeyLookup Then LookupFieldCount = 0
        AddLookupValue(_lookupValues, LookupFieldCount, LookupString)
        Return FindKey(_lookupValues, False)
    End Function

    ''' <summary>
    ''' The same, with the values of this table's lookup fields taken by name from the other
    ''' table's current record: all of them, or with MultiKeyLookup the next one.
    ''' </summary>
    Friend Function Lookup(ByVal MainTable As idxMemObj.IdxMem) As Boolean
        Dim lookupSet As idxMemObj.a_idxMemSet = _idxMem.Lookup.LookupSet
        If lookupSet Is Nothing Then Return FindKey(_lookupValues, False)
        If MultiKeyLookup Then
            AddLookupValue(_lookupValues, LookupFieldCount, NamedValue(MainTable, LookupFieldCount))
        Else
            LookupFieldCount = 0
            For k As Integer = 0 To lookupSet.Count - 1
                AddLookupValue(_lookupValues, LookupFieldCount, NamedValue(MainTable, k))
            Next
        End If
        Return FindKey(_lookupValues, False)
    End Function

    ''' <summary>
    ''' Lookup(String) for the second cursor: it moves AsyncIndex only.
    ''' </summary>
    Friend Function AsyncLookup(ByVal LookupString As String) As Boolean
        If Not LookupMultiKeyFlag Then AsyncIndexDeep = 0
        AddLookupValue(_asyncLookupValues, AsyncIndexDeep, LookupString)
        Return FindKey(_asyncLookupValues, True)
    End Function

    Private Sub AddLookupValue(ByVal values As List(Of String), ByRef count As Integer, ByVal value As String)
        Dim lookupSet As idxMemObj.a_idxMemSet = _idxMem.Lookup.LookupSet
        If lookupSet IsNot Nothing AndAlso count >= lookupSet.Count Then
            Throw New InvalidOperationException("Lookup > " & (count + 1).ToString & " values given for " & lookupSet.Count.ToString & " lookup fields")
        End If
        If count < values.Count Then values.RemoveRange(count, values.Count - count)
        values.Add(value)
        count = values.Count
    End Sub

    Private Function NamedValue(ByVal MainTable As idxMemObj.IdxMem, ByVal k As Integer) As String
        Dim name As String = CStr(_idxMem.Setup.CurrentTable._primarySet(CInt(_idxMem.Lookup.LookupSet(k))))
        Dim value As String = MainTable.GetNamedField(name)
        If value Is Nothing Then Throw New InvalidOperationException("Lookup > the other table has no current record")
        Return value
    End Function

    ''' <summary>
    ''' A lower-bound binary search of the sorted KeyLookup, with the comparer the keys were
    ''' sorted with, for the values formatted as BuildKeys formats them.
    ''' </summary>
    Private Function FindKey(ByVal values As List(Of String), ByVal async As Boolean) As Boolean
        Dim sorter As idxMemObj.a_idxMemSort = _idxMem.Sort
        If sorter.KeyLookup Is Nothing OrElse sorter.KeyLookupWithIndex Is Nothing OrElse _idxMem.Lookup.LookupSet Is Nothing Then
            Throw New InvalidOperationException("Lookup > there are no lookup keys: call Sort.SetLookup before Sort.Sort")
        End If
        Dim prefix As String = String.Empty
        For k As Integer = 0 To values.Count - 1
            prefix &= sorter.KeySegment(k, values(k))
        Next
        If Not sorter.CaseSensitive Then prefix = prefix.ToUpper
        Dim comparer As IComparer = Collections.Comparer.Default
        If sorter.Sort_By <> Windows.Forms.SortOrder.None Then comparer = New idxMemObj.idxMemSortComp(sorter)
        Dim low As Integer = 0
        Dim high As Integer = sorter.KeyLookup.Count
        While low < high
            Dim middle As Integer = (low + high) \ 2
            Dim key As String = CStr(sorter.KeyLookup(middle))
            If comparer.Compare(key.Substring(0, Math.Min(prefix.Length, key.Length)), prefix) < 0 Then
                low = middle + 1
            Else
                high = middle
            End If
        End While
        Dim position As Integer = -1
        If low < sorter.KeyLookup.Count AndAlso CStr(sorter.KeyLookup(low)).StartsWith(prefix, StringComparison.Ordinal) Then
            Dim keyWithIndex As String = CStr(sorter.KeyLookupWithIndex(low))
            position = CInt(keyWithIndex.Substring(keyWithIndex.Length - 20))
        End If
        If async Then _idxMem.AsyncIndex = position Else _idxMem.Index = position
        Return position >= 0
    End Function

#End Region

#Region " Arquivos "

    Private Function FilePath() As String
        Return Path.Combine(_idxMem.DB.PathName, _idxMem.DB.FileName)
    End Function

    Friend Function IsFileFormat() As Boolean
        Select Case _idxMem.DB.DBFormat
            Case idxMemObj.IdxMem.dbFormat.TAB, idxMemObj.IdxMem.dbFormat.CSV, idxMemObj.IdxMem.dbFormat.TEXT
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Loads the file, the next merged section, or the database table into the records.
    ''' </summary>
    Friend Function ReadAll() As Integer
        If _idxMem.Read_IsMerged AndAlso _idxMem.MergeSource IsNot Nothing Then
            If _fileReader Is Nothing Then OpenReader(FilePath(), True)
            Dim names As New List(Of String)
            Dim rows As New List(Of String())
            If Not ReadTabSection(_fileReader, names, rows) Then Throw New EndOfStreamException("ReadMerge > no more tables in " & FilePath())
            Return LoadRows(_idxMem.MergeSource, names, rows, True)
        End If
        If Not IsFileFormat() Then Return ReadDatabase()
        Return ReadFile(_idxMem.DB.UseCompression)
    End Function

    ''' <summary>
    ''' Reads a gzip-compressed file of the TAB layout.
    ''' </summary>
    Friend Function ReadCompressedData() As Integer
        Return ReadFile(True)
    End Function

    Private Function ReadFile(ByVal compressed As Boolean) As Integer
        Dim names As New List(Of String)
        Dim rows As New List(Of String())
        ReadRows(FilePath(), compressed, names, rows)
        Return LoadRows(_idxMem, names, rows, True)
    End Function

    Private Sub ReadRows(ByVal fileName As String, ByVal compressed As Boolean, ByVal names As List(Of String), ByVal rows As List(Of String()))
        Dim reader As TextReader = OpenReader(fileName, compressed)
        Try
            _isOpen = True
            If _idxMem.DB.DBFormat = idxMemObj.IdxMem.dbFormat.TAB Then
                ReadTabSection(reader, names, rows)
            Else
                Dim lines As List(Of String()) = ParseDelimited(reader.ReadToEnd, _idxMem.DB.DBFormat = idxMemObj.IdxMem.dbFormat.CSV)
                If lines.Count > 0 Then names.AddRange(lines(0))
                rows.AddRange(lines.Skip(1))
            End If
        Finally
            reader.Close()
            CloseFileStreams()
            _isOpen = False
        End Try
    End Sub

    Private Function OpenReader(ByVal fileName As String, ByVal compressed As Boolean) As TextReader
        If Not compressed Then Return New StreamReader(fileName, System.Text.Encoding.UTF8)
        _fileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        _gzipStream = New Compression.GZipStream(_fileStream, Compression.CompressionMode.Decompress)
        _fileReader = New StreamReader(_gzipStream, System.Text.Encoding.UTF8)
        Return _fileReader
    End Function

    Private Function OpenWriter(ByVal fileName As String, ByVal append As Boolean, ByVal compressed As Boolean) As TextWriter
        Dim utf8 As New System.Text.UTF8Encoding(False)
        If Not compressed Then Return New StreamWriter(fileName, append, utf8)
        ' A gzip file is one stream: an append writes the old content into a new one.
        Dim existing As String = String.Empty
        If append Then
            Using reader As New StreamReader(New Compression.GZipStream(File.OpenRead(fileName), Compression.CompressionMode.Decompress), utf8)
                existing = reader.ReadToEnd
            End Using
        End If
        _fileStream = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        _gzipStream = New Compression.GZipStream(_fileStream, Compression.CompressionMode.Compress)
        _fileWriter = New StreamWriter(_gzipStream, utf8)
        _fileWriter.Write(existing)
        Return _fileWriter
    End Function

    Private Sub CloseFileStreams()
        If _fileReader IsNot Nothing Then _fileReader.Dispose() : _fileReader = Nothing
        If _fileWriter IsNot Nothing Then _fileWriter.Dispose() : _fileWriter = Nothing
        If _gzipStream IsNot Nothing Then _gzipStream.Dispose() : _gzipStream = Nothing
        If _fileStream IsNot Nothing Then _fileStream.Dispose() : _fileStream = Nothing
    End Sub

    ''' <summary>
    ''' Reads a TAB-layout table: a header token of names, each followed by SpacerCharA, then one
    ''' token a value. Every token ends with SpacerCharB; a lone SpacerCharA token ends a merged
    ''' section. Returns False when the stream holds no further table.
    ''' </summary>
    Private Shared Function ReadTabSection(ByVal reader As TextReader, ByVal names As List(Of String), ByVal rows As List(Of String())) As Boolean
        Dim header As String = ReadToken(reader)
        If header Is Nothing Then Return False
        names.AddRange(header.Split(idxMemObj.a_idxMemUtil.SpacerCharA))
        names.RemoveAt(names.Count - 1)
        Dim row As New List(Of String)
        Dim token As String = ReadToken(reader)
        While token IsNot Nothing AndAlso token <> idxMemObj.a_idxMemUtil.SpacerCharA
            row.Add(token)
            If row.Count = names.Count Then
                rows.Add(row.ToArray)
                row.Clear()
            End If
            token = ReadToken(reader)
        End While
        Return True
    End Function

    Private Shared Function ReadToken(ByVal reader As TextReader) As String
        Dim c As Integer = reader.Read()
        If c = -1 Then Return Nothing
        Dim token As New System.Text.StringBuilder
        While c <> -1 AndAlso ChrW(c) <> idxMemObj.a_idxMemUtil.SpacerCharB
            token.Append(ChrW(c))
            c = reader.Read()
        End While
        Return token.ToString
    End Function

    ''' <summary>
    ''' Splits CSV (quoted values, doubled quotes) or TEXT (tab-separated) into lines of values.
    ''' </summary>
    Private Shared Function ParseDelimited(ByVal text As String, ByVal csv As Boolean) As List(Of String())
        Dim separator As Char = If(csv, ","c, ControlChars.Tab)
        Dim lines As New List(Of String())
        Dim values As New List(Of String)
        Dim value As New System.Text.StringBuilder
        Dim quoted As Boolean = False
        Dim i As Integer = 0
        While i < text.Length
            Dim c As Char = text(i)
            If quoted Then
                If c <> """"c Then
                    value.Append(c)
                ElseIf i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                    value.Append(c)
                    i += 1
                Else
                    quoted = False
                End If
            ElseIf csv AndAlso c = """"c Then
                quoted = True
            ElseIf c = separator Then
                values.Add(value.ToString)
                value.Clear()
            ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                If c = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                values.Add(value.ToString)
                value.Clear()
                lines.Add(values.ToArray)
                values.Clear()
            Else
                value.Append(c)
            End If
            i += 1
        End While
        If value.Length > 0 OrElse values.Count > 0 Then
            values.Add(value.ToString)
            lines.Add(values.ToArray)
        End If
        Return lines
    End Function

    ''' <summary>
    ''' Replaces the table's records with the rows, each value going to the field of the same name.
    ''' Honours SkipFieldNotExist, ReadOptions.MaxRecords, CancelRequest and the per-field
    ''' SkipBlankRecords.
    ''' </summary>
    Private Function LoadRows(ByVal table As idxMemObj.IdxMem, ByVal names As List(Of String), ByVal rows As List(Of String()), ByVal fromFile As Boolean) As Integer
        Dim fields As idxMemObj.a_idxMemSet = table.Setup.CurrentTable._primarySet
        Dim columns(fields.Count - 1) As Integer
        For f As Integer = 0 To fields.Count - 1
            columns(f) = ColumnOf(names, CStr(fields(f)))
            If columns(f) < 0 AndAlso Not table.DB.SkipFieldNotExist Then
                Throw New InvalidOperationException("Read > the field " & CStr(fields(f)) & " is not in " & FilePath())
            End If
        Next
        Dim options As idxMemObj.a_idxMemReadOptions = table.DB.ReadOptions
        table.DataHolder = New idxMemObj.a_idxMemSet
        table.ChangeLog = New idxMemObj.a_idxMemSet
        For Each row As String() In rows
            If options.CancelRequest Then
                options.CancelRequest = False
                _isCanceled = True
                Exit For
            End If
            If options.MaxRecords > 0 AndAlso table.DataHolder.Count >= options.MaxRecords Then Exit For
            Dim record As New idxMemObj.a_idxMemSet
            Dim skip As Boolean = False
            For f As Integer = 0 To fields.Count - 1
                Dim value As String = String.Empty
                If columns(f) >= 0 AndAlso columns(f) < row.Length Then
                    value = row(columns(f))
                    If fromFile AndAlso _idxMem.DB.UseEncryption Then value = Encrypt.DecryptString(value)
                End If
                If CBool(table.Setup.Schema.SkipBlank(f)) AndAlso value = String.Empty Then skip = True
                record.Add(value)
            Next
            If Not skip Then
                table.DataHolder.Add(record)
                table.ChangeLog.Add(Nothing)
            End If
        Next
        table.RecordCount = table.DataHolder.Count
        table.CurrentIndex = -1
        table.Lookup.IsDirty = True
        table.Engine.Drawn = False
        _rowCount = table.RecordCount
        _isComplete = Not _isCanceled
        Return table.RecordCount
    End Function

    Private Shared Function ColumnOf(ByVal names As List(Of String), ByVal name As String) As Integer
        For i As Integer = 0 To names.Count - 1
            If String.Equals(names(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Writes the records (AtIndex: the current one) to the file, as the next section of the
    ''' merged file when a merge is in effect, or into the database table.
    ''' </summary>
    Friend Function WriteAll(ByVal AtIndex As Boolean) As Integer
        If _idxMem.MergeSource IsNot Nothing Then
            If _fileWriter Is Nothing Then OpenWriter(FilePath(), False, True)
            Dim table As idxMemObj.IdxMem = _idxMem.MergeSource
            Dim fields As List(Of Integer) = WrittenFields(table)
            WriteValues(_fileWriter, idxMemObj.IdxMem.dbFormat.TAB, fields.Select(Function(f) CStr(table.Setup.CurrentTable._primarySet(f))), True)
            WriteAll = WriteRecords(_fileWriter, idxMemObj.IdxMem.dbFormat.TAB, table, fields, False)
            _fileWriter.Write(idxMemObj.a_idxMemUtil.SpacerCharA & idxMemObj.a_idxMemUtil.SpacerCharB)
            Return WriteAll
        End If
        If Not IsFileFormat() Then Return WriteDatabase(AtIndex)
        Dim fileName As String = FilePath()
        ' Write moves the file to .SaveStart first; an append then starts from that copy.
        If _idxMem.DB.WriteOptions.AppendRecords AndAlso Not File.Exists(fileName) AndAlso File.Exists(fileName & ".SaveStart") Then File.Copy(fileName & ".SaveStart", fileName)
        Dim append As Boolean = _idxMem.DB.WriteOptions.AppendRecords AndAlso File.Exists(fileName)
        Dim writer As TextWriter = OpenWriter(fileName, append, _idxMem.DB.UseCompression)
        Try
            _isOpen = True
            Dim fields As List(Of Integer) = WrittenFields(_idxMem)
            If Not append Then WriteValues(writer, _idxMem.DB.DBFormat, fields.Select(Function(f) CStr(_idxMem.Setup.CurrentTable._primarySet(f))), True)
            WriteAll = WriteRecords(writer, _idxMem.DB.DBFormat, _idxMem, fields, AtIndex)
        Finally
            writer.Close()
            CloseFileStreams()
            _isOpen = False
        End Try
        _isComplete = True
    End Function

    ''' <summary>
    ''' The fields whose names begin with WriteOptions.FieldBeginsWith (all, when it is empty).
    ''' </summary>
    Private Shared Function WrittenFields(ByVal table As idxMemObj.IdxMem) As List(Of Integer)
        Dim prefix As String = table.DB.WriteOptions.FieldBeginsWith
        Dim fields As New List(Of Integer)
        For f As Integer = 0 To table.Setup.CurrentTable._primarySet.Count - 1
            If CStr(table.Setup.CurrentTable._primarySet(f)).StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then fields.Add(f)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' The records to write, honouring AtIndex, WriteOptions.MaxRecords and SkipFieldIsBlank; a
    ''' slot emptied by DeleteAtIndex is passed over.
    ''' </summary>
    Private Shared Function RecordsToWrite(ByVal table As idxMemObj.IdxMem, ByVal AtIndex As Boolean) As List(Of idxMemObj.a_idxMemSet)
        Dim options As idxMemObj.a_idxMemWriteOptions = table.DB.WriteOptions
        Dim first As Integer = 0
        Dim last As Integer = table.DataHolder.Count - 1
        If AtIndex Then
            If table.CurrentIndex < 0 Then Throw New InvalidOperationException("Write > there is no current record")
            first = table.CurrentIndex
            last = table.CurrentIndex
        End If
        Dim records As New List(Of idxMemObj.a_idxMemSet)
        For r As Integer = first To last
            Dim record As idxMemObj.a_idxMemSet = CType(table.DataHolder(r), idxMemObj.a_idxMemSet)
            If record Is Nothing Then Continue For
            If options.MaxRecords > 0 AndAlso records.Count >= options.MaxRecords Then Exit For
            If options.SkipFieldIsBlank > -1 AndAlso CStr(record(options.SkipFieldIsBlank)) = String.Empty Then Continue For
            records.Add(record)
        Next
        Return records
    End Function

    Private Function WriteRecords(ByVal writer As TextWriter, ByVal layout As idxMemObj.IdxMem.dbFormat, ByVal table As idxMemObj.IdxMem, ByVal fields As List(Of Integer), ByVal AtIndex As Boolean) As Integer
        Dim records As List(Of idxMemObj.a_idxMemSet) = RecordsToWrite(table, AtIndex)
        For Each record As idxMemObj.a_idxMemSet In records
            WriteValues(writer, layout, fields.Select(Function(f) FileValue(CStr(record(f)))), False)
        Next
        _rowCount += records.Count
        Return records.Count
    End Function

    ''' <summary>
    ''' A value as the file holds it: without spacer characters, and encrypted with UseEncryption.
    ''' </summary>
    Private Function FileValue(ByVal value As String) As String
        value = idxMemObj.a_idxMemUtil.StripTab(If(value, String.Empty))
        If _idxMem.DB.UseEncryption Then value = Encrypt.EncryptString(value)
        Return value
    End Function

    ''' <summary>
    ''' One header or record in the layout: TAB ends each name with SpacerCharA and the header with
    ''' SpacerCharB, and each value with SpacerCharB; CSV and TEXT write a line of values separated
    ''' by commas (quoted where needed) or tabs.
    ''' </summary>
    Private Shared Sub WriteValues(ByVal writer As TextWriter, ByVal layout As idxMemObj.IdxMem.dbFormat, ByVal values As IEnumerable(Of String), ByVal header As Boolean)
        Select Case layout
            Case idxMemObj.IdxMem.dbFormat.TAB
                For Each value As String In values
                    writer.Write(value & If(header, idxMemObj.a_idxMemUtil.SpacerCharA, idxMemObj.a_idxMemUtil.SpacerCharB))
                Next
                If header Then writer.Write(idxMemObj.a_idxMemUtil.SpacerCharB)
            Case idxMemObj.IdxMem.dbFormat.CSV
                writer.WriteLine(String.Join(",", values.Select(Function(v) If(v.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & v.Replace("""", """""") & """", v))))
            Case Else
                writer.WriteLine(String.Join(ControlChars.Tab, values))
        End Select
    End Sub

    ''' <summary>
    ''' Readies an append by InsertAll or InsertSQLAtIndex: the folder must exist and the file, if
    ''' there is one, must open for writing; a database format needs its connection.
    ''' </summary>
    Friend Function PrepareInsert() As Boolean
        Try
            If IsFileFormat() Then
                Dim fileName As String = FilePath()
                If Not Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(fileName))) Then
                    Throw New DirectoryNotFoundException("InsertAll > the folder of " & fileName & " does not exist")
                End If
                If File.Exists(fileName) Then
                    Using probe As New FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.None)
                    End Using
                End If
            Else
                CreateConnectionObject(True)
            End If
            Return True
        Catch ex As Exception
            _idxMem.Debug.Exception = ex
            Return False
        End Try
    End Function

#End Region

#Region " Atualização "

    ''' <summary>
    ''' Starts (or ends) a batch of updates and drops the file records held from an earlier one.
    ''' </summary>
    Friend Sub Batch(ByVal Enable As Boolean)
        BatchEnabled = Enable
        _batchNames = Nothing
        _batchRows = Nothing
    End Sub

    ''' <summary>
    ''' Readies an update by keys: reads the file's records, or makes the connection. False, with
    ''' the cause in Debug.Exception, when there are no keys or nothing to read.
    ''' </summary>
    Friend Function FastUpdate() As Boolean
        Try
            If _idxMem.Update.UpdateKeys.Count = 0 Then Throw New InvalidOperationException("Update > no update keys: call Update.AddUpdateKey first")
            If Not IsFileFormat() Then
                CreateConnectionObject(True)
            ElseIf _batchRows Is Nothing OrElse Not BatchEnabled Then
                _batchNames = New List(Of String)
                _batchRows = New List(Of String())
                ReadRows(FilePath(), _idxMem.DB.UseCompression, _batchNames, _batchRows)
            End If
            Return True
        Catch ex As Exception
            _idxMem.Debug.Exception = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the changed records (AtIndex: the current one, if changed) over the stored records
    ''' whose UpdateKeys fields hold the same values, clears their change marks and returns how many
    ''' stored records were replaced.
    ''' </summary>
    Friend Function FastComplete(ByVal AtIndex As Boolean) As Integer
        Dim changed As New List(Of Integer)
        For r As Integer = 0 To _idxMem.DataHolder.Count - 1
            If _idxMem.DataHolder(r) IsNot Nothing AndAlso Object.Equals(_idxMem.ChangeLog(r), AppConstants.NoIndex) AndAlso (Not AtIndex OrElse r = _idxMem.CurrentIndex) Then changed.Add(r)
        Next
        Dim keys As List(Of Integer) = _idxMem.Update.UpdateKeys.Cast(Of Object).Select(Function(k) CInt(k)).ToList
        If Not IsFileFormat() Then Return UpdateDatabase(changed, keys)
        Dim fields As idxMemObj.a_idxMemSet = _idxMem.Setup.CurrentTable._primarySet
        Dim columns(fields.Count - 1) As Integer
        For f As Integer = 0 To fields.Count - 1
            columns(f) = ColumnOf(_batchNames, CStr(fields(f)))
            If columns(f) < 0 AndAlso keys.Contains(f) Then Throw New InvalidOperationException("Update > the key field " & CStr(fields(f)) & " is not in " & FilePath())
        Next
        ' The stored key values, decrypted once for all the changed records.
        Dim storedKeys As List(Of String()) = _batchRows.Select(Function(row) keys.Select(Function(k) StoredValue(row(columns(k)))).ToArray).ToList
        Dim updated As Integer = 0
        For Each r As Integer In changed
            Dim record As idxMemObj.a_idxMemSet = CType(_idxMem.DataHolder(r), idxMemObj.a_idxMemSet)
            For i As Integer = 0 To _batchRows.Count - 1
                Dim row As String() = _batchRows(i)
                Dim stored As String() = storedKeys(i)
                If Enumerable.Range(0, keys.Count).All(Function(j) stored(j) = CStr(record(keys(j)))) Then
                    For f As Integer = 0 To fields.Count - 1
                        If columns(f) >= 0 Then row(columns(f)) = FileValue(CStr(record(f)))
                    Next
                    updated += 1
                End If
            Next
            _idxMem.ChangeLog(r) = Nothing
        Next
        Dim writer As TextWriter = OpenWriter(FilePath(), False, _idxMem.DB.UseCompression)
        Try
            WriteValues(writer, _idxMem.DB.DBFormat, _batchNames, True)
            For Each row As String() In _batchRows
                WriteValues(writer, _idxMem.DB.DBFormat, row, False)
            Next
        Finally
            writer.Close()
            CloseFileStreams()
        End Try
        If Not BatchEnabled Then _batchRows = Nothing
        Return updated
    End Function

    Private Function StoredValue(ByVal value As String) As String
        If _idxMem.DB.UseEncryption Then Return Encrypt.DecryptString(value)
        Return value
    End Function

#End Region

#Region " OLE DB "

    Private Const JetProvider As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="

    ''' <summary>
    ''' Makes the connection object (Reconnect: anew, even when there is one). False, with the cause
    ''' in Debug.Exception, when there is nothing to connect to.
    ''' </summary>
    Friend Function Connect(ByVal Reconnect As Boolean) As Boolean
        Try
            CreateConnectionObject(Not Reconnect)
            Return True
        Catch ex As Exception
            _idxMem.Debug.Exception = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes _connection from DB.JETConnectionString when one is set, else from the format and the
    ''' file: Jet on the .mdb, dBASE on the folder, Excel on the workbook.
    ''' </summary>
    Friend Sub CreateConnectionObject(ByVal KeepExisting As Boolean)
        If KeepExisting AndAlso _connection IsNot Nothing Then Exit Sub
        Dim db As idxMemObj.a_idxMem_DB = _idxMem.DB
        Dim connectionString As String
        a_UseConnectionString = db.JETConnectionString <> String.Empty
        If a_UseConnectionString Then
            connectionString = db.JETConnectionString
        Else
            Select Case db.DBFormat
                Case idxMemObj.IdxMem.dbFormat.Jet, idxMemObj.IdxMem.dbFormat.Mdb
                    connectionString = JetProvider & FilePath()
                Case idxMemObj.IdxMem.dbFormat.Dbf
                    connectionString = JetProvider & db.PathName & ";Extended Properties=dBASE IV"
                Case idxMemObj.IdxMem.dbFormat.Xls
                    connectionString = JetProvider & FilePath() & ";Extended Properties=""Excel 8.0;HDR=Yes"""
                Case idxMemObj.IdxMem.dbFormat.MySql
                    Throw New InvalidOperationException("Connect > MySql needs its connection string in DB.JETConnectionString")
                Case Else
                    Throw New InvalidOperationException("Connect > no database format is chosen, so there is nothing to connect to")
            End Select
        End If
        If _connection IsNot Nothing Then _connection.Dispose()
        _connection = New OleDb.OleDbConnection(connectionString)
    End Sub

    Private Sub OpenConnection(ByVal sql As String)
        CreateConnectionObject(True)
        If _connection.State <> ConnectionState.Open Then _connection.Open()
        _command.Connection = _connection
        _command.CommandText = sql
    End Sub

    Private Function ReadDatabase() As Integer
        Dim db As idxMemObj.a_idxMem_DB = _idxMem.DB
        Dim sql As String = "SELECT " & If(db.SQLDistinct, "DISTINCT ", String.Empty) & If(db.SQLSelectKeyWord <> String.Empty, db.SQLSelectKeyWord, "*") &
            " FROM " & db.TableName & " " & db.SQLJoinStmt & " " & db.SQLFollowing
        OpenConnection(sql)
        _command.Parameters.Clear()
        Dim names As New List(Of String)
        Dim rows As New List(Of String())
        Using reader As OleDbDataReader = _command.ExecuteReader()
            For i As Integer = 0 To reader.FieldCount - 1
                names.Add(reader.GetName(i))
            Next
            While reader.Read()
                Dim row(reader.FieldCount - 1) As String
                For i As Integer = 0 To reader.FieldCount - 1
                    row(i) = If(reader.IsDBNull(i), String.Empty, Convert.ToString(reader.GetValue(i)))
                Next
                rows.Add(row)
            End While
        End Using
        Return LoadRows(_idxMem, names, rows, False)
    End Function

    ''' <summary>
    ''' An empty value goes in as an empty string with WriteOptions.NoNullsAllowed, else as DBNull.
    ''' </summary>
    Private Function ParameterValue(ByVal value As String) As Object
        If value = String.Empty AndAlso Not _idxMem.DB.WriteOptions.NoNullsAllowed Then Return DBNull.Value
        Return value
    End Function

    Private Function WriteDatabase(ByVal AtIndex As Boolean) As Integer
        Dim names As idxMemObj.a_idxMemSet = _idxMem.Setup.CurrentTable._primarySet
        Dim fields As List(Of Integer) = WrittenFields(_idxMem)
        Dim sql As String = "INSERT INTO " & _idxMem.DB.TableName & " (" & String.Join(", ", fields.Select(Function(f) CStr(names(f)))) &
            ") VALUES (" & String.Join(", ", fields.Select(Function(f) "?")) & ")"
        Dim records As List(Of idxMemObj.a_idxMemSet) = RecordsToWrite(_idxMem, AtIndex)
        OpenConnection(sql)
        For Each record As idxMemObj.a_idxMemSet In records
            _command.Parameters.Clear()
            For Each f As Integer In fields
                _command.Parameters.AddWithValue("@" & CStr(names(f)), ParameterValue(CStr(record(f))))
            Next
            _command.ExecuteNonQuery()
        Next
        _rowCount += records.Count
        Return records.Count
    End Function

    Private Function UpdateDatabase(ByVal changed As List(Of Integer), ByVal keys As List(Of Integer)) As Integer
        Dim names As idxMemObj.a_idxMemSet = _idxMem.Setup.CurrentTable._primarySet
        Dim fields As IEnumerable(Of Integer) = Enumerable.Range(0, names.Count)
        Dim sql As String = "UPDATE " & _idxMem.DB.TableName & " SET " & String.Join(", ", fields.Select(Function(f) CStr(names(f)) & " = ?")) &
            " WHERE " & String.Join(" AND ", keys.Select(Function(k) CStr(names(k)) & " = ?"))
        OpenConnection(sql)
        Dim updated As Integer = 0
        For Each r As Integer In changed
            Dim record As idxMemObj.a_idxMemSet = CType(_idxMem.DataHolder(r), idxMemObj.a_idxMemSet)
            _command.Parameters.Clear()
            For Each f As Integer In fields.Concat(keys)
                _command.Parameters.AddWithValue("@p" & _command.Parameters.Count.ToString, ParameterValue(CStr(record(f))))
            Next
            updated += _command.ExecuteNonQuery()
            _idxMem.ChangeLog(r) = Nothing
        Next
        Return updated
    End Function

#End Region

#Region " ListView "

    ''' <summary>
    ''' Readies the Progress controls for a fill of Max records and returns how many records go
    ''' between two reports (0: none, when no control is set).
    ''' </summary>
    Friend Function lv_Progress(ByVal Max As Integer) As Integer
        Dim progress As idxMemObj.a_idxMemProgress = _idxMem.Progress
        If Max <= 0 OrElse (progress.ProgressBar Is Nothing AndAlso progress.ProgressLabel Is Nothing AndAlso progress.ProgressGroupBox Is Nothing) Then Return 0
        If progress.ProgressBar IsNot Nothing Then
            progress.ProgressBar.Minimum = 0
            progress.ProgressBar.Maximum = Max
        End If
        lv_Progress(0, Max, False)
        Return Math.Max(1, Max \ 100)
    End Function

    ''' <summary>
    ''' Shows Current of Max on the Progress controls; Done shows the end.
    ''' </summary>
    Friend Sub lv_Progress(ByVal Current As Integer, ByVal Max As Integer, ByVal Done As Boolean)
        Dim progress As idxMemObj.a_idxMemProgress = _idxMem.Progress
        If Done Then Current = Max
        If progress.ProgressBar IsNot Nothing Then progress.ProgressBar.Value = Math.Max(progress.ProgressBar.Minimum, Math.Min(Current, progress.ProgressBar.Maximum))
        If progress.ProgressLabel IsNot Nothing Then progress.ProgressLabel.Text = Current.ToString & " / " & Max.ToString
        If progress.ProgressGroupBox IsNot Nothing AndAlso Max > 0 Then progress.ProgressGroupBox.Text = (100 * Current \ Max).ToString & "%"
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sorts a ListView on the clicked column with the IdxMem's comparer, by the column's field
    ''' type; a second click on the same column reverses the order.
    ''' </summary>
    Friend Sub lv_Sort_Listview(ByVal lvw As Windows.Forms.ListView, ByVal e As Windows.Forms.ColumnClickEventArgs)
        If _idxMem.Cache Is Nothing Then _idxMem.Cache = New ListViewItemComparer(_idxMem)
        Dim comparer As ListViewItemComparer = _idxMem.Cache
        Dim schema As IndexSetCollection = _idxMem.Setup.Schema
        comparer._column = e.Column
        comparer._dataType = idxMemObj.IdxMem.DataType.Text
        If e.Column < schema.TypeOverrides.Count Then
            comparer._dataType = CType(If(CInt(schema.TypeOverrides(e.Column)) <> -1, schema.TypeOverrides(e.Column), schema.DeclaredTypes(e.Column)), idxMemObj.IdxMem.DataType)
        End If
        If e.Column = comparer._previousColumn AndAlso comparer._previousOrder <> Windows.Forms.SortOrder.None Then
            comparer._order = Utilities.ToggleSortOrder(comparer._previousOrder)
        Else
            comparer._order = Windows.Forms.SortOrder.Ascending
        End If
        comparer._previousColumn = e.Column
        comparer._previousOrder = comparer._order
        comparer.TargetListView = lvw
        lvw.ListViewItemSorter = comparer
        lvw.Sort()
    End Sub

#End Region

#Region "IDisposible Members"

    ''' <summary>
    ''' Each resource is disposed once and its field set to Nothing, so a repeat call skips it. The
    ''' file's reader or writer goes first, then the gzip stream and the file stream beneath it, so
    ''' buffered data reaches the file. Any exception is logged, so Dispose never throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Me._fileReader IsNot Nothing Then Me._fileReader.Dispose() : Me._fileReader = Nothing
            If Me._fileWriter IsNot Nothing Then Me._fileWriter.Dispose() : Me._fileWriter = Nothing
            If Me._gzipStream IsNot Nothing Then Me._gzipStream.Dispose() : Me._gzipStream = Nothing
            If Me._fileStream IsNot Nothing Then Me._fileStream.Dispose() : Me._fileStream = Nothing

            If Me._reader IsNot Nothing Then Me._reader.Dispose() : Me._reader = Nothing
            If Me._writer IsNot Nothing Then Me._writer.Dispose() : Me._writer = Nothing
            If Me._command IsNot Nothing Then Me._command.Dispose() : Me._command = Nothing
            If Me._connection IsNot Nothing Then Me._connection.Dispose() : Me._connection = Nothing

            ' This runs only if every disposal above succeeded.
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

#End Region

End Class

Friend NotInheritable Class IdxMemHolder
    Private _idxMem As idxMemObj.IdxMem
    ''' <summary>
    ''' ByRef only matters during this call. The reference is copied at that moment, and later
    ''' reassignment of the caller's variable is not seen here.
    ''' </summary>
    Friend Sub New(ByRef owner As idxMemObj.IdxMem)
        Try
            Me._idxMem = owner
        Catch ex As Exception
            LogException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the table's field-name sets from the names AddDBField left in Setup.Tables and adds
    ''' them to Schema.TableGroups: the names in field order; the names upper-cased and padded to
    ''' 20, sorted; and the same 20 characters followed by the field's number as 5 digits, sorted
    ''' alike, which is how ResolveFieldValue and SetDataField read them.
    ''' </summary>
    Friend Sub Prepare()
        Dim group As New IndexSetGroup
        group._primarySet = New idxMemObj.a_idxMemSet
        group._secondarySet = New idxMemObj.a_idxMemSet
        group._tertiarySet = New idxMemObj.a_idxMemSet
        For Each registry As DefaultIndexSetHolder In _idxMem.Setup.Tables
            For Each name As String In registry._defaultSet
                group._secondarySet.Add(idxMemObj.a_idxMemUtil.PadString(name.ToUpper, 20))
                group._tertiarySet.Add(idxMemObj.a_idxMemUtil.PadString(name.ToUpper, 20) & group._primarySet.Count.ToString("00000"))
                group._primarySet.Add(name)
            Next
        Next
        group._secondarySet.Sort()
        group._tertiarySet.Sort()
        _idxMem.Setup.Schema.TableGroups.Add(group)
    End Sub

End Class
