''' <summary>
''' Per-field schema lists indexed by field number, plus the table groups that IdxMemHolder.Prepare
''' adds.
''' </summary>
Friend NotInheritable Class IndexSetCollection

#Region " Atributos "

    ''' <summary>
    ''' Prepare appends one IndexSetGroup on each call.
    ''' </summary>
    Friend TableGroups As idxMemObj.a_idxMemSet
    Friend DeclaredTypes As idxMemObj.a_idxMemSet
    Friend Captions As idxMemObj.a_idxMemSet
    Friend ColumnWidths As idxMemObj.a_idxMemSet
    Friend DefaultValues As idxMemObj.a_idxMemSet
    Friend DisplayFormats As idxMemObj.a_idxMemSet
    ''' <summary>
    ''' An entry of -1 makes lv_Sort_Listview use DeclaredTypes for that column.
    ''' </summary>
    Friend TypeOverrides As idxMemObj.a_idxMemSet
    Friend NullabilityOverrides As idxMemObj.a_idxMemSet
    Friend DeclaredNullability As idxMemObj.a_idxMemSet
    Friend Indexed As idxMemObj.a_idxMemSet
    ''' <summary>
    ''' LoadRows drops a record when its field's entry is true and the value is empty.
    ''' </summary>
    Friend SkipBlank As idxMemObj.a_idxMemSet

    Friend _isLoaded As Boolean = False

    ''' <summary>
    ''' Set once any field's skip-blank setting has been assigned through ReadOptions.
    ''' </summary>
    Friend BlankValueDefined As Boolean = False

#End Region

#Region " Construtores "
    Public Sub New()
    End Sub

#End Region

End Class
