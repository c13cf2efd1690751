' Binds a Boolean, such as a radio button's checked state, to whether a source value equals the
' converter parameter.
Imports System.Globalization
Imports System.Windows.Data

Namespace PlotPresentation

    Friend NotInheritable Class EqualityParameterConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then
                Return False
            End If
            ' Equals is type-sensitive: a boxed Integer 1 does not equal the string parameter "1".
            Return value.Equals(parameter)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Only a True value writes the parameter back; False returns DoNothing, so unchecking
            ' leaves the source unchanged.
            If value IsNot Nothing AndAlso value.Equals(True) Then
                Return parameter
            End If
            Return System.Windows.Data.Binding.DoNothing
        End Function

    End Class

End Namespace
