''' <summary>
''' 8-bit red, green and blue channels as ColorConverter produces them; values are stored as given
''' (not clamped).
''' </summary>
Friend NotInheritable Class RgbColor
    Private _red As Integer
    Private _green As Integer
    Private _blue As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer)
        _red = red
        _green = green
        _blue = blue
    End Sub

    Public Function GetRed() As Integer
        Return _red
    End Function

    Public Sub SetRed(ByVal value As Integer)
        _red = value
    End Sub

    Public Function GetGreen() As Integer
        Return _green
    End Function

    Public Sub SetGreen(ByVal value As Integer)
        _green = value
    End Sub

    Public Function GetBlue() As Integer
        Return _blue
    End Function

    Public Sub SetBlue(ByVal value As Integer)
        _blue = value
    End Sub
End Class

''' <summary>
''' Hue (degrees) and saturation (0-1) of ColorConverter.ToHsl; its lightness is not kept, as
''' nothing reads it.
''' </summary>
Friend NotInheritable Class HslColor
    Private ReadOnly _hue As Double
    Private ReadOnly _saturation As Double

    Public Sub New(ByVal hue As Double, ByVal saturation As Double, ByVal lightness As Double)
        _hue = hue
        _saturation = saturation
    End Sub

    Public Function GetHue() As Double
        Return _hue
    End Function

    Public Function GetSaturation() As Double
        Return _saturation
    End Function
End Class

''' <summary>
''' Luma of ColorConverter.ToYuv; the two chroma components are not kept, as nothing reads them.
''' </summary>
Friend NotInheritable Class YuvColor
    Private _y As Double

    Public Function GetY() As Double
        Return _y
    End Function

    Public Sub SetY(ByVal value As Double)
        _y = value
    End Sub

    Public Sub SetU(ByVal value As Double)
    End Sub

    Public Sub SetV(ByVal value As Double)
    End Sub
End Class

''' <summary>
''' CIE XYZ tristimulus values.
''' </summary>
Friend NotInheritable Class XyzColor
    ''' <summary>
    ''' White (255,255,255) through ColorConverter.ToXyz: the sums of its matrix rows, Y = 1.
    ''' </summary>
    Public Shared ReadOnly ReferenceWhite As New XyzColor(0.9505, 1.0, 1.089)

    Private ReadOnly _x As Double
    Private ReadOnly _y As Double
    Private ReadOnly _z As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        _x = x
        _y = y
        _z = z
    End Sub

    Public Function GetX() As Double
        Return _x
    End Function

    Public Function GetY() As Double
        Return _y
    End Function

    Public Function GetZ() As Double
        Return _z
    End Function
End Class
