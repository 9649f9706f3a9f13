''' <summary>
''' data/ holds four small PDFs: plain.pdf (two pages, plain content streams), flate.pdf (two
''' pages, FlateDecode streams), many.pdf (three pages and 24 objects), crlf.pdf (two pages,
''' CRLF line ends, FlateDecode streams whose /Length is an indirect object) and longrun.pdf (two
''' pages, the first a run of 250 characters with no space).
''' </summary>
Public Class PdfTests
    ''' <summary>
    ''' Sample files are read from the data folder next to the test binaries.
    ''' </summary>
    Private Shared Function Data(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    ''' <summary>
    ''' Opening with FileShare.None throws an IOException while any other handle to the file is
    ''' open, so returning normally proves the file was let go.
    ''' </summary>
    Private Shared Sub AssertReleased(ByVal fileName As String)
        Using exclusive As New FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Theory>
    <InlineData("plain.pdf", 7)>
    <InlineData("flate.pdf", 7)>
    <InlineData("many.pdf", 24)>
    Public Sub InitIndexesEveryObjectInUse(ByVal name As String, ByVal objects As Integer)
        Dim pdf As New cls_idxPDF
        Try
            Assert.True(pdf.Init(Data(name)))
            Dim numbers As New List(Of Integer)
            For row = 0 To pdf.State.ObjectTable.Count - 1
                pdf.State.ObjectTable.Index = row
                ' Each ObjectTable row holds an object number and the line number where that
                ' object starts in Lines, checked here for object 6.
                numbers.Add(CInt(pdf.State.ObjectTable(IdxMemDatabase.eField.ObjNum)))
                If numbers.Last = 6 Then Assert.Equal("6 0 obj", CStr(pdf.State.Lines(CInt(pdf.State.ObjectTable(IdxMemDatabase.eField.RecNum)))).Trim)
            Next
            ' The numbers must come out as 1 to n in order, one row for each object.
            Assert.Equal(Enumerable.Range(1, objects), numbers)
        Finally
            pdf.ClosePdfStream()
        End Try
    End Sub

    <Fact>
    Public Sub GetPDFGivesEachPagesTextInOrderAndReleasesTheFile()
        For Each pages In {({"plain.pdf", "Hello World", "Second page"}), ({"flate.pdf", "Compressed text", "More here"}),
                           ({"many.pdf", "Page one", "Page two", "Page three"}), ({"crlf.pdf", "Indirect one", "Indirect two"})}
            Dim text = New cls_idxPDF().GetPDF(Data(pages(0)))
            ' Pages come back in order, each followed by a line feed; Chr(1) characters are
            ' removed before the compare.
            Assert.Equal(String.Join(vbLf, pages.Skip(1)) & vbLf, text.Replace(Chr(1), ""))
            AssertReleased(Data(pages(0)))
        Next
        ' The first page's 250-character run without a space yields no text, so only the second
        ' page remains.
        Assert.Equal("After the run" & vbLf, New cls_idxPDF().GetPDF(Data("longrun.pdf")).Replace(Chr(1), ""))
        ' A missing file and a text file that is not a PDF both give an empty string rather than
        ' an exception.
        Assert.Equal("", New cls_idxPDF().GetPDF(Data("missing.pdf")))
        Dim notPdf = Path.GetTempFileName()
        File.WriteAllText(notPdf, "just text" & vbLf & "not a pdf" & vbLf)
        Assert.Equal("", New cls_idxPDF().GetPDF(notPdf))
        File.Delete(notPdf)
    End Sub

    <Fact>
    Public Sub KillStopsTheRead()
        ' A nonzero vol_Kill_Process stops the read at once: an empty result, no stream kept and
        ' the file released.
        Dim pdf As New cls_idxPDF With {.vol_Kill_Process = 1}
        Assert.Equal("", pdf.GetPDF(Data("plain.pdf")))
        Assert.Null(pdf.State.PdfStream)
        AssertReleased(Data("plain.pdf"))
    End Sub

    <Fact>
    Public Sub ReadsBytesForwardAndBackward()
        Dim bytes = File.ReadAllBytes(Data("plain.pdf"))
        Using stream = File.OpenRead(Data("plain.pdf"))
            ' ReadForward reads count bytes from an offset and splits them into lines: 25 bytes
            ' from 0 give three lines, 7 bytes from 11 give "0 obj" and "<".
            Assert.Equal({"%PDF-1.4", "1 0 obj", "<< /Type"}, cls_idxPDF.ReadForward(stream, 25, 0))
            Assert.Equal({"0 obj", "<"}, cls_idxPDF.ReadForward(stream, 7, 11))
            Dim pdf As New cls_idxPDF With {.State = New PdfState}
            Assert.Equal(Text.Encoding.ASCII.GetString(bytes, bytes.Length - 10, 10), pdf.ReadReverse(stream, 10))
            ' ReadReverse returns the last n bytes and leaves the position at their start.
            Assert.Equal(bytes.Length - 10, stream.Position)
            ' A request longer than the file returns the whole file.
            Assert.Equal(Text.Encoding.ASCII.GetString(bytes), pdf.ReadReverse(stream, 100000))
        End Using
    End Sub

    <Fact>
    Public Sub ClosePdfStreamReleasesTheFile()
        Dim pdf As New cls_idxPDF
        pdf.Init(Data("many.pdf"))
        ' While Init holds the stream open the exclusive open fails; ClosePdfStream lets it
        ' succeed.
        Assert.Throws(Of IOException)(Sub() AssertReleased(Data("many.pdf")))
        Assert.True(pdf.ClosePdfStream())
        AssertReleased(Data("many.pdf"))
        Assert.Null(pdf.State.PdfStream)
    End Sub
End Class
