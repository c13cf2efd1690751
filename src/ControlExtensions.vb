' Provides WinForms extension helpers that run background work with UI-thread callbacks, drive a
' DevExpress progress wait form, and show message boxes through either DevExpress or plain
' WinForms. A module-wide flag, fixed once when the module is first used, decides which library is
' used. When the flag is False, the message helpers fall back to MessageBox, while the wait-form
' helpers throw FileMissingException. RunWithProgress turns that exception type into a plain error
' box, so a wait-form call made from its work delegate surfaces as a message rather than a
' detailed notice. Every UI-touching step goes through Control.Invoke on the owner.
Imports System.Runtime.CompilerServices
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSplashScreen

''' <summary>
''' 窗体与控件的扩展方法
''' </summary>
Friend Module ControlExtensions

    ''' <summary>
    ''' Set only by the module constructor, and True when a loaded assembly's full name contains the
    ''' looked-up text.
    ''' </summary>
    Public ReadOnly IsDevExpressLoaded As Boolean

    ''' <summary>
    ''' Runs once, before the module is first used, and checks only assemblies already loaded into
    ''' the AppDomain at that moment, so an assembly loaded later does not change the flag; it stops
    ''' at the first match.
    ''' </summary>
    Sub New()
        For Each loadedAssembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If loadedAssembly.FullName.Contains(StringTable.GetString(1600734754)) Then
                IsDevExpressLoaded = True
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs work on a thread-pool task and reports back on owner's UI thread. The callbacks run in
    ''' this order: onStarted(False) synchronously on the calling thread; then, after work ends,
    ''' onStarted(True) and onFinished(success) inside owner.Invoke, followed by any error display.
    ''' Either callback may be Nothing.
    ''' </summary>
    <Extension()>
    Public Sub RunWithProgress(ByVal owner As ContainerControl, ByVal work As Action, ByVal onFinished As Action(Of Boolean), ByVal onStarted As Action(Of Boolean), ByVal caption As String)
        ' Written by the worker inside the task and read only by the continuation, which runs
        ' after the task has finished.
        Dim workError As Exception = Nothing
        If onStarted IsNot Nothing Then
            onStarted(False)
        End If
        ' Created cold rather than through Task.Run, so the continuation below is attached before
        ' Start is called.
        Dim workTask As New Task(Sub()
                                     Try
                                         work()
                                     Catch ex As Exception
                                         ' Every exception is captured here, so the task itself
                                         ' always completes normally and the continuation learns
                                         ' of success or failure only through workError.
                                         workError = ex
                                     End Try
                                 End Sub)
        workTask.ContinueWith(Sub(finishedTask)
                                  ' If the owner has no window handle (never shown or already
                                  ' disposed), neither callback runs and any error is dropped,
                                  ' because Invoke needs a handle.
                                  If Not owner.IsHandleCreated Then
                                      Return
                                  End If
                                  ' Invoke blocks the continuation thread until the UI thread has
                                  ' run the callbacks and closed any dialog shown here.
                                  owner.Invoke(New Action(Sub()
                                                              If onStarted IsNot Nothing Then
                                                                  onStarted(True)
                                                              End If
                                                              If onFinished IsNot Nothing Then
                                                                  onFinished(workError Is Nothing)
                                                              End If
                                                              If workError IsNot Nothing Then
                                                                  ' Matches the exact type only, so a class derived
                                                                  ' from FileMissingException falls through to the
                                                                  ' detailed notice. For a FileMissingException, such
                                                                  ' as the one ShowWaitForm throws when DevExpress was
                                                                  ' not detected, just its message is shown.
                                                                  If workError.GetType() Is GetType(FileMissingException) Then
                                                                      ShowErrorMessage(owner, workError.Message, caption)
                                                                      Return
                                                                  End If
                                                                  ' Any other error gets a modal notice with the
                                                                  ' formatted exception; its title is a fixed
                                                                  ' looked-up prefix followed by caption.
                                                                  Dim notice As New NoticeForm(Logger.FormatException(workError))
                                                                  notice.Text = StringTable.GetString(1600728830) & caption
                                                                  notice.ShowDialog()
                                                              End If
                                                          End Sub))
                              End Sub)
        workTask.Start()
    End Sub

    ''' <summary>
    ''' Shows the DevExpress ProgressWaitForm over host, locking the parent form, and sets its
    ''' caption and description. Any wait form already visible is closed first, so each call starts
    ''' a fresh form rather than updating the old one.
    ''' </summary>
    <Extension()>
    Public Sub ShowWaitForm(ByVal host As ContainerControl, ByVal caption As String, ByVal description As String)
        ' Throws rather than falling back, since there is no WinForms wait form; inside
        ' RunWithProgress work this becomes a plain error box.
        If Not IsDevExpressLoaded Then
            Throw New FileMissingException(StringTable.GetString(1600734772))
        End If
        ' Runs in its own Invoke before the one below; both run synchronously when called on the
        ' UI thread.
        CloseSplashForm(host)
        host.Invoke(New Action(Sub()
                                   ' Normally true after CloseSplashForm; the check still avoids
                                   ' showing a second form if one is visible.
                                   If SplashScreenManager.Default Is Nothing OrElse Not SplashScreenManager.Default.IsSplashFormVisible Then
                                       ' UserControl is tried first, then Form. Any other
                                       ' ContainerControl throws FileMissingException from inside
                                       ' Invoke, which passes it back to the caller.
                                       Dim parentControl As UserControl = TryCast(host, UserControl)
                                       If parentControl IsNot Nothing Then
                                           SplashScreenManager.ShowForm(parentControl, GetType(ProgressWaitForm), True, True, ParentFormState.Locked)
                                       Else
                                           Dim parentForm As Form = TryCast(host, Form)
                                           If parentForm IsNot Nothing Then
                                               SplashScreenManager.ShowForm(parentForm, GetType(ProgressWaitForm), True, True, ParentFormState.Locked)
                                           Else
                                               Throw New FileMissingException(StringTable.GetString(1600734819))
                                           End If
                                       End If
                                       ' Stops the splash manager from activating the parent when
                                       ' the form later closes.
                                       SplashScreenManager.ActivateParentOnWaitFormClosing = False
                                       SplashScreenManager.ActivateParentOnSplashFormClosing = False
                                   End If
                                   ' Sent after the form is shown. SendSplashCommand ignores
                                   ' commands when no form is visible, so these calls depend on
                                   ' ShowForm having succeeded.
                                   SendSplashCommand(host, ProgressWaitForm.ProgressCommand.UpdateCaption, caption)
                                   SendSplashCommand(host, ProgressWaitForm.ProgressCommand.UpdateDescription, description)
                               End Sub))
    End Sub

    ''' <summary>
    ''' Closes the visible wait form, if any, on owner's UI thread. It does nothing when no form is
    ''' shown, but still throws when DevExpress was not detected.
    ''' </summary>
    <Extension()>
    Public Sub CloseSplashForm(ByVal owner As ContainerControl)
        If Not IsDevExpressLoaded Then
            Throw New FileMissingException(StringTable.GetString(1600734772))
        End If
        owner.Invoke(New Action(Sub()
                                    If SplashScreenManager.Default IsNot Nothing AndAlso SplashScreenManager.Default.IsSplashFormVisible Then
                                        SplashScreenManager.CloseForm(False)
                                    End If
                                End Sub))
    End Sub

    ''' <summary>
    ''' Forwards command and argument to the visible splash form on the UI thread. It silently does
    ''' nothing when no form is visible, so a caption update sent before ShowWaitForm is lost.
    ''' </summary>
    <Extension()>
    Public Sub SendSplashCommand(ByVal owner As ContainerControl, ByVal command As ProgressWaitForm.ProgressCommand, ByVal argument As String)
        If Not IsDevExpressLoaded Then
            Throw New FileMissingException(StringTable.GetString(1600734772))
        End If
        owner.Invoke(New Action(Sub()
                                    If SplashScreenManager.Default IsNot Nothing AndAlso SplashScreenManager.Default.IsSplashFormVisible Then
                                        SplashScreenManager.Default.SendCommand(command, argument)
                                    End If
                                End Sub))
    End Sub

    ''' <summary>
    ''' Makes the dialog non-resizable, with no maximize or minimize buttons; call it before the
    ''' dialog is shown.
    ''' </summary>
    <Extension()>
    Public Sub ConfigureFixedDialog(ByVal dialog As Form)
        dialog.MaximizeBox = False
        dialog.MinimizeBox = False
        dialog.FormBorderStyle = FormBorderStyle.FixedSingle
    End Sub

    ''' <summary>
    ''' Shows an information box (Asterisk icon) through XtraMessageBox when DevExpress was
    ''' detected, and through MessageBox otherwise. owner only makes this an extension method; the
    ''' box is shown without an owner window.
    ''' </summary>
    <Extension()>
    Public Sub ShowInfoMessage(ByVal owner As ContainerControl, ByVal text As String, ByVal caption As String)
        If IsDevExpressLoaded Then
            ShowInfoMessageDevExpress(text, caption)
            Return
        End If
        ShowInfoMessageWinForms(text, caption)
    End Sub

    Public Sub ShowInfoMessageWinForms(ByVal text As String, ByVal caption As String)
        MessageBox.Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    Public Sub ShowInfoMessageDevExpress(ByVal text As String, ByVal caption As String)
        XtraMessageBox.Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    ''' <summary>
    ''' Same selection as ShowInfoMessage, with the error (Hand) icon; RunWithProgress uses it for
    ''' FileMissingException.
    ''' </summary>
    <Extension()>
    Public Sub ShowErrorMessage(ByVal owner As ContainerControl, ByVal text As String, ByVal caption As String)
        If IsDevExpressLoaded Then
            ShowErrorMessageDevExpress(text, caption)
            Return
        End If
        ShowErrorMessageWinForms(text, caption)
    End Sub

    Private Sub ShowErrorMessageWinForms(ByVal text As String, ByVal caption As String)
        MessageBox.Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
    End Sub

    Private Sub ShowErrorMessageDevExpress(ByVal text As String, ByVal caption As String)
        XtraMessageBox.Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
    End Sub

    ''' <summary>
    ''' Shows a question-icon box with caller-chosen buttons and returns the DialogResult the user
    ''' picks from the selected implementation, such as Yes or No for MessageBoxButtons.YesNo.
    ''' </summary>
    <Extension()>
    Public Function ShowQuestionMessage(ByVal owner As ContainerControl, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons) As DialogResult
        If IsDevExpressLoaded Then
            Return ShowQuestionMessageDevExpress(text, caption, buttons)
        End If
        Return ShowQuestionMessageWinForms(text, caption, buttons)
    End Function

    Private Function ShowQuestionMessageWinForms(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Return MessageBox.Show(text, caption, buttons, MessageBoxIcon.Question)
    End Function

    Private Function ShowQuestionMessageDevExpress(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Return XtraMessageBox.Show(text, caption, buttons, MessageBoxIcon.Question)
    End Function

End Module
