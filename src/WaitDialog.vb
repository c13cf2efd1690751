' Keeps one shared WindowWait for the class's lifetime and drives it through static calls.
' ShowOrUpdate fills in the caption and description and, if the window is not visible, places it
' at the bottom right and shows it modeless in AutoCAD. Hide collapses the window instead of
' closing it, so the same instance can be shown again.
Imports CALVOVEL.CAD.Windows
Imports System.Windows

NotInheritable Class WaitDialog

    ''' <summary>  
    ''' 等待窗體  
    ''' </summary>  
    Private Shared ReadOnly WaitWindow As New WindowWait()


    Public Shared Sub SetConfirmClose(ByVal value As Boolean)
        WaitWindow.ConfirmClose = value
    End Sub

    ''' <summary>  
    ''' 顯示一個等待窗體  
    ''' </summary>  
    Friend Shared Sub ShowOrUpdate(ByVal caption As String, ByVal description As String)
        ' Null or empty text keeps the current value, so a caller can update just one of the two.
        If Not String.IsNullOrEmpty(caption) Then WaitWindow.Caption = caption
        If Not String.IsNullOrEmpty(description) Then WaitWindow.Description = description
        If Not IsVisible() Then
            WaitWindow.MoveToRightBottom()
            Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModelessWindow(WaitWindow)
        End If
    End Sub

    ''' <summary>  
    ''' 是否已存在一個等待窗體  
    ''' </summary>  
    Friend Shared Function IsVisible() As Boolean
        ' Hidden and Collapsed both count as not visible.
        Return WaitWindow.Visibility = Visibility.Visible
    End Function

    ''' <summary>  
    ''' 等待窗體的關閉  
    ''' </summary>  
    Friend Shared Sub Hide()
        If WaitWindow.Visibility = Visibility.Visible Then WaitWindow.Visibility = Visibility.Collapsed
    End Sub

    Friend Shared Sub SetCaption(ByVal caption As String)
        WaitWindow.Caption = caption
    End Sub

    Friend Shared Sub SetDescription(ByVal description As String)
        WaitWindow.Description = description
    End Sub
End Class
