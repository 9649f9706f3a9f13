''' <summary>
''' The table's schema object, reached through IdxMem.Schema.
''' </summary>
Public Class a_idxMemSchema
    Private Mem As IdxMem

    Friend Sub New(ByVal Parent As IdxMem)
        Mem = Parent
    End Sub
End Class
