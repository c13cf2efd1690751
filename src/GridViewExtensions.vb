Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Friend Module GridViewExtensions
    ''' <summary>
    ''' 行号
    ''' </summary>
    ''' <param name="gridView"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddRowNumbers(gridView As GridView)
        AddHandler gridView.CustomDrawRowIndicator,
        Sub(sender, e)
            If e.Info.Kind <> DevExpress.Utils.Drawing.IndicatorKind.Header Then
                ' Row handles are zero-based, so handle 0 is shown as 1.
                e.Info.DisplayText = (e.RowHandle + 1).ToString()
            Else
                ' The header cell takes its caption from the string table rather than a row
                ' number.
                e.Info.DisplayText = StringTable.GetString(1600734939)
            End If
        End Sub

    End Sub

    ''' <summary>
    '''获取选中的项
    ''' </summary>
    ''' <typeparam name="T">数据类型</typeparam>
    ''' <param name="gridView"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSelectedRowObjects(Of T)(gridView As GridView) As List(Of T)
        Dim rows = New List(Of T)()
        Dim selectRows = gridView.GetSelectedRows()
        If ValueChecks.HasItems(selectRows) Then

            For Each rowHandle In selectRows
                Dim row As Object = gridView.GetRow(rowHandle)
                ' Rows that are not a T, and rows with no object behind them, are skipped because
                ' TypeOf on Nothing is False.
                If TypeOf row Is T Then
                    Dim typedRow As T = DirectCast(row, T)
                    rows.Add(typedRow)
                End If
            Next
        End If
        Return rows
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub DisableCustomizationMenus(gridView As GridView)
        gridView.OptionsCustomization.AllowFilter = False
        gridView.OptionsCustomization.AllowSort = False
        gridView.OptionsMenu.EnableColumnMenu = False
        gridView.OptionsMenu.EnableFooterMenu = False
    End Sub

    ''' <summary>
    ''' 给grid添加菜单
    ''' </summary>
    ''' <param name="gridView"></param>
    ''' <param name="Menu"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub AttachContextMenu(gridView As GridView, Menu As PopupMenu)
        AddHandler gridView.MouseUp,
        Sub(sender, e)
            If e.Button <> MouseButtons.Right Then
                Return
            End If
            ' Only a single right-click opens the menu; double right-clicks are ignored.
            If e.Clicks <> 1 Then
                Return
            End If
            ' The popup uses screen coordinates, hence the cursor position rather than the event
            ' point.
            Menu.ShowPopup(Cursor.Position)
        End Sub

    End Sub

    ''' <summary>
    ''' 移除选中
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="gridView"></param>
    ''' <param name="list"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub RemoveSelectedRows(Of T)(gridView As GridView, list As IList(Of T))

        ' Items are collected before any are removed because removing shifts the rows behind the
        ' remaining handles.
        Dim rowsT As New List(Of T)()
        Dim selectRows = gridView.GetSelectedRows()
        For Each rowHandle In selectRows
            Dim row As Object = gridView.GetRow(rowHandle)
            If TypeOf row Is T Then
                Dim typedRow As T = DirectCast(row, T)
                rowsT.Add(typedRow)
            End If
        Next
        For Each item In rowsT
            ' Remove drops only the first equal entry, so duplicate equal items leave the others
            ' in the list.
            list.Remove(item)
        Next
        ' Selection is cleared before refreshing so the old handles do not stay selected on rows
        ' that moved up.
        gridView.ClearSelection()
        gridView.RefreshData()
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub ClearItemsAndRefresh(Of T)(gridView As GridView, dataSource As IList(Of T))
        dataSource.Clear()
        ' Clearing the list alone does not repaint the grid, so the view re-reads it here.
        gridView.RefreshData()
    End Sub

    ''' <summary>
    ''' 为grid行定位移动时添加上下滚动
    ''' http://www.devexpress.com/Support/Center/Example/Details/K18268
    ''' </summary>
    ''' <param name="View"></param>
    ''' <param name="MoveHandler">drop之后,有可能没有回调,所以用这个</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub EnableRowDragReorder(Of T As Class)(View As GridView, MoveHandler As Func(Of Integer, Integer(), Boolean, Integer))
        ' Drag adorned window
        Dim Ghost As New DragFeedback()
        ' These locals are captured by every handler below and hold one drag's state for this
        ' view.
        Dim PressBounds As Rectangle = Rectangle.Empty
        Dim CurrentBounds As Rectangle = Rectangle.Empty
        Dim Grid As GridControl = View.GridControl
        Dim PressHit As GridHitInfo = Nothing
        Dim CurrentHit As GridHitInfo = Nothing
        Dim PreviousHit As GridHitInfo = Nothing
        Dim DropAbove As Boolean = False
        ' Without AllowDrop the grid never receives DragOver or DragDrop.
        Grid.AllowDrop = True

        View.OptionsDetail.EnableMasterViewMode = False
        ' Multi-select lets several rows be dragged together.
        View.OptionsSelection.MultiSelect = True

        AddHandler Grid.DragOver,
        Sub(sender, e)
            Dim p As Point = Grid.PointToClient(New Point(e.X, e.Y))
            ' A 30-pixel band at the top or bottom scrolls one row per DragOver event.
            If p.Y < 30 Then ' Mouse is in the Top AutoScroll area
                ' Keeps TopRowIndex from going below zero.
                If View.TopRowIndex >= 1 Then
                    View.TopRowIndex -= 1
                End If
            ElseIf p.Y > Grid.Height - 30 Then ' Mouse is in the Bottom AutoScroll area
                View.TopRowIndex += 1
            End If

            ' Dragged row objects get Move; other data such as file lists gets All so other drop
            ' handlers can accept it.
            If e.Data.GetDataPresent(GetType(T)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.All
            End If
        End Sub

        ' Stays negative when no move happened, which skips re-selection.
        Dim TargetIndex As Integer = -1
        AddHandler Grid.DragDrop,
        Sub(sender, e)
            Dim p As Point = Grid.PointToClient(New Point(e.X, e.Y))
            Dim rowHandle As Integer = View.CalcHitInfo(New Point(p.X, p.Y)).RowHandle
            Dim selectedRows As Integer() = View.GetSelectedRows()

            ' Drops outside any row, onto one of the dragged rows or of other data such as file
            ' lists do nothing.
            If rowHandle < 0 OrElse selectedRows.Contains(rowHandle) OrElse Not e.Data.GetDataPresent(GetType(T)) Then
                Return
            End If

            ' DropAbove is True when dragging upward, and the handle steps back one so the
            ' insert-after rule lands above the target. For example, in A B C D E, dragging E up
            ' onto C anchors on B, giving A B E C D.
            If DropAbove Then
                rowHandle -= 1

            End If
            ' Start to reorganize datasource, data will be fetched based on row indexes and not on values,
            ' to know what is current drop row too, in order to know where to insert dragged data (inside
            ' data source).

            If MoveHandler Is Nothing Then
                ' The default reorder needs the data source to be a List(Of T).
                TargetIndex = ReOrderDataSource(rowHandle, selectedRows.ToList(), TryCast(Grid.DataSource, List(Of T)))

            Else
                ' The handler gets the already shifted handle, the selected handles and DropAbove,
                ' and returns the new index of the first moved row or a negative value.
                TargetIndex = MoveHandler.Invoke(rowHandle, selectedRows, DropAbove)
            End If

            If TargetIndex >= 0 Then
                ' Force grid to refresh
                View.RefreshData()

                For Each i As Integer In selectedRows
                    View.UnselectRow(i)
                Next

                ' Select the moved rows at their new positions
                For selIdx As Integer = 0 To selectedRows.Length - 1
                    ' The moved rows sit together from TargetIndex on, in the order of
                    ' selectedRows.
                    View.SelectRow(selIdx + TargetIndex)
                Next

                View.FocusedRowHandle = TargetIndex
            End If
        End Sub

        AddHandler Grid.MouseDown,
        Sub(sender, e)
            Dim info As GridHitInfo = Nothing
            PressHit = Nothing
            If View.ActiveFilter.Count > 0 Then
                Exit Sub
            End If
            ' Dragging only starts when the view shows the list in its own order. Filter, sort,
            ' grouping or find text would make row handles differ from list indexes.
            If Not View.ActiveFilter.IsEmpty OrElse View.SortedColumns.Count > 0 OrElse View.GroupCount > 0 OrElse View.FindFilterText <> String.Empty Then
                Exit Sub
            End If
            info = View.CalcHitInfo(New Point(e.X, e.Y))
            ' Clicks with modifier keys are left to normal selection.
            If Control.ModifierKeys <> Keys.None Then
                Exit Sub
            End If
            If e.Button = MouseButtons.Left AndAlso info.RowHandle >= 0 AndAlso View.OptionsBehavior.Editable AndAlso Not View.OptionsBehavior.ReadOnly Then
                PressHit = info
                ' Resetting PressBounds and repainting the indicator makes CustomDrawRowIndicator
                ' record the pressed row's indicator bounds.
                PressBounds = Rectangle.Empty
                View.InvalidateRowIndicator(PressHit.RowHandle)
            End If
        End Sub

        AddHandler Grid.MouseMove,
        Sub(sender, e)
            If e.Button = MouseButtons.Left AndAlso PressHit IsNot Nothing Then
                Dim dragSize As Size = SystemInformation.DragSize
                Dim dragRect As New Rectangle(New Point(PressHit.HitPoint.X - dragSize.Width \ 2, PressHit.HitPoint.Y - dragSize.Height \ 2), dragSize)
                ' The drag begins only once the mouse leaves the system drag rectangle centred on
                ' the press point.
                If Not dragRect.Contains(New Point(e.X, e.Y)) Then
                    Dim pt = Grid.PointToScreen(e.Location)
                    ' The grid is repainted first so the captured ghost image shows the rows
                    ' without drag lines.
                    Grid.Refresh()

                    ' Drag adorned window, using the source row for the image
                    Dim dragBmp As Bitmap = CreateBitmap(Grid, PressBounds, View.SelectedRowsCount)
                    Ghost.StartDrag(dragBmp, New Point(pt.X + 1, pt.Y - Ghost.GetSize().Height \ 2), DragDropEffects.Move)

                    Dim obj As Object = View.GetRow(PressHit.RowHandle)
                    Try
                        ' DoDragDrop blocks until the drop ends. Only the pressed row is carried;
                        ' which rows move is taken from the selection at drop time.
                        Grid.DoDragDrop(obj, DragDropEffects.Move)
                    Catch
                        Ghost.EndDrag()
                    End Try

                    ' Marked handled so the grid does not also treat this move as a selection
                    ' drag.
                    DevExpress.Utils.DXMouseEventArgs.GetMouseArgs(e).Handled = True
                    ' Cleared so one press starts at most one drag.
                    PressHit = Nothing
                End If
            End If
        End Sub

        ' Finish dragging and destroy window
        AddHandler Grid.QueryContinueDrag,
        Sub(sender, e)
            ' On drop or cancel, the ghost is removed, the bounds reset and the grid repainted to
            ' erase any drawn line.
            If e.Action <> DragAction.Continue Then
                PressBounds = Rectangle.Empty
                Ghost.CancelDrag()
                Grid.Refresh()
                Return
            End If

            Ghost.UpdateDrag(New Point(Cursor.Position.X + 1, Cursor.Position.Y - Ghost.GetSize().Height \ 2), DragDropEffects.Move, False)

            Dim p As Point = Grid.PointToClient(Cursor.Position)
            '获取鼠标所在的行的hitinfo
            CurrentHit = View.CalcHitInfo(p)

            ' Displacement
            Dim indicatorOffset As Integer = 18
            ' CurrentBounds stays empty until the hovered row's indicator has been drawn, and no
            ' line is drawn before then.
            If CurrentBounds.Y > 2 Then
                ' Am I moving selected row's position?
                If CurrentHit IsNot Nothing AndAlso PressHit IsNot Nothing Then
                    If PreviousHit Is Nothing OrElse CurrentHit.RowHandle <> PreviousHit.RowHandle Then
                        ' no reason to move line from same row to the same
                        If CurrentHit.RowHandle <> PressHit.RowHandle Then
                            ' Lines are drawn straight onto the window, so any repaint erases
                            ' them.
                            Dim g As Graphics = Graphics.FromHwnd(Grid.Handle)
                            Dim markPen As New Pen(Brushes.Black, 2.0F)
                            ' Moving upward marks the top edge of the hovered row; moving downward
                            ' marks its bottom edge.
                            If CurrentHit.RowHandle < PressHit.RowHandle Then
                                ' draw up
                                g.DrawLine(markPen, New Point(indicatorOffset, CurrentBounds.Location.Y), New Point(Grid.Width - indicatorOffset, CurrentBounds.Location.Y))
                                DropAbove = True
                            ElseIf CurrentHit.RowHandle > PressHit.RowHandle Then
                                ' draw down
                                g.DrawLine(markPen, New Point(indicatorOffset, CurrentBounds.Location.Y + CurrentBounds.Height), New Point(Grid.Width - indicatorOffset, CurrentBounds.Location.Y + CurrentBounds.Height))
                                DropAbove = False
                            End If
                            markPen.Dispose()
                            g.Dispose()

                            Grid.Refresh()
                            PreviousHit = View.CalcHitInfo(p)
                            Return
                        End If
                    End If
                End If

                Dim gDefault As Graphics = Graphics.FromHwnd(Grid.Handle)
                Dim linePen As New Pen(Brushes.Black, 2.0F)
                If CurrentHit IsNot Nothing AndAlso PressHit IsNot Nothing Then
                    If CurrentHit.RowHandle < PressHit.RowHandle Then
                        ' draw up
                        gDefault.DrawLine(linePen, New Point(indicatorOffset, CurrentBounds.Location.Y), New Point(Grid.Width - indicatorOffset, CurrentBounds.Location.Y))
                        ' DropAbove only changes when the hovered row changes; if it disagrees
                        ' with the current direction the grid is repainted.
                        If Not DropAbove Then
                            Grid.Refresh()
                        End If
                    ElseIf CurrentHit.RowHandle > PressHit.RowHandle Then
                        ' draw down
                        gDefault.DrawLine(linePen, New Point(indicatorOffset, CurrentBounds.Location.Y + CurrentBounds.Height), New Point(Grid.Width - indicatorOffset, CurrentBounds.Location.Y + CurrentBounds.Height))
                        If DropAbove Then
                            Grid.Refresh()
                        End If
                    Else
                        ' Hovering the pressed row itself shows no line.
                        Grid.Refresh()
                    End If
                End If
                linePen.Dispose()
                gDefault.Dispose()
            Else
                Grid.Refresh()
            End If
            PreviousHit = View.CalcHitInfo(p)

        End Sub

        AddHandler View.CustomDrawRowIndicator,
        Sub(sender As Object, e As RowIndicatorCustomDrawEventArgs)
            ' PressBounds is caught once per press; after that the indicator bounds of the hovered
            ' row go into CurrentBounds.
            If PressBounds = Rectangle.Empty AndAlso PressHit IsNot Nothing AndAlso PressHit.RowHandle = e.RowHandle Then
                PressBounds = e.Bounds
            Else
                If CurrentHit IsNot Nothing AndAlso CurrentHit.RowHandle = e.RowHandle Then
                    CurrentBounds = e.Bounds
                End If
            End If
        End Sub

    End Sub

    ''' <summary>
    ''' 允许拖放文件
    ''' </summary>
    ''' <param name="gridControl"></param>
    ''' <param name="Callback">放下项回调</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub EnableFileDrop(gridControl As GridControl, Callback As Action(Of IList(Of String)))
        gridControl.AllowDrop = True
        AddHandler gridControl.DragEnter,
        Sub(sender, e)
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                ' Only file lists are accepted, shown with the Link effect.
                e.Effect = DragDropEffects.Link
            Else
                e.Effect = DragDropEffects.None
            End If
        End Sub
        AddHandler gridControl.DragDrop,
        Sub(sender, e)
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
            ' Data without a file list gives Nothing, and the callback is optional.
            If files IsNot Nothing Then
                Callback?.Invoke(files)
            End If
        End Sub
    End Sub

