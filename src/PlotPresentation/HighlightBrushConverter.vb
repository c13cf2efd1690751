' Picks a brush from a number and a mode parameter: values at or below zero are highlighted, and
' everything else gets a default brush for the mode.
Imports System.Globalization
Imports System.Windows.Data

Namespace PlotPresentation

    Friend NotInheritable Class HighlightBrushConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' A missing parameter converts to 0, and text that is not an integer makes ToInt32
            ' throw.
            Dim mode As Integer = System.Convert.ToInt32(parameter)
            If TypeOf value Is Double Then
                Dim number As Double = CDbl(value)
                ' NaN fails this test and falls to the defaults. For example, -2.5 with mode 1
                ' gives the partly transparent brush, and 3.0 with mode 0 gives Black.
                If number <= 0.0 Then
                    If mode = 0 Then
                        Return System.Windows.Media.Brushes.White
                    End If
                    Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(221, 255, 102, 102))
                End If
            End If
            If mode = 0 Then
                Return System.Windows.Media.Brushes.Black
            End If
            Return System.Windows.Media.Brushes.Transparent
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
