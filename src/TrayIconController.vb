''' <summary>
''' Binds a form to a tray icon. Attach stores the form, hooks its events, shows the icon and builds
''' the show/exit context menu, and it must run before any other member that uses the form. While
''' the form has no matching window, StartFlashing makes a timer swap the tray icon on each tick
''' until that window appears. While minimize-to-tray is on, a user's close only hides the form, and
''' the last non-minimized window state is kept so RestoreWindow can return to it.
''' </summary>
Friend NotInheritable Class TrayIconController
    Private _form As Form
    Private _restoreState As FormWindowState
    Private _trayIcon As Icon
    Private _balloonTitle As String
    Private _minimizeToTray As Boolean
    ''' <summary>
    ''' 任务栏图标
    ''' </summary>
    Private ReadOnly _trayIconControl As New NotifyIcon()
    Private _timerTrayIcon As New Timer()

    Sub New()
        AddHandler _timerTrayIcon.Tick,
            AddressOf TimerTrayIcon_Tick
    End Sub

    ''' <summary>
    ''' 闪烁图片
    ''' </summary>
    Private Sub TimerTrayIcon_Tick(sender As Object, e As EventArgs)
        ' Tag works as a toggle: non-Nothing means the normal icon is showing, so this tick
        ' switches to the resource icon and clears Tag.
        If _timerTrayIcon.Tag IsNot Nothing Then
            _trayIconControl.Icon = ResourceStrings.GetIcon()
            _timerTrayIcon.Tag = Nothing
        Else
            _trayIconControl.Icon = _trayIcon
            _timerTrayIcon.Tag = New Object()
        End If

        ' Once a matching window exists for the form, flashing stops and the normal icon stays.
        If WindowFinder.HasMatchingWindow(_form.Handle) Then
            _timerTrayIcon.Stop()
            _trayIconControl.Icon = _trayIcon
        End If
    End Sub

    ''' <summary>
    ''' 开始闪烁图片
    ''' </summary>
    Public Sub StartFlashing()
        If WindowFinder.HasMatchingWindow(_form.Handle) Then Return
        ' At 500 ms per tick, the icon completes one on/off cycle each second.
        _timerTrayIcon.Interval = 500
        _timerTrayIcon.Enabled = True
    End Sub

    Public Sub ShowBalloon(title As String, text As String, timeout As Integer, tipIcon As ToolTipIcon)
        _trayIconControl.ShowBalloonTip(timeout, title, text, tipIcon)
    End Sub

    Public Sub SetTrayText(text As String)
        _trayIconControl.Text = text
    End Sub

    Public Function GetTrayText() As String
        Return _trayIconControl.Text
    End Function

    Public Sub SetBalloonTitle(text As String)
        _balloonTitle = text
    End Sub

    Public Function GetBalloonTitle() As String
        Return _balloonTitle
    End Function

    Public Sub SetMinimizeToTray(value As Boolean)
        _minimizeToTray = value
    End Sub

    Public Function GetMinimizeToTray() As Boolean
        Return _minimizeToTray
    End Function

    Public Sub Attach(targetForm As Form, trayIcon As Icon)
        _form = targetForm

        AddHandler _form.Deactivate, AddressOf Me.Form_Deactivate

        AddHandler _form.Resize, Sub(sender, e)
                                     ' Only non-minimized states are stored, so restoring a
                                     ' minimized window returns it to Normal or Maximized as it
                                     ' was before.
                                     If _form.WindowState <> FormWindowState.Minimized Then _restoreState = _form.WindowState
                                 End Sub
        AddHandler _form.FormClosing, AddressOf Me.TrayIconForm_FormClosing

        SetTrayText(_form.Text)

        ' Attach always turns minimize-to-tray on; call SetMinimizeToTray(False) afterwards to
        ' change that.
        SetMinimizeToTray(True)

        ' When the icon argument is Nothing, the form's own icon is used.
        _trayIcon = If(trayIcon, _form.Icon)
        _trayIconControl.Icon = If(trayIcon, _form.Icon)
        _trayIconControl.Visible = True
        AddHandler _trayIconControl.MouseDoubleClick,
            AddressOf Me.TrayIcon_DoubleClick

        _trayIconControl.ContextMenuStrip = CreateContextMenu()
    End Sub

    Public Sub RestoreWindow()
        If _form.WindowState = FormWindowState.Minimized Then
            _form.WindowState = _restoreState
        End If
        NativeMethods2.ShowWindow(_form.Handle, 5)
        ' Turning TopMost on and then off brings the form to the front without leaving it always
        ' on top.
        _form.TopMost = True
        _form.TopMost = False
    End Sub

    Protected Function CreateContextMenu() As ContextMenuStrip
        Dim contextMenuStrip As New ContextMenuStrip()

        Dim showFormToolStripMenuItem As New ToolStripMenuItem()
        showFormToolStripMenuItem.Text = "显示主程序"
        AddHandler showFormToolStripMenuItem.Click,
            AddressOf ShowFormToolStripMenuItem_Click

        Dim exitToolStripMenuItem As New ToolStripMenuItem()
        exitToolStripMenuItem.Text = "退出"
        AddHandler exitToolStripMenuItem.Click, AddressOf CloseFormToolStripMenuItem_Click

        contextMenuStrip.Items.AddRange(New ToolStripItem() {showFormToolStripMenuItem, exitToolStripMenuItem})

        Return contextMenuStrip
    End Function

    Private Sub TrayIconForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Only a user's close with minimize-to-tray on is cancelled. Any other reason, such as
        ' Application.Exit, lets the form close and hides the tray icon so it does not linger.
        Select Case e.CloseReason
            Case CloseReason.UserClosing
                If GetMinimizeToTray() Then
                    e.Cancel = True
                    _form.Hide()
                    Return
                End If
        End Select

        _trayIconControl.Visible = False
    End Sub

    Private Sub Form_Deactivate(sender As Object, e As EventArgs)
        If _form.WindowState <> FormWindowState.Minimized Then _restoreState = _form.WindowState
    End Sub

    ''' <summary>
    ''' 退出
    ''' </summary>
    Private Sub CloseFormToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' The form is shown first so the confirmation box appears over a visible owner. The prompt
        ' is the balloon title if one is set; otherwise it is a question built from the tray text.
        If (_form.Visible = False) OrElse (_form.Visible = True AndAlso _form.WindowState = FormWindowState.Minimized) Then RestoreWindow()
        If ControlExtensions.ShowQuestionMessage(_form,
            If(ValueChecks.IsNotEmpty(CObj(GetBalloonTitle())), GetBalloonTitle(), "退出 " & _trayIconControl.Text & " ?"),
            "CloseHelper",
            MessageBoxButtons.YesNo) = DialogResult.Yes Then
            Application.Exit()
        End If
    End Sub

    Private Sub ShowFormToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Works as a toggle: a hidden or minimized form is restored, and a visible one is hidden.
        If (_form.Visible = False) OrElse (_form.Visible = True AndAlso _form.WindowState = FormWindowState.Minimized) Then
            RestoreWindow()
        Else
            _form.Hide()
        End If
    End Sub

    Private Sub TrayIcon_DoubleClick(sender As Object, e As MouseEventArgs)
        ' Double-clicking the icon does the same as the show menu item.
        ShowFormToolStripMenuItem_Click(Nothing, Nothing)
    End Sub
End Class
