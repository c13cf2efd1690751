' Stands in for DevExpress.XtraBars.PopupMenu: a Windows Forms context menu strip.
Imports System.Drawing
Imports System.Windows.Forms

Namespace DevExpress.XtraBars

    Public Class PopupMenu
        Inherits ContextMenuStrip

        ''' <summary>
        ''' Opens the menu at a point in screen coordinates.
        ''' </summary>
        Public Sub ShowPopup(screenPoint As Point)
            Show(screenPoint)
        End Sub
    End Class

End Namespace
