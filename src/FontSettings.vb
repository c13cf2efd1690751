' Holds font choices deserialized from JSON under one-letter keys and checks that they are
' complete.
Imports Newtonsoft.Json

Friend NotInheritable Class FontSettings
    <JsonProperty(PropertyName:="a")>
    Public Property Enable As Boolean
    <JsonProperty(PropertyName:="b")>
    Public Property SHXFont As String
    <JsonProperty(PropertyName:="c")>
    Public Property BigFont As String
    <JsonProperty(PropertyName:="d")>
    Public Property WindowsFont As String

    Public Sub Validate()
        ' A disabled setting is accepted whatever the names hold.
        If Not Enable Then
            Return
        End If

        If ValueChecks.IsEmpty(SHXFont) OrElse ValueChecks.IsEmpty(BigFont) OrElse ValueChecks.IsEmpty(WindowsFont) Then
            ' A single exception names all three fields, joined with pipes, rather than only the
            ' one that failed.
            Throw New FileMissingException("SHXFont|BigFont|WindowsFont")
        End If
    End Sub
End Class
