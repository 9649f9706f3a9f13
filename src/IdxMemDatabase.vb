''' <summary>
''' An IdxMem table stored in the TAB file layout, whose fields are named after the eField members
''' in member order.
''' </summary>
Friend NotInheritable Class IdxMemDatabase : Inherits idxMemObj.IdxMem

#Region "Enumerations"

    Friend Enum eField As Integer
        ObjNum
        RecNum
        RecNumObjEnd
        XrefNum
    End Enum

#End Region

#Region " Construtores "

    Public Sub New()

        Dim fieldIndex As Integer

        Try
            For Each fieldIndex In [Enum].GetValues(GetType(eField))
                ' Each member's value is passed to Setup as the index, and its name is the value
                ' stored.
                Me.Setup(fieldIndex) = [Enum].GetName(GetType(eField), fieldIndex)
            Next

            Me.DB.DBFormat = dbFormat.TAB

            Me.Setup.Close()

        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
