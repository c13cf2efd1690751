' Data holder pairing a layout name with a BlockConverter instance.
Namespace CALVOVEL.CAD.Plot
    Public Class FrameAnalyzeRuntimeInfo
        Public Property LayoutName As String
        Public Property ShapeCollector As BlockConverter
    End Class
End Namespace
