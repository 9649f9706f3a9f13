Public Class TableTests
    <Fact>
    Public Sub DefinesATable()
        Dim t As New IdxMem
        t.Setup(0) = "Name"
        t.Setup(1) = "Age"
        Assert.True(t.Setup.Close())
        Assert.Equal(2, t.Setup.CurrentTable._primarySet.Count)
    End Sub
End Class
