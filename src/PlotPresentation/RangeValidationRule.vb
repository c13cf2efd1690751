Imports System.Globalization
Imports System.Windows.Controls

Namespace PlotPresentation

    Friend NotInheritable Class RangeValidationRule
        Inherits ValidationRule

        Public Property Maximum As Double

        Public Property Minimum As Double

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            If value Is Nothing Then
                Return New ValidationResult(False, StringTable.GetString(1600728277))
            End If
            ' Both bounds are inclusive. Unparsable text becomes NaN and is rejected. For example,
            ' with a range of 0 to 100, "abc" is rejected and "100" is accepted.
            Dim number As Double = StringParsing.ParseDouble(value.ToString(), Double.NaN)
            If Double.IsNaN(number) OrElse number < Minimum OrElse number > Maximum Then
                Return New ValidationResult(False, String.Format(StringTable.GetString(1600728296), Minimum, Maximum))
            End If
            Return New ValidationResult(True, Nothing)
        End Function

    End Class

End Namespace
