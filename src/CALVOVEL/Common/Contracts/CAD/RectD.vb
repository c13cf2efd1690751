' Holds a rectangle of doubles given by origin and size, serialized with one-letter JSON names to
' keep payloads short.
Imports Newtonsoft.Json

Namespace CALVOVEL.Common.Contracts.CAD


    Public Class RectD
        Sub New(ByVal x As Double, y As Double, width As Double, height As Double)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub
        <JsonProperty("a")>
        Public Property X As Double
        <JsonProperty("b")>
        Public Property Y As Double
        <JsonProperty("c")>
        Public Property Width As Double
        <JsonProperty("d")>
        Public Property Height As Double

        Public Overrides Function ToString() As String
            ' Produces "[x,y,width,height]", e.g. RectD(1, 2, 3, 4) gives "[1,2,3,4]"; the numbers
            ' are formatted with the current culture.
            Return String.Format("[{0},{1},{2},{3}]", X, Y, Width, Height)
        End Function
    End Class

End Namespace
