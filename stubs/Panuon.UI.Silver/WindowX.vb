' Stand-in for Panuon.UI.Silver's WindowX: the window class the plug-in's windows derive from.
' Below the plain window frame it shows a caption strip with what a style puts into WindowXCaption.Header.
Imports System.Windows.Data
Imports System.Windows.Documents
Namespace Panuon.UI.Silver
    Public Class WindowX
        Inherits Window

        ''' <summary>
        ''' The window's content below a caption strip that shows WindowXCaption.Header at
        ''' WindowXCaption.Height.
        ''' </summary>
        Public Sub New()
            Dim root As New FrameworkElementFactory(GetType(DockPanel))
            root.SetBinding(Panel.BackgroundProperty, New Binding("Background") With {.RelativeSource = RelativeSource.TemplatedParent})
            Dim caption As New FrameworkElementFactory(GetType(ContentPresenter))
            caption.SetValue(DockPanel.DockProperty, Dock.Top)
            caption.SetBinding(ContentPresenter.ContentProperty, New Binding() With {.Path = New PropertyPath("(0)", WindowXCaption.HeaderProperty), .RelativeSource = RelativeSource.TemplatedParent})
            caption.SetBinding(FrameworkElement.HeightProperty, New Binding() With {.Path = New PropertyPath("(0)", WindowXCaption.HeightProperty), .RelativeSource = RelativeSource.TemplatedParent})
            root.AppendChild(caption)
            Dim body As New FrameworkElementFactory(GetType(AdornerDecorator))
            body.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            root.AppendChild(body)
            Template = New ControlTemplate(GetType(WindowX)) With {.VisualTree = root}
        End Sub
    End Class

    ''' <summary>
    ''' Attached caption settings of a WindowX: its height and the header element a style places in it.
    ''' </summary>
    Public NotInheritable Class WindowXCaption
        Public Shared ReadOnly HeightProperty As DependencyProperty = DependencyProperty.RegisterAttached("Height", GetType(Double), GetType(WindowXCaption), New PropertyMetadata(30.0))
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Header", GetType(Object), GetType(WindowXCaption), New PropertyMetadata(Nothing))

        Public Shared Sub SetHeight(element As DependencyObject, value As Double)
            element.SetValue(HeightProperty, value)
        End Sub

        Public Shared Function GetHeader(element As DependencyObject) As Object
            Return element.GetValue(HeaderProperty)
        End Function
    End Class
End Namespace
