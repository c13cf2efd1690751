' Keeps a Popup aligned with its placement target when the target's window moves or resizes. On
' attach it finds that window once and subscribes to its LocationChanged and SizeChanged events,
' and on detach it unsubscribes from the same stored window.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interactivity

Namespace PlotPresentation

    Friend NotInheritable Class PopupRepositionBehavior
        Inherits Behavior(Of Popup)

        Private _ownerWindow As System.Windows.Window

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            Dim ownerWindow As System.Windows.Window = System.Windows.Window.GetWindow(AssociatedObject.PlacementTarget)
            ' If the target is not in a window yet, the behavior stays inactive and does not retry
            ' later.
            If ownerWindow Is Nothing Then
                Return
            End If
            _ownerWindow = ownerWindow
            AddHandler ownerWindow.LocationChanged, AddressOf OwnerWindow_LocationChanged
            AddHandler ownerWindow.SizeChanged, AddressOf OwnerWindow_SizeChanged
        End Sub

        Protected Overrides Sub OnDetaching()
            MyBase.OnDetaching()
            ' The handlers come off the window they were added to, even if the target has left it.
            Dim ownerWindow As System.Windows.Window = _ownerWindow
            If ownerWindow Is Nothing Then
                Return
            End If
            RemoveHandler ownerWindow.LocationChanged, AddressOf OwnerWindow_LocationChanged
            RemoveHandler ownerWindow.SizeChanged, AddressOf OwnerWindow_SizeChanged
        End Sub

        Private Sub OwnerWindow_LocationChanged(sender As Object, e As EventArgs)
            ' WPF does not reposition an open Popup when its owner window moves; changing
            ' HorizontalOffset and restoring it makes the Popup recompute its position with no net
            ' change in offset.
            Dim offset As Double = AssociatedObject.HorizontalOffset
            AssociatedObject.HorizontalOffset = offset + 1.0
            AssociatedObject.HorizontalOffset = offset
        End Sub

        Private Sub OwnerWindow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
            Dim offset As Double = AssociatedObject.HorizontalOffset
            AssociatedObject.HorizontalOffset = offset + 1.0
            AssociatedObject.HorizontalOffset = offset
        End Sub

    End Class

End Namespace
