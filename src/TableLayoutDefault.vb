Partial Friend NotInheritable Class TableLayout
    ''' <summary>
    ''' All four flags False; Json.NET builds a saved layout through this and sets the keys a to d.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
