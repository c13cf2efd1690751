' Gathers shared settings: the embedded page-data field name and key, the default font, creator
' and producer strings, and the names of configuration keys. It also defines the JSON contracts
' for exchanged messages, drawing-title reanalysis, plot parameters and plot-area results. Every
' contract property carries a short letter name through JsonProperty. A VB property can therefore
' be renamed freely, but changing a letter breaks reading of data already serialized.
Imports CALVOVEL.CAD.Extension
Imports Newtonsoft.Json
Imports System.Security.Cryptography

Namespace CALVOVEL.Common.Contracts

    Public Class Constants
        Public Const EmbedPageDataFiledName As String = "ZTStudio_PageData"
        Public Const PageDataJsonEncryptKey As String = "<PAGE_DATA_ENCRYPT_KEY>"

        ''' <summary>
        ''' FontSize and FontFamily are mutable shared fields, not constants, so any code can change
        ''' the default font seen by later readers.
        ''' </summary>
        Public Shared FontSize As Integer = 14
        Public Shared FontFamily As String = "宋体"

        Public Shared ReadOnly Property GetCreator As String
            Get
                Return "示例软件"
            End Get
        End Property

        Public Shared ReadOnly Property GetProducer As String
            Get
                Return "示例软件"
            End Get
        End Property

        Friend Shared ProductName As String = "CADDATA"
        ''' <summary>
        ''' Derived from ProductInfo.ProductName, not from the ProductName field above; e.g. "Abc"
        ''' yields "ABC_DATA", upper-cased with the current culture.
        ''' </summary>
        Friend Shared ProductId As String = ProductInfo.ProductName.ToUpper() & "_DATA"

        Public Shared ConfigKeys As New List(Of String)

        Public Shared BuyUrl As String = "buyUrl"
        Public Shared HomeUrl As String = "homeUrl"
        Public Shared Notice As String = "notice"
        Public Shared ServerQQ As String = "ServerQQ"
        Public Shared ServerQQGroup As String = "ServerQQGroup"

        Public Shared UserExpiredDays As String = "UserExpiredDays"
        Public Shared QQGroupIdKey As String = "QQGroupIdKey"

        Public Shared ExpiredOpenUrl As String = "ExpiredOpenUrl"
        Public Shared DefriendOpenUrl As String = "DefriendOpenUrl"

        Public Shared DocumentUrl As String = "DocumentUrl"

        Public Shared QQMonitorList As String = "QQMonitorList"

        ''' <summary>
        ''' Shared field initializers run before this body, so each key field already holds its
        ''' string when added. ConfigKeys ends up with ten names, and QQMonitorList is not among
        ''' them, so code walking ConfigKeys never sees it.
        ''' </summary>
        Shared Sub New()
            ConfigKeys.AddRange({BuyUrl, HomeUrl, Notice, ServerQQ, ServerQQGroup,
                                UserExpiredDays, QQGroupIdKey, DefriendOpenUrl, ExpiredOpenUrl, DocumentUrl})
        End Sub

    End Class

End Namespace

Namespace CALVOVEL.Common.Contracts.Interaction

    ''' <summary>
    ''' Envelope for an exchanged message: text, command number, success flag and version.
    ''' </summary>
    Public Class ExchangeInfo
        <JsonProperty("a")>
        Public Property Message As String
        <JsonProperty("b")>
        Public Property Cmd As Int32
        <JsonProperty("c")>
        Public Property Success As Boolean
        <JsonProperty("d")>
        Public Property Version As System.Version
    End Class
    Public Class ExchangeData(Of T)
        Inherits ExchangeInfo
        ''' <summary>
        ''' Named "a1" because the inherited Message already uses "a", and Newtonsoft rejects two
        ''' members with the same JSON name in one type.
        ''' </summary>
        <JsonProperty("a1")>
        Public Property Data As T
    End Class

End Namespace

Namespace CALVOVEL.Common.Contracts.CAD

    Public Class CalcFrameProgressInfo
        <JsonProperty("a")>
        Public Property Data As Byte()
        <JsonProperty("b")>
        Public Property Progress As Double
    End Class

    ''' <summary>
    ''' 标题重新分析
    ''' </summary>
    Public Class DrawNoTitleReAnalyzeInfo
        <JsonProperty("a")>
        Public Property ShapeCollectorBuff As Byte()
        <JsonProperty("b")>
        Public Property DwgInfoType As Enums.DwgInfoType
        <JsonProperty("c")>
        Public Property Rect As RectD
        <JsonProperty("d")>
        Public Property LayerRegex As String
        <JsonProperty("e")>
        Public Property ContentRegex As String

    End Class

    ''' <summary>
    ''' 算量数据
    ''' </summary>
    Public Class PlotAreaCalcInfo

        ''' <summary>
        ''' Carries the computed plot areas together with the version that produced them.
        ''' </summary>
        <JsonProperty("a")>
        Public Property Items As List(Of PlotAreaInfo)

        <JsonProperty("b")>
        Public Property Version As System.Version

    End Class

    Public Class AutoScalePrintSet
        ''' <summary>
        ''' 是否自动打印
        ''' </summary>
        <JsonProperty("a")>
        Public Property Enable As Boolean
        <JsonProperty("b")>
        Public Property Width As Double
        <JsonProperty("c")>
        Public Property Height As Double
        <JsonProperty("d")>
        Public Property StandardFrameText As String
    End Class

    Public Class PlotParameterSet
        <JsonProperty("a")>
        Public Property DwgFilePath As String
        <JsonProperty("b")>
        Public Property AutoScalePrintSet As AutoScalePrintSet
        <JsonProperty("c")>
        Public Property SaveFileName As String
        <JsonProperty("d")>
        Public Property EnlargePrint As Boolean
        <JsonProperty("e")>
        Public Property SaveAsFrame As Boolean
    End Class
    Public Class PlotAreaInfo
        ''' <summary>
        ''' The letters skip "a" and "e"; stored data depends on these exact names.
        ''' </summary>
        <JsonProperty("b")>
        Public Property Index As Integer
        <JsonProperty("c")>
        Public Property Rect As RectD = New RectD(0, 0, 0, 0)
        <JsonProperty("d")>
        Public Property ActualScale As Double
        <JsonProperty("f")>
        Public Property PrintScale As Double
        <JsonProperty("g")>
        Public Property Rotate As Boolean
        ''' <summary>
        ''' Rect and PlotAreaSections start non-null so a new instance can be filled without null
        ''' checks, though JSON holding null can still replace them.
        ''' </summary>
        <JsonProperty("h")>
        Public Property PlotAreaSections As List(Of PlotAreaSection) = New List(Of PlotAreaSection)
    End Class
    Public Class PlotAreaSection

        <JsonProperty("a")>
        Public Property Rect As RectD = New RectD(0, 0, 0, 0)
        <JsonProperty("b")>
        Public Property PltBuff As Byte() = {}
    End Class

End Namespace
