' Holds the database settings that an IdxMem owner uses to find and query its data: format, path
' and file name, table name, a JET connection string, SQL fragments, and flags for compression and
' encryption. It also holds the owner's read and write option objects. Every property wraps its
' field access in a Try that logs through Utilities.LogException instead of throwing. FileName and
' JETConnectionString clear each other, so a location is given either by a path and file or by a
' connection string. TableExists combines these settings with the owner's Setup, Engine and Debug
' objects to decide whether the configured table is present, either as a file on disk or in an OLE
' DB schema.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Xml.XPath


Imports System.Security.Cryptography


Public Class a_idxMem_DB


    Public ReadOptions As a_idxMemReadOptions
    Public WriteOptions As a_idxMemWriteOptions
    ''' <summary>
    ''' Reference back to the owning IdxMem; TableExists and GetOleDBConnection reach the engine,
    ''' setup and debug state through it.
    ''' </summary>
    Private IM As IdxMem

    ''' <summary>
    ''' Starts as Unknown; the DBFormat setter changes it and also adjusts WriteOptions._isDirty.
    ''' </summary>
    Protected a_DbFormat As IdxMem.dbFormat = IdxMem.dbFormat.Unknown
    Protected a_OverrideFormat As IdxMem.dbFormat = IdxMem.dbFormat.Unknown
    Protected a_PathName As String
    Protected a_TableName As String
    Protected a_FileName As String
    Protected a_SQLJoin As String
    Protected a_SQLSelectKeyword As String
    Protected a_SQLFollowing As String
    ''' <summary>
    ''' The FileName setter clears this whenever it receives a non-empty value, and setting this to
    ''' a non-empty value clears a_PathName and a_FileName in turn.
    ''' </summary>
    Protected a_JETConnectionString As String
    Protected a_UseCompression As Boolean = False
    Protected a_UseEncryption As Boolean = False
    ''' <summary>
    ''' Declared Friend so other classes in the assembly can read it directly; SkipFieldNotExist is
    ''' its public wrapper.
    ''' </summary>
    Friend SkipMissingSetting As Boolean = False
    Friend PendingText As String
    Protected a_SQLDistinct As Boolean = False

    ''' <summary>
    ''' Keeps the owner and builds new read and write option objects bound to it, so all three act
    ''' on the same IdxMem; a failure here is only logged and leaves the remaining fields unset.
    ''' </summary>
    Friend Sub New(ByVal owner As IdxMem)
        Try
            Me.a_DbFormat = IdxMem.dbFormat.Unknown
            Me.a_PathName = New String(String.Empty)
            Me.ReadOptions = New a_idxMemReadOptions(owner)
            Me.WriteOptions = New a_idxMemWriteOptions(owner)
            Me.IM = owner
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub


    Public Property SQLDistinct() As Boolean
        Get
            Dim RetVal As Boolean
            Try
                RetVal = Me.a_SQLDistinct
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal value As Boolean)
            Try
                Me.a_SQLDistinct = value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property SkipFieldNotExist() As Boolean
        Get
            Dim RetVal As Boolean
            Try
                RetVal = Me.SkipMissingSetting
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal value As Boolean)
            Try
                Me.SkipMissingSetting = value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property DBFormat() As IdxMem.dbFormat
        Get
            Dim RetVal As IdxMem.dbFormat
            Try
                RetVal = Me.a_DbFormat
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal value As IdxMem.dbFormat)
            Try
                Me.a_DbFormat = value
                ' Every assignment first marks the write options dirty, and only Jet and Mdb reset
                ' the flag. For example, setting TAB leaves _isDirty True, while setting Mdb
                ' leaves it False even if it was True before.
                Me.WriteOptions._isDirty = True
                Select Case value
                    Case IdxMem.dbFormat.Jet
                        Me.WriteOptions._isDirty = False

                    Case IdxMem.dbFormat.Mdb
                        Me.WriteOptions._isDirty = False

                    Case Else

                End Select

            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Reads Engine._connection on every call, so the result is whatever connection object the
    ''' engine holds at that moment; a reference kept by the caller is not updated when a new
    ''' connection object is created.
    ''' </summary>
    Public ReadOnly Property GetOleDBConnection() As OleDbConnection
        Get
            Dim RetVal As OleDbConnection = Nothing
            Try
                RetVal = Me.IM.Engine._connection
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
    End Property


    Public Property PathName() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_PathName
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal Value As String)
            Try
                Me.a_PathName = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Until a file name has been set, the getter returns Nothing rather than an empty string,
    ''' because RetVal is overwritten by the uninitialised field.
    ''' </summary>
    Public Property FileName() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_FileName

            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal Value As String)
            Try
                ' A non-empty value is split into its file part and directory part.
                ' "C:\data\t.tab" gives FileName "t.tab" and PathName "C:\data", while a bare
                ' "t.tab" leaves PathName unchanged because its directory part is empty.
                If Value <> String.Empty Then
                    Me.a_FileName = System.IO.Path.GetFileName(Value)
                    Dim directoryName As String = System.IO.Path.GetDirectoryName(Value)
                    If directoryName <> String.Empty Then
                        Me.a_PathName = directoryName
                    End If
                    ' Setting a file location discards any JET connection string, which mirrors
                    ' what the JETConnectionString setter does to the path and file name.
                    Me.a_JETConnectionString = String.Empty
                Else
                    ' An empty value clears only the file name; PathName keeps its previous value.
                    Me.a_FileName = String.Empty
                End If
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property SQLJoinStmt() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_SQLJoin
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal value As String)
            Try
                Me.a_SQLJoin = value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property SQLSelectKeyWord() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_SQLSelectKeyword
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal value As String)
            Try
                Me.a_SQLSelectKeyword = value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property SQLFollowing() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_SQLFollowing
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal value As String)
            Try
                Me.a_SQLFollowing = value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property TableName() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_TableName
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal Value As String)
            Try
                Me.a_TableName = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property JETConnectionString() As String
        Get
            Dim RetVal As String = String.Empty
            Try
                RetVal = Me.a_JETConnectionString
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal Value As String)
            Try
                Me.a_JETConnectionString = Value
                ' Only a non-empty connection string clears the path and file name; assigning an
                ' empty string leaves them as they were.
                If Value <> String.Empty Then
                    Me.a_PathName = String.Empty
                    Me.a_FileName = String.Empty
                End If
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property UseCompression() As Boolean
        Get
            Dim RetVal As Boolean
            Try
                RetVal = Me.a_UseCompression
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal Value As Boolean)
            Try
                Me.a_UseCompression = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Property UseEncryption() As Boolean
        Get
            Dim RetVal As Boolean
            Try
                RetVal = Me.a_UseEncryption
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
            Return RetVal
        End Get
        Set(ByVal Value As Boolean)
            Try
                Me.a_UseEncryption = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Returns True when the configured table is found. It returns False when access validation
    ''' fails, when the table is absent, or when the format has no check below. An error closes the
    ''' engine connection and is rethrown as InvalidOperationException, unless debugging is enabled,
    ''' in which case it is logged and the current RetVal is returned.
    ''' </summary>
    Public Function TableExists() As Boolean
        Dim RetVal As Boolean
        Dim tablePath As String
        Dim schemaTable As DataTable
        Dim rowIndex As Integer
        Try
            If Not Me.IM.Setup.ValidateAccess(StringLookup.GetString(-101230521), False) Then
                Return False
            End If
            ' The file path is the stored directory, a looked-up separator string and the file
            ' name; with an empty PathName the result starts with the separator.
            tablePath = Me.a_PathName & StringLookup.GetString(-101230494) & Me.a_FileName
            ' And and AndAlso share precedence, so this reads as (not Jet And not MySql) AndAlso
            ' the file exists. For TAB or Mdb an existing file ends the check with True, while Jet
            ' and MySql never take this shortcut.
            If Not Me.IM.DB.a_DbFormat = IdxMem.dbFormat.Jet And Not Me.IM.DB.a_DbFormat = IdxMem.dbFormat.MySql AndAlso My.Computer.FileSystem.FileExists(tablePath) Then
                Return True
            End If
            schemaTable = Nothing
            ' Mdb reaches this point only when its file was not found on disk; Jet always does.
            If Me.IM.DB.a_DbFormat = IdxMem.dbFormat.Mdb Or Me.IM.DB.a_DbFormat = IdxMem.dbFormat.Jet Then
                ' A new connection object is created and opened for each call. It is closed at the
                ' end of the schema scan, or by the catch below when an exception occurs first.
                Me.IM.Setup.Parent.Engine.CreateConnectionObject(False)
                Dim connection As OleDbConnection = Me.IM.Setup.Parent.Engine._connection
                connection.Open()
                ' When a connection string is in use, the schema name is cut out of it between two
                ' marker texts found in the upper-cased string. A marker that is missing or at
                ' position 0 raises an error, and the name starts 8 characters after the first
                ' marker's position.
                If Me.IM.Engine.a_UseConnectionString Then
                    Dim connectionString As String = Me.IM.Engine._connection.ConnectionString
                    Dim schemaName As String = String.Empty
                    Dim tableStart As Integer = connectionString.ToUpper.IndexOf(StringLookup.GetString(-101230566))
                    If tableStart <= 0 Then Throw New InvalidOperationException(StringLookup.GetString(-101230581))
                    Dim idxStart As Integer = connectionString.ToUpper.IndexOf(StringLookup.GetString(-101230389), tableStart)
                    If idxStart <= 0 Then Throw New InvalidOperationException(StringLookup.GetString(-101230397))
                    schemaName = connectionString.Substring(tableStart + 8, idxStart - tableStart - 8).Trim
                    ' The upper-cased schema name is passed as the second restriction, so only
                    ' tables in that schema are returned.
                    schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, schemaName.ToUpper, Nothing, Nothing})
                Else
                    ' Without a connection string, every table visible through the connection is
                    ' listed.
                    schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})
                End If

                ' A row matches when one column equals a looked-up value and the table-name column
                ' equals a_TableName, ignoring case; the first match ends the scan. If a_TableName
                ' is Nothing, ToUpper raises here and control goes to the catch.
                For rowIndex = 0 To schemaTable.Rows.Count - 1
                    If schemaTable.Rows(rowIndex).Item(StringLookup.GetString(-101230421)).ToString = StringLookup.GetString(-101230246) _
                AndAlso Me.IM.DB.a_TableName.ToUpper = schemaTable.Rows(rowIndex).Item(StringLookup.GetString(-101230250)).ToString.ToUpper Then
                        RetVal = True
                        Exit For
                    End If
                Next

                connection.Close()

            ElseIf Me.IM.DB.a_DbFormat = IdxMem.dbFormat.MySql Then

            End If

        Catch tableException As Exception
            ' The connection is closed before the error is reported, so a failed check does not
            ' leave it open.
            If Me.IM.Engine._connection IsNot Nothing Then Me.IM.Engine._connection.Close()
            If Not Me.IM.Debug._debugEnabled Then
                ' Only the message is carried over, so the caller receives neither the original
                ' exception type nor its stack trace.
                Throw New InvalidOperationException(tableException.Message)
            Else
                Utilities.LogException(tableException, String.Empty)
            End If
        End Try
        ' Formats not handled above, including MySql, fall through with RetVal still False.
        Return RetVal
    End Function
End Class
