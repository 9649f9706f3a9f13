''' <summary>
''' Classe que declara Sets de documentos
''' </summary>
Friend Class IndexSetGroup
    ''' <summary>
    ''' None of the three sets is created here, so each stays Nothing until assigned.
    ''' </summary>
    Friend _primarySet As idxMemObj.a_idxMemSet
    Friend _secondarySet As idxMemObj.a_idxMemSet
    Friend _tertiarySet As idxMemObj.a_idxMemSet
End Class
