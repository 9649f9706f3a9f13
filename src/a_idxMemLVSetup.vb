''' <summary>
''' Holds list view display settings for one IdxMem parent. Its own fields keep a default column
''' width, a record limit, a skip-blank field, a resize lock and a cancel flag. Per-field widths,
''' display formats and captions are written straight into Mem.Setup.Schema. Several setters first
''' call Mem.ListView.CheckReady, and every member that takes a field index compares it with
''' Mem.Setup.CurrentTable._primarySet.Count, so a refused call leaves the stored values unchanged.
''' Failures inside the property bodies are caught and logged through Utilities.LogException rather
''' than thrown to the caller.
''' </summary>
Public Class a_idxMemLVSetup
    Private Mem As IdxMem
    ''' <summary>
    ''' Keeps the parent so the members below can reach its ListView readiness check and the shared
    ''' Setup.Schema lists.
    ''' </summary>
    Public Sub New(ByVal Parent As IdxMem)
        Mem = Parent
    End Sub
    ''' <summary>
    ''' Value that DefaultWidth returns. It is 80 until the setter runs, and the setter also copies
    ''' the new value into every column width.
    ''' </summary>
    Protected a_lvwWidth As Integer = 80
    Protected a_lvwMax As Integer = 0
    Protected a_lvwSkipFieldBlank As IdxMem.eField = idxMemObj.IdxMem.eField.FieldIsNotDefined
    Protected a_UseidxMemListview As Boolean = True
    Protected a_ForbidResize As Boolean = False
    Protected a_NoResize As Boolean = False
    Protected a_CancelRequest As Boolean = False
    Protected a_CancelIncrement As Integer = 500

    ''' <summary>
    ''' This flag is independent of the CancelRequest on a_idxMemReadOptions; setting one does not
    ''' change the other.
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
                a_CancelRequest = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property CancelIncrement() As Integer
        Get
            Try
                Return a_CancelIncrement
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                a_CancelIncrement = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property DefaultWidth() As Integer
        Get
            Try
                Return a_lvwWidth
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim i As Integer

            Try
                ' CheckReady runs before anything changes. If it throws, the catch logs it and
                ' both a_lvwWidth and the column widths keep their old values.
                Mem.ListView.CheckReady("IniColumnWidth", True)

                a_lvwWidth = Value
                ' Overwrites every column and discards widths set earlier through SetColumnWidth:
                ' widths of 50, 120 and 90 all become 100 when DefaultWidth is set to 100. Set
                ' DefaultWidth first and individual widths after it.
                For i = 0 To Mem.Setup.Schema.ColumnWidths.Count - 1
                    Mem.Setup.Schema.ColumnWidths(i) = Value
                Next
            Catch exVb As Exception
                Utilities.LogException(exVb, String.Empty)

            End Try

        End Set
    End Property
    Public Property MaxRecords() As Integer
        Get
            Try
                Return a_lvwMax
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                ' Uses the same CheckReady guard as DefaultWidth; a refused call leaves the
                ' previous limit in place.
                Mem.ListView.CheckReady("IniLVMaxRecords", True)
                a_lvwMax = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property SkipFieldIsBlank() As Integer
        Get
            Try
                ' Returns the stored eField value as its integer.
                Return CType(a_lvwSkipFieldBlank, Integer)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                Mem.ListView.CheckReady("SkipFieldIsBlank", True)
                ' With 4 defined fields, a value of 4 or more throws and is logged, and the old
                ' setting stays. A value of 3 is accepted and stored as an eField.
                If Value > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Field definition " & (Value).ToString & AppConstants.DefaultText)
                a_lvwSkipFieldBlank = CType(Value, IdxMem.eField)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' This is the default property, so indexing an instance directly, as in obj(2), reads or
    ''' writes the display format of field 2.
    ''' </summary>
    Default Public Property SetFieldStringFormat(ByVal FieldEnum As Integer) As String
        Get
            Dim rString As String = String.Empty
            Try
                Mem.ListView.CheckReady("ColumnStringFormat", True)
                ' -1 is refused before the count check. On any refusal the getter logs the
                ' exception and returns the String.Empty it started with.
                If FieldEnum = -1 Then Throw New InvalidOperationException("Lvwequiresvalid.")
                If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Field definition " & (FieldEnum).ToString & " < Count of defined fields: " & CStr(Mem.Setup.CurrentTable._primarySet.Count))
                rString = CStr(Mem.Setup.Schema.DisplayFormats(FieldEnum))
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return (rString)
        End Get
        Set(ByVal Value As String)
            Try
                Mem.ListView.CheckReady("ColumnStringFormat", True)
                If FieldEnum = -1 Then Throw New InvalidOperationException("Lvwequiresvalid.")
                If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then Throw New InvalidOperationException("Field definition " & (FieldEnum).ToString & " < Count of defined fields: " & CStr(Mem.Setup.CurrentTable._primarySet.Count))
                ' Reached only when both checks pass, so a refused index leaves the stored format
                ' unchanged.
                Mem.Setup.Schema.DisplayFormats(FieldEnum) = (Value)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try

        End Set
    End Property
    Public Property ForbidResize() As Boolean
        Get
            Try
                ' The getter also runs CheckReady. If that throws, the exception is logged and the
                ' getter returns False, the Boolean default, instead of the stored flag.
                Mem.ListView.CheckReady("ForbidUserResize", True)
                Return a_ForbidResize
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                Mem.ListView.CheckReady("ForbidUserResize", True)
                a_ForbidResize = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property SetColumnWidth(ByVal FieldEnum As Integer) As Integer
        Get

        End Get
        Set(ByVal Value As Integer)
            Try
                ' The flag is raised for the duration of the write and cleared both on the normal
                ' path and in the catch. An out-of-range index therefore never leaves it True.
                Mem.ListView.idxMemHandlingEvent = True

                If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then _
                    Throw New InvalidOperationException("Field definition " & (FieldEnum).ToString & AppConstants.DefaultText)
                ' Only this one column's width changes; a later DefaultWidth set overwrites it.
                Mem.Setup.Schema.ColumnWidths.Item(FieldEnum) = CInt(Value)

                Mem.ListView.idxMemHandlingEvent = False
            Catch ex As Exception
                Mem.ListView.idxMemHandlingEvent = False
                Utilities.LogException(ex, String.Empty)
            End Try

        End Set
    End Property
    Public Property ColAlias(ByVal FieldEnum As Integer) As String
        Get
            Dim rString As String = String.Empty
            Try
                ' When ValidateAccess returns False, Exit Try skips the rest without logging, so
                ' the getter returns String.Empty.
                If (Mem.Setup.ValidateAccess("set_ColAlias", False) = False) Then Exit Try
                If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then _
                    Throw New InvalidOperationException("Field definition " & (FieldEnum).ToString & AppConstants.DefaultText)
                rString = CStr(Mem.Setup.Schema.Captions.Item(FieldEnum))
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return (rString)
        End Get
        Set(ByVal Value As String)

            Try
                ' Access is checked under the same name as in the getter. Refused access leaves
                ' the caption unchanged and logs nothing.
                If (Mem.Setup.ValidateAccess("set_ColAlias", False) = False) Then Exit Try
                If FieldEnum > Mem.Setup.CurrentTable._primarySet.Count - 1 Then _
                    Throw New InvalidOperationException("Field definition " & (FieldEnum).ToString & AppConstants.DefaultText)
                Mem.Setup.Schema.Captions.Item(FieldEnum) = (Value)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try

        End Set
    End Property
End Class
