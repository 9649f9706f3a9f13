' Keeps optional Windows Forms progress controls that the caller supplies through the four
' properties, and resets them on request. Each Clear method acts only when both ProgressForm and
' its own control are set. It then calls Application.DoEvents so the reset is painted while the
' caller's work is still running. The checks read this instance's properties, but the writes go
' through Mem.Progress, so the methods rely on Mem.Progress being this same object.
Imports System.Windows.Forms

Public Class a_idxMemProgress

    ''' <summary>
    ''' All four controls start as Nothing, so each Clear method does nothing until ProgressForm and
    ''' its matching control are assigned.
    ''' </summary>
    Protected a_ProgressBar As System.Windows.Forms.ProgressBar = Nothing
    Protected a_ProgressForm As System.Windows.Forms.Form = Nothing
    Protected a_ProgressGroupBox As System.Windows.Forms.GroupBox = Nothing
    Protected a_ProgressLabel As System.Windows.Forms.Label = Nothing
    ''' <summary>
    ''' The parent, through which the Clear methods reach the controls as Mem.Progress.
    ''' </summary>
    Private Mem As IdxMem

    Friend Sub New(ByVal Parent As IdxMem)
        Try
            Mem = Parent
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
            Exit Sub
        End Try
    End Sub
    Public Property ProgressBar() As System.Windows.Forms.ProgressBar
        Get
            Try
                Return (a_ProgressBar)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return (Nothing)
            End Try
        End Get
        Set(ByVal Value As System.Windows.Forms.ProgressBar)
            Try
                Me.a_ProgressBar = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property ProgressForm() As System.Windows.Forms.Form
        Get
            Try
                Return (a_ProgressForm)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return (Nothing)
            End Try
        End Get
        Set(ByVal Value As System.Windows.Forms.Form)
            Try
                Me.a_ProgressForm = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property ProgressGroupBox() As System.Windows.Forms.GroupBox
        Get
            Try
                Return (a_ProgressGroupBox)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return (Nothing)
            End Try
        End Get
        Set(ByVal Value As System.Windows.Forms.GroupBox)
            Try
                Me.a_ProgressGroupBox = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property
    Public Property ProgressLabel() As System.Windows.Forms.Label
        Get
            Try
                Return (Me.a_ProgressLabel)
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
                Return (Nothing)
            End Try
        End Get
        Set(ByVal Value As System.Windows.Forms.Label)
            Try
                Me.a_ProgressLabel = Value
            Catch ex As Exception
                Utilities.LogException(ex, String.Empty)
            End Try
        End Set
    End Property

    Public Sub ClearProgressBar()
        Try
            ' And evaluates both sides, which changes nothing here because both are plain property
            ' reads.
            If Not Me.ProgressForm Is Nothing And Not Me.ProgressBar Is Nothing Then
                ' Setting Value to 0 throws ArgumentOutOfRangeException when the bar's Minimum is
                ' above 0. The catch logs it and the bar keeps its current value.
                Mem.Progress.ProgressBar.Value = 0
                ' DoEvents processes pending window messages so the bar repaints at once; other
                ' queued events may also run before this method returns.
                Application.DoEvents()
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub
    Public Sub ClearProgressLabel()
        Try
            If Not Me.ProgressForm Is Nothing And Not Me.ProgressLabel Is Nothing Then
                ' Only the label text is emptied; the label itself is left in place.
                Mem.Progress.ProgressLabel.Text = String.Empty
                Application.DoEvents()
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub
    Public Sub ClearProgressGroupBox()
        Try
            If Not Me.ProgressForm Is Nothing And Not Me.ProgressGroupBox Is Nothing Then
                ' Only the group box caption is cleared; controls inside the box are not touched.
                Mem.Progress.ProgressGroupBox.Text = String.Empty
                Application.DoEvents()
            End If
        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub
End Class
