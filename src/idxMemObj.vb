' Holds the setup state of an IdxMem object and the schema it builds, in two phases split by
' IsClosed. While IsClosed is False, the default property cleans each field name, appends one
' entry to every per-field list in Schema and records the name in the current field registry.
' Close ends that phase: it prepares the opener, makes the first database current, picks the first
' table group, checks field names for duplicates and opens a connection where the format needs
' one. After Close, the per-field properties read and write those lists by field position.
' SetDataField and ResolveFieldValue map a field name to a column of the current record through
' the table group's sorted name lists.
Option Explicit On 

''' <summary>
''' An ArrayList with nothing added; every list in the setup and the schema is one of these.
''' </summary>
Public Class a_idxMemSet : Inherits ArrayList
End Class

Public Class a_idxMemSetup
    ''' <summary>
    ''' Filled only by Close with Parent.DB; ValidateFieldNames pairs entry i with
    ''' Schema.TableGroups entry i.
    ''' </summary>
    Friend Databases As a_idxMemSet
    Friend Opener As IdxMemHolder
    Friend Parent As IdxMem
    Friend Schema As IndexSetCollection
    ''' <summary>
    ''' Set by Close to the first table group. The per-field properties bound FieldEnum by the count
    ''' of its _primarySet, and the name lookups search its _secondarySet.
    ''' </summary>
    Friend CurrentTable As IndexSetGroup
    ''' <summary>
    ''' Holds the cleaned names from AddDBField, and its _defaultSet is what the duplicate check
    ''' compares against.
    ''' </summary>
    Friend CurrentFieldRegistry As DefaultIndexSetHolder
    ''' <summary>
    ''' Gets a new field registry each time AddDBField runs while IsBuilding is False.
    ''' </summary>
    Friend Tables As a_idxMemSet
    Friend IsReadOnly As Boolean = False
    Friend IsClosing As Boolean = False
    ''' <summary>
    ''' False until Close. AddDBField works only while it is False, and the per-field properties
    ''' only once it is True. Nothing resets it, so a second Close fails.
    ''' </summary>
    Friend IsClosed As Boolean
    Friend IsBuilding As Boolean = False
    Friend IsMerged As Boolean = False
    Friend IsDirty As Boolean = False
    Friend IsDeleting As Boolean = False
    Friend isPopulatingListViewViaKey As Boolean = False

    'object internals
    Friend Sub New(ByRef Parent As IdxMem)
        ' Every per-field list is created empty here so that AddDBField can append to each one. A
        ' failure is logged, not thrown, and leaves the object only partly built.
        Try
            Me.Parent = Parent
            Databases = New a_idxMemSet
            Opener = New IdxMemHolder(Parent)
            Schema = New IndexSetCollection
            Schema.DeclaredTypes = New a_idxMemSet
            Schema.Captions = New a_idxMemSet
            Schema.ColumnWidths = New a_idxMemSet
            Schema.DefaultValues = New a_idxMemSet
            Schema.DisplayFormats = New a_idxMemSet
            Schema.TypeOverrides = New a_idxMemSet
            Schema.NullabilityOverrides = New a_idxMemSet
            Schema.DeclaredNullability = New a_idxMemSet
            Schema.Indexed = New a_idxMemSet
            Schema.SkipBlank = New a_idxMemSet
            Schema.TableGroups = New a_idxMemSet

            IsBuilding = False

            Tables = New a_idxMemSet
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub


    Default Public Property AddDBField(ByVal FieldEnum As Integer) As String
        Get
            ' The getter returns fixed text; only the setter adds a field.
            Return "Property Can Not Be Read From"
        End Get
        Set(ByVal Value As String)
            Try
                ' Once Close has run, RejectIfClosed logs and returns False, so no field can be
                ' added after setup ends.
                If Not RejectIfClosed("AddDBField") Then Exit Property
                Dim s As String
                Dim x As Integer
                Dim i As Integer
                Dim u As Integer


                ' The For bound is fixed when the loop starts while s gets shorter, so the i <
                ' s.Length - 1 test guards both Substring calls. A space whose next character lies
                ' between "0" and "Z", such as a digit or a capital letter, is cut out: "LAST
                ' NAME" becomes "LASTNAME".
                s = Value

                'kill odd characters now
                For i = 0 To s.Length - 2
                    'kill any trailing spaces
                    If i < s.Length - 1 AndAlso (s.Substring(i, 1) = " " And s.Substring(i + 1, 1) >= "0" And s.Substring(i + 1, 1) <= "Z") Then
                        s = s.Substring(0, i) & s.Substring(i + 1, s.Length - i - 1)
                    End If
                Next


                ' Second pass over the result of the first. Where a pair of spaces starts at x,
                ' one space is removed and x steps on; a single space before another character is
                ' rebuilt unchanged. For s = "A  -" in this loop, x = 1 finds the pair, s becomes
                ' "A -", x becomes 2, and 2 > s.Length - 2 ends the loop.
                x = 0
                Do
                    If x <= s.Length - 2 Then
                        If s.Substring(x, 2) = "  " Then
                            s = s.Substring(0, x) & s.Substring(x + 1, s.Length - x - 1)
                            x += 1
                        ElseIf s.Substring(x, 1) = " " And Not s.Substring(x + 1, 1) = " " Then
                            s = s.Substring(0, x) & " " & s.Substring(x + 1, s.Length - x - 1)
                            x += 1
                        Else
                            x += 1
                        End If
                    Else
                        Exit Do
                    End If
                Loop


                ' With IsBuilding False, every call starts a fresh registry and adds it to Tables,
                ' so the duplicate check below compares only against names in that new registry.
                If Parent.Setup.IsBuilding = False Then
                    CurrentFieldRegistry = New DefaultIndexSetHolder
                    Tables.Add(CurrentFieldRegistry)
                End If


                ' The cleaned name s and the stored entries are both uppercased for the compare,
                ' so "Name" and "NAME" are the same name.
                For u = 0 To CurrentFieldRegistry._defaultSet.Count - 1
                    If s.ToUpper = CStr(CurrentFieldRegistry._defaultSet.Item(u)).ToUpper Then
                        ' Goes to the catch at the end of the setter. With debug off the caller
                        ' gets an InvalidOperationException; with debug on the error is logged and
                        ' the field is not added.
                        Throw New InvalidOperationException("Can't Add Same Field Name Twice")
                    End If
                Next


                ' Each field appends exactly one entry to each per-field list below, so a
                ' field's position is its index into every list. A new per-field list needs an
                ' Add here to stay aligned. TableGroups is not appended here.
                Parent.Setup.Schema.DeclaredTypes.Add(IdxMem.DataType.Text)
                Parent.Setup.Schema.Captions.Add(String.Empty)
                ' The width is read from the list view's setup when the field is added; a later
                ' change there does not touch fields already added.
                Parent.Setup.Schema.ColumnWidths.Add(Parent.ListView.Setup.DefaultWidth)
                Parent.Setup.Schema.DefaultValues.Add(String.Empty)
                Parent.Setup.Schema.TypeOverrides.Add(-1)
                Parent.Setup.Schema.DeclaredNullability.Add(IdxMem.Schema_Allow_Nulls.NoNullsAllowed)
                Parent.Setup.Schema.NullabilityOverrides.Add(-1)
                Parent.Setup.Schema.DisplayFormats.Add(String.Empty)

                Parent.Setup.Schema.SkipBlank.Add(False)
                Parent.Setup.Schema.Indexed.Add(IdxMem.Schema_Is_Indexed.NotIndexed)

                ' The name is stored only after every per-field list has its entry for this field.
                CurrentFieldRegistry._defaultSet.Add(s)
            Catch ex As Exception
                ' With debug off only the message is passed on, in a new
                ' InvalidOperationException.
                If Not Parent.Debug._debugEnabled Then
                    Throw New InvalidOperationException(ex.Message)
                Else
                    Utilities.LogException(ex, String.Empty)
                End If
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Reads or writes DisplayFormats at FieldEnum. Both accessors work only after Close, and
    ''' FieldEnum must be from 0 to the _primarySet count minus 1. Any failure is logged, so the
    ''' getter then returns an empty string and the setter changes nothing.
    ''' </summary>
    Public Property SetFieldStringFormat(ByVal FieldEnum As Integer) As String
        Get
            Dim s As String = String.Empty
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                ' -1 gets its own message. A value below -1 passes both checks and fails at the
                ' list index, where it is logged like the others.
                If FieldEnum = -1 Then
                    Throw New InvalidOperationException("Can't Set Field Properties Until Fields Has Been Created")
                End If

                If FieldEnum > Parent.Setup.CurrentTable._primarySet.Count - 1 Then
                    Throw New InvalidOperationException("Index Must Be Between 0 and " & FieldEnum.ToString & " < " & Parent.Setup.CurrentTable._primarySet.Count)
                End If

                s = Schema.DisplayFormats(FieldEnum)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return s
        End Get
        Set(ByVal Value As String)
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                If FieldEnum = -1 Then
                    Throw New InvalidOperationException("Can't Set Field Properties Until Fields Has Been Created")
                End If

                If FieldEnum > Parent.Setup.CurrentTable._primarySet.Count - 1 Then
                    Throw New InvalidOperationException("Index Must Be Between 0 and " & FieldEnum.ToString & " < " & Parent.Setup.CurrentTable._primarySet.Count)
                End If

                Schema.DisplayFormats(FieldEnum) = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Protected, so only this class and derived classes can reach it. It has the same checks and
    ''' logging as SetFieldStringFormat.
    ''' </summary>
    Protected Property SetFieldNullable(ByVal FieldENum As Integer) As IdxMem.Schema_Allow_Nulls
        Get
            Dim i As IdxMem.Schema_Allow_Nulls
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                If FieldENum = -1 Then
                    Throw New InvalidOperationException("Can't Set Field Properties Until Fields Has Been Created")
                End If

                If FieldENum > Parent.Setup.CurrentTable._primarySet.Count - 1 Then
                    Throw New InvalidOperationException("Index Must Be Between 0 and " & FieldENum.ToString & " < " & Parent.Setup.CurrentTable._primarySet.Count)
                End If

                ' Nullability set here is kept in NullabilityOverrides, which AddDBField starts at -1
                ' (none). Until it is set, the default in DeclaredNullability, NoNullsAllowed, is read.
                i = If(CInt(Schema.NullabilityOverrides(FieldENum)) <> -1, Schema.NullabilityOverrides(FieldENum), Schema.DeclaredNullability(FieldENum))
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            ' If a check failed, i still holds the enum's zero value.
            Return i
        End Get
        Set(ByVal Value As IdxMem.Schema_Allow_Nulls)
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                If FieldENum = -1 Then
                    Throw New InvalidOperationException("Can't Set Field Properties Until Fields Has Been Created")
                End If

                If FieldENum > Parent.Setup.CurrentTable._primarySet.Count - 1 Then
                    Throw New InvalidOperationException("Index Must Be Between 0 and " & FieldENum.ToString & " < " & Parent.Setup.CurrentTable._primarySet.Count)
                End If

                Parent.Setup.Schema.NullabilityOverrides(FieldENum) = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' When setup is not closed the getter logs and falls out of the Get, returning False.
    ''' </summary>
    Public Property MergedDatabase() As Boolean
        Get
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                Return IsMerged
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The same checks and logging as SetFieldStringFormat, applied to the field's type.
    ''' </summary>
    Public Property SetFieldType(ByVal FieldENum As Integer) As IdxMem.DataType
        Get
            Dim dt As IdxMem.DataType
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                If FieldENum = -1 Then
                    Throw New InvalidOperationException("Can't Set Field Properties Until Fields Has Been Created")
                End If

                If FieldENum > Parent.Setup.CurrentTable._primarySet.Count - 1 Then
                    Throw New InvalidOperationException("Index Must Be Between 0 and " & FieldENum.ToString & " < " & Parent.Setup.CurrentTable._primarySet.Count)
                End If

                ' The type set here is kept in TypeOverrides, which AddDBField starts at -1 (none).
                ' Until it is set, the declared type in DeclaredTypes, DataType.Text, is read.
                dt = If(CInt(Schema.TypeOverrides(FieldENum)) <> -1, Schema.TypeOverrides(FieldENum), Schema.DeclaredTypes(FieldENum))
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            ' If a check failed, dt still holds the enum's zero value.
            Return dt
        End Get
        Set(ByVal Value As IdxMem.DataType)
            Try
                If Not IsClosed Then
                    Throw New InvalidOperationException("Property Can Not Be Set Outside Of SetStructure Method")
                End If
                If FieldENum = -1 Then
                    Throw New InvalidOperationException("Can't Set Field Properties Until Fields Has Been Created")
                End If

                If FieldENum > Parent.Setup.CurrentTable._primarySet.Count - 1 Then
                    Throw New InvalidOperationException("Index Must Be Between 0 and " & FieldENum.ToString & " < " & Parent.Setup.CurrentTable._primarySet.Count)
                End If
                ' From now on the getter returns this value in place of the declared type.
                Schema.TypeOverrides(FieldENum) = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns True when setup finished and, for formats that need one, a connection is open.
    ''' </summary>
    Public Function Close() As Boolean
        Dim result As Boolean
        Try
            result = True
            ' A second call fails here, and the outer catch handles it.
            If IsClosed Then
                Throw New InvalidOperationException("")
            End If
            ' Set before Prepare and the later steps, so setup stays closed even when one of them
            ' fails, and the per-field properties can be used afterwards.
            IsClosed = True
            Opener.Prepare()
            Try
                ' Only Close adds to Databases and it gets past IsClosed once, so entry 0 is the
                ' DB just added and Parent.DB stays the same object.
                Databases.Add(Parent.DB)
                Parent.DB = CType(Databases(0), a_idxMem_DB)
                ' TableGroups must hold at least one IndexSetGroup after Prepare. If it is
                ' empty, this line throws and the catch below handles it.
                CurrentTable = CType(Schema.TableGroups(0), IndexSetGroup)
                ' SearchSet gets the field list of the first table group.
                Parent.SearchSet = CurrentTable._primarySet
                ' A duplicate name throws inside ValidateFieldNames, and the catch below
                ' handles it before the connection check.
                ValidateFieldNames()
                ' A failed check returns False. CheckConnection keeps the cause in
                ' Parent.Debug.Exception.
                If Not CheckConnection() Then
                    result = False
                    Return result
                End If
            Catch ex As Exception
                ' With debug off this new exception is raised inside the outer Try, whose catch
                ' wraps it again with the same message for the caller.
                If Not Parent.Debug._debugEnabled Then
                    Throw New InvalidOperationException(ex.Message)
                End If
                Utilities.LogException(ex, String.Empty)
                result = False
                Return result
            End Try
        Catch ex As Exception
            If Not Parent.Debug._debugEnabled Then
                Throw New InvalidOperationException(ex.Message)
            End If
            Utilities.LogException(ex, String.Empty)
            result = False
        End Try
        Return result
    End Function

    Friend Function ResolveFieldValue(ByVal FieldName As String) As String
        Dim s As String = String.Empty

        Try
            If Parent.CurrentIndex < 0 AndAlso Parent.CurrentIndex < 0 Then
                Throw New InvalidOperationException("Can Not Attempt To Search Master Schema Until All Fields Are Created")
            End If

            ' BinarySearch needs _secondarySet sorted in its default order and its entries
            ' uppercased and padded by PadString to 20 the same way; a negative result means the
            ' name is absent.
            Dim Index As Integer = CurrentTable._secondarySet.BinarySearch(a_idxMemUtil.PadString(FieldName.ToUpper, 20))

            If Index >= 0 Then
                ' _tertiarySet lines up with _secondarySet by position. Val reads the column
                ' number from characters 20 to 24, so "00003" there gives 3 and the value of
                ' CurrentRecord(3) is returned.
                s = CurrentTable._tertiarySet(Index)
                s = Parent.CurrentRecord(CInt(Val(s.Substring(20, 5))))
            Else
                Throw New InvalidOperationException("Couldn't Find " & FieldName & " In Schema Master")
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
        ' Not found and other errors are only logged, so the caller gets an empty string for both.
        Return s
    End Function

    ''' <summary>
    ''' Looks up the field name the same way as ResolveFieldValue and writes DataValue into that
    ''' column of the current record.
    ''' </summary>
    Public Sub SetDataField(ByVal DataField As String, ByVal DataValue As String)
        Try
            If Parent.CurrentIndex < 0 Then
                Throw New InvalidOperationException("Can Not Attempt To Set Data Fields Until All Fields Are Created")
            End If
            Dim rdbGoodIndex As Integer = CurrentTable._secondarySet.BinarySearch(a_idxMemUtil.PadString(DataField.ToUpper, 20))

            If rdbGoodIndex >= 0 Then
                Dim xyz As Object = CurrentTable._tertiarySet(rdbGoodIndex)
                ' Characters 20 to 24 hold the column number, as ResolveFieldValue reads them.
                Parent.CurrentRecord(CInt(Val(CStr(xyz).Substring(20, 5)))) = DataValue
                ' ChangeLog at the current index is then set to AppConstants.NoIndex.
                Parent.ChangeLog(Parent.CurrentIndex) = AppConstants.NoIndex
            Else
                Throw New InvalidOperationException("Couldn't Find " & DataField & " In Schema Master")
            End If
        Catch ex As Exception
            ' An unknown field name is logged and nothing is written.
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

    Public Function CheckConnection() As Boolean
        Dim result As Boolean
        Try
            result = True
            Select Case Parent.DB.DBFormat
                ' File formats, and a table with no format chosen, need no connection. Only the
                ' other formats connect and open the engine connection.
                Case IdxMem.dbFormat.CSV, IdxMem.dbFormat.TAB, IdxMem.dbFormat.TEXT, IdxMem.dbFormat.Unknown
                Case Else
                    If Not Parent.Engine.Connect(True) Then
                        result = False
                        Return result
                    End If
                    ' Opened only after Connect has returned True.
                    Parent.Engine._connection.Open()
            End Select
        Catch ex As Exception
            ' The exception is kept, not thrown, so Close sees only the False result.
            Parent.Debug.Exception = ex
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True while setup is still open. Once closed it logs an error carrying the property
    ''' name and returns False; AddDBField uses it.
    ''' </summary>
    Friend Function RejectIfClosed(ByVal PropertyName As String) As Boolean
        Dim result As Boolean
        Try
            result = True
            If IsClosed Then
                Throw New InvalidOperationException("" & PropertyName)
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True only when setup is closed and either AllowWhenReadOnly is True or IsReadOnly is
    ''' False. For IsClosed True, IsReadOnly True and AllowWhenReadOnly False the result is False.
    ''' </summary>
    Friend Function ValidateAccess(ByVal PropertyName As String, ByVal AllowWhenReadOnly As Boolean) As Boolean
        Dim result As Boolean
        Try
            result = True
            If Not IsClosed Then
                Throw New InvalidOperationException("" & PropertyName)
            End If
            If Not AllowWhenReadOnly And IsReadOnly Then
                Throw New InvalidOperationException(PropertyName & "")
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Pairs Databases(i) with Schema.TableGroups(i) by position, so a missing group throws. Unless
    ''' the database allows duplicates, each pair j &lt; k of names is compared once, ignoring case,
    ''' so "Id" and "ID" clash. Parent.DB and CurrentTable are left set to the pair that was
    ''' checked.
    ''' </summary>
    Private Sub ValidateFieldNames()
        Dim i As Integer
        Dim db As a_idxMem_DB
        Dim name1 As String
        Dim j, k As Integer
        Dim name2 As String
        Try
            ' Cleared first, so with an empty Databases list Parent.DB stays Nothing.
            Parent.DB = Nothing
            For i = 0 To Databases.Count - 1
                db = CType(Databases(i), a_idxMem_DB)
                Parent.DB = db
                CurrentTable = CType(Schema.TableGroups(i), IndexSetGroup)
                If Not Parent.DB.ReadOptions.AllowDuplicateFieldNames Then
                    For j = 0 To CurrentTable._primarySet.Count - 1
                        name1 = CStr(CurrentTable._primarySet(j))
                        For k = j + 1 To CurrentTable._primarySet.Count - 1
                            name2 = CStr(CurrentTable._primarySet(k))
                            If name1.ToUpper = name2.ToUpper Then
                                Throw New InvalidOperationException("" & name1 & "")
                            End If
                        Next
                    Next
                End If
                Return
            Next
        Catch ex As Exception
            ' Close catches and logs the duplicate name and returns False.
            Throw
        End Try
    End Sub
End Class
