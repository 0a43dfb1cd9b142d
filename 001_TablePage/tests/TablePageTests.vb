Public Class TablePageTests
    <Fact>
    Public Sub ConvertsBetweenMillimetresAndPrintUnits()
        Assert.Equal(827, TablePage.MM2PX(210))
        Assert.Equal(210, TablePage.PX2MM(827))
    End Sub
End Class
