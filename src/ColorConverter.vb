''' <summary>
''' 颜色空间转换
''' </summary>
Friend NotInheritable Class ColorConverter
    ''' <summary>
    ''' RGB转HSV
    ''' </summary>
    ''' <param name="intRed">红色 0-255</param>
    ''' <param name="intGreen">绿色 0-255</param>
    ''' <param name="intBlue">蓝色 0-255</param>
    Public Shared Function ToHsv(ByVal intRed As Integer, ByVal intGreen As Integer, ByVal intBlue As Integer) As HsvColor
        ' Output hue is in degrees from 0 up to below 360, and saturation and value are in 0-1;
        ' inputs outside 0-255 are not checked and give values outside these ranges.
        Dim r As Double = intRed / 255.0
        '除以255表示将R,G,B转换为0到1之间的小数
        Dim g As Double = intGreen / 255.0
        Dim b As Double = intBlue / 255.0
        Dim max As Double = Math.Max(r, Math.Max(g, b))
        Dim min As Double = Math.Min(r, Math.Min(g, b))

        Dim h As Double = 0
        ' Gray (all three equal) has no hue and takes 0. Otherwise the branch follows whichever
        ' channel is largest; when red ties with another channel for largest, the red branches win
        ' because they are tested first.
        If (max = min) Then
            h = 0
        ElseIf (max = r AndAlso g >= b) Then
            ' Red largest with green at or above blue gives a hue from 0 up to 60: (255,128,0)
            ' gives 60*(0.502-0)/1 ≈ 30.1.
            h = 60 * (g - b) / (max - min)
        ElseIf (max = r AndAlso g < b) Then
            ' With blue above green the difference is negative, and adding 360 wraps it into
            ' range: (255,0,128) gives 60*(0-0.502)/1+360 ≈ 329.9.
            h = 60 * (g - b) / (max - min) + 360
        ElseIf (max = g) Then
            h = 60 * (b - r) / (max - min) + 120
        ElseIf (max = b) Then
            h = 60 * (r - g) / (max - min) + 240
        End If

        ' 1-min/max is the spread divided by the maximum, and the max = 0 test keeps black from
        ' dividing by zero. For (255,128,0), max = 1 and min = 0, so S = 1 and V = 1.
        Dim s As Double = If((max = 0), 0.0, (1.0 - (min / max)))
        Return New HsvColor(h, s, max)
    End Function

    ''' <summary>
    ''' 从Color()对象转换
    ''' </summary>
    Public Shared Function ToHsv(ByVal clr As System.Drawing.Color) As HsvColor
        ' Color channels are bytes widened to Integer; alpha is ignored.
        Return ToHsv(clr.R, clr.G, clr.B)
    End Function

    ''' <summary>
    ''' RGB转HSL
    ''' </summary>
    Public Shared Function ToHsl(ByVal intRed As Integer, ByVal intGreen As Integer, ByVal intBlue As Integer) As HslColor
        ' Hue is computed as in ToHsv; the returned HslColor carries hue, saturation and
        ' lightness, in that order.
        Dim max, min, g, b As Double
        Dim h As Double = 0
        Dim l, r As Double
        Dim s As Double = 0
        l = 0
        r = intRed / 255.0
        g = intGreen / 255.0
        b = intBlue / 255.0

        max = Math.Max(r, Math.Max(g, b))
        min = Math.Min(r, Math.Min(g, b))

        If (max = min) Then
            h = 0
        ElseIf (max = r AndAlso g >= b) Then
            h = 60 * (g - b) / (max - min)
        ElseIf (max = r AndAlso g < b) Then
            h = 60 * (g - b) / (max - min) + 360
        ElseIf (max = g) Then
            h = 60 * (b - r) / (max - min) + 120
        ElseIf (max = b) Then
            h = 60 * (r - g) / (max - min) + 240
        End If

        ' Lightness is the midpoint of the largest and smallest channel; (255,128,0) gives l =
        ' 0.5.
        l = (max + min) / 2
        ' Once gray is excluded, both denominators below are nonzero. At or below half lightness
        ' the spread is divided by max+min, above it by 2-(max+min); (255,128,0) gives s =
        ' (1-0)/(1+0) = 1.
        If (l = 0 OrElse max = min) Then
            s = 0
        ElseIf (0 < l AndAlso l <= 0.5) Then
            s = (max - min) / (max + min)
        ElseIf (l > 0.5) Then
            s = (max - min) / (2 - (max + min))
        End If
        Return New HslColor(h, s, l)
    End Function

    Public Shared Function ToHsl(ByVal clr As System.Drawing.Color) As HslColor
        Return ToHsl(clr.R, clr.G, clr.B)
    End Function

    ''' <summary>
    ''' Cyan, magenta and yellow are the complements of the scaled channels. The smallest of them
    ''' becomes key, and the rest are rescaled by 1-key: (255,0,0) gives c = 0, m = 1, y = 1, key 0,
    ''' so the result is (0,1,1,0).
    ''' </summary>
    Public Shared Function ToCmyk(ByVal intRed As Integer, ByVal intGreen As Integer, ByVal intBlue As Integer) As ColorRgba
        Dim c As Double = (255 - intRed) / 255.0
        Dim m As Double = (255 - intGreen) / 255.0
        Dim y As Double = (255 - intBlue) / 255.0

        Dim min As Double = Math.Min(c, Math.Min(m, y))

        ' Pure black has key 1, where 1-min would be zero; it returns 0 for cyan, magenta and
        ' yellow and 1 for key.
        If (min = 1.0) Then
            Return New ColorRgba(0.0, 0.0, 0.0, 1.0)
        Else
            Return New ColorRgba((c - min) / (1.0 - min), (m - min) / (1.0 - min), (y - min) / (1.0 - min), min)
        End If
    End Function

    Public Shared Function ToCmyk(ByVal clr As System.Drawing.Color) As ColorRgba
        Return ToCmyk(clr.R, clr.G, clr.B)
    End Function

    ''' <summary>
    ''' The Y weights sum to 1, so white gives Y = 1. The U and V weights sum to about zero (U to
    ''' 0.00001, V to exactly 0), so any gray gives U and V near 0.
    ''' </summary>
    Public Shared Function ToYuv(ByVal intRed As Integer, ByVal intGreen As Integer, ByVal intBlue As Integer) As YuvColor
        Dim yuv As New YuvColor()
        Dim r As Double = intRed / 255.0
        Dim g As Double = intGreen / 255.0
        Dim b As Double = intBlue / 255.0
        yuv.SetY((0.299 * r) + (0.587 * g) + (0.114 * b))
        yuv.SetU((-0.14713 * r) - (0.28886 * g) + (0.436 * b))
        yuv.SetV((0.615 * r) - (0.51499 * g) - (0.10001 * b))
        Return yuv
    End Function

    Public Shared Function ToHexString(ByVal intRed As Integer, ByVal intGreen As Integer, ByVal intBlue As Integer) As String
        ' x2 pads each channel to two hex digits and ToUpper makes them capitals, so (255,128,0)
        ' gives #FF8000; values outside 0-255 give a different digit count.
        Return String.Format("#{0:x2}{1:x2}{2:x2}", intRed, intGreen, intBlue).ToUpper()
    End Function

#Region "RBG和XYZ的转换"

    ''' <summary>
    ''' Each channel is first taken off the sRGB transfer curve (linear below 0.04045, power 2.4
    ''' above) and then mixed by the sRGB-to-XYZ matrix. Results are on a 0-1 scale: white gives the
    ''' row sums X = 0.9505, Y = 1.0, Z = 1.089.
    ''' </summary>
    Public Shared Function ToXyz(ByVal intRed As Integer, ByVal intGreen As Integer, ByVal intBlue As Integer) As XyzColor
        Dim r As Double = intRed / 255.0
        Dim g As Double = intGreen / 255.0
        Dim b As Double = intBlue / 255.0
        Dim linearRed As Double = If(r > 0.04045, Math.Pow((r + 0.055) / 1.055, 2.4), r / 12.92)
        Dim linearGreen As Double = If(g > 0.04045, Math.Pow((g + 0.055) / 1.055, 2.4), g / 12.92)
        Dim linearBlue As Double = If(b > 0.04045, Math.Pow((b + 0.055) / 1.055, 2.4), b / 12.92)

        Dim x As Double = (linearRed * 0.4124) + (linearGreen * 0.3576) + (linearBlue * 0.1805)
        Dim y As Double = (linearRed * 0.2126) + (linearGreen * 0.7152) + (linearBlue * 0.0722)
        Dim z As Double = (linearRed * 0.0193) + (linearGreen * 0.1192) + (linearBlue * 0.9505)
        Return New XyzColor(x, y, z)
    End Function

#End Region

#Region "HSB"
    ''' <summary>
    ''' HSB转化为RGB
    ''' </summary>
    Public Shared Function HsvToRgb(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As RgbColor
        Dim r As Double = 0
        Dim g As Double = 0
        Dim b As Double = 0

        ' Zero saturation is gray: all three channels equal brightness and hue is ignored.
        If (intSaturation = 0) Then
            b = intBrightness
            g = intBrightness
            r = intBrightness
        Else
            ' Hue splits into a 60-degree sector and a fraction f inside it; p, q and t are the
            ' low, falling and rising levels used in that sector. Hue 0, saturation 1, brightness
            ' 1 gives sector 0, f = 0, p = 0, t = 0, hence (255,0,0).
            Dim nHue As Double = intHue / 60
            Dim sector As Integer = CInt(Math.Floor(nHue))
            Dim f As Double = nHue - sector
            Dim p As Double = intBrightness * (1 - intSaturation)
            Dim q As Double = intBrightness * (1 - intSaturation * f)
            Dim t As Double = intBrightness * (1 - intSaturation * (1 - f))

            Select Case sector
                Case 0
                    r = intBrightness
                    g = t
                    b = p
                Case 1
                    r = q
                    g = intBrightness
                    b = p
                Case 2
                    r = p
                    g = intBrightness
                    b = t
                Case 3
                    r = p
                    g = q
                    b = intBrightness
                Case 4
                    r = t
                    g = p
                    b = intBrightness
                Case 5
                    r = intBrightness
                    g = p
                    b = q
            End Select
        End If

        ' Fix truncates rather than rounds, so a channel of 0.999 becomes 254, not 255.
        Return New RgbColor(CInt(Fix(r * 255)), CInt(Fix(g * 255)), CInt(Fix(b * 255)))
    End Function

    ''' <summary>
    ''' This and the other conversions that go through integer RGB inherit its truncation, so a
    ''' round trip need not give back the inputs exactly.
    ''' </summary>
    Public Shared Function HsvToHsl(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As HslColor
        Dim tmp As RgbColor = HsvToRgb(intHue, intSaturation, intBrightness)
        Return ToHsl(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function HsvToCmyk(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As ColorRgba
        Dim tmp As RgbColor = HsvToRgb(intHue, intSaturation, intBrightness)
        Return ToCmyk(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function HsvToYuv(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As YuvColor
        Dim tmp As RgbColor = HsvToRgb(intHue, intSaturation, intBrightness)
        Return ToYuv(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function
#End Region

#Region "HSL"
    ''' <summary>
    ''' HSL转RGB
    ''' </summary>
    Public Shared Function HslToRgb(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As RgbColor
        ' For gray, brightness alone sets all three channels.
        If intSaturation = 0 Then
            Return New RgbColor(CInt(Fix(intBrightness * 255)), CInt(Fix(intBrightness * 255)), CInt(Fix(intBrightness * 255)))
        End If

        ' b is the upper and a the lower channel level; each channel then follows a piecewise ramp
        ' between them.
        Dim b As Double = If(intBrightness < 0.5, intBrightness * (1 + intSaturation), intBrightness + intSaturation - intBrightness * intSaturation)
        Dim a As Double = 2 * intBrightness - b
        Dim nHue As Double = intHue / 360
        Dim channels(2) As Double

        ' Red, green and blue read the ramp at hue shifted by +1/3, 0 and -1/3 of a turn; the
        ' checks below wrap each position back into 0-1.
        channels(0) = nHue + 0.3333333333333333
        channels(1) = nHue
        channels(2) = nHue - 0.3333333333333333

        For i As Integer = 0 To 2
            If channels(i) < 0 Then
                channels(i) = channels(i) + 1
            End If
            If channels(i) > 1 Then
                channels(i) = channels(i) - 1
            End If
            ' The four branches are rising ramp, top plateau, falling ramp and bottom plateau. Hue
            ' 0, saturation 1, brightness 0.5 gives b = 1, a = 0 and positions 1/3, 0 and 2/3:
            ' plateau, ramp start and bottom, hence (255,0,0).
            If channels(i) * 6 < 1 Then
                channels(i) = a + (b - a) * 6 * channels(i)
            ElseIf channels(i) * 2 < 1 Then
                channels(i) = b
            ElseIf channels(i) * 3 < 2 Then
                channels(i) = a + (b - a) * (2 / 3 - channels(i)) * 6
            Else
                channels(i) = a
            End If
        Next

        Return New RgbColor(CInt(Fix(channels(0) * 255)), CInt(Fix(channels(1) * 255)), CInt(Fix(channels(2) * 255)))
    End Function

    Public Shared Function HslToHsv(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As HsvColor
        Dim tmp As RgbColor = HslToRgb(intHue, intSaturation, intBrightness)
        Return ToHsv(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function HslToCmyk(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As ColorRgba
        Dim tmp As RgbColor = HslToRgb(intHue, intSaturation, intBrightness)
        Return ToCmyk(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function HslToYuv(ByVal intHue As Double, ByVal intSaturation As Double, ByVal intBrightness As Double) As YuvColor
        Dim tmp As RgbColor = HslToRgb(intHue, intSaturation, intBrightness)
        Return ToYuv(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function
#End Region

#Region "CMYK"
    ''' <summary>
    ''' CMYK转化为RGB
    ''' </summary>
    Public Shared Function CmykToRgb(ByVal intCyan As Double, ByVal intMagenta As Double, ByVal intYellow As Double, ByVal intKey As Double) As RgbColor
        ' Each channel is (1-ink)*(1-key)*255. Convert.ToInt32 rounds to nearest (ties to even),
        ' unlike the Fix truncation used elsewhere here, so CMYK (0,1,1,0) returns exactly
        ' (255,0,0).
        Dim intRed As Integer = Convert.ToInt32((1 - intCyan) * (1 - intKey) * 255)
        Dim intGreen As Integer = Convert.ToInt32((1 - intMagenta) * (1 - intKey) * 255)
        Dim intBlue As Integer = Convert.ToInt32((1 - intYellow) * (1 - intKey) * 255)

        Return New RgbColor(intRed, intGreen, intBlue)
    End Function

    Public Shared Function CmykToHsl(ByVal intCyan As Double, ByVal intMagenta As Double, ByVal intYellow As Double, ByVal intKey As Double) As HslColor
        Dim tmp As RgbColor = CmykToRgb(intCyan, intMagenta, intYellow, intKey)
        Return ToHsl(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function CmykToHsv(ByVal intCyan As Double, ByVal intMagenta As Double, ByVal intYellow As Double, ByVal intKey As Double) As HsvColor
        Dim tmp As RgbColor = CmykToRgb(intCyan, intMagenta, intYellow, intKey)
        Return ToHsv(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function CmykToYuv(ByVal intCyan As Double, ByVal intMagenta As Double, ByVal intYellow As Double, ByVal intKey As Double) As YuvColor
        Dim tmp As RgbColor = CmykToRgb(intCyan, intMagenta, intYellow, intKey)
        Return ToYuv(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function
#End Region

#Region "YUV"
    ''' <summary>
    ''' YUV转化为RGB
    ''' </summary>
    Public Shared Function YuvToRgb(ByVal intY As Double, ByVal intU As Double, ByVal intV As Double) As RgbColor
        ' These weights invert the ToYuv mix; Convert.ToInt32 rounds, and the values passed to
        ' SetRed, SetGreen and SetBlue are not limited to 0-255 here.
        Dim rgb As New RgbColor()
        rgb.SetRed(Convert.ToInt32((intY + 1.1398373983739838 * intV) * 255))
        rgb.SetGreen(Convert.ToInt32((intY - 0.39465170435897035 * intU - 0.5805986066674976 * intV) * 255))
        rgb.SetBlue(Convert.ToInt32((intY + 2.032110091743119 * intU) * 255))
        Return rgb
    End Function

    Public Shared Function YuvToHsl(ByVal intY As Double, ByVal intU As Double, ByVal intV As Double) As HslColor
        Dim tmp As RgbColor = YuvToRgb(intY, intU, intV)
        Return ToHsl(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function YuvToHsv(ByVal intY As Double, ByVal intU As Double, ByVal intV As Double) As HsvColor
        Dim tmp As RgbColor = YuvToRgb(intY, intU, intV)
        Return ToHsv(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function

    Public Shared Function YuvToCmyk(ByVal intY As Double, ByVal intU As Double, ByVal intV As Double) As ColorRgba
        Dim tmp As RgbColor = YuvToRgb(intY, intU, intV)
        Return ToCmyk(tmp.GetRed(), tmp.GetGreen(), tmp.GetBlue())
    End Function
#End Region

#Region "XYZ和RGB的转换"

    ''' <summary>
    ''' The inverse matrix gives linear values, which are then gamma-encoded: linear at or below
    ''' 0.0031308, 1.055*v^(1/2.4)-0.055 above. Negative values take the linear branch, so nothing
    ''' is clamped, and out-of-gamut colours give channels below 0 or above 255.
    ''' </summary>
    Public Shared Function XyzToRgb(ByVal x As Double, ByVal y As Double, ByVal z As Double) As RgbColor
        Dim tmpRgb(2) As Double
        tmpRgb(0) = x * 3.241 - y * 1.5374 - z * 0.4986
        tmpRgb(1) = -x * 0.9692 + y * 1.876 + z * 0.0416
        tmpRgb(2) = x * 0.0556 - y * 0.204 + z * 1.057

        For i As Integer = 0 To 2
            tmpRgb(i) = If((tmpRgb(i) <= 0.0031308), (12.92 * tmpRgb(i)), ((1.055 * Math.Pow(tmpRgb(i), (1 / 2.4))) - 0.055))
        Next

        Return New RgbColor(CInt(Fix(tmpRgb(0) * 255)), CInt(Fix(tmpRgb(1) * 255)), CInt(Fix(tmpRgb(2) * 255)))
    End Function

    Public Shared Function XyzToRgb(ByVal xyz As XyzColor) As RgbColor
        Return XyzToRgb(xyz.GetX(), xyz.GetY(), xyz.GetZ())
    End Function

#End Region

#Region "XYZ和Lab的转换"

    ''' <summary>
    ''' Cube root above 0.008856, linear 7.787*v+16/116 below, so very small ratios stay finite. The
    ''' two pieces nearly meet at the threshold, both giving about 0.2069.
    ''' </summary>
    Private Shared Function LabPivot(ByVal v As Double) As Double
        If v > 0.008856 Then
            Return Math.Pow(v, (1.0 / 3.0))
        Else
            Return (7.787 * v) + (16.0 / 116.0)
        End If
    End Function

    ''' <summary>
    ''' Each coordinate is divided by its ReferenceWhite component before pivoting, and L, a and b
    ''' go into the X, Y and Z of the Vector3d. A colour equal to the reference white pivots to 1
    ''' everywhere, giving L = 100, a = 0, b = 0.
    ''' </summary>
    Public Shared Function XyzToLab(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Vector3d
        Dim lab As Vector3d = Vector3d.Zero
        lab.SetX((116.0 * LabPivot(y / XyzColor.ReferenceWhite.GetY())) - 16.0)
        lab.SetY(500.0 * (LabPivot(x / XyzColor.ReferenceWhite.GetX()) - LabPivot(y / XyzColor.ReferenceWhite.GetY())))
        lab.SetZ(200.0 * (LabPivot(y / XyzColor.ReferenceWhite.GetY()) - LabPivot(z / XyzColor.ReferenceWhite.GetZ())))
        Return lab
    End Function

    Public Shared Function LabToXyz(ByVal l As Double, ByVal a As Double, ByVal b As Double) As XyzColor
        ' delta is 6/29. The else branches invert the linear part of LabPivot.
        Dim delta As Double = 0.20689655172413793
        ' L = 100 with a = b = 0 returns reference white.
        Dim fy As Double = (l + 16.0) / 116.0
        ' These offsets mirror XyzToLab, where a = 500*(fx-fy) and b = 200*(fy-fz).
        Dim fx As Double = fy + (a / 500.0)
        Dim fz As Double = fy - (b / 200.0)

        Dim x As Double = If((fx > delta), XyzColor.ReferenceWhite.GetX() * (fx * fx * fx), (fx - 4 / 29) * 3 * (delta * delta) * XyzColor.ReferenceWhite.GetX())
        Dim y As Double = If((fy > delta), XyzColor.ReferenceWhite.GetY() * (fy * fy * fy), (fy - 4 / 29) * 3 * (delta * delta) * XyzColor.ReferenceWhite.GetY())
        Dim z As Double = If((fz > delta), XyzColor.ReferenceWhite.GetZ() * (fz * fz * fz), (fz - 4 / 29) * 3 * (delta * delta) * XyzColor.ReferenceWhite.GetZ())

        Return New XyzColor(x, y, z)
    End Function

#End Region

#Region "Lab和RGB的转换"

    Public Shared Function LabToRgb(ByVal l As Double, ByVal a As Double, ByVal b As Double) As RgbColor
        ' The result passes through XyzToRgb, so it carries that method's truncation and lack of
        ' clamping.
        Return XyzToRgb(LabToXyz(l, a, b))
    End Function

#End Region

#Region " RGB转化成HSV"
    ''' <summary>
    ''' Single-precision form of ToHsv that returns integer parts: H in whole degrees, S and V
    ''' scaled to 0-255, each truncated by Fix. (255,0,0) gives (0,255,255).
    ''' </summary>
    Public Shared Function RgbToHsvInt(ByVal rgb As RgbColor) As IntegerHsvColor
        Dim nMax, g, b, H As Single
        Dim r As Single = rgb.GetRed() / 255.0F
        g = rgb.GetGreen() / 255.0F
        b = rgb.GetBlue() / 255.0F

        Dim nMin As Single = Math.Min(Math.Min(r, g), b)
        nMax = Math.Max(Math.Max(r, g), b)

        H = 0.0F
        ' When red is largest and green equals blue without being gray, none of the branches
        ' match. H then keeps its initial 0, which is the hue for that case.
        If nMax = nMin Then
            H = 0.0F
        ElseIf nMax = r AndAlso g > b Then
            H = 60.0F * (g - b) * 1.0F / (nMax - nMin) + 0.0F
        ElseIf nMax = r AndAlso g < b Then
            H = 60.0F * (g - b) * 1.0F / (nMax - nMin) + 360.0F
        ElseIf nMax = g Then
            H = 60.0F * (b - r) * 1.0F / (nMax - nMin) + 120.0F
        ElseIf nMax = b Then
            H = 60.0F * (r - g) * 1.0F / (nMax - nMin) + 240.0F
        End If

        Dim S As Single
        If nMax = 0.0F Then
            S = 0.0F
        Else
            S = (nMax - nMin) * 1.0F / nMax
        End If
        Dim V As Single = nMax

        Return New IntegerHsvColor(CInt(Fix(H)), CInt(Fix(S * 255.0F)), CInt(Fix(V * 255.0F)))
    End Function

#End Region

End Class
