''' <summary>
''' Window lookups of the tray icon controller.
''' </summary>
Friend NotInheritable Class WindowFinder
    ''' <summary>
    ''' True when the window is the one in the foreground (the user is looking at it).
    ''' </summary>
    Public Shared Function HasMatchingWindow(ByVal handle As IntPtr) As Boolean
        Dim active As Form = Form.ActiveForm
        Return active IsNot Nothing AndAlso active.Handle = handle
    End Function
End Class
