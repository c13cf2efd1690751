' Helpers for a WPF window built on Panuon.UI.Silver's MessageBoxX. RunAndWait runs work off the
' UI thread while pumping the dispatcher, and several extension methods show MessageBoxX dialogs
' with a localized OK caption. AsyncActionRunner reports the end of a background task on its
' owner's dispatcher. Both runners keep a worker's exception and surface it on the UI side:
' RunAndWait rethrows it, and AsyncActionRunner shows it through ShowMessage or ShowException.
' DescribeSize formats a PrintMedia for display.
Imports System.Windows
Imports System.Windows.Controls
Imports Panuon.UI.Silver

Module ControlDialogs

#Region "UI操作"
    ''' <summary>
    ''' 将异步操作转化为同步操作
    ''' </summary>
    ''' <typeparam name="T">转化函数的返回值</typeparam>
    ''' <param name="func">同步函数</param>
    Friend Function RunAndWait(Of T)(func As Func(Of T), ctrl As Action(Of Boolean)) As T
        ' The worker writes result and ex before it sets signal, and the caller reads them only
        ' after it has seen the signal.
        Dim ex As Exception = Nothing
        Dim result As T = Nothing
        Dim signal As New System.Threading.AutoResetEvent(False)

        ' ctrl gets False before the work starts and True after it ends, and the True call runs
        ' before any rethrow, so a caller can disable and re-enable its UI around the call even
        ' when func fails.
        If ctrl IsNot Nothing Then
            ctrl(False)
        End If

        ' An exception inside func is caught here rather than left on the task, so it can be
        ' rethrown on the calling thread.
        Dim ts As New Task(Sub()
                               Try
                                   result = func()
                               Catch e As Exception
                                   ex = e
                               End Try
                               signal.Set()
                           End Sub)
        ts.Start()

        ' WaitOne(0) polls without blocking, so the calling thread keeps flushing the dispatcher
        ' between checks and the window stays responsive until the worker sets the signal.
        Do
            WindowManager.FlushDispatcher()
        Loop While signal.WaitOne(0) = False

        If ctrl IsNot Nothing Then
            ctrl(True)
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return result
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Sub ShowException(this As Control, ByVal ex As System.Exception, ByVal title As String)
        ' The text comes from Logger.FormatException, and the 600 by 400 minimum size with 450 by
        ' 300 content limits keeps a long trace inside a bounded box.
        MessageBoxX.Show(Logger.FormatException(ex), title, this,
                         MessageBoxButton.OK,
                         New Core.MessageBoxXConfigurations With {.MessageBoxIcon = MessageBoxIcon.Error,
                         .MinHeight = 400,
                         .MaxContentHeight = 300,
                         .MaxContentWidth = 450,
                         .MinWidth = 600,
                         .OKButton = StringTable.GetString(1600728723),
                         .WindowStartupLocation = WindowStartupLocation.CenterOwner})
    End Sub

    ''' <summary>
    ''' 通过用户控件的形式显示一个MessageBox
    ''' </summary>
    ''' <param name="this">父控件</param>
    ''' <param name="content">要显示的文字内容</param>
    ''' <param name="title">标题</param>
    <System.Runtime.CompilerServices.Extension>
    Public Sub ShowMessage(this As Control, ByVal content As String, ByVal title As String)

        ' Same call as ShowNotice and ShowWarning except for the icon; this one shows the error
        ' icon.
        MessageBoxX.Show(content, title, this,
                             MessageBoxButton.OK,
                             New Core.MessageBoxXConfigurations With {.MessageBoxIcon = MessageBoxIcon.Error,
                            .OKButton = StringTable.GetString(1600728723),
                             .WindowStartupLocation = WindowStartupLocation.CenterOwner})
    End Sub

    ''' <summary>
    ''' 通过用户控件的形式显示一个MessageBox
    ''' </summary>
    ''' <param name="this">父控件</param>
    ''' <param name="content">要显示的文字内容</param>
    ''' <param name="title">标题</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ShowNotice(this As Control, ByVal content As String, ByVal title As String)
        MessageBoxX.Show(content, title, this,
                             MessageBoxButton.OK,
                             New Core.MessageBoxXConfigurations With {.MessageBoxIcon = MessageBoxIcon.Info,
                               .OKButton = StringTable.GetString(1600728723),
                             .WindowStartupLocation = WindowStartupLocation.CenterOwner})
    End Sub

    ''' <summary>
    ''' 通过用户控件的形式显示一个MessageBox
    ''' </summary>
    ''' <param name="this">父控件</param>
    ''' <param name="content">要显示的文字内容</param>
    ''' <param name="title">标题</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ShowWarning(this As Control, ByVal content As String, ByVal title As String)
        MessageBoxX.Show(content, title, this,
                            MessageBoxButton.OK,
                            New Core.MessageBoxXConfigurations With {.MessageBoxIcon = MessageBoxIcon.Warning,
                             .OKButton = StringTable.GetString(1600728723),
                             .WindowStartupLocation = WindowStartupLocation.CenterOwner})
    End Sub


    ''' <summary>
    ''' Y/N方式的MessageBox
    ''' </summary>
    ''' <param name="this">父容器</param>
    ''' <param name="content">内容</param>
    ''' <param name="title">标题</param>
    ''' <param name="yesMsg">Yes显示的内容</param>
    ''' <param name="noMsg">No显示的内容</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AskYesNo(this As Control, ByVal content As String, ByVal title As String, yesMsg As String, noMsg As String) As MessageBoxResult

        ' The owner argument is Nothing and the box is centred on the screen, so the extended
        ' control is not used. The buttons take their captions from yesMsg and noMsg, and
        ' MessageBoxX.Show's result is returned as is.
        Return MessageBoxX.Show(content, title, Nothing,
                            MessageBoxButton.YesNo,
                            New Core.MessageBoxXConfigurations With {.MessageBoxIcon = MessageBoxIcon.Success,
                                                                     .YesButton = yesMsg,
                                                                     .NoButton = noMsg,
                                                                    .WindowStartupLocation = WindowStartupLocation.CenterScreen})
    End Function


#End Region

    ''' <summary>
    ''' The WPF twin of ControlExtensions.RunWithProgress: RunAction runs Work on a background task and
    ''' keeps its exception; DispatchCompletion then runs on Owner's dispatcher: BusyChanged(True),
    ''' Completed (True when Work threw nothing), and the error shown as a message
    ''' (FileMissingException) or as a crash report.
    ''' </summary>
    Friend NotInheritable Class AsyncActionRunner
        ''' <summary>
        ''' Work and Owner must be set before use. BusyChanged and Completed may be left Nothing
        ''' because they are called through ?.Invoke.
        ''' </summary>
        Public Work As Action
        Public Owner As Control
        Public BusyChanged As Action(Of Boolean)
        Public Completed As Action(Of Boolean)
        Public Caption As String
        ''' <summary>
        ''' RunAction writes this on the worker and DispatchCompletion reads it afterwards. Nothing
        ''' here clears it, so a runner used a second time still carries an earlier failure.
        ''' </summary>
        Public [Error] As Exception

        Public Sub RunAction()
            Try
                Work()
            Catch ex As Exception
                [Error] = ex
            End Try
        End Sub

        Public Sub DispatchCompletion(finished As Task)
            ' Invoke blocks the calling thread until the block has finished on the owner's UI
            ' thread, so any dialog is shown before DispatchCompletion returns.
            Owner.Dispatcher.Invoke(New Action(Sub()
                                                   BusyChanged?.Invoke(True)
                                                   Completed?.Invoke([Error] Is Nothing)
                                                   If [Error] Is Nothing Then
                                                       Return
                                                   End If
                                                   ' This is an exact type comparison, so a subclass of
                                                   ' FileMissingException is shown as a crash report
                                                   ' rather than a plain message.
                                                   If [Error].GetType() Is GetType(FileMissingException) Then
                                                       ShowMessage(Owner, [Error].Message, Caption)
                                                   Else
                                                       ShowException(Owner, [Error], Caption)
                                                   End If
                                               End Sub))
        End Sub
    End Class

    <Runtime.CompilerServices.Extension()>
    Friend Function DescribeSize(this As PrintMedia) As String
        ' A missing PrintMedia yields an empty string rather than an exception.
        If this Is Nothing Then
            Return String.Empty
        End If

        ' Name, Height and Width fill the localized format in that order, height before width.
        Return String.Format(StringTable.GetString(1600728734), this.Name, this.Height, this.Width)
    End Function

End Module
