Friend NotInheritable Class IndexSetCollection

#Region " Atributos "

    ''' <summary>
    ''' The constructor assigns none of these eleven sets, so each stays Nothing until set from
    ''' outside.
    ''' </summary>
    Friend IndexSet01 As idxMemObj.a_idxMemSet
    Friend IndexSet02 As idxMemObj.a_idxMemSet
    Friend IndexSet03 As idxMemObj.a_idxMemSet
    Friend IndexSet04 As idxMemObj.a_idxMemSet
    Friend IndexSet05 As idxMemObj.a_idxMemSet
    Friend IndexSet06 As idxMemObj.a_idxMemSet
    Friend IndexSet07 As idxMemObj.a_idxMemSet
    Friend IndexSet08 As idxMemObj.a_idxMemSet
    Friend IndexSet09 As idxMemObj.a_idxMemSet
    Friend IndexSet10 As idxMemObj.a_idxMemSet
    Friend IndexSet11 As idxMemObj.a_idxMemSet

    ''' <summary>
    ''' Stays False until set from outside; the constructor does not change it.
    ''' </summary>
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
