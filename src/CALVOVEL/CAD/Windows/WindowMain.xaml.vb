' Hosts the main plotting window inside AutoCAD. Users list drawings, pick rectangular regions and
' named plot ranges, choose the plot style, fonts and output folder, and then hand the list to a
' PlotManager. The constructor wires the PlotManager's Finished, ProgressChanged and DataReceived
' callbacks, and each callback is marshalled to the UI thread through the Dispatcher. Most
' settings changes are written straight to AppState.Analyzer and persisted with Save. StartProcess
' validates the settings, hides the window and sends the drawings; NotifyFilingResult shows the
' window again and reports any error. AppState.Documents and AppState.Sheets are shared lists that
' are cleared on document activation, on cancellation and by the clear buttons.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Autodesk.AutoCAD.PlottingServices
Imports Panuon.UI.Silver
Imports PlotPresentation
Imports CALVOVEL.CAD.Persistence
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace CALVOVEL.CAD.Windows
Class WindowMain

    ''' <summary>
    ''' Set only by ReceiveSession and stays Nothing until the plot manager delivers a context;
    ''' until then the link handlers open their fixed fallback pages.
    ''' </summary>
    Private _session As SessionState
    ReadOnly _plotManager As New PlotManager()
    ''' <summary>
    ''' InitializeComponent must run first, because the title-bar buttons, combos and text boxes
    ''' used by the following calls are created there; BindComboBoxData returns before the fonts
    ''' have actually loaded.
    ''' </summary>
    Sub New()
        InitializeComponent()
        InittitlebuttonsEvent()
        LoadPlotStyles()
        Initdata()
        BindComboBoxData()
        _plotManager.Finished = AddressOf NotifyFilingResult

        ' The Index is bounds-checked against DwgInfos before scrolling, so -1 or a stale index is
        ' ignored. The wait dialog is touched only when both caption and description are
        ' non-empty: it is opened on the first such report and updated in place afterwards.
        _plotManager.ProgressChanged = Sub(sender, x)
                                                 Dispatcher.Invoke(New Action(Sub()
                                                                                  If x.Index >= 0 AndAlso x.Index < AppState.Analyzer.DwgInfos.Count Then
                                                                                      _dwgGrid.ScrollIntoView(_dwgGrid.Items(x.Index))
                                                                                  End If
                                                                                  If Not String.IsNullOrEmpty(x.Caption) AndAlso Not String.IsNullOrEmpty(x.Description) Then
                                                                                      If Not WaitDialog.IsVisible() Then
                                                                                          WaitDialog.ShowOrUpdate(x.Caption, x.Description)
                                                                                      Else
                                                                                          WaitDialog.SetCaption(x.Caption)
                                                                                          WaitDialog.SetDescription(x.Description)
                                                                                      End If
                                                                                  End If
                                                                              End Sub))
                                             End Sub

        _plotManager.DataReceived = AddressOf ReceiveSession

        AddHandler AcadApp.DocumentManager.DocumentActivated, AddressOf OnDocumentActivated
        ' Adding the entry at the end makes it the last item, so Count - 1 selects it no matter
        ' how many items the markup already declared.
        _versionCombo.Items.Add(New ComboBoxItem() With {.Content = "默认打印样式表（STB）"})
        _versionCombo.SelectedIndex = _versionCombo.Items.Count - 1
        Dim verinfo = Me.[GetType]().Assembly.GetName().Version
        Title += $"_V{verinfo.Major}.{verinfo.Minor}.{verinfo.Build}"
        _versionText.Text = $"V{verinfo.Major}.{verinfo.Minor}.{verinfo.Build}.{verinfo.Revision}"

    End Sub

    ''' <summary>
    ''' Fires on every DocumentActivated event, so picked regions and named ranges never carry over
    ''' into another drawing.
    ''' </summary>
    Private Sub OnDocumentActivated(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        AppState.Sheets.Clear()
        AppState.Documents.Clear()
    End Sub

#Region "标题栏按键"
    Private Sub InittitlebuttonsEvent()
        ' The buttons are found by name inside the custom caption header; their handlers are
        ' defined in the partial class half of WindowMain.
        Dim header As DependencyObject = CType(WindowXCaption.GetHeader(Me), DependencyObject)
        Dim btnCustom = Descendants(Of Button)(header, "buttoncustom")
        Dim btnhelp = Descendants(Of Button)(header, "buttonhelp")
        AddHandler btnCustom.Click, AddressOf OpenCustomsite
        AddHandler btnhelp.Click, AddressOf OpenHelpdocument
    End Sub

#End Region

#Region "TabControl"


    Private Sub LoadPlotStyles()
        Try
            Dim Items As New List(Of ComboBoxItem)()
            ' Only file names are displayed, so the saved PlotStyle is matched against a file
            ' name, and FindIndex gives -1 with no selection when it is absent. Any exception is
            ' swallowed and leaves the combo as it was.
            Dim styles = PlotConfigManager.ColorDependentPlotStyles
            For Each item As String In styles
                Dim content As String = Path.GetFileName(item)
                Items.Add(New ComboBoxItem() With {.Content = content})

            Next
            _plotStyleCombo.ItemsSource = Items
            _plotStyleCombo.SelectedIndex = Items.FindIndex(Function(x) x.Content.ToString() = AppState.Analyzer.PlotStyle)
        Catch
        End Try

    End Sub


    Private Sub switchDwgTab(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Closing is cancelled and the window is only hidden, so the same instance and its event
    ''' subscriptions survive and WindowManager can show it again.
    ''' </summary>
    Private Sub mainWindow_Closing(sender As Object, e As CancelEventArgs)
        Me.Hide()
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Every tab is first reset to the brOut brush and then the newly selected tab gets brIn; a
    ''' missing resource yields Nothing through TryCast.
    ''' </summary>
    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If TypeOf sender Is TabControl Then
            If e.AddedItems?.Count > 0 Then
                Dim selItem = TryCast(e.AddedItems(0), TabItem)
                If selItem IsNot Nothing Then
                    For Each item As TabItem In _mainTabs.Items
                        Dim br = TryCast(Me.Resources("brOut"), Brush)
                        IconHelper.SetForeground(item, br)
                    Next
                    IconHelper.SetForeground(selItem, TryCast(Me.Resources("brIn"), Brush))
                End If
            End If
        End If
    End Sub

#End Region


#Region "图框栏"
    Private Sub PickFigureRegion(sender As Object, e As RoutedEventArgs)
        ' The window is minimized so the user can pick in the drawing, and it is restored and
        ' activated afterwards whether or not the pick produced a region.
        Me.WindowState = WindowState.Minimized
        Dim region As Autodesk.AutoCAD.DatabaseServices.Extents3d = CadHelpers.PickRectangle()
        ' Only rectangles with non-zero width and height are kept; a result with zero width or
        ' zero height adds nothing.
        If Math.Abs(region.MinPoint.X - region.MaxPoint.X) > 0 Then
            If Math.Abs(region.MinPoint.Y - region.MaxPoint.Y) > 0 Then
                Dim entries As ObservableCollection(Of BoundingEntry) = AppState.Documents
                Dim entry As New BoundingEntry()
                ' Numbering is 1-based, so with two regions listed the new one gets 3; each entry
                ' is given a Clone of the current output direction setting.
                entry.SetIndex(AppState.Documents.Count + 1)
                entry.SetExtents(region)
                entry.SetEntity(AppState.Analyzer.OutputDirectionSet.Clone())
                entries.Add(entry)
            End If
        End If
        Me.WindowState = WindowState.Normal
        Me.Activate()
    End Sub

    Private Sub clear_fig_click(sender As Object, e As RoutedEventArgs)
        AppState.Documents.Clear()
    End Sub

    ''' <summary>
    ''' A row button's Tag holds either a region or a named range; each TryCast removes the item
    ''' from its own list, and the cast that does not match has no effect.
    ''' </summary>
    Private Sub Clearblockitem(sender As Object, e As RoutedEventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button IsNot Nothing Then
            Dim entry = TryCast(button.Tag, BoundingEntry)
            If entry IsNot Nothing Then
                AppState.Documents.Remove(entry)
            End If
            Dim sheet = TryCast(button.Tag, NamedItem)
            If sheet IsNot Nothing Then
                AppState.Sheets.Remove(sheet)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Filters by hiding items rather than changing the source, comparing in lower case; an empty
    ''' search shows every item again.
    ''' </summary>
    Private Sub BlockFilter(sender As Object, e As Panuon.UI.Silver.Core.SearchTextChangedEventArgs)
        Dim combo = CType(sender, ComboBox)
        Dim searchText = e.Text.ToLower()
        For Each item As ComboBoxItem In combo.Items
            If Extension.IsNullOrEmpty(searchText) OrElse item.Content.ToString().ToLower().Contains(searchText) Then
                item.Visibility = Visibility.Visible
            Else
                item.Visibility = Visibility.Collapsed
            End If
        Next
    End Sub



    Private Sub plotstyleCMB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            ' The chosen file name is persisted at once through Save. Failures are ignored.
            If e.AddedItems?.Count > 0 Then
                Dim value = (TryCast(e.AddedItems(0), ComboBoxItem))?.Content.ToString()
                AppState.Analyzer.PlotStyle = value
                AppState.Analyzer.Save()
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Plotter.exe is looked for in the host application's startup folder. WaitForExit blocks the
    ''' UI thread until the tool closes, and the style list is then reloaded so new files show up.
    ''' Any exception shows the fallback message.
    ''' </summary>
    Private Sub OpenPlotStyleManager(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
        Try
            Dim plotterPath = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Plotter.exe")
            If File.Exists(plotterPath) Then
                Process.Start(plotterPath).WaitForExit()
                LoadPlotStyles()
            Else
                ControlDialogs.ShowMessage(Me, "未找到任何打印样式文件，请检查按钮右侧路径是否正常", "错误")
            End If
        Catch
            ControlDialogs.ShowMessage(Me, "打开打印样式管理器失败，请手动打开打印样式管理器，通过搜索框选择相应的打印样式。", "错误")
        End Try
        Me.WindowState = WindowState.Normal
    End Sub

#End Region

#Region "参数栏"

    ''' <summary>
    ''' 打开打印样式所在文件夹
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OpenPlotStyleFolder(sender As Object, e As RoutedEventArgs)
        Try
            ' Opens the folder of the first color-dependent style; with no styles FirstOrDefault
            ' gives Nothing, the call throws, and the failure message is shown.
            Process.Start(Path.GetDirectoryName(PlotConfigManager.ColorDependentPlotStyles.Cast(Of String)().FirstOrDefault()))
        Catch ex As Exception
            ControlDialogs.ShowMessage(Me, "打开文件夹失败", "错误")
        End Try

    End Sub

    ''' <summary>
    ''' Shared by the font combos: an empty or missing value is ignored and skips Save, and only the
    ''' combo that raised the event updates its own FontSet field.
    ''' </summary>
    Private Sub ChoosedFonts(sender As Object, e As SelectionChangedEventArgs)
        Dim combo As ComboBox = CType(sender, ComboBox)
        If e.AddedItems?.Count > 0 Then
            Dim value = (TryCast(e.AddedItems(0), ComboBoxItem))?.Content.ToString()
            If ValueChecks.IsNotEmpty(CObj(value)) Then
                ' Each combo stores its own pick.
                If combo Is _windowsFontCombo Then
                    AppState.Analyzer.FontSet.WindowsFont = value
                Else
                    If combo Is _shxFontCombo Then
                        AppState.Analyzer.FontSet.SHXFont = value
                    Else
                        If combo Is _bigFontCombo Then
                            AppState.Analyzer.FontSet.BigFont = value
                        End If
                    End If
                End If
                AppState.Analyzer.Save()
            End If
        End If
    End Sub

    Private Sub OnFontCombo3SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    End Sub

#End Region

#Region "预览窗体栏"
    Private Sub SwitchToRowDrawing(sender As Object, e As MouseButtonEventArgs)
        ' Switches to the drawing in the grid's current row and then calls Reset on that row;
        ' nothing happens when no row is current.
        Dim plotinfo As DwgInfo = TryCast(_dwgGrid.CurrentItem, DwgInfo)
        If plotinfo IsNot Nothing Then
            CadHelpers.SwitchDocument(plotinfo.FilePath, True)
            plotinfo.Reset()
        End If
    End Sub

#End Region

#Region "输出栏"
    Private Sub datadwg_DragEnter(sender As Object, e As DragEventArgs)
        ' The Move effect is set unconditionally, so the cursor accepts any drag; AcceptFiles
        ' decides what is actually added.
        e.Effects = DragDropEffects.Move
    End Sub

    Private Sub AcceptFiles(sender As Object, e As DragEventArgs)
        ' A drop that carries no file list gives Nothing from GetData and is ignored.
        Dim filelist As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
        If filelist IsNot Nothing Then
            DragFile(filelist)
        End If
    End Sub

    Private Sub btnpickfile_Click(sender As Object, e As RoutedEventArgs)
        Dim fileopen As New System.Windows.Forms.OpenFileDialog()
        fileopen.Filter = "DWG图形文件(*.dwg)|*.dwg"
        fileopen.Title = "选择CAD图形文件"
        fileopen.RestoreDirectory = True
        fileopen.Multiselect = True
        If fileopen.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            DragFile(fileopen.FileNames)
            ' Unlike drag and drop, picking files through the dialog persists the list right away.
            AppState.Analyzer.Save()
        End If
    End Sub

    ''' <summary>
    ''' Folders are searched recursively and their results are filtered again by extension, while
    ''' single paths are kept when they end in .dwg or .dwt in any case. The collected paths are
    ''' sorted, and paths already listed are skipped, so adding the same folder again adds only new
    ''' files. Index continues 1-based from the list count: with four rows listed, two new files get
    ''' 5 and 6.
    ''' </summary>
    Private Sub DragFile(filelist As String())
        Dim files As List(Of String) = New List(Of String)
        For Each item In filelist
            Dim info As New System.IO.FileInfo(item)
            If (info.Attributes And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory Then

                For Each filepath In System.IO.Directory.GetFiles(item, "*.dwg", System.IO.SearchOption.AllDirectories)
                    Dim fileExt = System.IO.Path.GetExtension(filepath).ToLower()
                    If fileExt = ".dwg" OrElse fileExt = ".dwt" Then
                        files.Add(filepath)
                    End If
                Next
            Else

                If item.ToLower().EndsWith(".dwg") OrElse item.ToLower().EndsWith(".dwt") Then
                    files.Add(item)
                End If
            End If

        Next
        files = files.OrderBy(Function(p) p).ToList()
        For Each filename As String In files
            If Not AppState.Analyzer.DwgInfos.Any(Function(x) x.FilePath = filename) Then
                Dim newInfo As New DwgInfo() With {.FileName = System.IO.Path.GetFileName(filename), .FilePath = filename, .Status = "待打印", .Index = AppState.Analyzer.DwgInfos.Count + 1}
                AppState.Analyzer.DwgInfos.Add(newInfo)
            End If
        Next

    End Sub

    Private Sub btnpickfolder_Click(sender As Object, e As RoutedEventArgs)
        ' The dialog opens at the folder chosen last time, and that folder is remembered and saved
        ' only after OK.
        Dim dialog = New System.Windows.Forms.FolderBrowserDialog() With {
                                .Description = "选择选择CAD图形文件夹",
                                .SelectedPath = AppState.Analyzer.LastSelectedDir
        }
        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            DragFile({dialog.SelectedPath})
            AppState.Analyzer.LastSelectedDir = dialog.SelectedPath
            AppState.Analyzer.Save()
        End If
    End Sub

    Private Sub Removetolist(sender As Object, e As RoutedEventArgs)
        ' The selection is copied with ToList before removal, because removing rows from DwgInfos
        ' changes SelectedItems during the loop. Rows are then renumbered from 1, so removing row
        ' 2 of 3 turns the old row 3 into row 2.
        For Each sel As DwgInfo In _dwgGrid.SelectedItems.Cast(Of DwgInfo)().ToList()
            AppState.Analyzer.DwgInfos.Remove(sel)
        Next
        For i As Integer = 0 To AppState.Analyzer.DwgInfos.Count - 1
            AppState.Analyzer.DwgInfos(i).Index = i + 1
        Next
        AppState.Analyzer.Save()
    End Sub

    Private Sub Clearalltolist(sender As Object, e As RoutedEventArgs)
        AppState.Analyzer.DwgInfos.Clear()
        AppState.Analyzer.Save()
    End Sub

    Private Sub PickPlotRange(sender As Object, e As RoutedEventArgs)
        ' The window is restored before the checks below, so the warning and notice dialogs appear
        ' over it.
        Me.WindowState = WindowState.Minimized
        Dim isok As Boolean
        Dim pt As Autodesk.AutoCAD.Geometry.Point3d
        Dim regname = CadHelpers.PickEntityName(isok, pt)
        Me.WindowState = WindowState.Normal
        Me.Activate()
        If ValueChecks.IsNotEmpty(CObj(regname)) Then
            ' The duplicate-name check runs before isok is tested, so a repeated name shows the
            ' warning even when the range itself is invalid.
            If AppState.Sheets.Any(Function(p) p.Name = regname) Then
                ControlDialogs.ShowMessage(Me, "名称为：" & regname & "已存在，请勿重新创建相同的打印范围", "警告")
                Return
            End If
            If isok = False Then
                ControlDialogs.ShowNotice(Me, "打印范围不存在或裁剪无效", "错误")
            Else
                Dim item As New NamedItem()
                ' Count is 1-based and follows the list size, so the third range added gets 3.
                item.SetCount(AppState.Sheets.Count + 1)
                item.SetActive(isok)
                item.Name = regname
                AppState.Sheets.Add(item)
            End If
        End If
    End Sub

    Private Sub ClearPlotRanges(sender As Object, e As RoutedEventArgs)
        AppState.Sheets.Clear()
    End Sub

    Private Sub ChooseOutputFolder(sender As Object, e As RoutedEventArgs)
        ' The dialog starts at the Desktop. Cancelling switches back to the default folder and
        ' clears the stored path, while OK turns the default off and stores the chosen folder.
        Dim dialog As New System.Windows.Forms.FolderBrowserDialog() With {
                                .Description = "选择选择CAD图形文件夹",
                                .SelectedPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        }
        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim filePath As String = dialog.SelectedPath
            _useDefaultFolderCheck.IsChecked = False
            _outputFolderText.Text = filePath
            AppState.Analyzer.SaveSet.IsLastSaveDir = False
            AppState.Analyzer.SaveSet.LastSaveDir = filePath
        Else
            _useDefaultFolderCheck.IsChecked = True
            AppState.Analyzer.SaveSet.IsLastSaveDir = True
            AppState.Analyzer.SaveSet.LastSaveDir = String.Empty
        End If

    End Sub

    Private Sub Cbxlocalpath_Click(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a nullable Boolean, and only True counts as checked, so Nothing is treated
        ' as unchecked.
        AppState.Analyzer.SaveSet.IsLastSaveDir = If(_useDefaultFolderCheck.IsChecked = True, True, False)
        If _useDefaultFolderCheck.IsChecked = True Then
            _outputFolderText.Text = String.Empty
        End If
    End Sub

    Private Sub StartProcess(sender As Object, e As RoutedEventArgs)
        Dim DwgInfos As ObservableCollection(Of DwgInfo) = AppState.Analyzer.DwgInfos
        ' Each check throws FileMissingException. The catch shows its message and returns before
        ' the screen is refreshed or the window hidden, so nothing is sent when a check fails.
        Try
            Dim reporter As New StatusReporter()
            reporter.Prepare()
            If Extension.IsNullOrEmpty(AppState.Analyzer.PlotStyle) Then
                Throw New FileMissingException("未选择任何打印样式表，请正确选择打印样式后重试")
            End If
            AppState.Analyzer.FontSet.Validate()
            If Not AppState.Analyzer.SaveSet.IsLastSaveDir AndAlso String.IsNullOrEmpty(AppState.Analyzer.SaveSet.LastSaveDir) Then
                Throw New FileMissingException("未选择最后正确的保存路径，请选择保存路径后重试")
            End If
            ' When no drawing is listed, the active drawing alone is plotted as a template. Only
            ' the local list is replaced, and the grid keeps its rows.
            If DwgInfos.Count <= 0 Then
                Dim template As New DwgInfo()
                template.FilePath = AcadApp.DocumentManager.MdiActiveDocument.Name
                template.FileName = Path.GetFileName(AcadApp.DocumentManager.MdiActiveDocument.Name)
                template.IsTemplate = True
                DwgInfos = New ObservableCollection(Of DwgInfo) From {template}
            End If
            ' Plotting proceeds only when at least one row still has IsPlotted False; the template
            ' row created above always counts as such a row.
            If Not DwgInfos.Where(Function(add) add.IsPlotted = False).Count() > 0 Then
                Throw New FileMissingException("要打印的图纸已全部生成成功。如需重新提交，清使用「操作」菜单中的清空操作。")
            End If
            ' This check reads the count of AppState.Analyzer.DwgInfos, not the local list, so the
            ' template substitute never triggers it.
            If AppState.Documents?.Count > 0 AndAlso AppState.Analyzer.ContinuousMode = True AndAlso AppState.Analyzer.DwgInfos.Count > 1 Then
                Throw New FileMissingException("启动连续裁剪模式是，请单个打印文件")
            End If
        Catch ex As Exception
            ControlDialogs.ShowMessage(Me, ex.Message, "通知")
            Return
        End Try

        CadHelpers.UpdateScreen()
        WindowManager.HideWindow(Of WindowMain)()
        Try
            ' If(IsChecked, False) maps an unset checkbox to False. SendDwgInfos receives a ToList
            ' copy of the rows, and the wait dialog is then opened with close confirmation turned
            ' on.
            AppState.SetLoading(If(_continuousCheck.IsChecked, False))
            _plotManager.SendDwgInfos(DwgInfos.ToList())
            WaitDialog.ShowOrUpdate("通知", "开始打印")
            WaitDialog.SetConfirmClose(True)
        Catch ex As Exception
            ControlDialogs.ShowMessage(Me, ex.Message, "警告")
        End Try
    End Sub


    ''' <summary>
    ''' 消息通知结果
    ''' </summary>
    Private Sub NotifyFilingResult(sender As Object, e As FailureEventArgs)
        ' Runs on the UI thread. A cancelled run drops regions and ranges, and the window is shown
        ' again in every case. FileMissingException errors appear as a plain prompt, and any other
        ' error is shown with its exception details.
        Dispatcher.Invoke(New Action(Sub()
                                         If e.IsCancelled() Then
                                             AppState.Documents.Clear()
                                             AppState.Sheets.Clear()
                                         End If
                                         WaitDialog.Hide()
                                         WindowManager.ShowWindow(Of WindowMain)()
                                         If e.GetError() IsNot Nothing Then
                                             If TypeOf e.GetError() Is FileMissingException Then
                                                 ControlDialogs.ShowMessage(Me, e.GetError().Message, "提示")
                                             Else
                                                 ControlDialogs.ShowException(Me, e.GetError(), "CAD意外结束")
                                             End If

                                         End If
                                     End Sub))
    End Sub

    ''' <summary>
    ''' 接收会话信息并显示版本提示
    ''' </summary>
    Private Sub ReceiveSession(sender As Object, e As ContextEventArgs)
        Dispatcher.Invoke(DispatcherPriority.Normal, New Action(
            Sub()
                ' A Nothing context is ignored, so the previous session and its links stay in
                ' effect.
                If e.GetContext() IsNot Nothing Then
                    _session = e.GetContext()
                    Dim scope As SettingsRecord = _session.Scope
                    Dim showRelease As Boolean
                    ' The release name is shown when present and not empty.
                    If scope Is Nothing Then
                        showRelease = False
                    Else
                        showRelease = scope.ReleaseName IsNot Nothing AndAlso ValueChecks.IsNotEmpty(CObj(scope.ReleaseName))
                    End If
                    If showRelease Then
                        _releaseNameText.Text = _session.Scope.ReleaseName
                        _aboutTab.Header = "版本信息"
                        _updateBorder.Visibility = Visibility.Visible
                    End If
                    If _session.UserInfo IsNot Nothing Then
                        Dim current As Version = System.Reflection.Assembly.GetAssembly(Me.GetType()).GetName().Version
                        If New Version(_session.UserInfo.LatestVersion) > current Then
                            ' Checking for Collapsed sets the panel up only once, so later session
                            ' messages do not attach a second click handler. The left and right
                            ' columns are set to zero width when the panel is shown.
                            If _downloadBorder.Visibility = Visibility.Collapsed Then
                                _aboutTab.Header = "发现新版本V" & _session.UserInfo.LatestVersion & "，请下载更新"
                                _downloadNotesText.Text = _session.UserInfo.ReleaseNotes
                                AddHandler _downloadButton.Click, Sub(s, args)
                                                                      ' The download URL is read from the current _session
                                                                      ' and checked again with IsWebUrl at click time.
                                                                      If IsWebUrl(_session.UserInfo.DownloadUrl) Then
                                                                          Process.Start(_session.UserInfo.DownloadUrl)
                                                                      End If
                                                                  End Sub
                                _downloadBorder.Visibility = Visibility.Visible
                                _rightColumn.Width = New GridLength(0)
                                _leftColumn.Width = New GridLength(0)
                            End If
                        End If
                    End If
                End If
            End Sub))
    End Sub
#End Region

End Class
End Namespace
