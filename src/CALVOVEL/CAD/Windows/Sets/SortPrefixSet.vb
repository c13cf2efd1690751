' Carries prefix-matching options from WindowDrawTextSortPrefix back to its caller.
Namespace CALVOVEL.CAD.Windows.Sets
Public Class SortPrefixSet
    Public Property MatchFuzzy As Boolean
    Public Property Prefixes As List(Of String) = New List(Of String)
End Class
End Namespace
