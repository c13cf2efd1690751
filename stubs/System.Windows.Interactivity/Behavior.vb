' Stand-in for System.Windows.Interactivity's Behavior(Of T): a behaviour attached to one object,
' told when it is attached and detached.
Namespace System.Windows.Interactivity
    Public MustInherit Class Behavior(Of T As DependencyObject)
        Inherits DependencyObject

        Protected ReadOnly Property AssociatedObject As T

        Public Sub Attach(target As T)
            _AssociatedObject = target
            OnAttached()
        End Sub

        Public Sub Detach()
            OnDetaching()
            _AssociatedObject = Nothing
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetaching()
        End Sub
    End Class
End Namespace
