''' <summary>
''' Holds one table's field names in field order, which IdxMemHolder.Prepare reads from
''' Setup.Tables.
''' </summary>
Friend NotInheritable Class DefaultIndexSetHolder

#Region " Variaveis "

    Friend _defaultSet As idxMemObj.a_idxMemSet = New idxMemObj.a_idxMemSet

#End Region

#Region " Construtores "

    Friend Sub New()
    End Sub

#End Region

End Class
