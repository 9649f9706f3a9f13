Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Reports are written with the hidden header, footer, font tags and template markers coming back
''' empty (StringLookup stand-in); the lines written hold the callers' text.
''' </summary>
Public Class ReportPostTests
    ''' <summary>
    ''' Walks every record by setting Index and joins field 0 with "|", so the order and the blank
    ''' lines of a report show in one string.
    ''' </summary>
    Private Shared Function Lines(ByVal t As IdxMem) As String
        Dim rows As New List(Of String)
        For i = 0 To t.Count - 1
            t.Index = i
            rows.Add(t(0))
        Next
        Return String.Join("|", rows)
    End Function

    <Fact>
    Public Sub ReportWritesLinesIntoItsTable()
        Dim fileName = Path.Combine(Path.GetTempPath(), "report-" & Guid.NewGuid.ToString("N") & ".tab")
        Dim report As New IdxMem
        report.Setup(0) = "Line"
        report.DB.DBFormat = IdxMem.dbFormat.TAB
        report.DB.FileName = fileName
        report.Setup.Close()
        Dim input As New IdxMem
        input.Setup(0) = "Name"
        input.Setup.Close()
        input.Data.Add()
        input(0) = "apple"
        Assert.Equal("", input.Report.InitTemplate("Name", "Name"))
        Assert.Equal("", input.Report.GetString())
        ' Open takes the one-field table for the report and gives True.
        Assert.True(report.Report.Open())
        Assert.True(report.Report.WriteData("Hello <world>"))
        report.Report.SetFontSize = IdxMem.Report_FontSize.F12Bold
        ' SetIndex marks the current place; rptWriteDataAtIndex then puts "kept row" there, ahead
        ' of "after", which was written earlier.
        Assert.True(report.Report.SetIndex())
        Assert.True(report.Report.WriteData("after"))
        Assert.True(report.Report.rptWriteDataAtIndex("kept row"))
        Assert.True(report.Report.WriteInputTable(input))
        Assert.True(report.Report.SetIndex())
        ' One SetIndex allows one WriteInputAtIndex; the second call is refused.
        Assert.True(report.Report.WriteInputAtIndex(input))
        Assert.False(report.Report.WriteInputAtIndex(input))
        Assert.True(report.Report.Close())
        ' Once closed, the report cannot be opened again.
        Assert.False(report.Report.Open())
        ' Seven records result: the callers' lines in place, the rest empty.
        Assert.Equal("|Hello <world>|kept row|after|||", Lines(report))
        Try
            ' Write stores all seven lines to the TAB file, and a fresh table reading the same
            ' file gets them back in the same order.
            Assert.Equal(7, report.Write())
            Dim back As New IdxMem
            back.Setup(0) = "Line"
            back.DB.DBFormat = IdxMem.dbFormat.TAB
            back.DB.FileName = fileName
            back.Setup.Close()
            Assert.Equal(7, back.Read())
            Assert.Equal(Lines(report), Lines(back))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub ReportOpenNeedsAOneFieldTable()
        Dim t As New IdxMem
        t.Setup(0) = "A" : t.Setup(1) = "B"
        t.Setup.Close()
        ' A table with two fields is refused, nothing is written, and Close without an open report
        ' gives False.
        Assert.False(t.Report.Open())
        Assert.Equal(0, t.Count)
        Assert.False(t.Report.Close())
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system pick a free port; the listener is stopped at once so the
    ''' test host can take that port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    <Fact>
    Public Sub PostitGetsTheHostsDecryptedAnswer()
        Dim port = FreePort()
        Dim listener = PostHost.PostHost.Start(port)
        Try
            ' Each answer is served on a worker task; waiting on it confirms the host finished
            ' before the next request.
            Dim worker = Threading.Tasks.Task.Run(Sub() PostHost.PostHost.Serve(listener.GetContext()))
            ' A message holding "&" comes back unchanged in PostResponse.
            Assert.True(ipPostIt.Postit("http://127.0.0.1:" & port & "/", "key", "hello & more"))
            Assert.True(worker.Wait(10000))
            Assert.Equal("hello & more", ipPostIt.PostResponse)
            ' An answer longer than one 8 KB read comes back whole.
            Dim longText As New String("z"c, 6000)
            worker = Threading.Tasks.Task.Run(Sub() PostHost.PostHost.Serve(listener.GetContext()))
            Assert.True(ipPostIt.Postit("http://127.0.0.1:" & port & "/", "key", longText))
            Assert.True(worker.Wait(10000))
            Assert.Equal(longText, ipPostIt.PostResponse)
            ' An answer that does not decrypt is a failure.
            worker = Threading.Tasks.Task.Run(Sub()
                                                   Dim context = listener.GetContext()
                                                   Dim answer = Text.Encoding.ASCII.GetBytes("not hex")
                                                   context.Response.OutputStream.Write(answer, 0, answer.Length)
                                                   context.Response.Close()
                                               End Sub)
            Assert.False(ipPostIt.Postit("http://127.0.0.1:" & port & "/", "key", "x"))
            Assert.True(worker.Wait(10000))
        Finally
            listener.Close()
        End Try
        ' With nothing listening on the port, Postit gives False.
        Assert.False(ipPostIt.Postit("http://127.0.0.1:" & FreePort() & "/", "key", "x"))
        ' A True second argument gives the closing tag "[/Row]" followed by a newline.
        Assert.Equal("[/Row]" & Environment.NewLine, ConversionHelpers.FormatStatus("Row", True))
    End Sub
End Class
