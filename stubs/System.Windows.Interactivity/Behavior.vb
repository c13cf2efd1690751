' Stand-in for System.Windows.Interactivity's Behavior(Of T): the base of a behaviour for one
' object, with its attach and detach hooks; nothing in the plug-in attaches one.
Namespace System.Windows.Interactivity
    Public MustInherit Class Behavior(Of T As DependencyObject)
        Inherits DependencyObject

        Protected ReadOnly Property AssociatedObject As T

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetaching()
        End Sub
    End Class
End Namespace
