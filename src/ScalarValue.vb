''' <summary>
''' Wraps one Double, set in the constructor and read back by GetValue; no member changes it
''' afterwards.
''' </summary>
Public NotInheritable Class ScalarValue
    Private _value As Double

    Public Sub New(value As Double)
        _value = value
    End Sub

    Public Function GetValue() As Double
        Return _value
    End Function
End Class
