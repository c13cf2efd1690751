' Accepts only text that parses to a number greater than zero.
Imports System.Globalization
Imports System.Windows.Controls

Namespace PlotPresentation

    Friend NotInheritable Class PositiveNumberValidationRule
        Inherits ValidationRule

        Public Property ErrorMessage As String

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
            If value Is Nothing Then
                Return New ValidationResult(False, StringTable.GetString(1600728262))
            End If
            ' Unparsable text falls back to -1 and fails, as does "0", while "2.5" passes.
            ' Failures other than Nothing use ErrorMessage, which is Nothing if never set.
            If StringParsing.ParseDouble(value.ToString(), -1.0) > 0.0 Then
                Return New ValidationResult(True, Nothing)
            End If
            Return New ValidationResult(False, ErrorMessage)
        End Function

    End Class

End Namespace
