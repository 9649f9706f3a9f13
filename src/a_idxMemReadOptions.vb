''' <summary>
''' Holds read settings for one IdxMem parent. The per-field skip-blank flags are stored in
''' Mem.Setup.Schema behind an access check and an index check. The cancel flag, the duplicate-name
''' switch and the record limit live only in this object's own fields. These fields are separate
''' from the like-named ones on a_idxMemLVSetup.
''' </summary>
Public Class a_idxMemReadOptions
    Protected a_AllowDuplicateFields As Boolean = False
    Protected a_MaxRecords As Integer
    Protected a_SkipBlankRecords As Boolean = False
    Protected a_CancelRequest As Boolean = False
    Private Mem As IdxMem
    Friend Sub New(ByVal Parent As IdxMem)
        Mem = Parent
        ' The record limit starts at 0.
        a_MaxRecords = 0
    End Sub

    ''' <summary>
    ''' Default property. Reads back the field's stored skip-blank setting.
    ''' </summary>
    Default Public Property SkipBlankRecords(ByVal FieldENum As Integer) As Boolean
        Get
            Try
                ' Refused access ends the Try without a Return, so the getter yields False, the
                ' Boolean default, and nothing is logged.
                If Mem.Setup.ValidateAccess("set_SkipBlank", False) = False Then Exit Try

                If FieldENum = -1 Then Throw New InvalidOperationException("Lvwequiresvalid.")
                ' With 5 defined fields, index 5 throws, is logged and yields False; indexes 0 to
                ' 4 read Schema.SkipBlank.
                If FieldENum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Field definition " & (FieldENum).ToString & " < Count of defined fields: " & CStr(Mem.Setup.CurrentTable._primarySet.Count))
                Return CBool(Mem.Setup.Schema.SkipBlank(FieldENum))

            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                If Mem.Setup.ValidateAccess("set_SkipBlank", False) = False Then Exit Try

                If FieldENum = -1 Then Throw New InvalidOperationException("Lvwequiresvalid.")
                If FieldENum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Field definition " & (FieldENum).ToString & " < Count of defined fields: " & CStr(Mem.Setup.CurrentTable._primarySet.Count))
                Mem.Setup.Schema.SkipBlank(FieldENum) = Value
                ' Set on every successful write, even when Value is False, and nothing in this
                ' class clears it again.
                Mem.Setup.Schema.BlankValueDefined = True
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Only stores the flag; nothing in this class reads it.
    ''' </summary>
    Public Property CancelRequest() As Boolean
        Get
            Try
                Return a_CancelRequest
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                Me.a_CancelRequest = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property AllowDuplicateFieldNames() As Boolean
        Get
            Try
                Return (a_AllowDuplicateFields)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                a_AllowDuplicateFields = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Unlike a_idxMemLVSetup.MaxRecords, the setter stores any value without a readiness or range
    ''' check.
    ''' </summary>
    Public Property MaxRecords() As Integer
        Get
            Try
                Return (a_MaxRecords)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                a_MaxRecords = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

End Class
