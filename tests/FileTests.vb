''' <summary>
''' Drives IdxMem file storage end to end inside a temporary folder that the constructor creates and
''' Dispose deletes with everything in it. Table builds the same three-field table in a chosen
''' layout and file name, optionally filled with four rows holding quotes, commas and empty fields.
''' Most tests write through one table and read back through a fresh, unfilled table with the same
''' setup, so what comes back depends only on the file. Contents flattens a table into one string
''' for comparison with AllRows. Read and Write are checked as record counts, with -1 for a failure.
''' </summary>
Public Class FileTests
    Implements IDisposable

    ''' <summary>
    ''' The Guid in "N" form is 32 hex digits with no dashes, and xUnit builds a new instance for
    ''' each test, so no two tests share files.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "idxMemObj-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Field names and file settings are all given before Setup.Close, and rows are only added
    ''' after it.
    ''' </summary>
    Private Function Table(ByVal format As IdxMem.dbFormat, ByVal fileName As String, Optional ByVal filled As Boolean = False) As IdxMem
        Dim t As New IdxMem
        t.Setup(0) = "Id" : t.Setup(1) = "Name" : t.Setup(2) = "Note"
        t.DB.DBFormat = format
        t.DB.FileName = Path.Combine(folder, fileName)
        t.Setup.Close()
        If filled Then
            ' The rows cover a quoted value with an inner comma, an empty Note, an empty Name and
            ' a plain row, so every layout must escape and keep empty fields.
            For Each row In {({"1", "Ann Lee", "says ""hi"", ok"}), ({"2", "Bob", ""}), ({"3", "", "a,b"}), ({"4", "Dee", "x"})}
                t.Data.Add()
                For f = 0 To 2
                    t(f) = row(f)
                Next
            Next
        End If
        Return t
    End Function

    Private Function Contents(ByVal t As IdxMem) As String
        Dim rows As New List(Of String)
        ' Walking Index from 0 to Count - 1 leaves the current record at the last one. An empty
        ' Note still shows, as in "2|Bob|".
        For i = 0 To t.Count - 1
            t.Index = i
            rows.Add(t(0) & "|" & t(1) & "|" & t(2))
        Next
        Return String.Join(";", rows)
    End Function

    ''' <summary>
    ''' The doubled quotes are VB escaping, so the first Note is the text: says "hi", ok.
    ''' </summary>
    Private Const AllRows As String = "1|Ann Lee|says ""hi"", ok;2|Bob|;3||a,b;4|Dee|x"

    <Theory>
    <InlineData(IdxMem.dbFormat.TAB)>
    <InlineData(IdxMem.dbFormat.CSV)>
    <InlineData(IdxMem.dbFormat.TEXT)>
    Public Sub WritesAndReadsBackEachLayout(ByVal format As IdxMem.dbFormat)
        Assert.Equal(4, Table(format, "t.dat", True).Write())
        Dim back = Table(format, "t.dat")
        Assert.Equal(4, back.Read())
        Assert.Equal(AllRows, Contents(back))
    End Sub

    <Fact>
    Public Sub LaysOutTheFilesAsDocumented()
        Table(IdxMem.dbFormat.TAB, "t.tab", True).Write()
        Table(IdxMem.dbFormat.CSV, "t.csv", True).Write()
        ' In this layout each field name is followed by ý, the header ends with þ, and every value
        ' is followed by þ. Bob's empty Note therefore gives "þþ".
        Assert.StartsWith("IdýNameýNoteýþ1þAnn Leeþsays ""hi"", okþ2þBobþþ", File.ReadAllText(Path.Combine(folder, "t.tab")))
        ' A value holding a quote or comma is wrapped in quotes with its inner quotes doubled, and
        ' an empty value leaves a trailing comma, as in "2,Bob,".
        Assert.Equal({"Id,Name,Note", "1,Ann Lee,""says """"hi"""", ok""", "2,Bob,", "3,,""a,b""", "4,Dee,x"}, File.ReadAllLines(Path.Combine(folder, "t.csv")))
    End Sub

    <Fact>
    Public Sub ReadFailsByTheErrorRule()
        Dim missing = Table(IdxMem.dbFormat.TAB, "missing.tab")
        Assert.Equal(-1, missing.Read())
        Table(IdxMem.dbFormat.CSV, "t.csv", True).Write()
        ' This table asks for an Extra field that the file's header lacks, so Read fails unless
        ' SkipFieldNotExist is set. With it set, Id loads and Extra stays empty.
        Dim wider As New IdxMem
        wider.Setup(0) = "Id" : wider.Setup(1) = "Extra"
        wider.DB.DBFormat = IdxMem.dbFormat.CSV
        wider.DB.FileName = Path.Combine(folder, "t.csv")
        wider.Setup.Close()
        Assert.Equal(-1, wider.Read())
        wider.DB.SkipFieldNotExist = True
        Assert.Equal(4, wider.Read())
        wider.Index = 3
        Assert.Equal("4", wider(0))
        Assert.Equal("", wider(1))
        ' With DebugMode off, the same failure throws instead of returning -1, and Debug.Exception
        ' still holds the underlying FileNotFoundException.
        missing.Debug.DebugMode = False
        Assert.Throws(Of InvalidOperationException)(Function() missing.Read())
        Assert.IsType(Of FileNotFoundException)(missing.Debug.Exception)
    End Sub

    <Fact>
    Public Sub WriteKeepsTheOldFileUntilItIsDone()
        Dim t = Table(IdxMem.dbFormat.TAB, "t.tab", True)
        t.Write()
        Assert.Equal(4, t.Write())
        Dim fileName = Path.Combine(folder, "t.tab")
        Assert.False(File.Exists(fileName & ".SaveStart"))
        ' This mimics a write cut short, with the last good file kept as .SaveStart and junk in
        ' the main file. Read is expected to return its 4 records and leave no .SaveStart behind.
        File.Move(fileName, fileName & ".SaveStart")
        File.WriteAllText(fileName, "partial")
        Assert.Equal(4, Table(IdxMem.dbFormat.TAB, "t.tab").Read())
        Assert.False(File.Exists(fileName & ".SaveStart"))
    End Sub

    <Fact>
    Public Sub InsertsAppendAndContinue()
        Dim t = Table(IdxMem.dbFormat.CSV, "i.csv", True)
        ' InsertAll appends every record, so two calls store 8 rows. InsertSQLAtIndex appends only
        ' the current record, Bob, giving 9 rows, with Bob last at index 8.
        Assert.Equal(4, t.InsertAll())
        Assert.Equal(4, t.InsertAll())
        t.Index = 1
        Assert.Equal(1, t.InsertSQLAtIndex())
        Dim back = Table(IdxMem.dbFormat.CSV, "i.csv")
        Assert.Equal(9, back.Read())
        back.Index = 8
        Assert.Equal("Bob", back(1))
        ' The parent folder does not exist, so the insert returns -1 and keeps the
        ' DirectoryNotFoundException.
        t.DB.FileName = Path.Combine(folder, "nofolder", "i.csv")
        Assert.Equal(-1, t.InsertAll())
        Assert.IsType(Of DirectoryNotFoundException)(t.Debug.Exception)
    End Sub

    <Fact>
    Public Sub ReadOptionsLimitAndSkip()
        Table(IdxMem.dbFormat.TEXT, "t.text", True).Write()
        Dim t = Table(IdxMem.dbFormat.TEXT, "t.text")
        ' MaxRecords caps the rows read, and 0 lifts the cap.
        t.DB.ReadOptions.MaxRecords = 2
        Assert.Equal(2, t.Read())
        t.DB.ReadOptions.MaxRecords = 0
        ' With ReadOptions(1) on, row 3 is left out. It is the only row whose Name, field 1, is
        ' empty.
        t.DB.ReadOptions(1) = True
        Assert.True(t.DB.ReadOptions(1))
        Assert.Equal(3, t.Read())
        Assert.Equal("1|Ann Lee|says ""hi"", ok;2|Bob|;4|Dee|x", Contents(t))
        t.DB.ReadOptions(1) = False
        Assert.False(t.DB.ReadOptions(1))
        Assert.Equal(4, t.Read())
        ' A cancel request makes Read return 0, and the flag is reset afterwards.
        t.DB.ReadOptions.CancelRequest = True
        Assert.Equal(0, t.Read())
        Assert.False(t.DB.ReadOptions.CancelRequest)
    End Sub

    <Fact>
    Public Sub WriteOptionsChooseFieldsAndRecords()
        Dim t = Table(IdxMem.dbFormat.TEXT, "w.text", True)
        ' Bob is skipped for his empty Note, field 2, and only fields whose names start with "n"
        ' in any case are written, which drops Id. The cap of 3 therefore counts written rows:
        ' rows 1, 3 and 4.
        t.DB.WriteOptions.MaxRecords = 3
        t.DB.WriteOptions.SkipFieldIsBlank = 2
        t.DB.WriteOptions.FieldBeginsWith = "n"
        Assert.Equal(3, t.Write())
        Assert.Equal({"Name" & vbTab & "Note", "Ann Lee" & vbTab & "says ""hi"", ok", vbTab & "a,b", "Dee" & vbTab & "x"}, File.ReadAllLines(Path.Combine(folder, "w.text")))
        t.DB.WriteOptions.MaxRecords = 0
        ' The appended write adds its 4 rows with no second header, so the file has 4 + 4 = 8
        ' lines.
        t.DB.WriteOptions.SkipFieldIsBlank = -1
        t.DB.WriteOptions.AppendRecords = True
        Assert.Equal(4, t.Write())
        Assert.Equal(8, File.ReadAllLines(Path.Combine(folder, "w.text")).Length)
    End Sub

    <Fact>
    Public Sub CompressedFilesAreGzip()
        Dim t = Table(IdxMem.dbFormat.TAB, "c.tab", True)
        t.DB.UseCompression = True
        Assert.Equal(4, t.Write())
        Dim bytes = File.ReadAllBytes(Path.Combine(folder, "c.tab"))
        ' 1F 8B are the two gzip magic bytes.
        Assert.Equal({&H1F, &H8B}, bytes.Take(2).Select(Function(b) CInt(b)).ToArray)
        Dim back = Table(IdxMem.dbFormat.TAB, "c.tab")
        back.DB.UseCompression = True
        Assert.Equal(4, back.Read())
        Assert.Equal(AllRows, Contents(back))
        ' Inserting into the compressed file appends 4 more rows, so a fresh read finds 8.
        Assert.Equal(4, t.InsertAll())
        Assert.Equal(8, back.Read())
        back.DB.PathName = folder & Path.DirectorySeparatorChar
        Dim compress As New a_idxMemCompress(back)
        Assert.Equal(8, compress.ReadCompressed())
        Assert.False(compress.WriteCompressed())
        back.Debug.DebugMode = False
        Assert.False(compress.WriteCompressed())
        ' With no records, only the header is written, and the file is gzip that reads back.
        back.Data.Clear(False)
        Assert.True(compress.WriteCompressed())
        Using reader As New StreamReader(New Compression.GZipStream(File.OpenRead(Path.Combine(folder, "c.tab")), Compression.CompressionMode.Decompress))
            Assert.Equal("IdýNameýNoteýþ", reader.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub MergedFileHoldsTablesInTurn()
        ' WriteMerged puts tables into this table's file one after another and returns each
        ' table's record count.
        Dim box = Table(IdxMem.dbFormat.TAB, "m.gz")
        Dim other As New IdxMem
        other.Setup(0) = "K"
        other.Setup.Close()
        other.Data.Add()
        other(0) = "k1"
        Assert.Equal(4, box.WriteMerged(Table(IdxMem.dbFormat.TAB, "x", True)))
        Assert.Equal(1, box.WriteMerged(other))
        Assert.True(box.WriteMergeClose())
        Dim reader = Table(IdxMem.dbFormat.TAB, "m.gz")
        Dim first = Table(IdxMem.dbFormat.TAB, "x")
        Dim second As New IdxMem
        second.Setup(0) = "K"
        second.Setup.Close()
        ' ReadMerge hands the tables out in the order they were written, each into a table with
        ' the matching fields. A call past the last table returns -1.
        Assert.Equal(4, reader.ReadMerge(first))
        Assert.Equal(1, reader.ReadMerge(second))
        Assert.Equal(-1, reader.ReadMerge(second))
        Assert.True(reader.ReadMergeClose())
        Assert.Equal(AllRows, Contents(first))
        second.Index = 0
        Assert.Equal("k1", second(0))
        ' Closing a merge read that was never started reports False.
        Assert.False(Table(IdxMem.dbFormat.TAB, "m.gz").ReadMergeClose())
        ' Dispose in place of WriteMergeClose still leaves every table in the file.
        Dim disposed = Table(IdxMem.dbFormat.TAB, "d.gz")
        Assert.Equal(4, disposed.WriteMerged(Table(IdxMem.dbFormat.TAB, "x", True)))
        disposed.Dispose()
        Assert.Equal(4, Table(IdxMem.dbFormat.TAB, "d.gz").ReadMerge(Table(IdxMem.dbFormat.TAB, "x")))
    End Sub

    <Fact>
    Public Sub WriteAfterAMergeWritesTheTablesOwnFile()
        ' The merge table here holds rows of its own, and so does the reader.
        Dim box = Table(IdxMem.dbFormat.TAB, "m.gz", True)
        Assert.Equal(4, box.WriteMerged(Table(IdxMem.dbFormat.TAB, "x", True)))
        Assert.True(box.WriteMergeClose())
        Dim reader = Table(IdxMem.dbFormat.TAB, "m.gz", True)
        Assert.Equal(4, reader.ReadMerge(Table(IdxMem.dbFormat.TAB, "x")))
        Assert.True(reader.ReadMergeClose())
        reader.Data.DeleteLastEntry()
        reader.DB.FileName = Path.Combine(folder, "r.gz")
        Assert.Equal(3, reader.Write())
        Assert.Equal(4, box.Write())
        Dim back = Table(IdxMem.dbFormat.TAB, "m.gz")
        Assert.Equal(4, back.Read())
        Assert.Equal(AllRows, Contents(back))
        back.DB.FileName = Path.Combine(folder, "r.gz")
        back.DB.UseCompression = True
        Assert.Equal(3, back.Read())
    End Sub

    <Fact>
    Public Sub UpdateReplacesStoredRecordsByKey()
        Table(IdxMem.dbFormat.TAB, "u.tab", True).Write()
        Dim t = Table(IdxMem.dbFormat.TAB, "u.tab")
        t.Read()
        ' Update fails with -1 until a key field is added. After AddUpdateKey(0), records are
        ' matched by Id.
        Assert.Equal(-1, t.Update.Update())
        Assert.True(t.Update.AddUpdateKey(0))
        t.Index = 0 : t(1) = "Ann Updated"
        t.Index = 2 : t(1) = "Cee"
        ' Only the two edited records, Ids 1 and 3, are written back.
        Assert.Equal(2, t.Update.Update())
        t.Index = 1 : t(1) = "Bob2"
        t.Index = 3 : t(1) = "Dee2"
        ' UpdateAtIndex stores only the current record, Dee2. Bob2 stays pending, so the final
        ' Update returns 1.
        Assert.Equal(1, t.Update.UpdateAtIndex())
        Dim back = Table(IdxMem.dbFormat.TAB, "u.tab")
        back.Read()
        Assert.Equal("1|Ann Updated|says ""hi"", ok;2|Bob|;3|Cee|a,b;4|Dee2|x", Contents(back))
        Assert.Equal(1, t.Update.Update())
    End Sub

    <Fact>
    Public Sub UpdateFindsAChangeMadeBeforeASort()
        Table(IdxMem.dbFormat.TAB, "s.tab", True).Write()
        Dim t = Table(IdxMem.dbFormat.TAB, "s.tab")
        t.Read()
        t.Update.AddUpdateKey(0)
        t.Index = 2 : t(1) = "Cee"
        ' The edit is made at index 2 before a descending sort moves the records. Update still
        ' writes one record, found by key 3.
        t.Sort.Initialize()
        t.Sort.Add(0, 0)
        t.Sort.Sort_By = Windows.Forms.SortOrder.Descending
        Assert.True(t.Sort.Sort())
        Assert.Equal(1, t.Update.Update())
        Dim back = Table(IdxMem.dbFormat.TAB, "s.tab")
        back.Read()
        Assert.Equal("1|Ann Lee|says ""hi"", ok;2|Bob|;3|Cee|a,b;4|Dee|x", Contents(back))
    End Sub

    <Fact>
    Public Sub ClearingDropsTheChangeMarks()
        Table(IdxMem.dbFormat.TAB, "c.tab", True).Write()
        Dim t = Table(IdxMem.dbFormat.TAB, "c.tab")
        t.Update.AddUpdateKey(0)
        ' Both ways of clearing are checked. After each, a new record with Id 1 counts as one
        ' change.
        For Each clear As Action In {Sub() t.Data.Clear(False), Sub() t.Data.ClearDataOnly()}
            t.Read()
            t.Index = 1 : t(1) = "Bob Changed"
            clear()
            t.Data.Add()
            t(0) = "1" : t(1) = "Ann Changed"
            Assert.Equal(1, t.Update.Update())
            ' The copy at record 1 is new and unchanged: the mark made before the clear is gone.
            t.Data.CopyAndAdd()
            Assert.Equal(0, t.Update.Update())
        Next
    End Sub

    <Fact>
    Public Sub IsLockedWhileHeldOpen()
        Dim t = Table(IdxMem.dbFormat.TAB, "l.tab", True)
        t.Write()
        ' The file is not locked once Write has finished, but it is while another stream holds it
        ' with FileShare.None.
        Assert.False(t.IsLocked())
        Using held As New FileStream(Path.Combine(folder, "l.tab"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.True(t.IsLocked())
        End Using
    End Sub

    <Fact>
    Public Sub EncryptedFilesHoldNoValueInClear()
        Dim t = Table(IdxMem.dbFormat.CSV, "e.csv", True)
        ' No name appears in the encrypted file as plain text, yet a table with UseEncryption set
        ' reads back all the rows exactly.
        t.DB.UseEncryption = True
        Assert.Equal(4, t.Write())
        Dim text = File.ReadAllText(Path.Combine(folder, "e.csv"))
        Assert.DoesNotContain("Ann", text)
        Assert.DoesNotContain("Dee", text)
        Dim back = Table(IdxMem.dbFormat.CSV, "e.csv")
        back.DB.UseEncryption = True
        Assert.Equal(4, back.Read())
        Assert.Equal(AllRows, Contents(back))
    End Sub
End Class
