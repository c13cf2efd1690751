' Record serialized by Newtonsoft.Json under the keys a to f, so renaming a property leaves the
' JSON unchanged, while changing a key breaks reading earlier output.
Imports Newtonsoft.Json

Friend NotInheritable Class RecordDto

    <JsonProperty(PropertyName:="a")>
    Public Property Source As ExportSource

    <JsonProperty(PropertyName:="b")>
    Public Property Timestamp As DateTime

    <JsonProperty(PropertyName:="c")>
    Public Property Width As Integer

    <JsonProperty(PropertyName:="d")>
    Public Property Height As Integer

    <JsonProperty(PropertyName:="e")>
    Public Property IsEnabled As Boolean

    <JsonProperty(PropertyName:="f")>
    Public Property Label As String
End Class
