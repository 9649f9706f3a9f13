''' <summary>
''' OLE DB needs Windows providers; under Mono the connection is refused. These tests cover what a
''' caller sees: the failure values and the causes kept.
''' </summary>
Public Class OleDbTests
    ''' <summary>
    ''' Builds a two-field table pointed at a database that cannot be reached; Close reports the
    ''' failed connection with False, yet records can still be added in memory.
    ''' </summary>
    Private Shared Function Table(ByVal format As IdxMem.dbFormat, Optional ByVal connectionString As String = "") As IdxMem
        Dim t As New IdxMem
        t.Setup(0) = "Id" : t.Setup(1) = "Name"
        t.DB.DBFormat = format
        ' A connection string replaces the file name; without one the table points at a .mdb in
        ' the temp folder.
        If connectionString <> "" Then t.DB.JETConnectionString = connectionString Else t.DB.FileName = Path.Combine(Path.GetTempPath(), "none.mdb")
        t.DB.TableName = "People"
        Assert.False(t.Setup.Close())
        t.Data.Add()
        t(0) = "1" : t(1) = "Ann"
        Return t
    End Function

    <Fact>
    Public Sub CloseKeepsTheConnectionFailure()
        Assert.NotNull(Table(IdxMem.dbFormat.Mdb).Debug.Exception)
        Dim mysql = Table(IdxMem.dbFormat.MySql)
        ' For MySql without a connection string, the kept failure names the JETConnectionString
        ' setting.
        Assert.Contains("JETConnectionString", mysql.Debug.Exception.Message)
        Dim memory As New IdxMem
        memory.Setup(0) = "A"
        ' A table with no database set up closes with True, keeps no failure and has no
        ' connection.
        Assert.True(memory.Setup.Close())
        Assert.Null(memory.Debug.Exception)
        Assert.Null(memory.DB.GetOleDBConnection)
    End Sub

    <Theory>
    <InlineData(IdxMem.dbFormat.Mdb)>
    <InlineData(IdxMem.dbFormat.Dbf)>
    <InlineData(IdxMem.dbFormat.Xls)>
    <InlineData(IdxMem.dbFormat.MySql)>
    Public Sub ReadWriteInsertAndUpdateReturnTheFailureValue(ByVal format As IdxMem.dbFormat)
        Dim t = Table(format, If(format = IdxMem.dbFormat.MySql, "Provider=MySQLProv;Data Source=localhost;Database=test", ""))
        Assert.Equal(-1, t.Read())
        Assert.Equal(-1, t.Write())
        ' Clearing the kept failure first shows that InsertAll records a new one of its own.
        t.Debug.Exception = Nothing
        Assert.Equal(-1, t.InsertAll())
        Assert.NotNull(t.Debug.Exception)
        t.Update.AddUpdateKey(0)
        Assert.Equal(-1, t.Update.Update())
        t.Debug.DebugMode = False
        ' With DebugMode off the same failure is thrown as an InvalidOperationException, and the
        ' cause is still kept.
        Assert.Throws(Of InvalidOperationException)(Function() t.Read())
        Assert.NotNull(t.Debug.Exception)
    End Sub

    <Fact>
    Public Sub WriteLeavesTheDatabaseFileAtItsName()
        Dim fileName = Path.Combine(Path.GetTempPath(), "keep-" & Guid.NewGuid.ToString("N") & ".mdb")
        File.WriteAllText(fileName, "")
        Try
            Dim t = Table(IdxMem.dbFormat.Mdb)
            t.DB.FileName = fileName
            Assert.Equal(-1, t.Write())
            Assert.True(File.Exists(fileName))
            ' A failed write leaves the existing file where it was and no ".SaveStart" file
            ' behind.
            Assert.False(File.Exists(fileName & ".SaveStart"))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub TableExistsLooksAtTheFileOrTheSchema()
        Dim folder = Path.GetTempPath()
        Dim fileName = Path.Combine(folder, "exists-" & Guid.NewGuid.ToString("N") & ".tab")
        File.WriteAllText(fileName, "")
        Try
            Dim t As New IdxMem
            t.Setup(0) = "A"
            t.DB.DBFormat = IdxMem.dbFormat.TAB
            t.DB.FileName = fileName
            t.DB.PathName = Path.GetDirectoryName(fileName) & Path.DirectorySeparatorChar
            t.Setup.Close()
            ' For TAB tables existence is judged by the file in PathName; for the Mdb table whose
            ' connection failed it is False.
            Assert.True(t.DB.TableExists())
        Finally
            File.Delete(fileName)
        End Try
        Assert.False(Table(IdxMem.dbFormat.Mdb).DB.TableExists())
    End Sub
End Class