#Region "Base API"

    Private Function CreateBitmap(gc As GridControl, rect As Rectangle, rowCount As Integer) As Bitmap
        ' Captures the row to the right of the indicator, minus 18 pixels of right margin. With a
        ' 40-pixel indicator in a 500-pixel grid, the capture starts at x 41 and is 442 wide.
        Dim image As Bitmap = CaptureControl(gc, Nothing, rect.Width + 1, rect.Top, gc.Width - rect.Width - 18, rect.Height - 1)

        Dim bmp As New Bitmap(image.Width, image.Height)
        If rowCount > 1 Then
            ' Several rows get double height plus 4 pixels to hold the count label below the row
            ' image.
            bmp.Dispose()
            bmp = New Bitmap(image.Width, image.Height * 2 + 4)
        End If
        Using g As Graphics = Graphics.FromImage(bmp)
            g.DrawImage(image, New Point(0, 0))
            Using pen As New Pen(gc.ForeColor)
                'Draw the border around the control
                Dim pLT As New Point(1, 1)
                Dim pRT As New Point(image.Width - 1, 1)
                Dim pLB As New Point(1, image.Height - 2)
                Dim pRB As New Point(image.Width - 1, image.Height - 2)

                g.DrawLine(pen, pLT, pRT)
                g.DrawLine(pen, pLT, pLB)
                g.DrawLine(pen, pRT, pRB)
                g.DrawLine(pen, pLB, pRB)

                If rowCount > 1 Then
                    Dim count As String = StringTable.GetString(1600734950) & rowCount & StringTable.GetString(1600734965)
                    ' The font size is the captured height minus 11, so a 20-pixel capture gives
                    ' 9. The captured height must be above 11.
                    Dim font As New Font(StringTable.GetString(1600729011), image.Height - 11, FontStyle.Bold)
                    Dim sz As SizeF = g.MeasureString(count, font)
                    Dim y As Integer = pRB.Y + 3
                    ' Right-aligns the label, with a 2-pixel margin and 4 pixels of padding.
                    Dim x As Single = bmp.Width - 2 - sz.Width - 4
                    g.FillRectangle(Brushes.LightBlue, x, y, sz.Width + 4, sz.Height)
                    g.DrawString(count, font, Brushes.Crimson, New PointF(x + 2, y))
                    font.Dispose()
                End If
            End Using

            g.Dispose()
            image.Dispose()
        End Using
        Return bmp
    End Function

    Private Function CaptureControl(control As Control, bmp As Bitmap, sourceX As Integer, sourceY As Integer, clientWidth As Integer, clientHeight As Integer) As Bitmap

        ' Zero means the whole control.
        clientWidth = If(clientWidth = 0, control.Width, clientWidth)
        clientHeight = If(clientHeight = 0, control.Height, clientHeight)
        'Get the complete area
        If TypeOf control Is Form Then
            With control
                clientWidth = .ClientRectangle.Width
                clientHeight = .ClientRectangle.Height
            End With
        End If

        'Create a MemoryDC
        Dim hdc As IntPtr = NativeMethods2.GetDC(control.Handle)
        Dim memDC As IntPtr = NativeMethods2.CreateCompatibleDC(hdc)

        Dim hBitmap As IntPtr = NativeMethods2.CreateCompatibleBitmap(hdc, clientWidth, clientHeight)
        Dim hObject As IntPtr = NativeMethods2.SelectObject(memDC, hBitmap)
        'Draw the control in the MemoryDC
        Dim imgHbitmap As IntPtr = IntPtr.Zero
        Dim imghObject As IntPtr = IntPtr.Zero
        If bmp IsNot Nothing Then
            imgHbitmap = NativeMethods2.CreatePatternBrush(bmp.GetHbitmap())
            'Select the pattern brush of bmp into the MemoryDC
            imghObject = NativeMethods2.SelectObject(memDC, imgHbitmap)
        End If

        ' copy from offset x,y from screen to control's 0,0 coordinate
        NativeMethods2.BitBlt(memDC, 0, 0, clientWidth, clientHeight, hdc, sourceX, sourceY, 12583114UI)

        'Clear
        NativeMethods2.SelectObject(memDC, hObject)
        If imghObject <> IntPtr.Zero Then
            NativeMethods2.SelectObject(memDC, imghObject)

        End If

        NativeMethods2.ReleaseDC(control.Handle, hdc)
        DevExpress.Utils.Drawing.Helpers.NativeMethods.DeleteDC(memDC)
        ' The bitmap is read before its handle is deleted.
        Dim captured As Bitmap = Image.FromHbitmap(hBitmap)

        NativeMethods2.DeleteObject(hBitmap)

        If imgHbitmap <> IntPtr.Zero Then
            NativeMethods2.DeleteObject(imgHbitmap)
        End If
        Return captured
    End Function

    Private Function ReOrderDataSource(Of T As Class)(rowIndex As Integer, selectedRows As List(Of Integer), Items As List(Of T)) As Integer
        ' A moving row cannot anchor the drop: the nearest row above it that stays does, or none
        ' (-1) when every row above moves too.
        Do While selectedRows.Contains(rowIndex)
            rowIndex -= 1
        Loop
        Dim anchorIndex As Integer = rowIndex
        ' Minus one comes from stepping back from handle 0, or past moving rows up to it. The first
        ' row then stands in as the anchor, and the rows go to the top.
        If rowIndex = -1 Then
            anchorIndex = 0
        End If
        ' The anchor is taken by position before removal, because removal shifts positions.
        Dim Anchor As T = Items(anchorIndex)
        Dim MovingItems = selectedRows.Select(Function(i) Items(i)).ToList()

        '先删除
        For Each item In MovingItems
            Items.Remove(item)
        Next
        ' The anchor is found by reference, so equal but distinct items do not match.
        Dim index As Integer = Items.FindIndex(Function(o) o Is Anchor)

        If rowIndex >= 0 Then
            ' Changes the drop position so that objects are inserted below the target object, in this way
            ' user can select multiple rows in a group and move them in the same order below a working
            ' object
            index += 1
        Else
            index = 0
        End If

        '再插入
        Items.InsertRange(index, MovingItems)

        ' Returns the new index of the first moved item, which the caller uses to re-select the
        ' moved rows.
        Return Items.FindIndex(Function(o) o Is MovingItems(0))
    End Function

#End Region

End Module
