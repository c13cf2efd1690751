''' <summary>
''' The product's string table is hidden from this source. A lookup answers with a placeholder
''' made from the id alone (its decimal text); it never holds or recovers the real text.
''' </summary>
Friend NotInheritable Class StringTable
    Public Shared Function GetString(ByVal id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
