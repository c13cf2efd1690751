' Holds a colour as hue, saturation and brightness, clamping each value on every write so hue
' stays within 0 to 360 and the other two within 0 to 1. Equality compares the three values
' exactly, and the hash combines them so equal colours hash alike.
Partial Friend NotInheritable Class HsvColor

    Private _hue As Double
    Private _saturation As Double
    Private _brightness As Double

    Public Shared ReadOnly [Default] As New HsvColor()

    ''' <summary>
    ''' Out-of-range input is clamped rather than rejected: (400, -0.2, 1.5) becomes (360, 0, 1). A
    ''' hue of 360 is kept as is, not wrapped to 0.
    ''' </summary>
    Public Sub New(ByVal hue As Double, ByVal saturation As Double, ByVal brightness As Double)
        _hue = If(hue > 360.0, 360.0, If(hue < 0.0, 0.0, hue))
        _saturation = If(saturation > 1.0, 1.0, If(saturation < 0.0, 0.0, saturation))
        _brightness = If(brightness > 1.0, 1.0, If(brightness < 0.0, 0.0, brightness))
    End Sub

    Public Function GetHue() As Double
        Return _hue
    End Function

    Public Sub SetHue(ByVal value As Double)
        _hue = If(value > 360.0, 360.0, If(value < 0.0, 0.0, value))
    End Sub

    Public Function GetSaturation() As Double
        Return _saturation
    End Function

    Public Sub SetSaturation(ByVal value As Double)
        _saturation = If(value > 1.0, 1.0, If(value < 0.0, 0.0, value))
    End Sub

    Public Function GetBrightness() As Double
        Return _brightness
    End Function

    Public Sub SetBrightness(ByVal value As Double)
        _brightness = If(value > 1.0, 1.0, If(value < 0.0, 0.0, value))
    End Sub

    ''' <summary>
    ''' Uses exact Double comparison, so values that differ only by rounding error count as unequal.
    ''' </summary>
    Public Shared Operator =(ByVal a As HsvColor, ByVal b As HsvColor) As Boolean
        Return a.GetHue() = b.GetHue() AndAlso a.GetSaturation() = b.GetSaturation() AndAlso a.GetBrightness() = b.GetBrightness()
    End Operator

    Public Shared Operator <>(ByVal a As HsvColor, ByVal b As HsvColor) As Boolean
        Return Not (a = b)
    End Operator

    Public Overrides Function Equals(ByVal o As Object) As Boolean
        ' Requires the identical runtime type before deferring to the = operator.
        If o Is Nothing OrElse Me.GetType() <> o.GetType() Then
            Return False
        End If
        Return Me = DirectCast(o, HsvColor)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' XOR ignores the order of the values, so (0, 0.2, 0.5) and (0, 0.5, 0.2) collide; this
        ' only costs lookup speed, since equal colours still hash equal.
        Dim hash As Integer = (GetHue().GetHashCode())
        hash = hash Xor (GetSaturation().GetHashCode())
        hash = hash Xor (GetBrightness().GetHashCode())
        Return hash
    End Function

    Public Overrides Function ToString() As String
        ' The format comes from the string table; the arguments are hue, saturation and
        ' brightness, in that order.
        Return String.Format(StringTable.GetString(1600731866), _hue, _saturation, _brightness)
    End Function
End Class
