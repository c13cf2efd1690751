' Lists the drawing frames found for the current drawing and lets the user filter, rescale,
' relabel, sort, delete and preview them before plotting. It can also re-read drawing numbers or
' titles from a rectangle picked in the drawing. The shared DwgInfo is the data exchange: showing
' the window copies DwgInfo.FrameInfos into a private full list, and the filters then write a
' reduced list back to DwgInfo.FrameInfos, which the grid binds to. Temporary preview entities
' drawn into the drawing are tracked by ObjectId, so they can be erased before the next preview
' and when the window closes. Closing never destroys the window; it hides it, sets the frame
' signal and leaves ConfirmPlot telling the caller whether OK was accepted.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Panuon.UI.Silver
Imports PlotPresentation
Imports CyvoVel.Geometry
Imports CALVOVEL.CAD.Annotations
Imports CALVOVEL.CAD.Persistence
Imports CALVOVEL.CAD.Plot
Imports CALVOVEL.CAD.Windows.Sets
Imports CALVOVEL.Common.Contracts
Imports CALVOVEL.Common.Contracts.CAD
Imports CALVOVEL.Common.Contracts.CAD.Enums
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports ContractConstants = CALVOVEL.Common.Contracts.Constants

Namespace CALVOVEL.CAD.Windows
    Partial Public Class WindowFrameDetail
        Inherits WindowX
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Backing store shared by every instance; the window reads it on each show and replaces
        ''' its FrameInfos list when filtering or sorting.
        ''' </summary>
        Private Shared _DwgInfo As DwgInfo

        ''' <summary>
        ''' Shared so the caller can fill it before the window becomes visible; the visibility
        ''' handler reads FrameInfos at that moment.
        ''' </summary>
        Public Shared Property DwgInfo As DwgInfo
            Get
                Return _DwgInfo
            End Get
            Set(ByVal value As DwgInfo)
                _DwgInfo = value
            End Set
        End Property

        ''' <summary>
        ''' True only after OK passes its checks; reset to False on each show, on cancel and when a
        ''' running pick keeps the window open.
        ''' </summary>
        Public Shared Property ConfirmPlot As Boolean

        ''' <summary>
        ''' The paper menu is built once here, and OperateIdle starts True so closing and rectangle
        ''' picks are allowed until a background re-analysis begins.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            CreatePrintMenu()
            Me.OperateIdle = True
        End Sub

        ''' <summary>
        ''' The registered default is False, but the constructor sets True; False marks a running
        ''' re-analysis, during which Closing is refused and further picks return at once.
        ''' </summary>
        Public Shared ReadOnly OperateIdleProperty As DependencyProperty = DependencyProperty.Register(NameOf(OperateIdle), GetType(Boolean), GetType(WindowFrameDetail), New PropertyMetadata(False))

        Public Property OperateIdle As Boolean
            Get
                Return CBool(GetValue(OperateIdleProperty))
            End Get
            Set(value As Boolean)
                SetValue(OperateIdleProperty, value)
                ' Raised in addition to the dependency-property change, so bindings that listen
                ' through INotifyPropertyChanged also see the flag change.
                OnPropertyChanged(NameOf(OperateIdle))
            End Set
        End Property

        ''' <summary>
        ''' The full list from the last show. FilterFrameInfo always rebuilds the visible list from
        ''' it, so loosening a filter can bring rows back; only DeleteFrameMenuItems_OnClick removes
        ''' entries from it.
        ''' </summary>
        Private ReadOnly _lstAllinfo As New List(Of FrameInfo)

        ''' <summary>
        ''' 页面关闭时 需要重置所有框线
        ''' </summary>
        Private ReadOnly _previewObjectIds As New List(Of ObjectId)

        ''' <summary>
        ''' One menu item per paper size; the Tag keeps the LabeledPoint so MenuItems_OnClick can
        ''' read it back without a name lookup.
        ''' </summary>
        Private Sub CreatePrintMenu()
            For Each paper As LabeledPoint In AppState.PaperSizes
                Dim menuItem As New MenuItem
                menuItem.Header = paper.Name
                menuItem.Tag = paper
                AddHandler menuItem.Click, AddressOf MenuItems_OnClick
                Me._layoutMenuItem.Items.Add(menuItem)
            Next
        End Sub

        ''' <summary>
        ''' Runs on hide as well as show; only the transition to Visible does the setup below.
        ''' </summary>
        Private Sub WindowFrameDetail_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
            If Not Me.Visibility = System.Windows.Visibility.Visible Then
                Return
            End If
            ' The fixed-scale title is set last, so it wins when both print sets are enabled.
            Me.Title = Consts.AutoCalFrame
            If AppState.Analyzer.AutoScalePrintSet.Enable Then
                Me.Title = Consts.AutoCalFrame & AppState.Analyzer.AutoScalePrintSet.StandardFrameText & Consts.AutoFrameDoubleClickChange
            End If
            If AppState.Analyzer.FixedPrintSet.Enable Then
                Me.Title = Consts.FixedScale & AppState.Analyzer.FixedPrintSet.Scale
            End If
            ' The signal is reset while the window is shown and set again only in the Closing
            ' handler.
            WindowManager.GetFrameSignal().Reset()
            ConfirmPlot = False
            ' When DwgInfo is Nothing or has no frames, the full list stays empty and the filter,
            ' counters and grid binding are not refreshed.
            _lstAllinfo.Clear()

            ' With a null DwgInfo or list the comparison yields Nothing, which If treats as False.
            If DwgInfo?.FrameInfos?.Count > 0 Then
                For Each item In DwgInfo.FrameInfos
                    _lstAllinfo.Add(item)
                Next
                Call FilterFrameInfo()
                ' Selecting every row makes the batch scale, paper and menu actions apply to all
                ' frames until the user narrows the selection.
                Call MenuItem_SelectALL_Click(Nothing, Nothing)
            End If

            ' Removed again in Closing; BtnDrawTitleRect_Click detaches this visibility handler
            ' around its Hide/Show so this line does not add a second subscription.
            AddHandler AppState.Analyzer.PropertyChanged, AddressOf PlotSet_OnPropertyChanged

        End Sub

        ''' <summary>
        ''' The close is always cancelled and the window hidden, so the same instance can be shown
        ''' again; while a re-analysis runs, ConfirmPlot is cleared and the window stays open.
        ''' </summary>
        Private Sub WindowFrameDetail_OnClosing(sender As Object, e As CancelEventArgs) Handles Me.Closing
            e.Cancel = True
            If Not OperateIdle Then
                ConfirmPlot = False
                ControlDialogs.ShowNotice(Me, Consts.RunCommandAndClosed, Consts.Tips)
                Return
            End If
            ' Set before hiding, which is the only place the signal returns to the set state.
            WindowManager.GetFrameSignal().Set()
            Me.Visibility = System.Windows.Visibility.Hidden

            ' Preview entities belong to the drawing, so they are erased here or they would stay
            ' behind after the window is gone.
            Call RemoveOldPreviewObject()
            CadHelpers.UpdateScreen()

            RemoveHandler AppState.Analyzer.PropertyChanged, AddressOf PlotSet_OnPropertyChanged
        End Sub

        ''' <summary>
        ''' Only changes to the two print sets re-run the filter; every other analyzer property name
        ''' is ignored.
        ''' </summary>
        Private Sub PlotSet_OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(AppState.Analyzer.AutoScalePrintSet) OrElse e.PropertyName = NameOf(AppState.Analyzer.FixedPrintSet) Then
                FilterFrameInfo()
            End If

        End Sub

        ''' <summary>
        ''' A double-click on an editable cell returns so the cell can be edited; elsewhere it
        ''' switches to the frame's layout, draws its preview and zooms to it.
        ''' </summary>
        Private Sub DataGridFrame_OnMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            Dim point = e.GetPosition(_frameGrid)
            Dim cell = TryCast(_frameGrid.InputHitTest(point), DependencyObject).TryFindParent(Of DataGridCell)(String.Empty)
            If cell IsNot Nothing Then
                If Not cell.IsReadOnly Then
                    Return
                End If
            End If

            Dim frame = TryCast(_frameGrid.CurrentItem, FrameInfo)

            If frame Is Nothing Then
                Return
            End If
            Dim openLayout As Boolean
            Dim switcher As CadHelpers.LayoutSwitcher
            Dim act As Action
            Try
                ' Only one frame preview exists after this handler, as any earlier preview is
                ' erased first.
                Call Me.RemoveOldPreviewObject()

                ' openLayout is always True here, so the layout switch always runs under a
                ' document lock.
                openLayout = True

                switcher = New CadHelpers.LayoutSwitcher()
                switcher.LayoutName = frame.LayoutName
                ' The switch happens only when the frame names a non-empty layout different from
                ' the current one.
                If LayoutManager.Current.CurrentLayout <> switcher.LayoutName AndAlso Not ValueChecks.IsEmpty(CObj(switcher.LayoutName)) Then
                    switcher.ActiveDocument = AcadApp.DocumentManager.MdiActiveDocument
                    act = AddressOf switcher.SwitchToLayout
                    If openLayout Then
                        Using switcher.ActiveDocument.LockDocument()
                            act.Invoke()
                        End Using
                    Else
                        act.Invoke()
                    End If
                End If

                ' Drawn after the layout switch, so DrawPreviewFrame's TileMode check picks the
                ' space that is now active.
                Dim objectIds = SetNewPreviewObject(frame)
                _previewObjectIds.AddRange(objectIds)

                ' The zoom box uses the UCS-transformed rectangle, matching where the preview was
                ' drawn.
                Dim frameRect = ToUcsRectangle(frame)
                Dim extents As New Extents3d(New Point3d(frameRect.GetMinPoint().GetX(), frameRect.GetMinPoint().GetY(), 0.0), New Point3d(frameRect.GetMaxPoint().GetX(), frameRect.GetMaxPoint().GetY(), 0.0))

                ' The 1.15 factor pads one axis of the view, as ZoomCamera works out.
                Call WindowFrameDetail.ZoomCamera(extents, 1.15F)
                CadHelpers.UpdateScreen()
            Catch ex As System.Exception
                ControlDialogs.ShowMessage(Me, Consts.CodeRuntimeError & ex.Message, Consts.Tips)
            End Try
        End Sub

        ''' <summary>
        ''' After a cell edit, the current row's paper label is recomputed from its width, height
        ''' and scale by CalculatePaper.
        ''' </summary>
        Private Sub DataGridFrame_OnTextChanged(sender As Object, e As TextChangedEventArgs)
            Dim frame = TryCast(_frameGrid.CurrentItem, FrameInfo)

            If frame Is Nothing Then
                Return
            End If

            Call CalculatePaper(frame)
        End Sub

        ''' <summary>
        ''' Reacts only when the new selection is a paper size, and then derives the row's scale
        ''' from that paper's name.
        ''' </summary>
        Private Sub FrameComboBox_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If e.AddedItems IsNot Nothing AndAlso e.AddedItems.Count > 0 AndAlso TypeOf e.AddedItems(0) Is LabeledPoint Then
                Dim frame = TryCast(_frameGrid.CurrentItem, FrameInfo)
                If frame Is Nothing Then
                    Return
                End If
                Call RefreshFrameShowTextByEdit(frame)
            End If
        End Sub

        ''' <summary>
        ''' The chosen item's text is taken as a scale for every selected row; for example "100"
        ''' sets 100, while text that does not parse, or a value of 0 or below, changes nothing.
        ''' </summary>
        Private Sub DataGridFrame_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim addedItem = If(e.AddedItems?.Count > 0, e.AddedItems(0), Nothing)
            Dim scale As Double = If(addedItem Is Nothing, -1.0, StringParsing.ParseDouble(addedItem.ToString(), -1.0))
            If scale <= 0 Then
                Return
            End If
            Call BatchSetFrameScale(scale)
        End Sub

        ''' <summary>
        ''' 旧图新画
        ''' </summary>
        Private Sub WindowFrameDetail_BtnOldDwgReDrawnFrameClick(sender As Object, e As RoutedEventArgs)
            ' Every frame whose layout name differs from the literal gets scale 1 and a recomputed
            ' paper label; frames on that layout are left untouched.
            For Each item In DwgInfo.FrameInfos
                If item.LayoutName <> "布局1" Then
                    item.ActualScale = 1
                    CalculatePaper(item)
                End If
            Next
        End Sub

        ''' <summary>
        ''' OK needs at least one frame and at least one positive scale; frames without a scale only
        ''' cause a confirmation, and answering No keeps the window open.
        ''' </summary>
        Private Sub WindowFrameDetail_BtnFrameOKClick(sender As Object, e As RoutedEventArgs)
            If DwgInfo.FrameInfos.Count <= 0 Then
                ControlDialogs.ShowMessage(Me, Consts.WarningNoPlot, Consts.Tips)
                Return
            End If

            ' Example: scales {0, 50} pass this check because one is positive, then reach the
            ' prompt below because one is not.
            If Not DwgInfo.FrameInfos.Any(Function(info) info.ActualScale > 0) Then
                ControlDialogs.ShowMessage(Me, Consts.NoValidFrame, Consts.Tips)
                Return
            End If

            If DwgInfo.FrameInfos.Any(Function(frameInfo) frameInfo.ActualScale <= 0) Then

                Dim result = ControlDialogs.AskYesNo(Me, Consts.FrameNoScaleConfirm, Consts.IgnoreNDrawNFrames, Consts.OK, Consts.Cancel)
                If result = MessageBoxResult.No Then
                    Return
                End If

            End If
            ' Set before Close; if a re-analysis is running, the Closing handler clears it again
            ' and keeps the window open.
            ConfirmPlot = True
            DwgInfo.Refresh()
            Me.Close()

        End Sub

        Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)
            ConfirmPlot = False
            Me.Close()
        End Sub

        ''' <summary>
        ''' Two-stage filter: reliability against the analyzer's level, then area against the
        ''' largest frame of the full list, not of the reliability-filtered one.
        ''' </summary>
        Private Sub FilterFrameInfo()
            Dim filtered = New List(Of FrameInfo)
            For Each info In _lstAllinfo
                If info.Reliability >= AppState.Analyzer.FrameFilterLevel Then
                    filtered.Add(info)
                End If
            Next
            ' Example: a percentage of 20 gives 0.2; with a largest frame of 1000 by 700 (area
            ' 700000), frames under 140000 in area are dropped.
            Dim percentageCoefficient As Single = AppState.Analyzer.FrameFilterAreaPercentage / 100.0F
            ' A percentage of 0, or of 100 and above, turns the area filter off, and so does an
            ' empty list, which has no largest area.
            If percentageCoefficient > 0 AndAlso percentageCoefficient < 1 AndAlso _lstAllinfo.Count > 0 Then
                Dim maxArea As Double = _lstAllinfo.Max(Function(info) info.FrameHeight * info.FrameWidth)
                filtered = filtered.Where(Function(f) f.FrameHeight * f.FrameWidth >= percentageCoefficient * maxArea).ToList()
            End If
            ' A new list instance replaces the old one, so rows removed only from the view return
            ' here if they pass the filters.
            DwgInfo.FrameInfos = filtered
            RefreshFrames(False)
        End Sub

        ''' <summary>
        ''' Rebind clears ItemsSource first. A plain List raises no change notice after in-place
        ''' removals, so rebinding the same instance forces the grid to re-read it.
        ''' </summary>
        Private Sub RefreshFrames(rebind As Boolean)
            ''+++++++++++++++++++++++++DataGrid数据更新
            For n As Integer = 1 To DwgInfo.FrameInfos.Count
                ' Indexes are 1-based and follow list order, e.g. three rows get 1, 2, 3; preview
                ' labels print this number.
                DwgInfo.FrameInfos(n - 1).Index = n
            Next
            ' Counters are updated before rebinding, using the list just renumbered.
            RefreshFrameNum()
            If rebind Then
                _frameGrid.ItemsSource = Nothing
            End If
            _frameGrid.ItemsSource = DwgInfo?.FrameInfos
        End Sub

        ''' <summary>
        ''' 更新数据统计字符串表示
        ''' </summary>
        Private Sub RefreshFrameNum()
            ' Total is the full list, current is the visible list and removed is the difference,
            ' e.g. 12 total and 9 shown gives 3 removed, whether rows were filtered or removed
            ' from the list.
            _totalCountRun.Text = _lstAllinfo.Count.ToString()
            _removedCountRun.Text = (_lstAllinfo.Count - DwgInfo.FrameInfos.Count).ToString()
            _currentCountRun.Text = DwgInfo.FrameInfos.Count.ToString()
            ' Frames whose paper cannot be resolved add 0; the "####" format rounds to a whole
            ' number and prints nothing for a total of 0.
            Dim total = DwgInfo.FrameInfos.Sum(Function(frame As FrameInfo) If(frame.RuntimeFrame.ResolvePaper()?.GetResolution(), 0.0))
            _areaTextBlock.Text = "(累计:" & total.ToString("####")
        End Sub

        ''' <summary>
        ''' 批量设置比例
        ''' </summary>
        ''' <param name="scale"></param>
        Private Sub BatchSetFrameScale(scale As Double)
            ' Acts on the selected rows only and stops when nothing is selected.
            Dim listFrame = _frameGrid.SelectedItems.Cast(Of FrameInfo).ToList()
            If Not listFrame.HasItems() Then
                Return
            End If
            For Each frameInfo As FrameInfo In listFrame
                frameInfo.ActualScale = scale
                CalculatePaper(frameInfo)
            Next
        End Sub

        ''' <summary>
        ''' Looks up the paper by exact name; with no match the scale is left as it was.
        ''' </summary>
        Private Sub RefreshFrameShowTextByEdit(frame As FrameInfo)
            Dim paper As LabeledPoint = Nothing
            Dim frameText As String = frame.ShowFrameShowText
            For Each item As LabeledPoint In AppState.PaperSizes
                If item.Name = frameText Then
                    paper = item
                    Exit For
                End If
            Next
            If paper IsNot Nothing Then
                Dim paperShort = paper.GetYValue()
                Dim paperLong = paper.GetXValue()
                ' Comparing short side with short side and long with long makes the result
                ' independent of the frame's orientation.
                Dim frameShort = Math.Min(frame.RuntimeFrameCorrected.GetBaseRectangle().Width, frame.RuntimeFrameCorrected.GetBaseRectangle().Height)
                Dim frameLong = Math.Max(frame.RuntimeFrameCorrected.GetBaseRectangle().Width, frame.RuntimeFrameCorrected.GetBaseRectangle().Height)
                Dim shortScale = frameShort / paperShort
                Dim longScale = frameLong / paperLong
                ' The larger ratio makes the frame fit on both sides of the paper; example: a
                ' 30000 by 42000 frame on a paper with Y 297 and X 420 gives 101.01 and 100, so
                ' 101.01.
                frame.ActualScale = Math.Max(shortScale, longScale)
            End If
        End Sub

        ''' <summary>
        ''' 设置图框壳体
        ''' </summary>
        ''' <param name="frame"></param>
        Private Sub CalculatePaper(frame As FrameInfo)

            ' Negative scales are clamped to 0; a scale of 0 leaves the paper label untouched, as
            ' the block below is skipped.
            If frame.ActualScale <= 0 Then
                frame.ActualScale = 0
            End If

            If frame.ActualScale > 0 Then
                ' The tolerance of 1 applies to each side, in either orientation; example: 297.4
                ' by 420.8 matches a paper with Y 297 and X 420.
                Dim width = frame.Width
                Dim height = frame.Height
                Dim tolerance = 1

                ''默认
                frame.ShowFrameShowText = String.Empty

                ' The first match in AppState.PaperSizes order wins when several papers fit.
                Dim paper As LabeledPoint = (From item In AppState.PaperSizes
                                          Where (Math.Abs(item.GetYValue() - width) <= tolerance AndAlso Math.Abs(item.GetXValue() - height) <= tolerance) OrElse
                                                (Math.Abs(item.GetXValue() - width) <= tolerance AndAlso Math.Abs(item.GetYValue() - height) <= tolerance)
                                          Select item).FirstOrDefault()
                frame.ShowFrameShowText = If(paper Is Nothing, String.Empty, paper.Name)

                ' Fallback: the first paper whose name contains the marker text and whose Y value
                ' is within 1 of the frame's short side; the long side is not checked, and with no
                ' such paper the label stays empty.
                If String.IsNullOrEmpty(frame.ShowFrameShowText) Then

                    Dim shortSide = Math.Min(width, height)
                    Dim customPaper As LabeledPoint = (From item In AppState.PaperSizes
                                                  Where Math.Abs(item.GetYValue() - shortSide) <= tolerance AndAlso item.Name.Contains("自定义")
                                                  Select item).FirstOrDefault()
                    frame.ShowFrameShowText = If(customPaper Is Nothing, String.Empty, customPaper.Name)

                End If

            End If

        End Sub

        ''' <summary>
        ''' 批量设置图框
        ''' </summary>
        ''' <param name="paper"></param>
        Private Sub BatchSetFramePaper(paper As LabeledPoint)
            ' For every selected row the paper name is set first, then RefreshFrameShowTextByEdit
            ' turns that name into a scale.
            Dim listFrame = _frameGrid.SelectedItems.Cast(Of FrameInfo).ToList()
            If Not listFrame.HasItems() Then
                Return
            End If
            For Each frameInfo As FrameInfo In listFrame
                frameInfo.ShowFrameShowText = paper.Name
                RefreshFrameShowTextByEdit(frameInfo)
            Next
        End Sub

        ''' <summary>
        ''' The list is cleared after erasing so the same ids are not erased a second time.
        ''' </summary>
        Private Sub RemoveOldPreviewObject()
            CadHelpers.EraseObjects(_previewObjectIds.ToArray())
            _previewObjectIds.Clear()
        End Sub

        ''' <summary>
        ''' Removes rows only from the visible list; the full list keeps them, so the next filter
        ''' run can restore them and the removed counter counts them.
        ''' </summary>
        Private Sub FrameMenu_RemoveFromList_OnClick(s As Object, e As RoutedEventArgs)
            Dim listFrame = _frameGrid.SelectedItems.Cast(Of FrameInfo).ToList()
            If Not listFrame.HasItems() Then
                Return
            End If
            For Each frameInfo As FrameInfo In listFrame
                DwgInfo.FrameInfos.Remove(frameInfo)
            Next
            RefreshFrames(True)
        End Sub

        ''' <summary>
        ''' The batch dialog is shown first and the selection read afterwards; SetFrame takes
        ''' precedence over SetScale, and with neither set the rows are unchanged.
        ''' </summary>
        Private Sub BatchSetFrameMenuItems_OnClick(sender As Object, e As RoutedEventArgs)

            Dim dialog As New WindowFrameBatchSet()
            dialog.Owner = Me
            Dim result = dialog.ShowDialog()
            If result = True Then
                Dim batchSet As FrameBatchSet = dialog.FrameBatchSet
                Dim listFrame = _frameGrid.SelectedItems.Cast(Of FrameInfo).ToList()

                If Not listFrame.HasItems() Then
                    Return
                End If

                For Each frameInfo As FrameInfo In listFrame
                    If batchSet.SetFrame Then
                        frameInfo.ShowFrameShowText = batchSet.ShowFrameText
                        RefreshFrameShowTextByEdit(frameInfo)
                    ElseIf batchSet.SetScale Then
                        frameInfo.ActualScale = batchSet.PrintScale
                        CalculatePaper(frameInfo)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Unlike the remove-from-list action, this removes the rows from both lists, so no later
        ''' filter run brings them back.
        ''' </summary>
        Private Sub DeleteFrameMenuItems_OnClick(sender As Object, e As RoutedEventArgs)

            Dim listFrame = _frameGrid.SelectedItems.Cast(Of FrameInfo).ToList()

            If Not listFrame.HasItems() Then
                Return
            End If

            Dim result = ControlDialogs.AskYesNo(Me, String.Format(Consts.ConfirmDeleteNFrames, listFrame.Count), Consts.Confirm, Consts.Deleted, Consts.Cancel)
            If result = MessageBoxResult.No Then
                Return
            End If

            For Each item In listFrame
                DwgInfo.FrameInfos.Remove(item)
                _lstAllinfo.Remove(item)
            Next

            RefreshFrames(True)
        End Sub

        ''' <summary>
        ''' Zooms to the bounding box of all visible frames, on every layout, but draws preview
        ''' entities only for frames on the current layout.
        ''' </summary>
        Private Sub PreviewFramesMenuItem_OnClick(sender As Object, e As RoutedEventArgs)
            Call RemoveOldPreviewObject()
            If Not DwgInfo.FrameInfos.HasItems() Then
                Return
            End If
            Try
                ' One rectangle per visible frame, so the count matches the non-empty list checked
                ' above.
                Dim bounds As IList(Of RectangleW2d) = DwgInfo.FrameInfos.Select(Function(info) ToUcsRectangle(info)).ToList()
                If bounds IsNot Nothing AndAlso bounds.Count <> 0 Then
                    Dim minX = Double.MaxValue
                    Dim minY = Double.MaxValue
                    Dim maxX = Double.MinValue
                    Dim maxY = Double.MinValue
                    ' Each rectangle's two corners are tested against both min and max, because
                    ' after the UCS transform the first corner need not be the lower-left one.
                    For Each rect As RectangleW2d In bounds
                        minX = Math.Min(rect.GetMinPoint().GetX(), minX)
                        minX = Math.Min(rect.GetMaxPoint().GetX(), minX)
                        minY = Math.Min(rect.GetMinPoint().GetY(), minY)
                        minY = Math.Min(rect.GetMaxPoint().GetY(), minY)
                        maxX = Math.Max(rect.GetMinPoint().GetX(), maxX)
                        maxX = Math.Max(rect.GetMaxPoint().GetX(), maxX)
                        maxY = Math.Max(rect.GetMinPoint().GetY(), maxY)
                        maxY = Math.Max(rect.GetMaxPoint().GetY(), maxY)
                    Next
                    Call WindowFrameDetail.ZoomCamera(New Extents3d(New Point3d(minX, minY, 0.0), New Point3d(maxX, maxY, 0.0)), 1.15F)
                End If

                ' Frames are matched to the current layout by name, so frames from other layouts
                ' get no preview.
                Dim currentLayout = LayoutManager.Current.CurrentLayout
                Dim layoutFrames = DwgInfo.FrameInfos.Where(Function(info) info.LayoutName = currentLayout).ToList()
                Dim previewIds As New List(Of ObjectId)
                For Each frame As FrameInfo In layoutFrames
                    previewIds.AddRange(SetNewPreviewObject(frame))
                Next
                _previewObjectIds.AddRange(previewIds)
                CadHelpers.UpdateScreen()
            Catch ex As System.Exception
                ControlDialogs.ShowMessage(Me, StringTable.GetString(1600728015) & ex.Message, Consts.Tips)
            End Try
        End Sub

        ''' <summary>
        ''' The sender is expected to be a column header; only the drawing-title and drawing-number
        ''' headers open the prefix dialog, and the sort runs only when it returns True.
        ''' </summary>
        Private Sub MenuItemSort_OnClick(sender As Object, e As RoutedEventArgs)
            Dim header = TryCast(sender, DataGridColumnHeader)
            If header IsNot Nothing Then
                If header.Content.ToString() = Consts.DrawingTitle Then
                    Dim dialog = New WindowDrawTextSortPrefix()
                    dialog.Owner = Me
                    dialog.Title = Consts.DrawingTitle & Consts.SortInPrefix
                    Dim ret = dialog.ShowDialog()
                    If ret = True Then
                        Call SetSortFrame(DwgInfoType.DrawTitle, dialog.SortPrefixSet)
                    End If

                ElseIf header.Content.ToString() = Consts.DrawingNum Then
                    Dim dialog = New WindowDrawTextSortPrefix()
                    dialog.Owner = Me
                    dialog.Title = Consts.DrawingNum & Consts.SortInPrefix
                    Dim ret = dialog.ShowDialog()
                    If ret = True Then
                        Call SetSortFrame(DwgInfoType.DrawNo, dialog.SortPrefixSet)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Frames matching each prefix in turn are sorted and appended; the unmatched rest is
        ''' sorted and appended last, e.g. prefixes {"S", "A"} with S-1, A-1, A-2 and B-1 place S-1
        ''' first, then the A rows, then B-1.
        ''' </summary>
        Private Sub SetSortFrame(infoType As DwgInfoType, sortPrefixSet As SortPrefixSet)

            Dim sorted = New List(Of FrameInfo)

            ' With no prefixes the whole list is simply sorted by the comparer.
            If sortPrefixSet.Prefixes.HasItems() Then

                For Each item In sortPrefixSet.Prefixes

                    Dim matched = New List(Of FrameInfo)
                    If infoType = DwgInfoType.DrawNo Then
                        matched = (From f As FrameInfo In DwgInfo.FrameInfos
                                   Where (If(sortPrefixSet.MatchFuzzy, f.DrawNo.Contains(item), f.DrawNo.StartsWith(item)))).ToList()

                    ElseIf infoType = DwgInfoType.DrawTitle Then
                        matched = (From f As FrameInfo In DwgInfo.FrameInfos
                                   Where (If(sortPrefixSet.MatchFuzzy, f.DrawTitle.Contains(item), f.DrawTitle.StartsWith(item)))).ToList()
                    End If
                    ' Fuzzy matching uses Contains, otherwise StartsWith, so a frame can match
                    ' several prefixes.
                    matched.Sort(New DrawingNumberComparer(Of FrameInfo)(infoType))
                    matched.ForEach(Sub(pfx)
                                        ' The check compares references, so a frame matching
                                        ' several prefixes stays in the group of the first, while
                                        ' distinct rows with equal text are all kept.
                                        If sorted.All(Function(w) w IsNot pfx) Then
                                            sorted.Add(pfx)
                                        End If
                                    End Sub)

                Next

                Dim unmatched = New List(Of FrameInfo)
                For Each frame In DwgInfo.FrameInfos
                    If Not sorted.Any(Function(f) f Is frame) Then
                        unmatched.Add(frame)
                    End If
                Next
                unmatched.Sort(New DrawingNumberComparer(Of FrameInfo)(infoType))
                sorted.AddRange(unmatched)
            Else
                sorted.AddRange(DwgInfo.FrameInfos)
                sorted.Sort(New DrawingNumberComparer(Of FrameInfo)(infoType))
            End If
            ' The new order replaces the list and RefreshFrames(True) renumbers Index to follow
            ' it.
            DwgInfo.FrameInfos = sorted
            RefreshFrames(True)

        End Sub

        ''' <summary>
        ''' On Yes, ConfirmPlot is cleared, the plot manager is told a cancel is requested and the
        ''' window is closed; No changes nothing.
        ''' </summary>
        Private Sub DeleteMenuItems_OnClick(sender As Object, e As RoutedEventArgs)
            Dim result = ControlDialogs.AskYesNo(Me, Consts.ConfirmDeleteAllMyAnnos, Consts.Tips, Consts.OK, Consts.Cancel)
            If result = MessageBoxResult.Yes Then
                ConfirmPlot = False
                PlotManager.GetInstance().SetCancelRequested(True)
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Also called with Nothing arguments from the visibility handler to preselect every row.
        ''' </summary>
        Private Sub MenuItem_SelectALL_Click(sender As Object, e As RoutedEventArgs)
            Me._frameGrid.SelectAll()
        End Sub

        Private Sub BtnDrawTitleRect_OnClick(sender As Object, e As RoutedEventArgs)
            BtnDrawTitleRect_Click(DwgInfoType.DrawTitle, CType(sender, Button))
        End Sub

        ''' <summary>
        ''' Flow: ignore while busy, hide, let the user pick a rectangle, show again, find the frame
        ''' containing the pick, convert the pick to that frame's paper units, then re-read numbers
        ''' or titles in the background.
        ''' </summary>
        Private Sub BtnDrawTitleRect_Click(infoType As DwgInfoType, pickButton As Button)
            If Not Me.OperateIdle Then
                Return
            End If
            ' Hidden so the user can pick in the drawing. The setup in
            ' WindowFrameDetail_IsVisibleChanged is kept from re-running on this Show, as it would
            ' rebuild the full list from the filtered one and subscribe a second time.
            RemoveHandler Me.IsVisibleChanged, AddressOf WindowFrameDetail_IsVisibleChanged
            Me.Hide()
            Dim picked = CadHelpers.PickRectangle()
            Me.Show()
            AddHandler Me.IsVisibleChanged, AddressOf WindowFrameDetail_IsVisibleChanged
            ' A Nothing pick result ends the action without changes.
            If picked = Nothing Then
                Return
            End If
            Dim pickedMin As Point3d = picked.MinPoint
            Dim pickedMax As Point3d = picked.MaxPoint
            Dim matchedFrame As FrameInfo = Nothing
            ' The first frame in list order whose base rectangle holds the picked min corner,
            ' edges included, is used; the max corner is not tested.
            For Each frame As FrameInfo In DwgInfo.FrameInfos
                Dim baseRect As RectangleW2d = frame.RuntimeFrameCorrected.GetBaseRectangle()
                If baseRect.GetMinPoint().GetX() <= pickedMin.X AndAlso baseRect.GetMaxPoint().GetX() >= pickedMin.X AndAlso baseRect.GetMinPoint().GetY() <= pickedMin.Y AndAlso baseRect.GetMaxPoint().GetY() >= pickedMin.Y Then
                    matchedFrame = frame
                    Exit For
                End If
            Next

            If matchedFrame Is Nothing Then
                ControlDialogs.ShowMessage(Me, Consts.NoBelongFrameByRect, Consts.OperationError)
                Return
            End If
            If matchedFrame.ActualScale <= 0 Then
                ControlDialogs.ShowMessage(Me, Consts.NoValidScale, Consts.OperationError)
                Return
            End If

            ' The origin is the frame's lower-right corner (max X, min Y) of the corrected base
            ' rectangle.
            Dim ucsOriginTarget = New PointW2d(matchedFrame.RuntimeFrameCorrected.GetBaseRectangle().GetMaxPoint().GetX(), matchedFrame.RuntimeFrameCorrected.GetBaseRectangle().GetMinPoint().GetY())
            ' Example: base rectangle (0,0) to (42000,29700), scale 100, picked min (40000,1000)
            ' gives local (-20, 10), as (40000-42000)/100 and (1000-0)/100.
            Dim localRect As New RectangleW2d(
                New PointW2d((pickedMin.X - ucsOriginTarget.GetX()) / matchedFrame.ActualScale, (pickedMin.Y - ucsOriginTarget.GetY()) / matchedFrame.ActualScale), 0.0,
                New PointW2d((pickedMax.X - ucsOriginTarget.GetX()) / matchedFrame.ActualScale, (pickedMax.Y - ucsOriginTarget.GetY()) / matchedFrame.ActualScale))

            For Each frame As FrameInfo In DwgInfo.FrameInfos
                If frame.ActualScale > 0 Then
                    ' Every frame with a positive scale is given a style variant at factor 1/scale
                    ' with its corrected base rectangle; frames without a scale are skipped.
                    Call frame.RuntimeFrame.AddStyleVariants(1 / frame.ActualScale, frame.RuntimeFrameCorrected.GetBaseRectangle())
                End If
            Next

            ' From here until Completed runs, closing is refused and further picks return at once.
            Me.OperateIdle = False
            ButtonHelper.SetIsWaiting(pickButton, True)

            ' The work reads a copy, as the rows may be deleted, filtered or sorted meanwhile.
            Dim frames = DwgInfo.FrameInfos.ToList()
            Dim runner As New ControlDialogs.AsyncActionRunner()
            ' Runs on a worker thread; it sends the layout's serialized shape collector with the
            ' local rectangle, and the reply is rebuilt into a converter whose results are matched
            ' back to the copied frames.
            runner.Work = Sub()
                              '1.迭代全部FrameInfo中的绘图
                              Dim request = New DrawNoTitleReAnalyzeInfo() With {.DwgInfoType = infoType, .Rect = New RectD(localRect.GetMinX(), localRect.GetMinY(), localRect.Width, localRect.Height)}
                              ' First requires a runtime info for the matched frame's layout; the
                              ' rectangle goes as x, y, width and height.
                              request.ShapeCollectorBuff = DwgInfo.FrameAnalyzeRuntimeInfos.First(Function(info) info.LayoutName = matchedFrame.LayoutName).ShapeCollector.Serialize()
                              Dim converter = BlockConverter.Deserialize(AppState.Settings.Send(Of DrawNoTitleReAnalyzeInfo)(request, MessageKind.ReanalyzeDrawText, 30000).ShapeCollectorBuff)

                              ' Each payload lists runtime frame indices, and each index selects
                              ' both a runtime frame of the reply and, below, the row with the
                              ' same RuntimeFrameIndex.
                              For Each payload As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                  For Each idx In payload.GetIndices()
                                      Dim runtimeFrame = converter.GetGeometryBlock().GetRuntimeFrames()(idx)
                                      ' Results whose index matches no frame in the copied list
                                      ' are skipped.
                                      Dim f = frames.FirstOrDefault(Function(fin) fin.RuntimeFrameIndex = idx)
                                      If f Is Nothing Then
                                          Continue For
                                      End If

                                      ' Drawing number: left labels joined by "-", else right
                                      ' labels, else the footer text; example: left labels {"A",
                                      ' "12"} give "A-12".
                                      If infoType = DwgInfoType.DrawNo Then
                                          f.DrawNo = String.Empty
                                          If runtimeFrame.GetLeftLabels().HasItems() Then
                                              f.DrawNo = runtimeFrame.GetLeftLabels().Aggregate(Function(joined As String, label As String) joined & "-" & label)
                                          ElseIf runtimeFrame.GetRightLabels().HasItems() Then
                                              f.DrawNo = runtimeFrame.GetRightLabels().Aggregate(Function(joined As String, label As String) joined & "-" & label)
                                          ElseIf ValueChecks.IsNotEmpty(CObj(runtimeFrame.GetFooterText())) Then
                                              f.DrawNo = runtimeFrame.GetFooterText()
                                          End If

                                          ' Results longer than 30 characters are discarded and
                                          ' the number is left empty.
                                          If f.DrawNo.Length > 30 Then
                                              f.DrawNo = String.Empty
                                          End If

                                      ElseIf infoType = DwgInfoType.DrawTitle Then
                                          ' Drawing title: upper labels, else lower labels, else
                                          ' the title text, with the same joining and the same
                                          ' 30-character limit.
                                          f.DrawTitle = String.Empty
                                          If runtimeFrame.GetUpperLabels().HasItems() Then
                                              f.DrawTitle = runtimeFrame.GetUpperLabels().Aggregate(Function(joined As String, label As String) joined & "-" & label)
                                          ElseIf runtimeFrame.GetLowerLabels().HasItems() Then
                                              f.DrawTitle = runtimeFrame.GetLowerLabels().Aggregate(Function(joined As String, label As String) joined & "-" & label)
                                          ElseIf ValueChecks.IsNotEmpty(CObj(runtimeFrame.GetTitleText())) Then
                                              f.DrawTitle = runtimeFrame.GetTitleText()
                                          End If

                                          If f.DrawTitle.Length > 30 Then
                                              f.DrawTitle = String.Empty
                                          End If
                                      End If

                                      ' The values were set on the worker thread; the change
                                      ' notice is raised synchronously on the UI thread so the
                                      ' grid re-reads the row.
                                      Me.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(Sub()
                                                                                                     f.NotifyPropertyChanged()
                                                                                                 End Sub))
                                  Next
                              Next
                          End Sub
            ' Owner and Caption go to the runner; BusyChanged is an empty handler invoked once
            ' with False before the task starts.
            runner.Owner = Me
            runner.BusyChanged = Sub(isBusy)
                                 End Sub
            ' Restores the idle flag and the button's waiting state set before the run.
            runner.Completed = Sub(completed)
                                   Me.OperateIdle = True
                                   ButtonHelper.SetIsWaiting(pickButton, False)
                               End Sub
            runner.Caption = StringTable.GetString(1600727248)
            runner.Error = Nothing
            runner.BusyChanged?.Invoke(False)
            ' The continuation is attached before Start, so completion dispatch cannot be missed
            ' even for a very short run.
            Dim workTask As New Task(AddressOf runner.RunAction)
            workTask.ContinueWith(New Action(Of Task)(AddressOf runner.DispatchCompletion))
            workTask.Start()

        End Sub

        Private Sub BtnDrawNoRect_OnClick(sender As Object, e As RoutedEventArgs)
            BtnDrawTitleRect_Click(DwgInfoType.DrawNo, CType(sender, Button))

        End Sub

        ''' <summary>
        ''' Reads back the paper stored in the Tag by CreatePrintMenu and applies it to the selected
        ''' rows.
        ''' </summary>
        Private Sub MenuItems_OnClick(sender As Object, e As RoutedEventArgs)
            Dim item = TryCast(sender, MenuItem)
            If item Is Nothing Then
                Return
            End If
            Dim paper = TryCast(item.Tag, LabeledPoint)
            If paper Is Nothing Then
                Return
            End If
            BatchSetFramePaper(paper)
        End Sub

        ''' <summary>
        ''' Only the two corners are transformed; the base rectangle's angle is kept unchanged in
        ''' the result.
        ''' </summary>
        Private Shared Function ToUcsRectangle(frame As FrameInfo) As RectangleW2d
            Dim baseRect As RectangleW2d = frame.RuntimeFrameCorrected.GetBaseRectangle()
            Dim matUcs As Transform2D = frame.MatUCS
            Dim minPoint As PointW2d = baseRect.GetMinPoint()
            Dim maxPoint As PointW2d = baseRect.GetMaxPoint()
            minPoint = minPoint.TransformBy(matUcs)
            maxPoint = maxPoint.TransformBy(matUcs)
            Return New RectangleW2d(minPoint, baseRect.GetAngle(), maxPoint)
        End Function

        ''' <summary>
        ''' A preview is the outline with diagonals in colour index 10 plus the frame's Index as
        ''' text in colour index 6; all ids are returned so RemoveOldPreviewObject can erase them.
        ''' </summary>
        Private Shared Function SetNewPreviewObject(frame As FrameInfo) As List(Of ObjectId)
            Dim objectIds As New List(Of ObjectId)
            objectIds.AddRange(DrawPreviewFrame(frame, 10))
            objectIds.AddRange(DrawPreviewIndex(frame, frame.Index.ToString(), 6))
            Return objectIds
        End Function

        ''' <summary>
        ''' Makes sure the preview layer exists and cannot be plotted, so previews never reach a
        ''' plot; any exception is swallowed and the caller carries on.
        ''' </summary>
        Private Shared Sub EnsurePreviewLayer()
            Try
                Dim doc = AcadApp.DocumentManager.MdiActiveDocument
                Dim db = doc.Database
                Using doc.LockDocument()
                    Using tr = db.TransactionManager.StartTransaction()
                        Dim layers = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                        If layers.Has(ContractConstants.ProductId) Then
                            CType(tr.GetObject(layers(ContractConstants.ProductId), OpenMode.ForWrite), LayerTableRecord).IsPlottable = False
                        Else
                            Dim layer As New LayerTableRecord() With {.IsPlottable = False}
                            layer.Name = ContractConstants.ProductId
                            layer.Color = Color.FromColorIndex(ColorMethod.ByAci, 1S)
                            ' The table was opened for read, so it must be upgraded before a layer
                            ' can be added.
                            layers.UpgradeOpen()
                            layers.Add(layer)
                            tr.AddNewlyCreatedDBObject(layer, True)
                        End If
                        tr.Commit()
                    End Using
                End Using
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' Draws a closed outline and both diagonals from the frame's transformed vertices into
        ''' model space when TileMode is on, otherwise paper space; any failure returns Nothing.
        ''' </summary>
        Private Shared Function DrawPreviewFrame(frame As FrameInfo, colorIndex As Integer) As List(Of ObjectId)
            Dim vertexes As New List(Of PointW2d)
            For Each vertex As PointW2d In frame.RuntimeFrameCorrected.GetBaseRectangle().GetVertexes()
                vertexes.Add(vertex.TransformBy(frame.MatUCS))
            Next
            Try
                EnsurePreviewLayer()
                Dim borderId, firstDiagonalId, secondDiagonalId As ObjectId
                Dim doc = AcadApp.DocumentManager.MdiActiveDocument
                Dim db = doc.Database
                Using doc.LockDocument()
                    Using tr = db.TransactionManager.StartTransaction()
                        Dim table = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                        Dim spaceName = If(db.TileMode, BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace)
                        Dim space = CType(tr.GetObject(table(spaceName), OpenMode.ForWrite), BlockTableRecord)
                        ' Line width is 1/100 of the distance in X between the first two vertices,
                        ' so it grows with the frame; example: 42000 gives 420.
                        Dim lineWidth = Math.Abs(vertexes(0).GetX() - vertexes(1).GetX()) / 100.0
                        Dim p0 As New Point2d(vertexes(0).GetX(), vertexes(0).GetY())
                        Dim p1 As New Point2d(vertexes(1).GetX(), vertexes(1).GetY())
                        Dim p2 As New Point2d(vertexes(2).GetX(), vertexes(2).GetY())
                        Dim p3 As New Point2d(vertexes(3).GetX(), vertexes(3).GetY())

                        Dim border As New Polyline()
                        border.SetDatabaseDefaults()
                        border.AddVertexAt(0, p0, 0.0, lineWidth, lineWidth)
                        border.AddVertexAt(1, p1, 0.0, lineWidth, lineWidth)
                        border.AddVertexAt(2, p2, 0.0, lineWidth, lineWidth)
                        border.AddVertexAt(3, p3, 0.0, lineWidth, lineWidth)
                        ' The vertices need at least four entries; all three polylines commit
                        ' together in one transaction.
                        border.Closed = True
                        border.ColorIndex = colorIndex
                        border.Layer = ContractConstants.ProductId
                        borderId = space.AppendEntity(border)
                        tr.AddNewlyCreatedDBObject(border, True)

                        Dim firstDiagonal As New Polyline()
                        firstDiagonal.SetDatabaseDefaults()
                        firstDiagonal.AddVertexAt(0, p0, 0.0, lineWidth, lineWidth)
                        firstDiagonal.AddVertexAt(1, p2, 0.0, lineWidth, lineWidth)
                        firstDiagonal.ColorIndex = colorIndex
                        firstDiagonal.Layer = ContractConstants.ProductId
                        firstDiagonalId = space.AppendEntity(firstDiagonal)
                        tr.AddNewlyCreatedDBObject(firstDiagonal, True)

                        Dim secondDiagonal As New Polyline()
                        secondDiagonal.SetDatabaseDefaults()
                        secondDiagonal.AddVertexAt(0, p1, 0.0, lineWidth, lineWidth)
                        secondDiagonal.AddVertexAt(1, p3, 0.0, lineWidth, lineWidth)
                        secondDiagonal.Layer = ContractConstants.ProductId
                        secondDiagonal.ColorIndex = colorIndex
                        secondDiagonalId = space.AppendEntity(secondDiagonal)
                        tr.AddNewlyCreatedDBObject(secondDiagonal, True)

                        tr.Commit()
                    End Using
                End Using
                Return New List(Of ObjectId) From {borderId, firstDiagonalId, secondDiagonalId}
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the id of the text style named from the string table, creating it with its font
        ''' files when missing.
        ''' </summary>
        Private Shared Function GetPreviewTextStyleId() As ObjectId
            Dim doc = AcadApp.DocumentManager.MdiActiveDocument
            Dim db = doc.Database
            Using doc.LockDocument()
                Using tr = db.TransactionManager.StartTransaction()
                    Dim styleName = StringTable.GetString(1600722087)
                    ' On the lookup path the transaction ends without Commit, which only discards
                    ' the write-open of the table, as nothing was changed.
                    Dim styles = CType(tr.GetObject(db.TextStyleTableId, OpenMode.ForWrite), TextStyleTable)
                    If Not styles.Has(styleName) Then
                        Dim style As New TextStyleTableRecord()
                        style.Name = styleName
                        style.FileName = StringTable.GetString(1600722106)
                        style.BigFontFileName = StringTable.GetString(1600722245)
                        Dim styleId = styles.Add(style)
                        tr.AddNewlyCreatedDBObject(style, True)
                        tr.Commit()
                        Return styleId
                    End If
                    For Each id As ObjectId In styles
                        If CType(id.GetObject(OpenMode.ForNotify), TextStyleTableRecord).Name = styleName Then
                            Return id
                        End If
                    Next
                    Return ObjectId.Null
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Places the text at the centre of the frame's UCS rectangle and returns its single id.
        ''' </summary>
        Private Shared Function DrawPreviewIndex(frame As FrameInfo, text As String, colorIndex As Integer) As List(Of ObjectId)
            Dim objectIds As New List(Of ObjectId)
            Dim doc = AcadApp.DocumentManager.MdiActiveDocument
            Dim db = doc.Database
            Using doc.LockDocument()
                Using tr = db.TransactionManager.StartTransaction()
                    Dim table = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                    Dim spaceName = If(db.TileMode, BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace)
                    Dim space = CType(tr.GetObject(table(spaceName), OpenMode.ForWrite), BlockTableRecord)
                    Dim styleId = GetPreviewTextStyleId()
                    EnsurePreviewLayer()

                    Dim label As New DBText()
                    label.ColorIndex = colorIndex
                    label.TextString = text
                    Dim bounds = ToUcsRectangle(frame)
                    ' Text height is half the rectangle's height, e.g. 29700 gives 14850, and the
                    ' thickness is a tenth of that.
                    Dim textHeight = bounds.GetHeightY() * 0.5
                    label.Height = textHeight
                    label.Thickness = label.Height * 0.1
                    label.HorizontalMode = TextHorizontalMode.TextCenter
                    label.VerticalMode = TextVerticalMode.TextVerticalMid
                    label.TextStyleId = styleId
                    label.Layer = ContractConstants.ProductId
                    ' The text is transformed by the frame's UCS matrix before its position is
                    ' set.
                    label.TransformBy(MatrixFactory.ToMatrix3d(frame.MatUCS))
                    Dim minPoint = bounds.GetMinPoint()
                    ' Set after the transform, so the position is the centre of the already
                    ' transformed bounds rather than a transformed point.
                    label.AlignmentPoint = New Point3d(minPoint.GetX() + bounds.GetWidthX() / 2.0, minPoint.GetY() + bounds.GetHeightY() / 2.0, 0.0)
                    ' Using disposes the managed wrapper after the entity is added to the
                    ' database.
                    Using label
                        Dim labelId = space.AppendEntity(label)
                        tr.AddNewlyCreatedDBObject(label, True)
                        objectIds.Add(labelId)
                    End Using
                    tr.Commit()
                    Return objectIds
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Zooms the current view to the given box; an all-zero box means the drawing's extents,
        ''' and paper extents when the system variable read here equals 1.
        ''' </summary>
        Private Shared Sub ZoomCamera(extents As Extents3d, factor As Single)
            Dim doc = AcadApp.DocumentManager.MdiActiveDocument
            Dim db = doc.Database
            Dim minPt = extents.MinPoint
            Dim maxPt = extents.MaxPoint
            ' Equals compares with the origin, the value of a default Point3d.
            If maxPt.Equals(New Point3d()) AndAlso minPt.Equals(New Point3d()) Then
                minPt = db.Extmin
                maxPt = db.Extmax
                Dim sysValue = AcadApp.GetSystemVariable(StringTable.GetString(1600722074))
                If sysValue IsNot Nothing AndAlso StringParsing.ParseInt(sysValue.ToString(), 0) = 1 Then
                    minPt = db.Pextmin
                    maxPt = db.Pextmax
                End If
            End If
            ' The view object is changed and written back inside this transaction, which is then
            ' committed.
            Using tr = doc.TransactionManager.StartTransaction()
                Using view = doc.Editor.GetCurrentView()
                    Dim worldToEye As Matrix3d
                    ' A second view read is used only to build the matrix from view direction,
                    ' target and twist.
                    Using currentView = AcadApp.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
                        worldToEye = Matrix3d.PlaneToWorld(currentView.ViewDirection)
                        worldToEye = Matrix3d.Displacement(currentView.Target - Point3d.Origin) * worldToEye
                        worldToEye = Matrix3d.Rotation(-currentView.ViewTwist, currentView.ViewDirection, currentView.Target) * worldToEye
                        ' Inverting the eye-to-world matrix gives world-to-eye, so the box below
                        ' is measured in screen axes.
                        worldToEye = worldToEye.Inverse()
                    End Using
                    Dim box As New Extents3d(minPt, maxPt)
                    box.TransformBy(worldToEye)
                    maxPt = box.MaxPoint
                    minPt = box.MinPoint
                    ' Aspect ratio of the current view, used to pick which axis of the box gets
                    ' the padding.
                    Dim ratio = view.Width / view.Height
                    Dim center As New Point2d((maxPt.X + minPt.X) / 2.0, (maxPt.Y + minPt.Y) / 2.0)
                    Dim width = Math.Abs(maxPt.X - minPt.X)
                    Dim height = Math.Abs(maxPt.Y - minPt.Y)
                    ' Example: ratio 1.6 and a 1000 by 1000 box give 1 < 1.6, so only the height
                    ' is multiplied to 1150 and the width stays 1000.
                    If width / height < ratio Then
                        height *= factor
                    Else
                        width *= factor
                    End If
                    view.Width = width
                    view.Height = height
                    view.CenterPoint = center
                    doc.Editor.SetCurrentView(view)
                    tr.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Raised by OnPropertyChanged, which the OperateIdle setter calls on every change.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises the event with this window as sender and the given property name.
        ''' </summary>
        <NotifyPropertyChangedInvocator>
        Protected Overridable Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace
