' Negates a Boolean for one-way bindings; ConvertBack always throws.
Imports System.Globalization
Imports System.Windows.Data

Namespace PlotPresentation

    Friend NotInheritable Class InverseBoolConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Only a value of exact type Boolean is negated; Nothing and any other type pass
            ' through unchanged.
            If value?.GetType() Is GetType(Boolean) Then
                Return Not CBool(value)
            End If
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
