Imports System.Windows.Forms

Public Class ExampleTests
    <Fact>
    Public Sub ExampleShowsItsSortedRecords()
        Dim shown As String = Nothing
        ' Every 200 ms the Forms timer looks for the example's window by its title; once it is
        ' found, the timer stores the ListView item texts joined by commas, stops itself and
        ' closes the form.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "idxMemObj example")
                                   If form Is Nothing Then Exit Sub
                                   Dim view = form.Controls.OfType(Of ListView).Single
                                   shown = String.Join(",", view.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                                   timer.Stop()
                                   form.Close()
                               End Sub
        timer.Start()
        Reflection.Assembly.Load("Example").GetType("Example.Program").GetMethod("Main").Invoke(Nothing, Nothing)
        ' The four names are expected in sorted order, which is how the example's list shows them.
        Assert.Equal("Ana,Carla,Luis,Rita", shown)
    End Sub
End Class
