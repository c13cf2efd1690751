' Stand-in for Panuon.UI.Silver's WindowX: the window class the plug-in's windows derive from.
' Its caption bar is the plain window frame; WindowXCaption holds what a style puts into it.
Namespace Panuon.UI.Silver
    Public Class WindowX
        Inherits Window
    End Class

    ''' <summary>
    ''' Attached caption settings of a WindowX: its height and the header element a style places in it.
    ''' </summary>
    Public NotInheritable Class WindowXCaption
        Public Shared ReadOnly HeightProperty As DependencyProperty = DependencyProperty.RegisterAttached("Height", GetType(Double), GetType(WindowXCaption), New PropertyMetadata(30.0))
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Header", GetType(Object), GetType(WindowXCaption), New PropertyMetadata(Nothing))

        Public Shared Function GetHeight(element As DependencyObject) As Double
            Return CDbl(element.GetValue(HeightProperty))
        End Function

        Public Shared Sub SetHeight(element As DependencyObject, value As Double)
            element.SetValue(HeightProperty, value)
        End Sub

        Public Shared Function GetHeader(element As DependencyObject) As Object
            Return element.GetValue(HeaderProperty)
        End Function

        Public Shared Sub SetHeader(element As DependencyObject, value As Object)
            element.SetValue(HeaderProperty, value)
        End Sub
    End Class
End Namespace
