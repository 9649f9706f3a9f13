''' <summary>
''' Stand-in for the hidden-string table. The real table is not part of this source: this module
''' decodes nothing and holds no text, so every lookup gives String.Empty.
''' </summary>
Friend Module StringLookup
    Friend Function GetString(ByVal id As Integer) As String
        Return String.Empty
    End Function
End Module
