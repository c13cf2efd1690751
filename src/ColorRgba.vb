''' <summary>
''' Holds a color as four Double channels (red, green, blue, alpha) and compares colors by value.
''' The constructor stores the channels exactly as given, but each setter clamps its channel into
''' 0..1. A constructed color can therefore hold values that the setters would never store. The =
''' operator compares all four channels exactly. Equals checks the runtime type and then uses that
''' operator. GetHashCode XORs the four channel hashes, so equal colors get equal hashes.
''' </summary>
Friend Structure ColorRgba
    ''' <summary>
    ''' Never assigned, so it is the default value with all four channels at zero.
    ''' </summary>
    Public Shared ReadOnly Empty As ColorRgba

    ''' <summary>
    ''' Values are stored without clamping. New ColorRgba(1.5, 0, 0, 1) keeps red at 1.5, while
    ''' SetRed(1.5) would store 1.
    ''' </summary>
    Public Sub New(ByVal red As Double, ByVal green As Double, ByVal blue As Double, ByVal alpha As Double)
        Me.redValue = red
        Me.greenValue = green
        Me.blueValue = blue
        Me.alphaValue = alpha
    End Sub

    Public Shared Operator =(ByVal d1 As ColorRgba, ByVal d2 As ColorRgba) As Boolean
        ' Exact Double comparison with no tolerance. Two colors whose channels differ only by
        ' rounding, such as 0.1 + 0.2 versus 0.3, are not equal.
        Return d1.GetRed() = d2.GetRed() AndAlso d1.GetGreen() = d2.GetGreen() AndAlso d1.GetBlue() = d2.GetBlue() AndAlso d1.GetAlpha() = d2.GetAlpha()
    End Operator

    Public Shared Operator <>(ByVal d1 As ColorRgba, ByVal d2 As ColorRgba) As Boolean
        Return Not d1 = d2
    End Operator

    Private redValue As Double
    Public Function GetRed() As Double
        Return Me.redValue
    End Function

    Public Sub SetRed(ByVal value As Double)
        Me.redValue = value

        ' Clamp example: 1.5 becomes 1, -0.2 becomes 0, and 0.4 stays 0.4. NaN fails both
        ' comparisons, so it is stored unchanged.
        Me.redValue = If(Me.redValue > 1, 1, If(Me.redValue < 0, 0, Me.redValue))
    End Sub

    Private greenValue As Double
    Public Function GetGreen() As Double
        Return Me.greenValue
    End Function

    Public Sub SetGreen(ByVal value As Double)
        Me.greenValue = value

        Me.greenValue = If(Me.greenValue > 1, 1, If(Me.greenValue < 0, 0, Me.greenValue))
    End Sub

    Private blueValue As Double
    Public Function GetBlue() As Double
        Return Me.blueValue
    End Function

    Public Sub SetBlue(ByVal value As Double)
        Me.blueValue = value

        Me.blueValue = If(Me.blueValue > 1, 1, If(Me.blueValue < 0, 0, Me.blueValue))
    End Sub

    Private alphaValue As Double
    Public Function GetAlpha() As Double
        Return Me.alphaValue
    End Function

    Public Sub SetAlpha(ByVal value As Double)
        Me.alphaValue = value

        Me.alphaValue = If(Me.alphaValue > 1, 1, If(Me.alphaValue < 0, 0, Me.alphaValue))
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.[GetType]() Is obj.GetType() Then
            Return False
        Else
            Return Me = DirectCast(obj, ColorRgba)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim t = Me.GetRed()
        Dim a As Integer = t.GetHashCode()
        t = Me.GetGreen()
        Dim b As Integer = a Xor t.GetHashCode()
        t = Me.GetBlue()
        Dim c As Integer = b Xor t.GetHashCode()
        t = Me.GetAlpha()
        ' XOR ignores channel order, so red 0.2 with green 0.5 hashes the same as red 0.5 with
        ' green 0.2.
        Dim d = c Xor t.GetHashCode()
        Return d
    End Function

End Structure
