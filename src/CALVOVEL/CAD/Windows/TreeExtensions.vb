Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media

Namespace CALVOVEL.CAD.Windows
    Friend Module TreeExtensions
        ''' <summary>
        ''' The nearest visual ancestor of the given type (and name, when one is given); Nothing at
        ''' the root or for a Nothing start.
        ''' </summary>
        <Extension>
        Public Function TryFindParent(Of T As DependencyObject)(child As DependencyObject, name As String) As T
            Dim current As DependencyObject = If(child Is Nothing, Nothing, VisualTreeHelper.GetParent(child))
            While current IsNot Nothing
                If TypeOf current Is T AndAlso (String.IsNullOrEmpty(name) OrElse TryCast(current, FrameworkElement)?.Name = name) Then
                    Return DirectCast(current, T)
                End If
                current = VisualTreeHelper.GetParent(current)
            End While
            Return Nothing
        End Function
    End Module
End Namespace
