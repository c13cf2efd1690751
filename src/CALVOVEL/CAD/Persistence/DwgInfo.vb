Imports Newtonsoft.Json
Imports System.ComponentModel
Imports CALVOVEL.CAD.Plot

Namespace CALVOVEL.CAD.Persistence
    ''' <summary>
    ''' One drawing in the print batch. Only the properties with a lettered JsonProperty are saved;
    ''' those marked JsonIgnore are runtime state that is rebuilt on each run.
    ''' </summary>
    Public Class DwgInfo
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("a")>
        Public Property Index As Integer
            Get
                Return _index
            End Get
            Set(value As Integer)
                _index = value
                ' Index and Status raise PropertyChanged so bound views update; FileName, FilePath
                ' and IsPlotted are auto properties and raise nothing when set.
                OnPropertyChanged("Index")
            End Set
        End Property
        Private _index As Integer
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("b")>
        Public Property FileName As String
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("c")>
        Public Property FilePath As String
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("d")>
        Public Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                _status = value
                OnPropertyChanged("Status")
            End Set
        End Property
        Private _status As String
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("e")>
        Public Property IsPlotted As Boolean
        <JsonIgnore>
        Public Property FrameInfos As New List(Of FrameInfo)
        <JsonIgnore>
        Public ReadOnly Property TotalFrameCount As Integer
            Get
                ' FrameInfos has a public setter and may be set to Nothing; the count is then 0
                ' instead of throwing.
                Return If(FrameInfos Is Nothing, 0, FrameInfos.Count)
            End Get
        End Property
        <JsonIgnore>
        Public Property PlotFrameCount As Integer
        <JsonIgnore>
        Public Property IsTemplate As Boolean

        <JsonIgnore>
        Public ReadOnly Property OutputCountMsg As String
            Get
                ' Example: 3 plotted of 5 found frames gives "打印3图框/识别5图框".
                Return String.Format("打印{0}图框/识别{1}图框", PlotFrameCount, TotalFrameCount)
            End Get
        End Property

        <JsonIgnore>
        Public Property FrameAnalyzeRuntimeInfos As New List(Of FrameAnalyzeRuntimeInfo)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        End Sub

        ''' <summary>
        ''' OutputCountMsg is computed and has no setter to raise its own change, so call Refresh
        ''' after changing PlotFrameCount or FrameInfos.
        ''' </summary>
        Public Sub Refresh()
            OnPropertyChanged("Status")
            OnPropertyChanged("OutputCountMsg")
        End Sub

        Public Sub Reset()
            Try
                IsPlotted = False
                If FrameInfos IsNot Nothing Then FrameInfos.Clear()
                PlotFrameCount = 0
                Status = "未解析"
                Refresh()
            Catch ex As Exception
                ' Errors are logged, not rethrown; a failure partway leaves the earlier fields
                ' already reset.
                PlotPresentation.AppState.GetLogger().Error(ex, 0)
            End Try
        End Sub
    End Class
End Namespace
