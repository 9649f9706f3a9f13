' Shows a standard message box whose owner is a throwaway 1x1 form. The form is shown, focused and
' made top-most first, then disposed once the box closes. Both shorter overloads call the
' three-argument Show.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Public NotInheritable Class MyMsgBox
    Private Sub New()
    End Sub
    Public Shared Function Show(ByVal message As String) As DialogResult
        Return MyMsgBox.Show(message, Nothing, MessageBoxButtons.OK)
    End Function
    Public Shared Function Show(ByVal message As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Return MyMsgBox.Show(message, String.Empty, buttons)
    End Function
    Public Shared Function Show(ByVal message As String, ByVal title As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Dim f As New Form
        f.Size = New Size(1, 1)
        f.StartPosition = FormStartPosition.Manual
        Dim Rect As Rectangle = SystemInformation.VirtualScreen
        f.Location = New Point(Rect.Bottom + 10, Rect.Right + 10)
        f.Show()
        f.Focus()
        f.BringToFront()
        f.TopMost = True

        ' The one-argument overload passes Nothing and the two-argument overload passes an empty
        ' string, so both end up titled "Msg".
        If String.IsNullOrEmpty(title) Then title = "Msg"
        Dim result As DialogResult = MessageBox.Show(f, message, title, buttons)
        f.Dispose()
        Return result
    End Function
End Class
