' Shows an element only when continuous mode is on in the shared print settings and the bound
' value is a non-empty collection of DwgInfo. Any other value, including Nothing or another
' collection type, gives Collapsed.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Data

Namespace PlotPresentation

    Friend NotInheritable Class ContinuousModeVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim items = TryCast(value, ObservableCollection(Of CALVOVEL.CAD.Persistence.DwgInfo))
            If items IsNot Nothing Then
                ' ContinuousMode is read on each conversion, so a change to it alone is not seen
                ' until the binding converts again.
                If AppState.Analyzer.ContinuousMode AndAlso items?.Count > 0 Then
                    Return System.Windows.Visibility.Visible
                End If
            End If
            Return System.Windows.Visibility.Collapsed
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
