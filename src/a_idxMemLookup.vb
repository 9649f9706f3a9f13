' Passes lookup requests on to Mem.Engine: the synchronous ones through Lookup and LookupMultiKey,
' the asynchronous ones through AsyncLookup and AsyncLookupMultiKey. Each lookup first asks
' Mem.Setup.ValidateAccess and returns False when refused. It then sets the engine's mode flag for
' that call: MultiKeyLookup for the synchronous pair, LookupMultiKeyFlag for the asynchronous
' pair. Initialize zeroes Engine.LookupFieldCount, which only the single-key synchronous overloads
' also reset. AsyncInitialize zeroes Engine.AsyncIndexDeep. Every lookup handles exceptions the
' same way, keyed on Mem.Debug._debugEnabled.
Option Strict On
Public Class a_idxMemLookup
    Private Mem As IdxMem
    Public LookupSet As a_idxMemSet
    Friend InternalSet As a_idxMemSet
    ''' <summary>
    ''' The data type of each lookup field, copied from the sort fields by Sort.SetLookup.
    ''' </summary>
    Friend SpecialKeyLookup As a_idxMemSet
    ''' <summary>
    ''' Cleared by SetClean; nothing in this class sets it True.
    ''' </summary>
    Public IsDirty As Boolean = False

    Friend Sub New(ByVal Parent As IdxMem)
        Try
            Mem = Parent
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Any exception here is discarded without logging, unlike in the other members.
    ''' </summary>
    Public Sub SetClean()
        Try
            Me.IsDirty = False
        Catch ex As Exception
        End Try
    End Sub
    Public Function Lookup(ByVal MainTable As IdxMem) As Boolean

        Try
            If Mem.Setup.ValidateAccess("Lookup", False) = False Then Return False
            ' Both engine settings are reset on every call, so the mode and field count left by an
            ' earlier multi-key call do not apply here.
            Mem.Engine.MultiKeyLookup = False
            Mem.Engine.LookupFieldCount = 0
            Return Mem.Engine.Lookup(MainTable)
        Catch ex As Exception
            ' When Debug._debugEnabled is False, the exception is kept in Debug.Exception and
            ' rethrown with only its message. When it is True, the exception is logged and False
            ' is returned.
            If Not Mem.Debug._debugEnabled Then
                Mem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End If
        End Try

    End Function
    Public Function Lookup(ByVal LookupString As String) As Boolean
        Try

            If Mem.Setup.ValidateAccess("Lookup", False) = False Then Return False
            Mem.Engine.MultiKeyLookup = False
            Mem.Engine.LookupFieldCount = 0
            ' The engine is called only when DataHolder has records; otherwise the function value
            ' stays at its default, False.
            If Mem.DataHolder.Count > 0 Then
                Lookup = Mem.Engine.Lookup(LookupString)
            End If
            ' Checked after the engine call, so a True from the engine becomes False whenever
            ' Mem.CurrentIndex is -1.
            If Mem.CurrentIndex = -1 Then Lookup = False
        Catch ex As Exception
            If Not Mem.Debug._debugEnabled Then
                Mem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End If
        End Try

    End Function
    Public Function AsyncLookup(ByVal LookupString As String) As Boolean
        Try
            If Mem.Setup.ValidateAccess("AsyncLookup", False) = False Then Return False
            ' Uses LookupMultiKeyFlag rather than MultiKeyLookup and leaves LookupFieldCount
            ' alone. The result becomes False when Mem.AsyncIndex is -1 afterwards.
            Mem.Engine.LookupMultiKeyFlag = False
            AsyncLookup = Mem.Engine.AsyncLookup(LookupString)
            If Mem.AsyncIndex = -1 Then AsyncLookup = False
        Catch ex As Exception
            If Not Mem.Debug._debugEnabled Then
                Mem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End If
        End Try

    End Function
    Public Function LookupMultiKey(ByVal MainTable As IdxMem) As Boolean
        Try
            If Mem.Setup.ValidateAccess("LookupMultiKey", False) = False Then Return False
            ' Unlike Lookup, this does not reset LookupFieldCount; Initialize zeroes it.
            Mem.Engine.MultiKeyLookup = True
            Return Mem.Engine.Lookup(MainTable)
        Catch ex As Exception
            If Not Mem.Debug._debugEnabled Then
                Mem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End If
        End Try


    End Function
    Public Sub Initialize()
        Try
            Mem.Engine.LookupFieldCount = 0
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub
    Public Sub AsyncInitialize()
        Try
            Mem.Engine.AsyncIndexDeep = 0
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub
    Public Function LookupMultiKey(ByVal LookupString As String) As Boolean
        Try
            If Mem.Setup.ValidateAccess("LookupMultiKey", False) = False Then Return False
            Mem.Engine.MultiKeyLookup = True
            ' Unlike Lookup(String), there is no DataHolder.Count check and no CurrentIndex check;
            ' the engine's result is returned as it is.
            Return Mem.Engine.Lookup(LookupString)
        Catch ex As Exception
            If Not Mem.Debug._debugEnabled Then
                Mem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End If
        End Try

    End Function
    Public Function AsyncLookupMultiKey(ByVal LookupString As String) As Boolean
        Try
            ' Access is checked under the name LookupMultiKey, the same as the synchronous call.
            ' AsyncIndex is not checked afterwards, unlike in AsyncLookup.
            If Mem.Setup.ValidateAccess("LookupMultiKey", False) = False Then Return False
            Mem.Engine.LookupMultiKeyFlag = True
            Return Mem.Engine.AsyncLookup(LookupString)
        Catch ex As Exception
            If Not Mem.Debug._debugEnabled Then
                Mem.Debug.Exception = ex
                Throw New InvalidOperationException(ex.Message)
            Else
                Utilities.LogException(ex, String.Empty)
                Return (False)
            End If
        End Try

    End Function


End Class
