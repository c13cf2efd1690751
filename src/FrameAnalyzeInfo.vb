' Byte payload and a flag, serialized to JSON under the names "a" and "b".
Imports Newtonsoft.Json

Public Class FrameAnalyzeInfo

    <JsonProperty("a")>
    Public Property Data As Byte()

    <JsonProperty("b")>
    Public Property FrameImportant As Boolean

End Class
