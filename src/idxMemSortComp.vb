Option Strict On
''' <summary>
''' The order is captured from Sort_By once, at construction. Later changes to the sort setting need
''' a new comparer.
''' </summary>
Public Class idxMemSortComp
    Implements System.Collections.IComparer
    Private _sortOrder As System.Windows.Forms.SortOrder

    Public Sub New(ByVal idxSort As a_idxMemSort)
        Try
            _sortOrder = idxSort.Sort_By
        Catch
        End Try
    End Sub

    Friend Function Compare(ByVal Item1 As Object, ByVal Item2 As Object) As Integer Implements System.Collections.IComparer.Compare
        Try
            Dim ret As Integer

            Dim istr1 As String = CStr(Item1)
            Dim istr2 As String = CStr(Item2)
            ' The result is negated when either string starts with a character of code 128 or above,
            ' as ListViewItemComparer does.
            ' String.Compare and Left take an empty or missing item as the lowest text.
            ret = String.Compare(istr1, istr2)

            If Left(istr1, 1) >= ChrW(128) Then
                ret = 0 - ret
            ElseIf Left(istr2, 1) >= ChrW(128) Then
                ret = 0 - ret
            End If

            If _sortOrder = Windows.Forms.SortOrder.Descending Then
                ret = 0 - ret
            End If
            Return ret
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Function

End Class
