Public Class LoggerTests
    <Fact>
    Public Sub PlaceholderFromId()
        Assert.Equal("1600718491", StringTable.ati(1600718491))
    End Sub
End Class
