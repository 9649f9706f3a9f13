' Builds a text report as rows of a backing IdxMem, each written line going into column 0 of its
' row. Most writes first pass the backing object's Setup.ValidateAccess check, then either add a
' new row or overwrite a row reserved earlier by SetIndex. The written value is a font prefix
' chosen from the font size, the escaped text, and a suffix. Open and Close add header and footer
' rows. InitTemplate must run before Open: it parses marker characters in a template into
' per-field positions, widths and alignments, which GetString then uses to lay out named fields of
' the backing object as one fixed-width line. Exceptions raised inside each method's Try are
' logged, and the method returns False, an empty string or a partial result.
Option Explicit On
Public Class a_idxMemReport
    ''' <summary>
    ''' Receives every report row and supplies the named field values that GetString reads; assigned
    ''' only in the constructor.
    ''' </summary>
    Private ReportBaseIdxMem As IdxMem
    ''' <summary>
    ''' Filled by InitTemplate together with _fieldWidths and _alignments, so entry i of each set
    ''' describes the i-th field of the template.
    ''' </summary>
    Friend _startPositions As a_idxMemSet
    Friend _fieldWidths As a_idxMemSet
    Friend _alignments As a_idxMemSet
    ''' <summary>
    ''' Field names parsed from InitTemplate's rptFields, in the same order as the template fields;
    ''' GetString refuses to run while this set is empty.
    ''' </summary>
    Friend _fieldNames As a_idxMemSet
    ''' <summary>
    ''' Set by InitTemplate to the template length minus one, markers included; GetString cuts its
    ''' output to this many characters, so a 20-character template gives at most 19.
    ''' </summary>
    Private ReportStringLen As Integer = 0
    ''' <summary>
    ''' Set by Open. While it is True, InitTemplate and a second Open both throw; Close throws
    ''' unless it is True.
    ''' </summary>
    Private TagOpen As Boolean = False
    ''' <summary>
    ''' Row reserved by SetIndex for the next index-less WriteInputAtIndex or rptWriteDataAtIndex;
    ''' -1 means no row is reserved, and those calls set it back to -1 after writing.
    ''' </summary>
    Friend _currentIndex As Integer
    Friend _fontSize As IdxMem.Report_FontSize
    ''' <summary>
    ''' Written as the header row by Open.
    ''' </summary>
    Friend _headerText As Object = StringLookup.GetString(-101223705)
    ''' <summary>
    ''' Prefixes returned by GetFontTag for each Report_FontSize value.
    ''' </summary>
    Friend Font8 As Object = StringLookup.GetString(-101227415)
    Friend Font8Bold As Object = StringLookup.GetString(-101227307)
    Friend Font8Underline As Object = StringLookup.GetString(-101227192)
    Friend Font10 As Object = StringLookup.GetString(-101227063)
    Friend Font12 As Object = StringLookup.GetString(-101226936)
    Friend Font14 As Object = StringLookup.GetString(-101226811)
    Friend Font10Bold As Object = StringLookup.GetString(-101226626)
    Friend Font10Underline As Object = StringLookup.GetString(-101226505)
    Friend Font12Bold As Object = StringLookup.GetString(-101246879)
    Friend Font12Underline As Object = StringLookup.GetString(-101246836)
    Friend Font14Bold As Object = StringLookup.GetString(-101246717)
    Private Font14Underline As Object = StringLookup.GetString(-101246370)
    ''' <summary>
    ''' Appended after the text of every row written by the Append methods.
    ''' </summary>
    Friend Suffix As Object = StringLookup.GetString(-101246264)
    ''' <summary>
    ''' Written as the footer row by Close.
    ''' </summary>
    Friend FooterText As Object = StringLookup.GetString(-101246221)
    ''' <summary>
    ''' Recorded per field by InitTemplate and compared in GetString to choose between padding after
    ''' the value (Left) and justifying before it (Right).
    ''' </summary>
    Private Enum Alignment
        Right = 1
        Left = 2
    End Enum
    ''' <summary>
    ''' Starts with font size Size10 and no reserved row; the position, width and alignment sets
    ''' stay unset until InitTemplate runs.
    ''' </summary>
    Friend Sub New(ByVal baseIdxMem As IdxMem)
        Try
            ReportBaseIdxMem = baseIdxMem
            _fieldNames = New a_idxMemSet
            _fontSize = idxMemObj.IdxMem.Report_FontSize.Size10
            _currentIndex = -1
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
        End Try
    End Sub

    Public Property SetFontSize() As idxMemObj.IdxMem.Report_FontSize
        Get
            Return _fontSize
        End Get
        Set(ByVal value As idxMemObj.IdxMem.Report_FontSize)
            Try
                _fontSize = value
            Catch e As Exception
                Utilities.LogException(e, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Writes one line of text as a new row through AppendText, which repeats its own access check
    ''' after this one.
    ''' </summary>
    Public Function WriteData( _
           ByVal DataToWrite As String _
           ) As Boolean
        Try
            WriteData = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245974), False) = False Then
                WriteData = False
                Exit Function
            End If

            Call AppendText(DataToWrite)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            WriteData = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the report text of another IdxMem as a new row through AppendIdxMem.
    ''' </summary>
    Public Function WriteInputTable( _
           ByVal ReportInputidxMem As IdxMem _
           ) As Boolean
        Try
            WriteInputTable = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245974), False) = False Then
                WriteInputTable = False
                Exit Function
            End If

            Call AppendIdxMem(ReportInputidxMem)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            WriteInputTable = False
        End Try
    End Function
    ''' <summary>
    ''' Fills the row reserved by SetIndex with the report text of ReportInputidxMem. Without a
    ''' prior SetIndex it throws inside the Try, so the error is only logged and the result is
    ''' False.
    ''' </summary>
    Public Function WriteInputAtIndex( _
           ByVal ReportInputidxMem As IdxMem _
           ) As Boolean
        Try
            WriteInputAtIndex = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101246072), False) = False Then
                WriteInputAtIndex = False
                Exit Function
            End If

            If _currentIndex = -1 Then
                Throw New InvalidOperationException(StringLookup.GetString(-101246034))
            End If

            Call AppendIdxMemAt(ReportInputidxMem, _currentIndex)
            ' Consumes the reservation, so each SetIndex allows exactly one index-less write.
            _currentIndex = -1
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            WriteInputAtIndex = False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the given row without touching _currentIndex. Access is checked here on idxMema,
    ''' and AppendIdxMemAt then checks it again on the backing object.
    ''' </summary>
    Public Function WriteInputAtIndex( _
           ByVal idxMema As IdxMem, _
           ByVal CurrentIndex As Integer _
           ) As Boolean
        Try
            WriteInputAtIndex = True
            If idxMema.Setup.ValidateAccess(StringLookup.GetString(-101246072), False) = False Then
                WriteInputAtIndex = False
                Exit Function
            End If

            Call AppendIdxMemAt(idxMema, CurrentIndex)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            WriteInputAtIndex = False
        End Try
    End Function
    ''' <summary>
    ''' Text counterpart of WriteInputAtIndex, writing into the row reserved by SetIndex.
    ''' </summary>
    Public Function rptWriteDataAtIndex( _
           ByVal DataForReport As String _
           ) As Boolean
        Try
            rptWriteDataAtIndex = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245891), False) = False Then
                rptWriteDataAtIndex = False
                Exit Function
            End If

            ' Unlike WriteInputAtIndex, a missing reservation shows a message and breaks into the
            ' debugger instead of throwing.
            If _currentIndex = -1 Then
                MyMsgBox.Show(StringLookup.GetString(-101245739))
                System.Diagnostics.Debugger.Break()
                rptWriteDataAtIndex = False
                Exit Function
            End If

            Call AppendTextAt(DataForReport, _currentIndex)
            _currentIndex = -1
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            rptWriteDataAtIndex = False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the given row with text and leaves any reservation in _currentIndex unchanged.
    ''' </summary>
    Public Function rptWriteDataAtIndex( _
           ByVal DataForReport As String, _
           ByVal CurrentIndex As Integer _
           ) As Boolean
        Try
            rptWriteDataAtIndex = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245891), False) = False Then
                rptWriteDataAtIndex = False
                Exit Function
            End If

            Call AppendTextAt(DataForReport, CurrentIndex)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            rptWriteDataAtIndex = False
        End Try
    End Function
    ''' <summary>
    ''' Adds a row to the backing data and records the backing object's Index after the Add. The two
    ''' index-less writers later fill this row. A second call before writing moves the reservation
    ''' to the newer row.
    ''' </summary>
    Public Function SetIndex() As Boolean
        Try
            SetIndex = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245792), False) = False Then
                SetIndex = False
                Exit Function
            End If

            ReportBaseIdxMem.Data.Add()
            _currentIndex = ReportBaseIdxMem.Index
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            SetIndex = False
        End Try
    End Function

    Public Function Open() As Boolean
        Try
            Open = True

            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245617), False) = False Then
                Open = False
                Exit Function
            End If

            ' Requires exactly one entry in Setup.CurrentTable._primarySet.
            If ReportBaseIdxMem.Setup.CurrentTable._primarySet.Count <> 1 Then
                Throw New InvalidOperationException(StringLookup.GetString(-101245578))
            End If

            ' Open may only succeed once per instance.
            If TagOpen = True Then
                Throw New InvalidOperationException(StringLookup.GetString(-101245662))
            End If

            ' The header becomes a row of its own, ahead of any rows added later.
            ReportBaseIdxMem.Data.Add()
            ReportBaseIdxMem(0) = CStr(_headerText)
            TagOpen = True
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            Open = False
        End Try
    End Function
    ''' <summary>
    ''' Adds the footer row without an access check. It only requires that Open has run.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Close = True

            If TagOpen = False Then
                Throw New InvalidOperationException(StringLookup.GetString(-101245463))
            End If

            ReportBaseIdxMem.Data.Add()
            ReportBaseIdxMem(0) = CStr(FooterText)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            Close = False
        End Try
    End Function
    ''' <summary>
    ''' Adds a new row whose column 0 is the font prefix for _fontSize, then the escaped report text
    ''' of ReportInputidxMem, then Suffix. With Size12, for example, the row is Font12, the text and
    ''' Suffix.
    ''' </summary>
    Friend Function AppendIdxMem( _
       ByVal ReportInputidxMem As IdxMem _
       ) As Boolean
        Try
            AppendIdxMem = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245513), False) = False Then
                AppendIdxMem = False
                Exit Function
            End If

            ReportBaseIdxMem.Data.Add()
            ReportBaseIdxMem(0) = CStr(GetFontTag(_fontSize) & _
            XMLFix(ReportInputidxMem.Report.GetString) & Suffix)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            AppendIdxMem = False
        End Try
    End Function
    ''' <summary>
    ''' Writes the same value as AppendIdxMem but into the existing row CurrentIndex rather than a
    ''' new one.
    ''' </summary>
    Friend Function AppendIdxMemAt( _
      ByVal ReportInputidxMem As IdxMem, _
      ByVal CurrentIndex As Integer _
      ) As Boolean
        Try
            AppendIdxMemAt = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245366), False) = False Then
                AppendIdxMemAt = False
                Exit Function
            End If

            ' Keeps the caller's position so that writing into another row does not move the
            ' backing object's cursor for later calls.
            Dim currentuserIndex As Integer = ReportBaseIdxMem.CurrentIndex
            ReportBaseIdxMem.Index = CurrentIndex
            ReportBaseIdxMem(0) = CStr(GetFontTag(_fontSize) & _
            XMLFix(ReportInputidxMem.Report.GetString) & Suffix)
            ReportBaseIdxMem.Index = currentuserIndex
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            AppendIdxMemAt = False
        End Try
    End Function

    ''' <summary>
    ''' Text counterpart of AppendIdxMem: adds a new row of font prefix, escaped DataToWrite and
    ''' Suffix.
    ''' </summary>
    Friend Function AppendText( _
           ByVal DataToWrite As String _
           ) As Boolean
        Try
            AppendText = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245338), False) = False Then
                AppendText = False
                Exit Function
            End If

            ReportBaseIdxMem.Data.Add()
            ReportBaseIdxMem(0) = CStr(GetFontTag(_fontSize) & XMLFix(DataToWrite) & Suffix)
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            AppendText = False
        End Try
    End Function

    ''' <summary>
    ''' Text counterpart of AppendIdxMemAt: overwrites row CurrentIndex and then restores the
    ''' previous Index.
    ''' </summary>
    Friend Function AppendTextAt( _
         ByVal DataToWrite As String, _
         ByVal CurrentIndex As Integer _
         ) As Boolean
        Try
            AppendTextAt = True
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245383), False) = False Then
                AppendTextAt = False
                Exit Function
            End If

            Dim currentuserIndex As Integer = ReportBaseIdxMem.Index
            ReportBaseIdxMem.Index = CurrentIndex
            ReportBaseIdxMem(0) = CStr(GetFontTag(_fontSize) & XMLFix(DataToWrite) & Suffix)
            ReportBaseIdxMem.Index = currentuserIndex
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
            AppendTextAt = False
        End Try
    End Function
    ''' <summary>
    ''' Maps each of the twelve Report_FontSize values to its prefix field. Any other value throws
    ''' inside the Try, is logged, and yields an empty string, so the row is written without a
    ''' prefix.
    ''' </summary>
    Friend Function GetFontTag(ByVal input As IdxMem.Report_FontSize) As String
        GetFontTag = String.Empty
        Try
            Select Case input
                Case idxMemObj.IdxMem.Report_FontSize.F10Bold
                    GetFontTag = CStr(Font10Bold)
                Case idxMemObj.IdxMem.Report_FontSize.Size10Underlined
                    GetFontTag = CStr(Font10Underline)
                Case idxMemObj.IdxMem.Report_FontSize.Size10
                    GetFontTag = CStr(Font10)
                Case idxMemObj.IdxMem.Report_FontSize.F12Bold
                    GetFontTag = CStr(Font12Bold)
                Case idxMemObj.IdxMem.Report_FontSize.Size12Underlined
                    GetFontTag = CStr(Font12Underline)
                Case idxMemObj.IdxMem.Report_FontSize.Size12
                    GetFontTag = CStr(Font12)
                Case idxMemObj.IdxMem.Report_FontSize.F14Bold
                    GetFontTag = CStr(Font14Bold)
                Case idxMemObj.IdxMem.Report_FontSize.Size14Underlined
                    GetFontTag = CStr(Font14Underline)
                Case idxMemObj.IdxMem.Report_FontSize.Size14
                    GetFontTag = CStr(Font14)
                Case idxMemObj.IdxMem.Report_FontSize.F8Bold
                    GetFontTag = CStr(Font8Bold)
                Case idxMemObj.IdxMem.Report_FontSize.Size8Underlined
                    GetFontTag = CStr(Font8Underline)
                Case idxMemObj.IdxMem.Report_FontSize.Size8
                    GetFontTag = CStr(Font8)
                Case Else
                    Throw New InvalidOperationException(StringLookup.GetString(-101245231))
            End Select
        Catch exp As Exception
            Utilities.LogException(exp, String.Empty)
            GetFontTag = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Parses rptTemplate into field layouts and checks rptFields against them. It returns the
    ''' template with all markers removed, or an empty string on any failure. Because the sets are
    ''' rebuilt before validation finishes, a failed call still replaces the previous layout.
    ''' </summary>
    Public Function InitTemplate( _
           ByVal rptTemplate As String, _
           ByVal rptFields As String _
           ) As String
        InitTemplate = String.Empty

        Dim CountOfFirstFields As Integer
        Dim i As Integer
        Try
            If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245211), False) = False Then
                Exit Function
            End If

            If TagOpen = True Then
                Throw New InvalidOperationException(StringLookup.GetString(-101245308))
            End If

            If rptTemplate.Length = 0 Then
                Throw New InvalidOperationException(StringLookup.GetString(-101245149))
            End If

            ' Counts every character of the template, markers included.
            ReportStringLen = rptTemplate.Length - 1

            ' The *String variables hold positions in the marker-free output, while
            ' FirstOpenTagLiteralIndex and FirstCloseTagLiteralIndexStart hold positions in the
            ' raw template.
            Dim FirstCloseTagLiteralIndexString As Integer = -1
            Dim FirstOpenTagLiteralIndexString As Integer = -1
            Dim CloseTagLiteralIndexStart As Integer = -1
            Dim FirstOpenTagLiteralIndex As Integer = -1
            Dim FirstCloseTagLiteralIndexStart As Integer = -1
            Dim CountOfValidFieldsInString As Integer = 0
            Dim CloseTagLiteralCount As Integer = 0
            _alignments = New a_idxMemSet
            _fieldWidths = New a_idxMemSet
            _startPositions = New a_idxMemSet

            ' Each character is one of three looked-up markers or an ordinary one. The marker
            ' tested first opens a left-aligned field. The one tested second closes it, or starts
            ' a right-aligned field when no left field is pending. The one tested third closes a
            ' right-aligned field. A field still unclosed at the end is never recorded.
            For TemplateStringIndex As Integer = 0 To rptTemplate.Length - 1
                If rptTemplate.Substring(TemplateStringIndex, 1) = StringLookup.GetString(-101245014) _
                Or rptTemplate.Substring(TemplateStringIndex, 1) = StringLookup.GetString(-101245022) _
                Or rptTemplate.Substring(TemplateStringIndex, 1) = StringLookup.GetString(-101248934) Then
                    CloseTagLiteralCount += 1
                End If
                ' Remembers where a left field begins in both coordinate systems. It fails if a
                ' right field has been started and not yet closed.
                If rptTemplate.Substring(TemplateStringIndex, 1) = StringLookup.GetString(-101245014) Then
                    FirstOpenTagLiteralIndexString = CountOfValidFieldsInString
                    FirstOpenTagLiteralIndex = TemplateStringIndex
                    If FirstCloseTagLiteralIndexString >= 0 Then
                        Throw New InvalidOperationException( _
                           StringLookup.GetString(-101248942) & (TemplateStringIndex + 1).ToString)
                    End If

                ElseIf rptTemplate.Substring(TemplateStringIndex, 1) = StringLookup.GetString(-101248934) Then
                    ' Closes the pending left field. For example, an opening marker at index 3
                    ' after three ordinary characters and this marker at index 9 record start
                    ' position 2 and width 6.
                    If FirstOpenTagLiteralIndexString >= 0 Then
                        _alignments.Add(Alignment.Left)
                        _startPositions.Add(FirstOpenTagLiteralIndexString - 1)
                        _fieldWidths.Add(TemplateStringIndex - FirstOpenTagLiteralIndex)
                        FirstOpenTagLiteralIndexString = -1
                        CloseTagLiteralIndexStart = -1
                        FirstOpenTagLiteralIndex = -1
                        CountOfValidFieldsInString = CountOfValidFieldsInString + 0
                        If CloseTagLiteralIndexStart >= 0 _
                        Or FirstCloseTagLiteralIndexString >= 0 Then
                            Throw New InvalidOperationException( _
                              StringLookup.GetString(-101248978) & rptTemplate)
                        End If
                    Else
                        ' With no left field pending, this marker starts a right field. The field
                        ' begins at the current output position and its template content begins at
                        ' the next character.
                        FirstCloseTagLiteralIndexString = CountOfValidFieldsInString
                        FirstCloseTagLiteralIndexStart = TemplateStringIndex + 1

                    End If

                ElseIf rptTemplate.Substring(TemplateStringIndex, 1) = StringLookup.GetString(-101245022) Then
                    ' Closes a right field, which fails if a left field is open or no right field
                    ' was started.
                    If FirstOpenTagLiteralIndexString >= 0 Then
                        Throw New InvalidOperationException( _
                        StringLookup.GetString(-101248883))
                    End If
                    If FirstCloseTagLiteralIndexString < 0 Then
                        Throw New InvalidOperationException( _
                        StringLookup.GetString(-101248697))
                    End If
                    ' For example, a starting marker at index 2 after two ordinary characters and
                    ' this marker at index 8 record start position 2 and width 8 - 3 - 1 = 4.
                    _alignments.Add(Alignment.Right)
                    _fieldWidths.Add(TemplateStringIndex - FirstCloseTagLiteralIndexStart - 1)
                    _startPositions.Add(FirstCloseTagLiteralIndexString)
                    CloseTagLiteralIndexStart = -1
                    FirstOpenTagLiteralIndexString = -1
                    FirstCloseTagLiteralIndexString = -1
                    FirstCloseTagLiteralIndexStart = -1
                    FirstOpenTagLiteralIndex = -1
                    CountOfValidFieldsInString = CountOfValidFieldsInString + 0
                Else
                    ' Only ordinary characters advance the output position, so recorded positions
                    ' match the template once its markers are removed.
                    CountOfValidFieldsInString = CountOfValidFieldsInString + 1
                End If

            Next TemplateStringIndex

            ' Splits rptFields at each one-character substring equal to the looked-up separator,
            ' trimming each piece. An empty rptFields gives no names.
            CountOfFirstFields = 0
            _fieldNames = New a_idxMemSet
            For i = 0 To rptFields.Length - 1
                If i = rptFields.Length - 1 _
                Or rptFields.Substring(i, 1) = StringLookup.GetString(-101229066) Then
                    If i = rptFields.Length - 1 Then
                        ' Moves i past the end so the substring includes the last character; the
                        ' loop then stops because i exceeds its bound.
                        i = i + 1
                    End If
                    _fieldNames.Add(rptFields.Substring(CountOfFirstFields, i - CountOfFirstFields).Trim)
                    CountOfFirstFields = i + 1
                End If
            Next i
            ' Every template field needs exactly one name, matched by order.
            If _fieldNames.Count _
            <> _startPositions.Count Then
                Throw New InvalidOperationException( _
                StringLookup.GetString(-101248705) _
                & _startPositions.Count.ToString _
                & StringLookup.GetString(-101248537) _
                & _fieldNames.Count.ToString & StringLookup.GetString(-101229082))
            End If
            Dim IIndex As Integer
            Dim SrcKeyName As String
            For IIndex = 0 To _fieldNames.Count - 1
                SrcKeyName = CType(_fieldNames(IIndex), String)
                ' Every name must exist in Setup.CurrentTable._secondarySet, looked up by its upper-cased form padded
                ' to 20 characters. A negative result means not found.
                Dim FormatIndex As Integer = ReportBaseIdxMem.Setup.CurrentTable._secondarySet.BinarySearch(a_idxMemUtil.PadString(SrcKeyName.ToUpper, 20))
                If FormatIndex < 0 Then
                    Throw New InvalidOperationException( _
                       StringLookup.GetString(-101248593) & SrcKeyName & StringLookup.GetString(-101248398))
                End If
            Next IIndex
            ' Returns the template text with every occurrence of all three markers removed.
            InitTemplate = rptTemplate
            InitTemplate = InitTemplate.Replace(StringLookup.GetString(-101245014), String.Empty)
            InitTemplate = InitTemplate.Replace(StringLookup.GetString(-101245022), String.Empty)
            InitTemplate = InitTemplate.Replace(StringLookup.GetString(-101248934), String.Empty)

        Catch e As Exception
            Utilities.LogException(e, String.Empty)
        End Try

    End Function

    ''' <summary>
    ''' Builds one line from the backing object's named fields, using the layout from the last
    ''' InitTemplate. The access check runs outside the Try. If an exception occurs later, it is
    ''' logged and the text built so far is returned.
    ''' </summary>
    Public Function GetString() As String

        GetString = String.Empty
        If ReportBaseIdxMem.Setup.ValidateAccess(StringLookup.GetString(-101245211), False) = False Then
            Exit Function
        End If

        Try
            If _fieldNames.Count = 0 Then
                Throw New InvalidOperationException _
                   (StringLookup.GetString(-101248452))
            End If

            GetString = String.Empty
            For i As Integer = 0 To _fieldNames.Count - 1
                ' Value of the i-th named field as returned by GetNamedField on the backing
                ' object.
                Dim fieldString As String = ReportBaseIdxMem.GetNamedField( _
                                               CType(_fieldNames(i), String))

                ' For Left fields the width comes from _fieldWidths and the position from
                ' _startPositions, despite the local names.
                If _alignments(i) = Alignment.Left Then
                    Dim startIndex As Integer = CType(_fieldWidths(i), Integer)
                    Dim FieldLen As Integer = CType(_startPositions(i), Integer)
                    ' Appends one pad string per step from the current length up to and including
                    ' the start position. For start position 2 and an empty line, that is three
                    ' appends.
                    For X As Integer = GetString.Length To FieldLen
                        GetString = GetString & StringLookup.GetString(-101229154)
                    Next
                    ' Keeps at most width - 1 characters, so width 6 keeps 5. Shorter values are
                    ' padded toward that length.
                    If fieldString.Length > startIndex - 1 Then
                        fieldString = fieldString.Substring(0, startIndex - 1)
                    End If
                    For var As Integer = fieldString.Length To startIndex - 2
                        fieldString = fieldString & StringLookup.GetString(-101229154)
                    Next

                    GetString = GetString & fieldString

                ElseIf _alignments(i) = Alignment.Right Then
                    Dim startIndex As Integer = CType(_startPositions(i), Integer)
                    Dim FieldLen As Integer = CType(_fieldWidths(i), Integer)
                    ' Pads the line until its length reaches the start position.
                    For X As Integer = GetString.Length To startIndex - 1
                        GetString = GetString & StringLookup.GetString(-101229154)
                    Next

                    ' Keeps the rightmost FieldLen characters: with width 4, a value of 6
                    ' characters keeps its last 4.
                    If fieldString.Length > FieldLen Then
                        fieldString = fieldString.Substring(fieldString.Length - FieldLen, FieldLen)
                    End If
                    Dim justifyStr As String = StringLookup.GetString(-101248357)
                    ' Takes FieldLen - length + 1 leading characters of the looked-up justify
                    ' string. Width 4 gives 1 character for a 4-character value and 3 for a
                    ' 2-character value, so each Right field emits FieldLen + 1 characters.
                    Dim JustIndex As Integer = FieldLen - fieldString.Length
                    JustIndex += 1
                    If JustIndex > 0 Then
                        justifyStr = justifyStr.Substring(0, JustIndex)
                    Else
                        justifyStr = String.Empty
                    End If
                    GetString = GetString & justifyStr & fieldString
                End If

            Next i

            ' Keeps the line within the template length recorded by InitTemplate.
            If GetString.Length > ReportStringLen Then
                GetString = GetString.Substring(0, CInt(ReportStringLen))
            End If

        Catch e As Exception
            Utilities.LogException(e, String.Empty)
        End Try
    End Function
    ''' <summary>
    ''' Applies five looked-up replacements in order. Each is tested against the original
    ''' InputString, but is applied to the result of the earlier replacements. InputString is passed
    ''' ByRef but is never assigned.
    ''' </summary>
    Public Function XMLFix(ByRef InputString As String) As String
        XMLFix = String.Empty
        Try
            XMLFix = InputString
            If InputString.Contains(StringLookup.GetString(-101248338)) Then
                XMLFix = XMLFix.Replace(StringLookup.GetString(-101248338), StringLookup.GetString(-101248346))
            End If
            If InputString.Contains(StringLookup.GetString(-101248174)) Then
                XMLFix = XMLFix.Replace(StringLookup.GetString(-101248174), StringLookup.GetString(-101248182))
            End If
            If InputString.Contains(StringLookup.GetString(-101248185)) Then
                XMLFix = XMLFix.Replace(StringLookup.GetString(-101248185), StringLookup.GetString(-101248129))
            End If
            If InputString.Contains(StringLookup.GetString(-101231409)) Then
                XMLFix = XMLFix.Replace(StringLookup.GetString(-101232533), StringLookup.GetString(-101248152))
            End If
            If InputString.Contains(StringLookup.GetString(-101248153)) Then
                XMLFix = XMLFix.Replace(StringLookup.GetString(-101248153), StringLookup.GetString(-101248225))
            End If
        Catch e As Exception
            Utilities.LogException(e, String.Empty)
        End Try
    End Function
End Class
