Public Class FontReplacementTests
    <Fact>
    Public Sub LabelWithNoMissingFontAndNoReplacementGivesText()
        Assert.Equal(String.Empty, New DisplayLabel().ToString())
    End Sub
End Class
