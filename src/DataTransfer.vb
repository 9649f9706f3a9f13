Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' Configuração de importação/exportação
''' </summary>
Friend NotInheritable Class DataFileHandler : Implements IDisposable
    ''' <summary>
    ''' Block size is held as an Object with the value 250.
    ''' </summary>
    Private _blockSize As Object = 250
    Friend _connection As OleDb.OleDbConnection
    Private _reader As StreamReader
    Private _writer As StreamWriter

    Friend _rowCount As Integer = 0
    Friend _errorCount As Integer = 0
    Friend _isOpen As Boolean = False
    Friend _hasHeader As Boolean = False
    Friend _idxMem As idxMemObj.IdxMem

    Friend _isDirty As Boolean = False
    Friend _isBusy As Boolean = False
    Friend _isCanceled As Boolean = False
    Friend _isComplete As Boolean = False

    ''' <summary>
    ''' Chr maps codes 252, 251, 250 and 249 through the system ANSI code page. The Char fields
    ''' below are literal characters and do not depend on that code page.
    ''' </summary>
    Friend _delimiterSet As String = Chr(252) & Chr(251) & Chr(250) & Chr(249)

    Friend _umlautChar As Char = "ü"c
    Friend _circumflexChar As Char = "û"c
    Friend _acuteChar As Char = "ú"c
    Friend _graveChar As Char = "ù"c

    Private _sourceText As String = String.Empty
    Private _targetText As String = String.Empty
    Private _command As OleDbCommand
    Private _commandText As String = String.Empty

#Region " Descompressão "

    Friend _fileStream As FileStream = Nothing
    Friend _gzipStream As Compression.GZipStream = Nothing
    Friend _fileReader As StreamReader = Nothing
    Friend _fileWriter As StreamWriter = Nothing

#End Region

#Region " Construtores "

    ''' <summary>
    ''' When Debug.gc is False, the error is stored in Debug.Exception and rethrown as an
    ''' InvalidOperationException carrying only the message. Otherwise it is logged and the object
    ''' is still created.
    ''' </summary>
    Friend Sub New(ByVal owner As idxMemObj.IdxMem)
        Try
            _idxMem = owner
            _command = New OleDbCommand
        Catch ex As Exception
            If Not _idxMem.Debug.gc Then
                _idxMem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else : LogException(ex, String.Empty) : End If
        End Try
    End Sub

#End Region

#Region "IDisposible Members"

    ''' <summary>
    ''' Each resource is disposed once and its field set to Nothing, so a repeat call skips it. Any
    ''' exception is swallowed, so Dispose never throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Me._fileStream IsNot Nothing Then Me._fileStream.Dispose() : Me._fileStream = Nothing
            If Me._command IsNot Nothing Then Me._command.Dispose() : Me._command = Nothing
            If Me._connection IsNot Nothing Then Me._connection.Dispose() : Me._connection = Nothing
            If Me._reader IsNot Nothing Then Me._reader.Dispose() : Me._reader = Nothing
            If Me._writer IsNot Nothing Then Me._writer.Dispose() : Me._writer = Nothing

            If Me._gzipStream IsNot Nothing Then Me._gzipStream.Dispose() : Me._gzipStream = Nothing
            If Me._fileReader IsNot Nothing Then Me._fileReader.Dispose() : Me._fileReader = Nothing
            If Me._fileWriter IsNot Nothing Then Me._fileWriter.Dispose() : Me._fileWriter = Nothing

            ' This runs only if every disposal above succeeded.
            GC.SuppressFinalize(Me)
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class

Friend NotInheritable Class IdxMemHolder
    Private _idxMem As idxMemObj.IdxMem
    ''' <summary>
    ''' ByRef only matters during this call. The reference is copied at that moment, and later
    ''' reassignment of the caller's variable is not seen here.
    ''' </summary>
    Friend Sub New(ByRef owner As idxMemObj.IdxMem)
        Try
            Me._idxMem = owner
        Catch ex As Exception
            LogException(ex, String.Empty)
        End Try
    End Sub

End Class
