' Compares two ListView items on the text of one column's subitem, as _dataType says, and
' lv_Sort_Listview sets that type together with _column and _order before sorting. Numeric types
' turn text that will not parse into comparable text first. Date types fall back to text when
' either value is not a date. Text compares with the current culture, and a leading high character
' reverses the result. _order is applied last, and any failure counts the pair as equal.
Imports System.Windows.Forms

''' <summary>
''' Ordena uma coluna
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class ListViewItemComparer : Implements IComparer

    Friend TargetListView As ListView
    Friend _dataType As idxMemObj.IdxMem.DataType

    Friend _order As System.Windows.Forms.SortOrder
    Friend _column As Integer
    ''' <summary>
    ''' _previousColumn and _previousOrder let lv_Sort_Listview reverse the order on a second click
    ''' of the same column; they start as 0 and None.
    ''' </summary>
    Friend _previousColumn As Integer
    Friend _previousOrder As System.Windows.Forms.SortOrder
    Dim _idxMem As idxMemObj.IdxMem

    Friend Sub New(ByVal owner As idxMemObj.IdxMem)
        Try
            ' Stays None until lv_Sort_Listview sets Ascending or Descending, and with None the
            ' results come out ascending.
            _order = SortOrder.None
            _idxMem = owner
        Catch ex As Exception
            LogException(ex, String.Empty)
        End Try
    End Sub

    Friend Function Compare(ByVal first As Object, ByVal second As Object) As Integer Implements IComparer.Compare
        Dim comparison As Integer
        Dim dataType As idxMemObj.IdxMem.DataType
        Dim textX, textY As String
        Dim numberX As Double
        Dim numberY As Double
        Dim parsedY As Double
        Dim parsedX As Double

        Try
            textX = CType(first, ListViewItem).SubItems(_column).Text
            textY = CType(second, ListViewItem).SubItems(_column).Text

            dataType = _dataType
            Select Case dataType
                Case idxMemObj.IdxMem.DataType.Currency, idxMemObj.IdxMem.DataType.Decimal_, idxMemObj.IdxMem.DataType.Double_, idxMemObj.IdxMem.DataType.Numeric
                    ' The failed TryParse leaves 0, so text that will not parse becomes "0" (or
                    ' msgDATA_NULL when empty); for example "abc" then compares as 0 in the
                    ' conversions below.
                    If Not Double.TryParse(textX, parsedX) Then
                        Double.TryParse(textX, numberX)
                        If textX = String.Empty Then
                            textX = idxMemObj.IdxMem.msgDATA_NULL
                        Else
                            textX = numberX.ToString
                        End If
                    End If
                    If Not Double.TryParse(textY, parsedY) Then
                        Double.TryParse(textY, numberY)
                        If textY = String.Empty Then
                            textY = idxMemObj.IdxMem.msgDATA_NULL
                        Else
                            textY = numberY.ToString
                        End If
                    End If
                Case idxMemObj.IdxMem.DataType.DateOnly, idxMemObj.IdxMem.DataType.DateTime, idxMemObj.IdxMem.DataType.TimeOnly
                    ' One value that is not a date is enough to make both compare as text.
                    If Not IsDate(textX) Then dataType = idxMemObj.IdxMem.DataType.Text
                    If Not IsDate(textY) Then dataType = idxMemObj.IdxMem.DataType.Text
            End Select

            Select Case dataType
                Case idxMemObj.IdxMem.DataType.Numeric
                    ' Conversion to Long rounds fractional text, and text that cannot convert
                    ' throws and ends in the Catch.
                    comparison = CType(textX, Long).CompareTo(CType(textY, Long))
                Case idxMemObj.IdxMem.DataType.Currency
                    comparison = CType(textX, Decimal).CompareTo(CType(textY, Decimal))
                Case idxMemObj.IdxMem.DataType.Decimal_
                    comparison = CType(textX, Decimal).CompareTo(CType(textY, Decimal))
                Case idxMemObj.IdxMem.DataType.Double_
                    parsedX = CType(textX, Double) : comparison = parsedX.CompareTo(CType(textY, Double))
                Case idxMemObj.IdxMem.DataType.DateOnly
                    comparison = CType(textX, Date).CompareTo(CType(textY, Date))
                Case idxMemObj.IdxMem.DataType.DateTime, idxMemObj.IdxMem.DataType.TimeOnly
                    comparison = CType(textX, Date).CompareTo(CType(textY, Date))
                Case Else
                    ' String.CompareTo compares with the current culture, not ordinally.
                    comparison = textX.CompareTo(textY)

                    ' X is checked first; the result is negated once, whether one text or both
                    ' start with an Asc code of 128 or more.
                    If textX <> "" AndAlso Asc(textX.Substring(0, 1)) >= 128 Then
                        comparison = -comparison
                    ElseIf textY <> "" AndAlso Asc(textY.Substring(0, 1)) >= 128 Then
                        comparison = -comparison
                    End If
            End Select

            ' Descending negates the result last, after every type-specific step.
            If _order = SortOrder.Descending Then comparison = -comparison
            Return comparison

        Catch ex As Exception
            ' After the log the function falls through and returns 0, so the pair counts as equal.
            LogException(ex, String.Empty)
        End Try

    End Function

End Class

''' <summary>
''' Represents a column header item in a ListView control.
''' </summary>
Friend Class DescendingColumnHeader : Inherits ColumnHeader

    Dim _sortOrder As System.Windows.Forms.SortOrder = SortOrder.Descending

    Friend Sub New()
    End Sub

End Class
