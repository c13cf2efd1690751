' Scale settings for JSON, which Json.NET reads and writes under the short keys "a" for Enable and
' "b" for Scale.
Imports Newtonsoft.Json

Friend NotInheritable Class ScaleOptions
    <JsonProperty("a")>
    Public Property Enable As Boolean

    <JsonProperty("b")>
    Public Property Scale As Double
End Class
