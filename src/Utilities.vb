' General helpers: LogException writes an exception's full text to trace output under a category,
' ToggleSortOrder flips a ListView sort order, and DbTypeENum lists OLE DB type codes.
Imports System.Windows.Forms

''' <summary>
''' Funções e sub-rotinas de uso geral.
''' </summary>
Friend Module Utilities

#Region " Curtas "

    ''' <summary>
    ''' Tratamento de erros.
    ''' </summary>
    ''' <param name="ex">Exceção ocorrida.</param>
    ''' <param name="context">Texto adicional.</param>
    Friend Sub LogException(ByVal ex As Exception, ByVal context As String)
        ' An empty context falls back to the category "idxMemObj".
        System.Diagnostics.Trace.WriteLine(ex.ToString, If(context = String.Empty, "idxMemObj", context))
    End Sub

    Friend Function ToggleSortOrder(ByVal order As System.Windows.Forms.SortOrder) As System.Windows.Forms.SortOrder
        Try
            ' Only Descending maps to Ascending, while Ascending and None both give Descending;
            ' lv_Sort_Listview calls this only when the previous order is not None.
            If order = Windows.Forms.SortOrder.Descending Then
                Return Windows.Forms.SortOrder.Ascending
            Else
                Return Windows.Forms.SortOrder.Descending
            End If
        Catch ex As Exception
            LogException(ex, String.Empty)
        End Try
    End Function

#End Region

    Friend Enum DbTypeENum As Integer
        DBTYPE_EMPTY = 0
        DBTYPE_NULL = 1
        DBTYPE_I2 = 2
        DBTYPE_I4 = 3
        DBTYPE_R4 = 4
        DBTYPE_R8 = 5
        DBTYPE_CY = 6
        DBTYPE_DATE = 7
        DBTYPE_BSTR = 8
        DBTYPE_IDISPATCH = 9
        DBTYPE_ERROR = 10
        DBTYPE_BOOL = 11
        DBTYPE_VARIANT = 12
        DBTYPE_IUNKNOWN = 13
        DBTYPE_DECIMAL = 14
        DBTYPE_UI1 = 17
        DBTYPE_I1 = 16
        DBTYPE_UI2 = 18
        DBTYPE_UI4 = 19
        DBTYPE_I8 = 20
        DBTYPE_UI8 = 21
        DBTYPE_GUID = 72
        DBTYPE_FILETIME = 64
        DBTYPE_BYTES = 128
        DBTYPE_STR = 129
        ''' <summary>
        ''' DBTYPE_WSTR and DBTYPE_WCHAR share the value 130, so turning 130 back into a name yields
        ''' only one of them.
        ''' </summary>
        DBTYPE_WSTR = 130
        DBTYPE_WCHAR = 130
        DBTYPE_NUMERIC = 131
        DBTYPE_UDT = 132
        DBTYPE_DBDATE = 133
        DBTYPE_DBTIME = 134
        DBTYPE_DBTIMESTAMP = 135
        DBTYPE_HCHAPTER = 136
        DBTYPE_PROPVARIANT = 138
        DBTYPE_VARNUMERIC = 139
        DBTYPE_VARCHAR = 200
        DBTYPE_LONGVARCHAR = 201
        DBTYPE_WVARCHAR = 202
        DBTYPE_WLONGVARCHAR = 203
    End Enum

End Module
