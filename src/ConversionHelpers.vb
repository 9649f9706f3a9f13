Imports System.Text.RegularExpressions
Imports System.Text

Friend NotInheritable Class ConversionHelpers

    ''' <summary>
    ''' Serializa dados codificando-os em hexadecimal.
    ''' </summary>
    ''' <param name="data">Matriz com octetos a codificar.</param>
    ''' <returns>Matriz codificada</returns>
    Friend Shared Function BytesToHex(ByVal data As Byte()) As String
        ' Each byte becomes two uppercase hex digits, so {10, 255} gives "0AFF". Nothing or an
        ' empty array gives an empty string.
        Dim builder As StringBuilder

        If data Is Nothing OrElse data.Length = 0 Then
            Return String.Empty
        Else
            builder = New StringBuilder
            For Each value As Byte In data
                builder.Append(String.Format("{0:X2}", value))
            Next
            Return builder.ToString
        End If
    End Function

    ''' <summary>
    ''' Deserializa uma matriz codificada em hexadecimal
    ''' </summary>
    ''' <param name="text">Matriz codificada em hexadecimal</param>
    ''' <returns>Matriz descodificada.</returns>
    Friend Shared Function HexToBytes(ByVal text As String) As Byte()
        Dim count As Integer, index As Integer, result As Byte(), innerError As Exception

        ' Nothing or empty text returns Nothing, not an empty array, so an empty array does not
        ' survive a round trip.
        If text Is Nothing OrElse text.Length = 0 Then
            Return Nothing
        Else
            Try
                ' An odd length counts its last character as a byte of its own, and that
                ' Substring throws, so odd-length text is refused.
                count = Convert.ToInt32(Math.Ceiling(text.Length / 2))
                ReDim result(count - 1)
                For index = 0 To count - 1
                    result(index) = Convert.ToByte(text.Substring(index * 2, 2), 16)
                Next
                Return result
            Catch ex As Exception
                innerError = ex
                ' Any failure, including a non-hex digit, surfaces as a FormatException whose
                ' message contains the full input.
                Throw New FormatException(("Hexadecimal Byte Decoding Error. Input value not in a valid hexadecimal format." & Environment.NewLine & text) & Environment.NewLine, innerError)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Recupera um texto codificado em Base64
    ''' </summary>
    ''' <param name="text">texto codificado</param>
    ''' <returns>matriz recuperada</returns>
    Friend Shared Function Base64ToBytes(ByVal text As String) As Byte()
        Dim innerError As System.Exception

        ' Nothing or empty text returns Nothing. Only a FormatException is wrapped; other
        ' exceptions pass through unchanged.
        If text Is Nothing OrElse text.Length = 0 Then
            Return Nothing
        Else
            Try
                Return Convert.FromBase64String(text)
            Catch ex As FormatException
                innerError = ex
                Throw New FormatException(("Base64Decoding Error. Input value not in a valid Base64 format." & Environment.NewLine & text) & Environment.NewLine, innerError)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Serializa dados codificando-os em Base64.
    ''' </summary>
    ''' <param name="data">Matriz com octetos a codificar.</param>
    ''' <returns>Matriz codificada</returns>
    Friend Shared Function BytesToBase64(ByVal data As Byte()) As String
        ' Nothing or empty input gives an empty string, which Base64ToBytes turns back into
        ' Nothing.
        If data Is Nothing OrElse data.Length = 0 Then
            Return String.Empty
        Else
            Return Convert.ToBase64String(data)
        End If
    End Function

    Friend Shared Function ExtractGroup(ByVal text As String, ByVal tag As String) As String
        Dim source As String = text, found As Match

        ' The tag is placed in the pattern as written, so characters with regex meaning act as
        ' regex. The match is anchored at the start, ignores case and stays on one line. With tag
        ' "Row", "[1:Row]data[/1:Row]" matches.
        found = Regex.Match(source, "^(?<row>\[.+?" & tag & "\].+?\[/.+?" & tag & "\])", RegexOptions.IgnoreCase)
        If Not found.Success Then Throw New Exception("Error [" & tag & "]Row[/" & tag & "] not found.")
        Return found.Groups("row").ToString
    End Function

    Friend Shared Function GetEmptyString(ByVal text As String, ByVal flag As Boolean) As String
        Dim result As String = String.Empty

        Return result
    End Function

    ''' <summary>
    ''' Gera um texto com o número do arquivo.
    ''' </summary>
    ''' <param name="id">Id do arquivo</param>
    ''' <param name="label">Texto que identifica o id do arquivo</param>
    ''' <returns>Texto declarado</returns>
    Friend Shared Function FormatMessage(ByVal id As String, ByVal label As String) As String
        ' An id of "7" with the label "File" gives "[/File:7]" followed by a newline.
        Dim pattern As String = "[/{1}:{0}]" & System.Environment.NewLine, result As String

        result = String.Format(pattern, id, label)
        Return result
    End Function

    ''' <summary>
    ''' Gera um texto com o número do fecho do arquivo
    ''' </summary>
    ''' <param name="id">número do fecho do arquivo</param>
    ''' <param name="label">Texto que identifica o número do fecho do arquivo</param>
    ''' <returns>Texto declarado</returns>
    Friend Shared Function FormatWarning(ByVal id As String, ByVal label As String) As String
        ' An id of "7" with the label "File" gives "[File:7]" followed by a newline.
        Dim pattern As String = "[{1}:{0}]" & System.Environment.NewLine, result As String

        result = String.Format(pattern, id, label)
        Return result
    End Function

    Friend Shared Function FormatStatus(ByVal text As String, ByVal closing As Boolean) As String
        Dim pattern As String

        ' The text goes inside the tag: "Row" gives "[/Row]" or "[Row]" plus a newline.
        If closing Then
            pattern = "[/{0}]" & System.Environment.NewLine
        Else
            pattern = "[{0}]" & System.Environment.NewLine
        End If

        Dim result As String = String.Format(pattern, text)
        Return result
    End Function

End Class
