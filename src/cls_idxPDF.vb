Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports Ionic.Zlib

''' <summary>
''' Extracts text from one PDF file per call to GetPDF. State holds the per-file data, and
''' vol_Kill_Process is checked throughout to stop early.
''' </summary>
Public Class cls_idxPDF
    Friend State As PdfState
    ''' <summary>
    ''' This flag will contain a value other than zero if it becomes necessary to either skip the current
    ''' index build process, or close the current index normally after saving
    ''' </summary>
    ''' <remarks></remarks>
    Public vol_Kill_Process As Byte

    ''' <summary>
    ''' Splits the file into lines in State.Lines, reads the entries after the trailer into
    ''' State.ObjectTable, and then links each entry to the line indexes of its object. Returns False
    ''' when the file is missing or any step throws, and True when finished or cancelled.
    ''' </summary>
    Public Function Init(File As String) As Boolean
        Try
            State = New PdfState  'New definitions to read file
            'process file to snippets
            Dim MaxLimit As Integer = 50000000 'set a limit of memory consumption - ie 50 megs

            Dim TotalGB As Integer = 0 'used to check on memory consumption
            If My.Computer.FileSystem.FileExists(File) = False Then Return False
            Try

                ' The handle is kept in State.PdfStream and stays open until ClosePdfStream.
                ' FileShare.Read lets other readers open the file in the meantime.
                State.PdfStream = New FileStream(File, FileMode.OpenOrCreate, FileAccess.Read, FileShare.Read)

                ' The whole file is read into memory and all scanning works on this array. The
                ' stream opened above stays open until ClosePdfStream.
                State.FileBytes = System.IO.File.ReadAllBytes(File)

                ' Cancellation returns True, not False, so a caller cannot tell a cancelled
                ' read from a finished one by the return value.
                If vol_Kill_Process > 0 Then Return True
                Dim myUTF8Encoding = New System.Text.UTF8Encoding()

                State.Lines = New ArrayList           'temporary location to store snippets

                State.ObjectTable = New IdxMemDatabase 'index list of content ;array of counter and values


                Dim PDFlastspotflag As Integer = 0
                Dim PDFnextspotflag As Integer = 0
                Dim PDFnextmargintotal As Boolean = False
                Dim PDFRDClookup As String = "/Length "

                Dim PDFinvokemargintotal As Boolean = False
                Dim PDFwatchtextstart As Boolean = False
                Dim PDFcellsflag As Boolean = False

                Dim PDFinloopflag As Boolean = False

                Dim PDFnextpip As Boolean = False
                Dim PDFpip As String = String.Empty

                PDFlastspotflag = 0
                For i As Integer = 0 To State.FileBytes.Length - 1
                    PDFnextpip = False
                    If vol_Kill_Process > 0 Then Return True

                    'sift through and get snippets
                    If PDFinloopflag = False Then
                        If State.FileBytes(i) = 13 AndAlso i < State.FileBytes.Length - 1 AndAlso State.FileBytes(i + 1) = 10 Then
                            PDFnextpip = True
                            ' For CRLF the index moves onto the LF, so the stored line keeps
                            ' its trailing CR, while LF-only and CR-only lines exclude the
                            ' terminator. The bounds test keeps FileBytes(i + 1) inside the array.
                            i = i + 1
                        ElseIf State.FileBytes(i) = 10 Then
                            PDFnextpip = True
                        ElseIf State.FileBytes(i) = 13 Then
                            PDFnextpip = True
                        End If
                        If PDFnextpip = True Then
                            If PDFlastspotflag < 0 Then PDFlastspotflag = 0
                            PDFpip = myUTF8Encoding.GetString(State.FileBytes, PDFlastspotflag, i - PDFlastspotflag)
                        End If
                    Else
                        PDFnextpip = True
                        PDFpip = CStr(State.Lines(State.Lines.Count - 1))
                        i = i - 1
                    End If
                    If PDFnextpip = True Then
                        ' Any line containing "endobj" resets these per-object flags, so they
                        ' start clear for the next object.
                        If PDFpip.Contains("endobj") = True Then
                            PDFcellsflag = False
                            PDFwatchtextstart = False
                            PDFnextmargintotal = False
                            PDFnextspotflag = 0
                            PDFinvokemargintotal = False
                        End If
                        ' While PDFcellsflag is set, lines are not stored; the "endobj" check
                        ' above clears it before that line is stored.
                        If PDFcellsflag = False Then
                            If PDFinloopflag = False Then
                                State.Lines.Add(PDFpip)

                                ' TotalGB counts characters of stored strings, not bytes.
                                ' Passing MaxLimit sets vol_Kill_Process to 255, which ends
                                ' Init at the next loop check with a return value of True.
                                TotalGB = TotalGB + PDFpip.Length
                                If TotalGB > MaxLimit Then
                                    vol_Kill_Process = 255
                                End If
                            End If
                        End If
                        If PDFwatchtextstart = True Then
                            If PDFpip.Contains("endobj") = True Then
                                PDFwatchtextstart = False
                                PDFinvokemargintotal = False
                            End If
                        End If
                        PDFinloopflag = False
                        If PDFwatchtextstart = False Then
                            If PDFpip.Contains("/Filter") = True Then
                                PDFinvokemargintotal = True
                            End If
                            If PDFpip.Contains("/Length ") = True Then
                                PDFnextmargintotal = True
                            End If
                            ' The digits after the first "/Length " on the line go to
                            ' PDFnextspotflag. When they are followed by a digit, a space and
                            ' a letter, as in "/Length 6 0 R", PDFtempb is set and the file is
                            ' searched for that object's header line. The numeric line after
                            ' that header then replaces PDFnextspotflag.
                            If PDFpip.Contains("/FlateDecode") = True Then
                                'get flate data
                                Dim PDFtempb As Boolean = False
                                Dim PDFlastC As String = String.Empty
                                Dim PDFtempc As Integer
                                ' This loop always ends in its first pass because of the Exit
                                ' For at the bottom. It serves as a block that the Exit For
                                ' statements inside can leave early.
                                For n = 0 To PDFpip.Length - PDFRDClookup.Length - 1
                                    PDFnextspotflag = -1
                                    PDFtempc = PDFpip.IndexOf(PDFRDClookup)
                                    PDFtempc = PDFtempc + PDFRDClookup.Length
                                    For n2 = PDFtempc To PDFpip.Length - 1
                                        If PDFpip.Substring(n2) = " " Then
                                        Else
                                            PDFtempc = n2
                                            Exit For
                                        End If
                                    Next
                                    If PDFpip.Substring(PDFtempc, 1) < "0" And PDFpip.Substring(PDFtempc, 1) > "9" Then
                                        Exit For
                                    End If
                                    PDFlastC = String.Empty
                                    For n2 = PDFtempc To PDFpip.Length - 1
                                        If (PDFpip.Substring(n2, 1) >= "0") And (PDFpip.Substring(n2, 1) <= "9") Then
                                            PDFlastC = PDFlastC + PDFpip.Substring(n2, 1)
                                        Else
                                            If PDFlastC.Length > 0 Then
                                                PDFnextspotflag = CInt(PDFlastC)
                                                PDFtempc = n2 + 1
                                            End If
                                            Exit For
                                        End If
                                    Next

                                    If PDFtempc < PDFpip.Length - 4 Then
                                        If (PDFpip.Substring(PDFtempc, 1) >= "0") And (PDFpip.Substring(PDFtempc, 1) <= "9") Then
                                            PDFlastC = PDFpip.Substring(PDFtempc, 1)
                                            If PDFpip.Substring(PDFtempc + 1, 1) = " " Then
                                                If PDFpip.Substring(PDFtempc + 2, 1) >= "A" Then
                                                    PDFtempb = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                    Exit For
                                Next

                                If PDFtempb = True Then
                                    'let's try this a different way
                                    Dim imloop As Boolean = False
                                    Dim imcounters As Integer = i
                                    Dim imtemp As String = String.Empty
                                    Dim imimfound As Boolean = False
                                    For n = i To State.FileBytes.Length - 1
                                        If State.FileBytes(n) = 13 AndAlso n < State.FileBytes.Length - 1 AndAlso State.FileBytes(n + 1) = 10 Then
                                            imloop = True
                                            n = n + 1
                                        ElseIf State.FileBytes(n) = 10 Then
                                            imloop = True
                                        ElseIf State.FileBytes(n) = 13 Then
                                            imloop = True
                                        End If
                                        If imloop = True Then
                                            imtemp = myUTF8Encoding.GetString(State.FileBytes, imcounters, n - imcounters)
                                            imloop = False
                                            imcounters = n
                                            If imimfound = True Then
                                                If IsNumeric(imtemp) = True Then
                                                    PDFnextspotflag = CInt(imtemp)
                                                End If
                                                Exit For
                                            Else
                                                If imtemp.Contains(PDFnextspotflag.ToString & " " & PDFlastC & " obj") Then
                                                    imimfound = True
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        If PDFwatchtextstart = False Then
                            Dim PDFstreamspot As Integer = PDFpip.IndexOf("stream")
                            If PDFstreamspot > 0 And (PDFstreamspot + 6) < PDFpip.Length Then
                                PDFinvokemargintotal = False
                                Dim PDFtempstring As String = PDFpip.Substring(PDFstreamspot + 6 + 1, PDFpip.Length - 1 - PDFstreamspot - 6)
                                Dim PDFotherstring As String = PDFpip.Substring(0, PDFstreamspot + 6)
                                If PDFotherstring.StartsWith("endobj") Then
                                    State.Lines.Add("endobj")
                                    State.Lines.Add("stream")
                                Else
                                    State.Lines(State.Lines.Count - 1) = PDFotherstring
                                End If
                                If PDFtempstring <> String.Empty Then
                                    State.Lines.Add(PDFtempstring)

                                    TotalGB = TotalGB + PDFpip.Length
                                    If TotalGB > MaxLimit Then
                                        vol_Kill_Process = 255
                                    End If

                                    PDFinloopflag = True
                                    PDFnextmargintotal = False
                                    PDFnextspotflag = 0
                                    PDFwatchtextstart = False
                                    PDFcellsflag = False
                                    PDFinvokemargintotal = False

                                    Continue For
                                End If
                            End If
                            ' DoEvents runs pending window messages, so UI handlers, including
                            ' any that set vol_Kill_Process, can execute in the middle of this
                            ' loop.
                            Application.DoEvents()
                            If PDFpip.Contains("endstream") = True Then
                                PDFnextmargintotal = False
                                PDFinvokemargintotal = False
                                PDFnextspotflag = 0
                            End If
                            If PDFpip.Contains("stream") = True And PDFpip.Contains("endobj") = False Then
                                Dim PDFextrastream As Integer = PDFpip.IndexOf("streamobj")
                                If PDFextrastream > 0 Then
                                    Dim PDFlastpart As String = PDFpip
                                    PDFlastpart = PDFpip.Substring(0, PDFextrastream - 1)
                                    Dim PDFpartone As String = PDFpip.Substring(PDFextrastream, PDFpip.Length - PDFextrastream)
                                    State.Lines(State.Lines.Count - 1) = PDFlastpart
                                    State.Lines.Add(PDFpartone)

                                    TotalGB = TotalGB + PDFpartone.Length
                                    If TotalGB > MaxLimit Then
                                        vol_Kill_Process = 255
                                    End If
                                End If


                                If PDFnextmargintotal = True Then
                                    If PDFinvokemargintotal = True Then
                                        If PDFnextspotflag > 0 Then
                                            If PDFnextspotflag > State.FileBytes.Length - 1 - i Then PDFnextspotflag = State.FileBytes.Length - 1 - i
                                            Dim PDFJunk As String = myUTF8Encoding.GetString(State.FileBytes, i - 20, PDFnextspotflag + 5)
                                            Dim PDFyetanothertemp(PDFnextspotflag - 1) As Byte
                                            Dim PDFyetac As Integer = 0
                                            For n = i + 1 To i + PDFnextspotflag
                                                PDFyetanothertemp(PDFyetac) = State.FileBytes(n)
                                                PDFyetac = PDFyetac + 1
                                            Next
                                            Dim PDFtempzipdata(-1) As Byte 'definition
                                            Try
                                                'decompress
                                                PDFtempzipdata = InflateLimited(PDFyetanothertemp, Math.Max(0, MaxLimit - TotalGB))
                                            Catch ex As Exception

                                            End Try
                                            Dim PDFpumpinlines As String = myUTF8Encoding.GetString(PDFtempzipdata)

                                            'test for binary
                                            Dim PDFhasbinary As Boolean = False
                                            If PDFtempzipdata.Length > 40 Then
                                                For n = 0 To 40
                                                    If PDFtempzipdata(n) = 0 Or PDFtempzipdata(n) > 128 Then
                                                        PDFhasbinary = True
                                                        State.Lines.Add("fi nb")
                                                        State.Lines.Add("fi ne")
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If PDFhasbinary = False Then
                                                Dim PDFrapsplit As String() = myUTF8Encoding.GetString(PDFtempzipdata).Split(vbLf)
                                                For w = 0 To PDFrapsplit.Length - 1
                                                    State.Lines.Add(PDFrapsplit(w))

                                                    TotalGB = TotalGB + PDFrapsplit(w).Length
                                                    If TotalGB > MaxLimit Then
                                                        vol_Kill_Process = 255
                                                    End If

                                                Next
                                                State.Lines.Add("fi nb")
                                            End If
                                            PDFcellsflag = True
                                        End If
                                        PDFwatchtextstart = True
                                    End If
                                End If
                            End If
                        End If

                        ' The next line starts after the terminator; for CRLF, i already
                        ' points at the LF.
                        PDFlastspotflag = i + 1
                    End If

                Next

                'search for the head
                Dim PDFmarker As Integer = 0
                Dim PDFcounter As Integer = 0
                Dim int2 As Integer
                Dim PDFtext As String
                ' The scan runs from the end, so the last "xref" line is the one used; a
                ' line that also holds "startxref" does not count. Only the lines after it are
                ' read, and only once, because of the Exit For below.
                For n = State.Lines.Count - 1 To 0 Step -1
                    If vol_Kill_Process > 0 Then Return True
                    If State.Lines(n).ToString.Contains("xref") = True And State.Lines(n).ToString.Contains("startxref") = False Then
                        For n2 = n + 1 To State.Lines.Count - 1
                            'The idea here is to take the following incriment of "A line number of <size>"
                            'value to determine the length of the array holding the items....
                            'look for  A value of a line is less than 18 characters long....
                            'get the length of the number in front of the value
                            'this gives the size of the array in relationship to the object #s
                            PDFpip = CStr(State.Lines(n2))
                            ' A line shorter than 18 characters after trimming is read as a
                            ' header of two numbers. A header with no leading number, or with
                            ' 0 as its second number, ends the table.
                            If PDFpip.Trim.Length < 18 Then
                                'loosely tests for the first # of the index
                                PDFmarker = -1
                                int2 = -1
                                For P = 0 To PDFpip.Length - 1
                                    If PDFpip.Substring(P, 1) = " " Then
                                        If Integer.TryParse(PDFpip.Substring(0, P), PDFmarker) = True Then
                                            PDFmarker = CInt(PDFpip.Substring(0, P + 1))
                                            If Integer.TryParse(PDFpip.Substring(P + 1, PDFpip.Length - P - 1).Trim, int2) = True Then
                                                int2 = CInt(PDFpip.Substring(P + 1, PDFpip.Length - P - 1))
                                            End If
                                        End If
                                    End If
                                Next
                                If PDFmarker < 0 Or int2 = 0 Then
                                    'treated error adjudged as "return limit"
                                    Exit For
                                End If
                                PDFmarker = PDFmarker - 1
                            ElseIf PDFpip.Trim.Length = 18 Then
                                ' An 18-character line is read as an entry: ten digits of byte
                                ' offset, a space, five digits, a space and a one-letter flag.
                                ' Only entries in use (flag "n") are recorded. For "0000012345
                                ' 00000 n", int2 is 12345, and 20 bytes at offset 12345 such
                                ' as "7 0 obj ..." give object number 7.
                                If PDFpip.Substring(17, 1) = "n" Then
                                    int2 = CInt(PDFpip.Substring(0, 10))
                                    'Now, go to this spot and get the object #
                                    PDFtext = myUTF8Encoding.GetString(State.FileBytes, int2, 20)
                                    Dim PDFanothertemp As String = String.Empty
                                    For n3 = 0 To PDFtext.Length - 1
                                        If PDFtext.Substring(n3, 1) = " " Then
                                            Exit For
                                        Else
                                            PDFanothertemp = PDFanothertemp + PDFtext.Substring(n3, 1)
                                        End If
                                    Next
                                    'addem' to array
                                    State.ObjectTable.Data.Add()
                                    Try
                                        If PDFtext.Length > 0 Then
                                            If PDFtext.Substring(0, 1) >= "0" And PDFtext.Substring(0, 1) <= "9" Then
                                                State.ObjectTable(IdxMemDatabase.eField.ObjNum) = CInt(PDFanothertemp).ToString("00000000000")
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                    State.ObjectTable(IdxMemDatabase.eField.RecNum) = CStr(int2)
                                    ' PDFcounter advances for every line after the trailer,
                                    ' headers included, so column 3 holds the position of the
                                    ' entry in that listing.
                                    State.ObjectTable(IdxMemDatabase.eField.XrefNum) = PDFcounter.ToString("00000000000")
                                End If
                            End If
                            PDFmarker = PDFmarker + 1
                            PDFcounter = PDFcounter + 1
                        Next
                        Exit For
                    End If
                Next

                State.ObjectTable.Sort.Initialize()
                State.ObjectTable.Sort.Add(IdxMemDatabase.eField.ObjNum, 11)
                State.ObjectTable.Sort.SetLookup()
                State.ObjectTable.Sort.Sort()

                'reverse lookup
                Dim intpoint As Integer
                Dim intextra As Integer
                Dim nextnum As Boolean
                Dim PDFsubline As String
                Dim tempx As Integer
                For n = 0 To State.Lines.Count - 1
                    PDFpip = CStr(State.Lines(n))
                    If vol_Kill_Process > 0 Then Return True
                    intextra = 0
                    intpoint = -1
                    nextnum = False
                    If PDFpip.Contains("obj") Then
                        For n2 = 1 To PDFpip.Length - 1
                            Application.DoEvents()
                            If PDFpip.Substring(n2, 1) = " " AndAlso Integer.TryParse(PDFpip.Substring(0, n2), intextra) = True Then
                                intpoint = CInt(PDFpip.Substring(0, n2))
                                For n3 = n2 + 1 To PDFpip.Length - 4
                                    If PDFpip.Substring(n3, 4) = "obj" Then
                                        If Integer.TryParse(PDFpip.Substring(n2 + 1, n3 - n2), intextra) = True Then
                                            Exit For
                                        End If
                                    End If
                                Next
                                Exit For
                            End If
                        Next

                        Dim Pass2 As Boolean = False
                        If intpoint >= 0 Then
                            If State.ObjectTable.Lookup.Lookup(intpoint.ToString("00000000000")) = True Then
                                'find the text/startend
                                State.ObjectTable(IdxMemDatabase.eField.RecNum) = n.ToString("00000000000") 'this is in case we do add another layer going backwards
                                For n2 = n To State.Lines.Count - 1
                                    PDFsubline = CStr(State.Lines(n2))
                                    If PDFsubline.Contains("endobj") = True Then
                                        ' Column 2 is filled only when a "<<" line came before
                                        ' the endobj line. Without one, the row keeps an empty
                                        ' column 2 and EnumerateText skips it.
                                        If nextnum = True Then
                                            State.ObjectTable(IdxMemDatabase.eField.RecNumObjEnd) = n2.ToString("0000000000")
                                            nextnum = False
                                        End If
                                        ' Assigning the loop variable makes the outer For
                                        ' resume after the endobj line, so lines inside this
                                        ' object are not parsed again as object headers.
                                        n = n2
                                        Exit For
                                    ElseIf PDFsubline.Contains("<<") = True Then
                                        State.DictionaryCount = State.DictionaryCount + 1
                                        nextnum = True
                                    End If
                                    If PDFsubline.Contains("streamobj") = True Then
                                        For n3 = n2 To State.Lines.Count - 1
                                            PDFsubline = CStr(State.Lines(n3))
                                            tempx = 20
                                            If PDFsubline.Length - 1 < tempx Then tempx = PDFsubline.Length - 1
                                            If PDFsubline.Contains("endobj") And Pass2 = False Then
                                                State.ObjectTable(IdxMemDatabase.eField.RecNumObjEnd) = n3.ToString("0000000000")
                                                n = n3
                                                Pass2 = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If Pass2 = True Then Exit For
                                Next
                            End If
                        End If
                    End If
                Next

                State.ObjectTable.Sort.Initialize()

                State.ObjectTable.Sort.Add(IdxMemDatabase.eField.XrefNum, 20)
                State.ObjectTable.Sort.SetLookup()
                State.ObjectTable.Sort.Sort()
                Application.DoEvents()

                ' Releases the byte array once the lines and the object table are built; no
                ' code after Init reads State.FileBytes.
                State.FileBytes = Nothing

            Catch ex As Exception
                Return False
            End Try

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the text of the whole file: Init splits and indexes, EnumerateText fills
    ''' State.TextEntries, and the entries are joined here. The result of Init is not checked; a missing
    ''' file leaves State.Lines as Nothing, which yields an empty string.
    ''' </summary>
    Public Function GetPDF(path As String) As String
        Init(path)

        State.CharMap = New ArrayList
        State.TextEntries = New ArrayList

        Try

            PopulateText()
            If State.Lines Is Nothing = True Then Return String.Empty

            If vol_Kill_Process > 0 Then Return String.Empty

            If EnumerateText() = False Then Return String.Empty

            Dim FullText As String = String.Empty
            Dim hasnumbers As Boolean = False
            Dim xprimedege As Boolean = True
            ' State.TextEntries is walked from the end because EnumerateText visits the object table
            ' from its last row down, so reading backwards restores table order.
            For n2 = State.TextEntries.Count - 1 To 0 Step -1
                If State.TextEntries(n2).ToString.Substring(0, 1) <> "*" Then
                    hasnumbers = True
                End If
            Next
            If hasnumbers = True Then
                Dim CheckLen As Integer = 1
                For n2 = State.TextEntries.Count - 1 To 0 Step -1
                    Application.DoEvents()
                    ' xprimedege starts True for each entry. An entry that has more than 200
                    ' characters without a space, or a gap of over 200 characters between
                    ' spaces, is left out; the entries after it are still read.
                    xprimedege = True
                    If State.TextEntries(n2).ToString.Contains(" ") = False And State.TextEntries(n2).ToString.Length > 200 Then xprimedege = False
                    If xprimedege = True Then
                        Dim lastspace As Integer = 0
                        For n3 = 0 To State.TextEntries(n2).ToString.Length - 1
                            If State.TextEntries(n2).ToString.Substring(n3, 1) = " " Then
                                If n3 - lastspace > 200 Then
                                    xprimedege = False
                                    Exit For
                                Else
                                    lastspace = n3
                                End If
                            End If
                        Next
                    End If
                    If xprimedege = True Then
                        If State.TextEntries(n2).ToString.Substring(0, 1) = "*" Then
                            State.TextEntries(n2) = "sl " & CheckLen.ToString & " Pg"
                            CheckLen += 1
                            If vol_Kill_Process > 0 Then Return String.Empty
                            State.TextEntries(n2) = State.TextEntries(n2).ToString.Substring(1, State.TextEntries(n2).ToString.Length - 1)
                        End If
                        FullText = FullText & State.TextEntries(n2)
                    End If
                Next
            End If
            ' GetPDF is assigned only here. An exception raised earlier is swallowed, and the
            ' function then returns Nothing rather than an empty string.
            GetPDF = FullText

        Catch ex As Exception

        Finally
            'close the stream with the file, whichever way the read ended
            If State.PdfStream IsNot Nothing Then ClosePdfStream()
        End Try
    End Function

    ''' <summary>
    ''' Turns the stored lines into text entries in State.TextEntries. With an empty object table, it
    ''' falls back to taking each run of lines from a "streamobj" line to an "endobj" line after
    ''' it. Returns False only on cancellation; other errors are swallowed and it returns True.
    ''' </summary>
    Private Function EnumerateText() As Boolean
        Try

            If State.ObjectTable.Count = 0 Then
                'primitive raw read method
                'look for end of stream and go back for a good amount.....

                Dim RawText As String = String.Empty
                Dim lastdrop As Integer = 0
                Dim startdrop As Integer = 0
                Dim n3 As Integer
                For n = State.Lines.Count - 1 To 0 Step -1
                    Application.DoEvents()
                    If State.Lines(n).ToString.Trim.Contains("endobj") = True Then
                        lastdrop = n
                    ElseIf State.Lines(n).ToString.Trim.Contains("streamobj") = True Then
                        startdrop = n
                    End If
                    If lastdrop > 0 And startdrop > 0 Then
                        RawText = String.Empty
                        For n2 = startdrop To lastdrop
                            'need "relatively base-64 like text, else throw
                            n3 = State.Lines(n2).ToString.Length - 1
                            If n3 < 0 Then n3 = 0
                            If n3 > 5 Then n3 = 5
                            For n4 = 0 To n3 - 1
                                If Val(State.Lines(n2).ToString.Substring(n4, 1)) > 128 Then
                                    n3 = -1
                                    Exit For
                                End If
                            Next
                            If n3 = -1 Then
                                RawText = String.Empty
                                Exit For
                            End If
                            RawText = RawText & State.Lines(n2)
                        Next
                        If RawText <> String.Empty Then
                            GetText(RawText)
                            If vol_Kill_Process <> 0 Then Return False
                        End If
                        lastdrop = 0
                        startdrop = 0
                    End If
                Next
            Else
                Dim hascheck As Boolean = False
                For n = State.ObjectTable.Count - 1 To 0 Step -1
                    'oddly - it seems to be saving them in reverse order
                    State.ObjectTable.Index = n 'set the index pointer
                    If vol_Kill_Process > 0 Then Return False
                    Dim sval As Integer
                    Dim eval As Integer

                    ' Only rows whose column 2 was filled during Init are read, and columns 1
                    ' and 2 are line indexes into State.Lines.
                    If State.ObjectTable(IdxMemDatabase.eField.RecNumObjEnd) <> String.Empty Then
                        sval = CInt(State.ObjectTable(IdxMemDatabase.eField.RecNum))
                        eval = CInt(State.ObjectTable(IdxMemDatabase.eField.RecNumObjEnd))
                        Dim zipbuffer As String = String.Empty
                        hascheck = False
                        For n2 = sval To eval

                            Dim strtemp2 As String = State.Lines(n2).ToString
                            ' The first "endstream" line hands the rest of the row to
                            ' GetFlatten, which rebuilds the character map, and no further
                            ' lines of the row are buffered.
                            If strtemp2.Contains("endstream") Then
                                'ends process of finding text....

                                GetFlatten(n2, eval)
                                Exit For

                            End If

                            ' A "<<" line adds a Chr(1) separator unless the last entry starts
                            ' with "*". From then on hascheck stays True, so only that line
                            ' and the ones after it in this row reach zipbuffer. A count that
                            ' reaches 0 is set back to 1.
                            If strtemp2.Contains("<<") = True Then
                                Dim flst As Boolean = False
                                If State.TextEntries.Count > 0 Then
                                    If State.TextEntries(State.TextEntries.Count - 1).ToString.Substring(0, 1) = "*" Then
                                        flst = True
                                    End If
                                End If
                                If flst = False Then
                                    State.TextEntries.Add(Chr(1))
                                    State.DictionaryCount = State.DictionaryCount - 1
                                    If State.DictionaryCount = 0 Then State.DictionaryCount = 1
                                End If
                                hascheck = True
                            End If
                            If hascheck = True Then
                                Try
                                    'filter by ASCII 8 range
                                    Dim x2 As Integer = strtemp2.Length - 1
                                    If x2 < 0 Then x2 = 0
                                    If x2 > 5 Then x2 = 5
                                    For x = 0 To x2 - 1
                                        If AscW(strtemp2.Substring(x, 1)) > 128 Then
                                            x2 = -1
                                            Exit For
                                        End If
                                    Next
                                    If x2 > -1 Then
                                        zipbuffer = zipbuffer & strtemp2 & " "
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Next

                        ' GetText receives every buffered line joined with spaces, even when
                        ' zipbuffer is empty.
                        GetText(zipbuffer)    'all the stuff between BT and ET

                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Appends the text found after the first "BT" in s2 to State.TextEntries as one entry ending in LF.
    ''' Strings under 4 characters are never searched. An exception, such as a Substring past
    ''' the end, is swallowed and discards everything collected in this call, because the entry
    ''' is added only after the loop.
    ''' </summary>
    Private Sub GetText(s2 As String)
        Try
            Dim bufferfirst As String
            Dim firstspace As Integer = -1
            For x = 0 To s2.Length - 2
                If s2.Length >= 4 Then
                    If s2.Substring(x, 2) = "BT" Then
                        firstspace = x + 2
                        Exit For
                    End If
                End If
            Next
            bufferfirst = String.Empty
            If firstspace > 0 Then

                ' Stops 4 characters short of the end so the 4-character Substring below stays
                ' in range.
                For y0 = firstspace To s2.Length - 4
                    Application.DoEvents()
                    ' Any character comparing greater than "z" ends the scan.
                    If s2.Substring(y0, 1) > "z" Then Exit For
                    If s2.Substring(y0, 4) = "RGB " Then
                        bufferfirst = bufferfirst & " "
                    End If
                    Dim Is_overlapignore As Boolean = False
                    Dim Not_Normal_Text As Boolean = False
                    ' The operator checks run only in the first 500 positions; after that,
                    ' only "RGB " and "D" are acted on.
                    If y0 < 500 Then
                        If s2.Substring(y0, 1) = "T" Then
                            If s2.Substring(y0 + 1, 1) = "d" Or s2.Substring(y0 + 1, 1) = "D" Then
                                Is_overlapignore = True
                                y0 = y0 + 2
                            ElseIf s2.Substring(y0 + 2, 2) = "TJ" Or s2.Substring(y0 + 2, 2) = "Tj" Then
                                Is_overlapignore = True
                                y0 = y0 + 3
                            End If
                        End If
                        If s2.Substring(y0 + 3, 1) = "<" Then
                            Is_overlapignore = False
                            Not_Normal_Text = True
                        End If
                    End If
                    If Is_overlapignore = True Then
                        bufferfirst = bufferfirst & GetCMap(s2, y0)
                        Exit For
                    ElseIf Not_Normal_Text = True Then
                        y0 = y0 + 3
                        Dim otherbuffer As String = GetCMapB(s2, y0)
                        If otherbuffer.Trim <> String.Empty Then
                            bufferfirst = bufferfirst & otherbuffer
                        End If
                    End If

                    ' A "D" starts a run of digits and dots. The run ends at the next "d" or
                    ' "<", and that character decides whether GetCMap or GetCMapB decodes what
                    ' follows.
                    If s2.Substring(y0, 1) = "D" Then
                        'blank space
                        Dim newtype As String = String.Empty
                        For y1 = y0 + 1 To s2.Length - 1
                            Application.DoEvents()
                            If s2.Substring(y1, 1) = "d" AndAlso y1 = y0 + 1 Then
                                Exit For
                            End If

                            'look for ascii and numbers only
                            If (s2.Substring(y1, 1) >= "0" And s2.Substring(y1, 1) <= "9") Or s2.Substring(y1, 1) = "." Then
                                If newtype <> "~" Then
                                    newtype = newtype & s2.Substring(y1, 1)
                                End If
                            Else
                                If s2.Substring(y1, 1) <> "d" Then
                                    newtype = "~"
                                End If
                            End If
                            If s2.Substring(y1, 1) = "d" Or s2.Substring(y1, 1) = "<" Then
                                y0 = y1 - 1
                                Exit For
                            End If
                        Next
                        y0 = y0 + 1
                        If s2.Substring(y0, 1) = "d" Then
                            Dim temptext As String = GetCMap(s2, y0)
                            If temptext.Trim <> String.Empty Then
                                bufferfirst = bufferfirst & temptext
                            End If
                            Exit For
                        ElseIf s2.Substring(y0, 1) = "<" Then
                            Application.DoEvents()
                            Dim temptext As String = GetCMapB(s2, y0)
                            If temptext.Trim <> String.Empty Then
                                bufferfirst = bufferfirst & temptext
                            End If
                            If (vol_Kill_Process <> 0) Then Exit For
                        End If
                    End If
                    ' Caps one entry at about 200,000 characters.
                    If bufferfirst.Length > 200000 Then Exit For
                    If vol_Kill_Process <> 0 Then Exit For
                Next

                If bufferfirst <> String.Empty Then
                    State.TextEntries.Add(bufferfirst & vbLf)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Decodes the literal strings "(...)" found at or beyond BeginTempX. Each character
    ''' code is mapped through State.CharMap, and only letters, digits, punctuation and spaces are
    ''' kept. A code at or above State.CharMap.Count throws, and the Catch returns what was collected
    ''' so far.
    ''' </summary>
    Private Function GetCMap(s4 As String, BeginTempX As Integer) As String
        Dim tempbufferstring As String = String.Empty
        Try
            Application.DoEvents()
            For x = BeginTempX To s4.Length - 2
                Dim argument As Boolean = False
                If s4.Substring(x, 1) = "(" Then
                    For y = x + 1 To s4.Length - 2
                        If s4.Substring(y, 1) = "[" Then

                            Dim notneeded As Boolean = False
                            For z = y + 2 To s4.Length - 1
                                If s4.Substring(z, 1) < "0" Or s4.Substring(z, 1) > "9" Then
                                    y = z - 1
                                    notneeded = True
                                    Exit For
                                End If
                            Next
                            If notneeded = True Then
                                Exit For
                            End If
                            argument = True
                        Else
                            If vol_Kill_Process <> 0 Then Exit For
                            Dim mystring2 As String = String.Empty
                            Dim FirstSpace As Boolean = False
                            If s4.Substring(y, 1) = ")" And argument = False Then
                                For n = 1 To y - x - 1
                                    Dim tempchar As String = Convert.ToChar(CInt(State.CharMap.Item(AscW(s4.Substring(x + n, 1)))))
                                    If Char.IsLetterOrDigit(CChar(tempchar)) = True Or Char.IsPunctuation(CChar(tempchar)) = True Or tempchar = " " Then
                                        tempbufferstring = tempbufferstring & tempchar
                                    End If
                                Next
                                For n = y + 1 To s4.Length - 2
                                    If s4.Substring(n, 1) = "d" Or s4.Substring(n, 1) = "]" Then
                                        If n = y + 1 Then Exit For
                                        Try
                                            If mystring2 <> "." Then
                                                ' A number before "d" or "]" whose absolute value
                                                ' exceeds 100 becomes one space. CInt throws on an
                                                ' empty or non-numeric run, and the Catch then skips
                                                ' the space.
                                                If Math.Abs(CInt(mystring2)) > 100 Then
                                                    FirstSpace = True
                                                    tempbufferstring = tempbufferstring & " "
                                                    'now, jump forward
                                                    x = n - 1
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        Exit For
                                    End If
                                    Dim BooleanNext As Boolean = False
                                    If s4.Substring(n, 1) >= "0" And s4.Substring(n, 1) <= "9" Then
                                        BooleanNext = True
                                    ElseIf s4.Substring(n, 1) = "." Then
                                        BooleanNext = True
                                    End If
                                    If BooleanNext = True Then
                                        If Not (mystring2 <> String.Empty And s4.Substring(n, 1) = ".") Then
                                            mystring2 = mystring2 & s4.Substring(n, 1)
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next
                                Exit For
                            End If
                            argument = False
                        End If
                    Next
                End If
                If vol_Kill_Process <> 0 Then Exit For
            Next
        Catch ex As Exception

        End Try
        Return tempbufferstring
    End Function

    ''' <summary>
    ''' Decodes hex strings of the form "&lt;...&gt;" starting exactly at BeginTempX. The outer
    ''' loop always exits after its first position, so a starting character other than "&lt;"
    ''' returns an empty string.
    ''' </summary>
    Private Function GetCMapB(s4 As String, BeginTempX As Integer) As String
        Dim tempbufferstring As String = String.Empty
        Try
            Application.DoEvents()
            For y = BeginTempX To s4.Length - 2
                If s4.Substring(y, 1) = "]" Then
                    BeginTempX = y
                    Exit For
                ElseIf s4.Substring(y, 1) = "<" Then
                    For z = y + 1 To s4.Length - 2
                        If s4.Substring(z, 1) = ">" AndAlso z - y - 1 > 0 Then
                            Dim toCMAP As String = s4.Substring(y + 1, z - y - 1)
                            Dim nc As Integer = toCMAP.Length Mod 4
                            ' Hex runs are padded on the right toward groups of four, and each
                            ' group is one code. For example, "004100" becomes "00410000",
                            ' giving codes 0x0041 and 0x0000.
                            If nc > 0 Then toCMAP = toCMAP & "000".Substring(0, 4 - nc)
                            For x = 0 To toCMAP.Length / 4 - 1
                                Dim minset As String = toCMAP.Substring(CInt(x * 4), 4)
                                Dim goodflag As Boolean = True
                                minset = minset.ToUpper
                                For t = 0 To minset.Length - 1
                                    If minset.Substring(t, 1) >= "0" And minset.Substring(t, 1) <= "9" Or minset.Substring(t, 1) >= "A" And minset.Substring(t, 1) <= "F" Then
                                    Else
                                        goodflag = False
                                        Exit For
                                    End If
                                Next
                                If goodflag = True Then
                                    Dim intX As Integer = CInt(CLng("&H" & minset))
                                    ' intX indexes State.CharMap directly. A code at or beyond its
                                    ' Count throws and ends the whole call through the Catch.
                                    Dim tempchar As String = Convert.ToChar(CInt(State.CharMap.Item(intX)))
                                    If Char.IsLetterOrDigit(CChar(tempchar)) = True Or Char.IsPunctuation(CChar(tempchar)) = True Or tempchar = " " Then
                                        tempbufferstring = tempbufferstring & tempchar
                                    End If
                                End If
                            Next
                            ' z stops at Length - 2, so the character after ">" always exists.
                            If s4.Substring(z + 1, 1) = "]" Then
                                tempbufferstring = tempbufferstring & " "
                                z = z + 1
                                Exit For
                            ElseIf s4.Substring(z + 1, 1) = "<" Then
                            Else
                                Dim mystring2 As String = String.Empty
                                For y2 = z + 2 To s4.Length - 1
                                    If s4.Substring(y2, 1) = "<" Then
                                        If mystring2 <> String.Empty And mystring2 <> "~" Then
                                            ' Between two hex strings, a number whose absolute
                                            ' value exceeds 40 adds a space. A run broken by any
                                            ' other character is marked "~" and ignored.
                                            If Math.Abs(CInt(mystring2)) > 40 Then
                                                tempbufferstring = tempbufferstring & " "
                                            End If
                                        End If
                                        y = y2
                                        Exit For
                                    Else
                                        If s4.Substring(y2, 1) >= "0" And s4.Substring(y2, 1) <= "9" Or s4.Substring(y2, 1) = "." Then
                                            If mystring2 <> "~" Then
                                                mystring2 = mystring2 & s4.Substring(y2, 1)
                                            End If
                                        Else
                                            mystring2 = "~"
                                        End If
                                        If vol_Kill_Process <> 0 Then Exit For
                                    End If
                                Next
                            End If
                        End If
                        If vol_Kill_Process <> 0 Then Exit For
                    Next
                End If
                Exit For
            Next
        Catch ex As Exception

        End Try
        Return tempbufferstring
    End Function

    ''' <summary>
    ''' Rebuilds the character map in State.CharMap from lines sval to eval. PopulateText first
    ''' resets it to the identity map, so entries set for an earlier object do not carry over.
    ''' </summary>
    Private Sub GetFlatten(sval As Integer, eval As Integer)
        Try
            PopulateText()

            Dim hascheck As Boolean = True
            Dim hastext As Boolean = False
            For x = sval To eval
                Dim spliter = State.Lines(x).ToString.Split(vbLf)
                For y = 0 To spliter.Length - 1
                    Dim datastring As String = spliter(y)
                    ' After "<</Length", pairs "<src> <dst>" map one code each; after any
                    ' other "/Length" line, triples "<first> <last> <dst>" map a range. A line
                    ' containing "endobj", "endstream" or "stream" stops parsing until the
                    ' next "/Length" line.
                    If datastring.Contains("<</Length") Then
                        hascheck = False
                        hastext = True
                    End If

                    If datastring.Contains("/Length") Or datastring.Contains("<</Lengt") Then
                        hascheck = False
                    End If
                    If datastring.Contains("endobj") Or datastring.Contains("endstream") Or datastring.Contains("stream") Then
                        hastext = False
                        hascheck = True
                    End If

                    If hascheck = False Then
                        Dim spotval As Integer = 0
                        Dim a1 As Integer = -1
                        Dim a2 As Integer = -1
                        Dim a3 As Integer = -1
                        Dim tempstring As String = String.Empty
                        If datastring.Contains("<") Then
                            If hastext = False Then
                                'get values from dataset that is <0aaa> <0bbb> <0ccc>
                                'Values correlate to spot in dataset
                                For n = 0 To datastring.Length - 1
                                    If datastring.Substring(n, 1) = "<" Then
                                        Dim n6 As Integer = datastring.IndexOf(">", n)
                                        tempstring = datastring.Substring(n + 1, n6 - n - 1)
                                        spotval = CInt(CLng("&H" & tempstring))
                                        If a1 = -1 Then
                                            a1 = spotval
                                        ElseIf a2 = -1 Then
                                            a2 = spotval
                                        ElseIf a3 = -1 Then
                                            a3 = spotval
                                        End If
                                        ' Moves n to the character before ">", so the Next
                                        ' lands on ">" and the scan resumes after this value.
                                        n = n + (n6 - n - 1)
                                    End If
                                Next
                                ' Range mapping: "<0041> <0043> <0061>" gives a1 = 65, a2 = 67
                                ' and a3 = 97, so codes 65, 66 and 67 map to 97, 98 and 99.
                                ' With fewer than three values, a2 stays -1 and nothing is
                                ' mapped.
                                For m = a1 To a2
                                    ' An index beyond State.CharMap.Count - 1 throws, and the Catch
                                    ' ends GetFlatten with the map partly built.
                                    State.CharMap(m) = a3
                                    a3 = a3 + 1
                                Next
                            Else
                                For n = 0 To datastring.Length - 1
                                    If n < 0 Then Exit For
                                    If datastring.Substring(n, 1) = "<" Then
                                        Dim n6 As Integer = datastring.IndexOf(">", n)
                                        If n6 < 0 Then Exit For
                                        tempstring = datastring.Substring(n + 1, n6 - n - 1)
                                        Try
                                            spotval = CInt(CLng("&H" & tempstring))
                                        Catch ex As Exception

                                        End Try
                                        If a1 = -1 Then
                                            a1 = spotval
                                        ElseIf a3 = -1 Then
                                            a3 = spotval
                                        End If
                                        n = n + (n6 - n - 1)
                                    End If
                                Next

                                ' This Exit For leaves the loop over the LF-split parts, so a
                                ' pair line without a second value also drops the remaining
                                ' parts of this State.Lines entry.
                                If a3 < 0 Then Exit For

                                State.CharMap(a1) = a3

                            End If
                        End If
                    End If
                Next
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closes the handle opened by Init and disposes the object table. Errors from Close or
    ''' Dispose are swallowed, and the Finally drops both references either way.
    ''' </summary>
    Public Function ClosePdfStream() As Boolean
        Try
            State.PdfStream.Close()
            State.ObjectTable.Dispose()
        Catch ex As Exception

        Finally
            State.PdfStream.Dispose()
            State.PdfStream = Nothing
            State.ObjectTable = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reads Bytes bytes from SeekPos and splits them on LF, leaving CR at line ends. ASCII
    ''' decoding turns bytes above 127 into "?", and a short read leaves zero bytes that decode
    ''' as NUL characters. Returns Nothing when the seek or read fails.
    ''' </summary>
    Public Shared Function ReadForward(StreamTextFile As IO.Stream, Bytes As Integer, SeekPos As Integer) As String()
        Try
            StreamTextFile.Seek(SeekPos, SeekOrigin.Begin)

            ' Create a data chunk. Allocate memory - one per usage...
            Dim buffer(0 To Bytes - 1) As Byte

            StreamTextFile.Read(buffer, 0, buffer.Length)

            ' Convert chunk from bytes to a string.
            Dim options As System.Text.Encoding
            options = System.Text.Encoding.ASCII
            Dim Message As String = options.GetString(buffer)

            Return Split(Message, vbLf)

        Catch e As Exception
            ' Handle file read errors.
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each call starts from the end of the stream, and the Return inside the loop means only
    ''' one block is read. It returns the final iBlockSize bytes, or the whole stream if
    ''' shorter, and leaves the position at the start of that block. An empty stream returns
    ''' Nothing.
    ''' </summary>
    Public Function ReadReverse(StreamTextFile As IO.Stream, iBlockSize As Integer) As String
        Try
            ' CInt throws for a stream longer than Integer.MaxValue bytes, and the Catch then
            ' returns Nothing.
            State.StreamLength = CInt(StreamTextFile.Seek(0, SeekOrigin.End))
            State.StreamLength = CInt(StreamTextFile.Position)
            Do Until StreamTextFile.Position <= 0
                'determine if blocksize needs resizing
                If StreamTextFile.Position <= iBlockSize Then iBlockSize = CInt(StreamTextFile.Position)
                Dim buffer(iBlockSize - 1) As Byte
                StreamTextFile.Seek(-1 * iBlockSize, SeekOrigin.Current)
                StreamTextFile.Read(buffer, 0, buffer.Length)
                ' Teleport to previous position...
                StreamTextFile.Seek(-1 * iBlockSize, SeekOrigin.Current)
                Return System.Text.Encoding.ASCII.GetString(buffer)
            Loop
        Catch e As Exception
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Inflates zlib-wrapped data, as ZlibStream expects, in 8 KB reads and stops once limit
    ''' bytes have been written; the rest of the stream is not read. A limit of 0 returns an
    ''' empty array, and errors in the data propagate to the caller.
    ''' </summary>
    Private Shared Function InflateLimited(data As Byte(), limit As Integer) As Byte()
        Using input As New MemoryStream(data)
            Using zs As New ZlibStream(input, CompressionMode.Decompress)
                Using output As New MemoryStream()
                    Dim buffer(8191) As Byte
                    Dim count As Integer = zs.Read(buffer, 0, buffer.Length)
                    Do While count > 0 AndAlso output.Length < limit
                        ' The last write is cut to the room left, so the output never exceeds
                        ' limit. For example, with limit 10,000 and 8,192 bytes already
                        ' written, the next write is 1,808 bytes.
                        output.Write(buffer, 0, Math.Min(count, limit - CInt(output.Length)))
                        count = zs.Read(buffer, 0, buffer.Length)
                    Loop
                    Return output.ToArray()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Resets State.CharMap to an identity map of 688 entries, codes 0 to &amp;H2AF (687), so a code
    ''' with no mapping decodes as itself. Lookups convert the stored values with CInt.
    ''' </summary>
    Private Sub PopulateText()
        Try
            State.CharMap = New ArrayList 'clear the ArrayList

            'populate text arraylist
            For n = 0 To CLng("&H2AF")
                'populate undefined arraylist values
                State.CharMap.Add(n)
            Next
        Catch ex As Exception

        End Try
    End Sub

End Class
