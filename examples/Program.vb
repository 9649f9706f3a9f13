Imports System.Windows.Forms

''' <summary>
''' A table of four fields and a few records, sorted by name and shown in a ListView.
''' </summary>
Module Program
    Sub Main()
        Dim table As New IdxMem
        table.Setup(0) = "Name"
        table.Setup(1) = "City"
        table.Setup(2) = "Age"
        table.Setup(3) = "Joined"
        table.Setup.Close()
        table.Setup.SetFieldType(2) = IdxMem.DataType.Numeric
        ' Each row holds four values separated by "|", one per field in setup order, so
        ' "Rita|Porto|34|2021-05-02" fills Name, City, Age and Joined.
        For Each row In {"Rita|Porto|34|2021-05-02", "Ana|Lisboa|28|2019-11-20", "Luis|Faro|45|2023-01-09", "Carla|Braga|39|2020-07-15"}
            ' Data.Add appends a record filled with defaults and moves Index to it, so the field
            ' writes below go into that new record.
            table.Data.Add()
            Dim values = row.Split("|"c)
            For field = 0 To 3
                table(field) = values(field)
            Next
        Next
        table.Sort.Initialize()
        table.Sort.Add(0, 20)
        table.Sort.Sort()

        Dim form As New Form With {.Text = "idxMemObj example", .Width = 480, .Height = 240}
        Dim view As New ListView With {.Dock = DockStyle.Fill}
        form.Controls.Add(view)
        ' Attaching the view also lets Data.Clear empty it, since Clear skips the list view while
        ' MyListview is Nothing.
        table.ListView.MyListview = view
        table.ListView.Load()
        Application.Run(form)
    End Sub
End Module
