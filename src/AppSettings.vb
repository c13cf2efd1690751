''' <summary>
''' The link to the companion server (filled in by the server-link work).
''' </summary>
Friend Class AppSettings
    Public Sub New()
    End Sub
End Class
