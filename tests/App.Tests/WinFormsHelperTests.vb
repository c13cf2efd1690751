Imports System.Reflection
Imports System.Windows.Forms
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid

Public Class WinFormsHelperTests
    Public Class Row
        Public Property Name As String
    End Class

    ''' <summary>
    ''' This subclass only reaches the protected OnDragDrop, so a drop can be raised without a real
    ''' drag.
    ''' </summary>
    Private Class DropGrid
        Inherits GridControl

        Public Sub Drop(e As DragEventArgs)
            OnDragDrop(e)
        End Sub
    End Class

    ''' <summary>
    ''' Reads a private instance field by name through reflection; a wrong name gives Nothing for
    ''' the field, and the call then throws.
    ''' </summary>
    Private Shared Function Field(owner As Object, name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner)
    End Function

    <Fact>
    Public Sub FilesDroppedOnARowLeaveTheRowsInPlace()
        Dim rows As New List(Of Row) From {New Row With {.Name = "A"}, New Row With {.Name = "B"}, New Row With {.Name = "C"}}
        Using form As New Form(), grid As New DropGrid() With {.Dock = DockStyle.Fill}
            form.Controls.Add(grid)
            grid.DataSource = rows
            form.Show()
            ' Pumping messages once lets the grid build its rows before they are selected and
            ' measured.
            Application.DoEvents()
            Dim view As New GridView(grid)
            view.EnableRowDragReorder(Of Row)(Nothing)
            grid.ClearSelection()
            grid.Rows(0).Selected = True
            Dim target = grid.PointToScreen(grid.GetRowDisplayRectangle(2, False).Location + New Drawing.Size(5, 5))
            ' The data is a file list, not dragged rows, dropped at a point inside row 2 while row
            ' 0 is selected; the rows must not move.
            grid.Drop(New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {"a.dwg"}), 0, target.X, target.Y, DragDropEffects.All, DragDropEffects.Link))
        End Using
        Assert.Equal("A B C", String.Join(" ", rows.Select(Function(r) r.Name)))
    End Sub

    <Fact>
    Public Sub RowsDraggedUpOntoTheRowAfterASelectedOneLandAboveIt()
        ' A B C D E with B and E selected, E dragged up onto C: the drop steps back to B, which moves.
        Dim items As New List(Of String) From {"A", "B", "C", "D", "E"}
        ' ReOrderDataSource is private and generic, so it is found by reflection and closed over
        ' String before the call.
        Dim reorder = GetType(GridViewExtensions).GetMethod("ReOrderDataSource", BindingFlags.Static Or BindingFlags.NonPublic).MakeGenericMethod(GetType(String))
        ' The arguments are the drop index, the selected row indexes and the list, which is
        ' reordered in place; 1 is returned.
        Assert.Equal(1, CInt(reorder.Invoke(Nothing, New Object() {1, New List(Of Integer) From {1, 4}, items})))
        Assert.Equal("A B E C D", String.Join(" ", items))
    End Sub

    <Fact>
    Public Sub FlashingKeepsTheFormIconWhenNoTrayIconIsGiven()
        Using form As New Form()
            Dim tray As New TrayIconController()
            tray.Attach(form, Nothing)
            tray.StartFlashing()
            Dim timer = DirectCast(Field(tray, "_timerTrayIcon"), Timer)
            Dim notify = DirectCast(Field(tray, "_trayIconControl"), NotifyIcon)
            Dim until = DateTime.Now.AddSeconds(5)
            ' Waits up to five seconds, pumping messages so the timer can tick, until the timer's
            ' Tag is set.
            While timer.Tag Is Nothing AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            timer.Stop()
            ' With no tray icon given, the notify icon must show the form's own icon.
            Assert.Same(form.Icon, notify.Icon)
            ' Disposing the NotifyIcon takes it out of the notification area.
            notify.Dispose()
        End Using
    End Sub
End Class
