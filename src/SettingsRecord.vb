''' <summary>
''' Plain Newtonsoft.Json record of nine strings, each mapped to a one-letter key from "a" to "i" in
''' declaration order.
''' </summary>
Friend NotInheritable Class SettingsRecord

    ''' <summary>
    ''' The JSON key comes from PropertyName, so renaming a property keeps old data readable, while
    ''' changing a key breaks data written with the old key.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="a")>
    Public Property Text1 As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="b")>
    Public Property Text2 As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="c")>
    Public Property ReleaseName As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="d")>
    Public Property Text4 As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="e")>
    Public Property Text5 As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="f")>
    Public Property PortalQuery As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="g")>
    Public Property HelpUrl As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="h")>
    Public Property Text8 As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="i")>
    Public Property Text9 As String

End Class
