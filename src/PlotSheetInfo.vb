' Holds one drawing sheet's plot settings. Json.NET writes the public properties under one-letter
' names, such as "a" for DrawNo, so renaming a property leaves its JSON form unchanged.
Imports CALVOVEL.Common.Contracts.CAD

Friend NotInheritable Class PlotSheetInfo

    ''' <summary>
    ''' These private fields have no JsonProperty attribute, so the area sections and shown flag
    ''' stay out of the JSON and reach the object only through their setters.
    ''' </summary>
    Private m_areaSections As List(Of PlotAreaSection)
    Private m_shown As Boolean

    '序号
    <Newtonsoft.Json.JsonProperty("l")>
    Public Property Index As Integer
    '图号
    <Newtonsoft.Json.JsonProperty("a")>
    Public Property DrawNo As String
    '图名
    <Newtonsoft.Json.JsonProperty("b")>
    Public Property DrawTitle As String
    '图例比例
    <Newtonsoft.Json.JsonProperty("c")>
    Public Property ActualScale As Double
    '打印比例
    <Newtonsoft.Json.JsonProperty("d")>
    Public Property PrintScale As Double
    '是否显示图框内字符
    <Newtonsoft.Json.JsonProperty("e")>
    Public Property ShowFrameShowText As String

    Public Sub SetAreaSections(sections As List(Of PlotAreaSection))
        m_areaSections = sections
    End Sub
    Public Function GetAreaSections() As List(Of PlotAreaSection)
        Return m_areaSections
    End Function
    Public Sub SetShown(shown As Boolean)
        m_shown = shown
    End Sub
    Public Function IsShown() As Boolean
        Return m_shown
    End Function
End Class
