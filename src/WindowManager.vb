' Keeps one lazily created instance each of the main and frame-detail windows, chosen by generic
' type argument, and shows, hides or activates them inside AutoCAD. It also searches a WPF visual
' tree for named elements and runs work on the main window's Dispatcher. The dispatcher helpers do
' nothing until GetWindow has created the main window.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Friend Module WindowManager
    Private mainWindow As Window
    Private frameDetailWindow As Window
    ''' <summary>
    ''' Starts unsignaled; this module only hands it out and never sets it or waits on it.
    ''' </summary>
    Private ReadOnly frameSignal As New System.Threading.AutoResetEvent(False)

    Friend Function GetFrameSignal() As System.Threading.AutoResetEvent
        Return frameSignal
    End Function

    Public Function GetWindow(Of T)() As Window
        Dim windowType = GetType(T)
        ' Types are compared exactly, so a subclass of either window falls through to the
        ' ArgumentException.
        If windowType = GetType(CALVOVEL.CAD.Windows.WindowMain) Then
            If mainWindow Is Nothing Then
                ' Runs only when the main window is first created.
                mainWindow = New CALVOVEL.CAD.Windows.WindowMain
                CadHelpers.ShowMessage("图层单显")
            End If
            Return mainWindow
        ElseIf windowType = GetType(CALVOVEL.CAD.Windows.WindowFrameDetail) Then
            If frameDetailWindow Is Nothing Then
                frameDetailWindow = New CALVOVEL.CAD.Windows.WindowFrameDetail
            End If
            Return frameDetailWindow
        Else
            Throw New ArgumentException("不存在的窗口类型:" & windowType.AssemblyQualifiedName)
        End If
    End Function

    Friend Sub ShowWindow(Of T)()
        ShowWindow(GetWindow(Of T)())
    End Sub

    Friend Sub HideWindow(Of T)()
        HideWindow(GetWindow(Of T)())
    End Sub

    Friend Function IsWindowVisible(Of T)() As Boolean
        Return GetWindow(Of T)().Visibility = Visibility.Visible
    End Function

    Friend Sub ActivateWindow(Of T)()
        GetWindow(Of T)().Activate()
    End Sub

    Public Sub FindNamedElement(parent As DependencyObject, elementType As Type, elementName As String,
                                ByRef result As FrameworkElement)
        Dim i As Integer = 0
        ' Depth-first search. A matching direct child ends the scan at that level, but a match
        ' inside a child's subtree sets result and the scan goes on to later siblings. result
        ' stays as passed in when nothing matches.
        While i < VisualTreeHelper.GetChildrenCount(parent)
            Dim child As FrameworkElement = TryCast(VisualTreeHelper.GetChild(parent, i), FrameworkElement)
            If child IsNot Nothing AndAlso child.GetType() = elementType AndAlso child.Name = elementName Then
                result = child
                Return
            End If
            ' Children that are no FrameworkElement are searched too, as named elements may lie
            ' below them.
            FindNamedElement(VisualTreeHelper.GetChild(parent, i), elementType, elementName, result)
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' The element of exactly type T and this name below parent (visual tree), or Nothing.
    ''' </summary>
    Friend Function Descendants(Of T As FrameworkElement)(parent As DependencyObject, name As String) As T
        Dim result As FrameworkElement = Nothing
        FindNamedElement(parent, GetType(T), name, result)
        Return TryCast(result, T)
    End Function

    Private Sub HideWindow(targetWindow As Window)
        If targetWindow Is Nothing Then Return
        If targetWindow.Visibility = Visibility.Visible Then
            ' Hidden keeps the instance, so ShowWindow later brings back the same window.
            targetWindow.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub ShowWindow(targetWindow As Window)
        If targetWindow Is Nothing Then Return
        ' A visible window is restored from minimized and brought forward; a hidden one is shown
        ' through AutoCAD's modeless-window call.
        If targetWindow.Visibility = Visibility.Visible Then
            targetWindow.WindowState = WindowState.Normal
            targetWindow.Activate()
        Else
            Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModelessWindow(targetWindow)
        End If
    End Sub

    Friend Sub InvokeOnUiThread(callback As Action)
        If mainWindow Is Nothing Then Return
        ' Invoke is synchronous: the caller waits until callback has run on the main window's
        ' thread.
        mainWindow.Dispatcher.Invoke(DispatcherPriority.Normal, New Action(AddressOf callback.Invoke))
    End Sub

    Friend Sub FlushDispatcher()
        If mainWindow Is Nothing Then Return
        ' An empty action at Background priority returns only after queued work of higher priority
        ' has been handled.
        mainWindow.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                End Sub))
    End Sub

    Friend Sub PumpMessages(milliseconds As Integer)
        Dim startTick = System.Environment.TickCount
        ' Flushes repeatedly until more than the given milliseconds have passed by the tick
        ' counter, so the caller is held for about that long.
        Do Until System.Environment.TickCount - startTick > milliseconds
            FlushDispatcher()
        Loop
    End Sub
End Module
