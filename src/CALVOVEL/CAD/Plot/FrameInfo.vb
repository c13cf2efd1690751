' Holds one drawing frame's title-block fields and plot settings. Newtonsoft.Json saves them under
' single-letter keys, while identity and runtime geometry are marked JsonIgnore and are not
' stored. Width and Height come from the corrected runtime frame's base rectangle divided by
' ActualScale. Setting ActualScale raises PropertyChanged for both. Assigning
' RuntimeFrameCorrected raises nothing, so callers must call NotifyPropertyChanged afterwards for
' bound views to refresh.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports CyvoVel.Geometry
Imports CALVOVEL.Common.Contracts.CAD

Namespace CALVOVEL.CAD.Plot
Public Class FrameInfo
    Implements INotifyPropertyChanged, ITitleBlock
    ''' <summary>
    ''' Id is not serialized, so each instance, including a deserialized one, gets a new GUID here.
    ''' The two title fields start as empty strings rather than Nothing.
    ''' </summary>
    Public Sub New()
        Id = Guid.NewGuid().ToString()
        DrawNo = String.Empty
        DrawTitle = String.Empty
    End Sub

    Private _actualScale As Double
    Private _showFrameShowText As String
    Private _drawNo As String
    Private _drawTitle As String
    Private _printScale As Double
    Private _remark As String
    ''' <summary>
    ''' Starts as an empty list, but the setter accepts any list, including Nothing.
    ''' </summary>
    Private _plotDataList As List(Of PlotAreaSection) = New List(Of PlotAreaSection)
    Private _rotate As Boolean
    Private _layoutName As String
    Private _index As Integer
    Private _runtimeFrameIndex As Integer
    Private _id As String
    Private _runtimeFrameCorrected As RuntimeFrameW2d
    Private _runtimeFrame As RuntimeFrameW2d
    Private _plotStyle As String
    Private _matUcs As Transform2D
    <JsonProperty("a")>
    Public Property DrawNo As String Implements ITitleBlock.DrawNo
        Get
            Return _drawNo
        End Get
        Set(value As String)
            _drawNo = value
        End Set
    End Property
    <JsonProperty("b")>
    Public Property DrawTitle As String Implements ITitleBlock.DrawTitle
        Get
            Return _drawTitle
        End Get
        Set(value As String)
            _drawTitle = value
        End Set
    End Property
    <JsonProperty("c")>
    Public Property ActualScale As Double
        Get
            Return _actualScale
        End Get
        Set(value As Double)
            _actualScale = value
            ' Width and Height are both divided by ActualScale, so bindings must re-read them
            ' whenever the scale changes.
            OnPropertyChanged("Width")
            OnPropertyChanged("Height")
        End Set
    End Property
    <JsonProperty("d")>
    Public Property PrintScale As Double
        Get
            Return _printScale
        End Get
        Set(value As Double)
            _printScale = value
        End Set
    End Property
    <JsonProperty("e")>
    Public Property ShowFrameShowText As String
        Get
            Return _showFrameShowText
        End Get
        Set(value As String)
            _showFrameShowText = value
            OnPropertyChanged("ShowFrameText")
        End Set
    End Property
    <JsonProperty("f")>
    Public Property Remark As String
        Get
            Return _remark
        End Get
        Set(value As String)
            _remark = value
        End Set
    End Property
    <JsonProperty("h")>
    Public Property PlotDataList As List(Of PlotAreaSection)
        Get
            Return _plotDataList
        End Get
        Set(value As List(Of PlotAreaSection))
            _plotDataList = value
        End Set
    End Property
    <JsonProperty("i")>
    Public Property Rotate As Boolean
        Get
            Return _rotate
        End Get
        Set(value As Boolean)
            _rotate = value
        End Set
    End Property
    <JsonProperty("j")>
    Public Property LayoutName As String
        Get
            Return _layoutName
        End Get
        Set(value As String)
            _layoutName = value
        End Set
    End Property
    <JsonProperty("l")>
    Public Property Index As Integer
        Get
            Return _index
        End Get
        Set(value As Integer)
            _index = value
        End Set
    End Property
    <JsonIgnore>
    Public Property RuntimeFrameIndex As Integer
        Get
            Return _runtimeFrameIndex
        End Get
        Set(value As Integer)
            _runtimeFrameIndex = value
        End Set
    End Property
    <JsonIgnore>
    Public Property Id As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property
    <JsonIgnore>
    Public Property RuntimeFrameCorrected As RuntimeFrameW2d
        Get
            Return _runtimeFrameCorrected
        End Get
        Set(value As RuntimeFrameW2d)
            _runtimeFrameCorrected = value
        End Set
    End Property
    <JsonIgnore>
    Public Property RuntimeFrame As RuntimeFrameW2d
        Get
            Return _runtimeFrame
        End Get
        Set(value As RuntimeFrameW2d)
            _runtimeFrame = value
        End Set
    End Property
    <JsonIgnore>
    Public ReadOnly Property FrameWidth As Double
        Get
            ' With no corrected frame the width is 0, which makes Width and ActualSize report
            ' nothing.
            If RuntimeFrameCorrected IsNot Nothing Then
                Return RuntimeFrameCorrected.GetBaseRectangle().Width
            Else
                Return 0
            End If
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property FrameHeight As Double
        Get
            If RuntimeFrameCorrected IsNot Nothing Then
                Return RuntimeFrameCorrected.GetBaseRectangle().Height
            Else
                Return 0
            End If
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property Reliability As Integer
        Get
            ' If RuntimeFrame or its largest tag is Nothing, the null-conditional chain yields
            ' Nothing and If() falls back to 0.
            Return If(RuntimeFrame?.GetLargestTag()?.GetTagPriority(), 0)
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property Width As Double
        Get
            ' The guard avoids dividing by zero or by a negative scale. For example, FrameWidth
            ' 84100 with ActualScale 100 gives Width 841.
            If ActualScale <= 0 Then Return 0
            Return FrameWidth / ActualScale
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property Height As Double
        Get
            If ActualScale <= 0 Then Return 0
            Return FrameHeight / ActualScale
        End Get
    End Property
    <JsonIgnore>
    Public Property PlotStyle As String
        Get
            Return _plotStyle
        End Get
        Set(value As String)
            _plotStyle = value
        End Set
    End Property

    <JsonIgnore>
    Public ReadOnly Property ActualSize As String
        Get
            ' A product of zero or less means a dimension is missing or the scale is unusable.
            ' Height comes first, so Height 594 and Width 841 give "594X841".
            If Height * Width <= 0 Then Return String.Empty
            Return String.Format("{0}X{1}", Height, Width)
        End Get
    End Property

    <JsonIgnore>
    Public Property MatUCS As Transform2D
        Get
            Return _matUcs
        End Get
        Set(value As Transform2D)
            _matUcs = value
        End Set
    End Property

    ' Create the OnPropertyChanged method to raise the event
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Lets callers refresh Width and Height after changing the runtime frame or other values whose
    ''' setters raise no notification.
    ''' </summary>
    Public Sub NotifyPropertyChanged()
        OnPropertyChanged("Width")
        OnPropertyChanged("Height")
    End Sub
End Class
End Namespace
