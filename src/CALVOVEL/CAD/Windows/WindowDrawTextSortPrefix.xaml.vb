' Collects sort prefixes typed one per line and a fuzzy-match flag into SortPrefixSet. The window
' then closes with DialogResult True.
Imports System.Windows
Imports Panuon.UI.Silver

Namespace CALVOVEL.CAD.Windows
Public Class WindowDrawTextSortPrefix
    Private _sortPrefixSet As Sets.SortPrefixSet

    Public Property SortPrefixSet As Sets.SortPrefixSet
        Get
            Return _sortPrefixSet
        End Get
        Set(value As Sets.SortPrefixSet)
            _sortPrefixSet = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        SortPrefixSet = New Sets.SortPrefixSet()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' An unchecked or indeterminate exact-match box counts as fuzzy matching.
        SortPrefixSet.MatchFuzzy = Not _exactMatchCheckBox.IsChecked.GetValueOrDefault()
        ' Semicolons are dropped, lines are split on CR or LF, and blank lines are discarded. "A;"
        ' CR LF "B" gives ["A", "B"]. Surrounding spaces are kept.
        SortPrefixSet.Prefixes = _prefixTextBox.Text.Replace(";", String.Empty).Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).ToList()

        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
End Namespace
