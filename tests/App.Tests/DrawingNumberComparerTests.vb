Imports CALVOVEL.Common.Contracts.CAD.Enums

Public Class DrawingNumberComparerTests
    Private Class Sheet
        Implements ITitleBlock
        Public Property DrawTitle As String Implements ITitleBlock.DrawTitle
        Public Property DrawNo As String Implements ITitleBlock.DrawNo
    End Class

    <Fact>
    Public Sub SortsByTheNumbersInTheTextThenByText()
        Dim numbers = {"A-10", "A-2", "三-1", "A-1B", "A-1A"}
        ' Titles run T5 down to T1 against the numbers' input order, so sorting by title has to
        ' undo the number order instead of matching it by chance.
        Dim sheets = numbers.Select(Function(n, i) New Sheet With {.DrawNo = n, .DrawTitle = "T" & (numbers.Length - i)}).ToList()
        sheets.Sort(New DrawingNumberComparer(Of Sheet)(DwgInfoType.DrawNo))
        ' Numbers decide first (1, 1, 2, 3, 10, with 三 read as a numeral), and the tie between
        ' A-1A and A-1B falls to the text; a plain string sort would put A-10 before A-2.
        Assert.Equal({"A-1A", "A-1B", "A-2", "三-1", "A-10"}, sheets.Select(Function(s) s.DrawNo).ToArray())
        sheets.Sort(New DrawingNumberComparer(Of Sheet)(DwgInfoType.DrawTitle))
        Assert.Equal({"T1", "T2", "T3", "T4", "T5"}, sheets.Select(Function(s) s.DrawTitle).ToArray())
    End Sub

    <Theory>
    <InlineData("Ａ-９", "Ａ-１０")>
    <InlineData("图9", "图纸10")>
    Public Sub ReadsFullWidthDigitsAndLeavesOtherChineseCharactersText(first As String, second As String)
        Dim comparer As New DrawingNumberComparer(Of Sheet)(DwgInfoType.DrawNo)
        ' Both orders are checked, so the comparer must be antisymmetric; in the second case 9
        ' against 10 decides, even though the text around the numbers differs.
        Assert.True(comparer.Compare(New Sheet With {.DrawNo = first}, New Sheet With {.DrawNo = second}) < 0)
        Assert.True(comparer.Compare(New Sheet With {.DrawNo = second}, New Sheet With {.DrawNo = first}) > 0)
    End Sub
End Class
