' Windows Forms tests share Application.OpenForms, so the test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tables the tests share: a fruit table of a dozen records, some names repeated.
''' </summary>
Friend Module TestTables
    Friend Function Fruit() As IdxMem
        Dim t As New IdxMem
        t.Setup(0) = "Name" : t.Setup(1) = "Qty" : t.Setup(2) = "Price" : t.Setup(3) = "When"
        t.Setup.Close()
        t.Setup.SetFieldType(1) = IdxMem.DataType.Numeric
        t.Setup.SetFieldType(2) = IdxMem.DataType.Double_
        t.Setup.SetFieldType(3) = IdxMem.DataType.DateTime
        AddRows(t, "pear|12|1.5|2024-03-01 13:05", "apple|3|10.25|2024-03-01 09:30", "Fig|7|2|2023-12-31 23:59",
                "apple|1|0.5|2024-03-01 13:01", "kiwi|40|3.75|2024-01-15", "banana|3|1.5|2024-02-01",
                "Apple|9|7|2022-05-05", "date|100|12|2024-03-01 01:00", "fig|2|2.5|2021-01-01",
                "cherry|55|0.99|2024-06-30", "grape|3|4|2020-02-29", "lemon|8|1.25|2024-03-01 12:00")
        Return t
    End Function

    ''' <summary>
    ''' Adds one record a row, its field values separated by "|".
    ''' </summary>
    Friend Sub AddRows(ByVal t As IdxMem, ParamArray rows As String())
        For Each row In rows
            t.Data.Add()
            Dim values = row.Split("|"c)
            For f = 0 To values.Length - 1
                t(f) = values(f)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The values of one field, record by record.
    ''' </summary>
    Friend Function Column(ByVal t As IdxMem, ByVal field As Integer) As String
        Dim values As New List(Of String)
        For i = 0 To t.Count - 1
            t.Index = i
            values.Add(t(field))
        Next
        Return String.Join(",", values)
    End Function
End Module
