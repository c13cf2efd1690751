''' <summary>
''' Holds a named point with X and Y values; each member just stores or returns its field, with no
''' validation.
''' </summary>
Friend NotInheritable Class LabeledPoint

    Private _name As String
    Private _xValue As Double
    Private _yValue As Double

    ''' <summary>
    ''' Takes the label and coordinates in one call; any Double, including NaN or infinity, is kept
    ''' unchanged.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal x As Double, ByVal y As Double)
        Name = text
        SetXValue(x)
        SetYValue(y)
    End Sub

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Sub SetXValue(ByVal value As Double)
        _xValue = value
    End Sub

    Public Function GetXValue() As Double
        Return _xValue
    End Function

    Public Sub SetYValue(ByVal value As Double)
        _yValue = value
    End Sub

    Public Function GetYValue() As Double
        Return _yValue
    End Function

End Class
