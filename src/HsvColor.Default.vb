Partial Friend NotInheritable Class HsvColor
    ''' <summary>
    ''' Black: hue, saturation and brightness all 0 (the value of Default).
    ''' </summary>
    Public Sub New()
        Me.New(0.0, 0.0, 0.0)
    End Sub
End Class
