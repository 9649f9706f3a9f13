''' <summary>
''' Shared defaults; a NoIndex entry in a ChangeLog marks a changed record.
''' </summary>
Friend Module AppConstants

    Friend NoIndex As Integer = -1

    Friend DefaultDate As Date = CDate("5/12/2006")

    Friend DefaultText As String = "yyyy-MM-dd hh:mm:ss:ff"
End Module
