''' <summary>
''' Holds a colour as integer hue, saturation and brightness. The constructor stores its arguments
''' unchecked, while each setter clamps: hue to 0–360, and saturation and brightness to 0–255.
''' ToString formats the three values with a StringTable pattern.
''' </summary>
Friend NotInheritable Class IntegerHsvColor
    ''' <summary>
    ''' 色相
    ''' </summary>
    Private _hue As Integer

    ''' <summary>
    ''' 饱和度
    ''' </summary>
    Private _saturation As Integer

    ''' <summary>
    ''' 亮度
    ''' </summary>
    Private _brightness As Integer


    Public Sub New(ByVal hue As Integer, ByVal saturation As Integer, ByVal brightness As Integer)
        _hue = hue
        _saturation = saturation
        _brightness = brightness
    End Sub


    Public Function GetHue() As Integer
        Return _hue
    End Function

    Public Sub SetHue(ByVal value As Integer)
        _hue = value
        ' Clamping happens after the raw store: SetHue(400) keeps 360 and SetHue(-5) keeps 0.
        _hue = If(_hue > 360, 360, _hue)
        _hue = If(_hue < 0, 0, _hue)
    End Sub


    Public Function GetSaturation() As Integer
        Return _saturation
    End Function

    Public Sub SetSaturation(ByVal value As Integer)
        _saturation = value
        _saturation = If(_saturation > 255, 255, _saturation)
        _saturation = If(_saturation < 0, 0, _saturation)
    End Sub


    Public Function GetBrightness() As Integer
        Return _brightness
    End Function

    Public Sub SetBrightness(ByVal value As Integer)
        _brightness = value
        _brightness = If(_brightness > 255, 255, _brightness)
        _brightness = If(_brightness < 0, 0, _brightness)
    End Sub


    Public Overrides Function ToString() As String
        Return String.Format(StringTable.GetString(1600731866), _hue, _saturation, _brightness)
    End Function
End Class
