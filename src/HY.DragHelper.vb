' Shows a translucent image overlay that follows the pointer during a drag and switches the cursor
' by the current drop effect. One overlay form and one custom cursor are held in shared fields and
' built on first use, while each instance keeps its own active flag, effect and opacity. StartDrag
' resets any earlier drag, shows the image at a point and sets the cursor; UpdateDrag then moves
' the overlay only while active; EndDrag or CancelDrag hides it again.
Imports System.Windows.Forms
Imports System.Drawing
Imports DevExpress.Utils

''' <summary>
''' 拖动helper
''' </summary>
Friend NotInheritable Class DragFeedback
    ''' <summary>
    ''' Shared by every instance, so all DragFeedback objects drive the same overlay form.
    ''' </summary>
    Private Shared _form As OverlayForm
    ''' <summary>
    ''' custom cursor
    ''' </summary>
    Private Shared _cursor As Cursor
    ''' <summary>
    ''' Read only when the shared form is first created, so changing it afterwards does not alter a
    ''' form that already exists.
    ''' </summary>
    Private _opacity As Double

    Friend Sub New()
        ' The constructor does not create the overlay form; that waits until GetForm is first
        ' called.
        Me.SetOpacity(0.8)
        Me.SetActive(False)
        Me.SetEffect(DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' 设置拖动窗体整体透明度
    ''' </summary>
    Friend Sub SetOpacity(newValue As Double)
        _opacity = newValue
    End Sub

    ''' <summary>
    ''' 获取拖动窗体整体透明度
    ''' </summary>
    Friend Function GetOpacity() As Double
        Return _opacity
    End Function

    Private Function GetForm() As OverlayForm
        Dim lForm As OverlayForm = _form
        If lForm Is Nothing Then
            lForm = New OverlayForm()
            ' Opacity is copied onto the form only at this point.
            lForm.Opacity = Me.GetOpacity()
            _form = lForm
        End If
        Return lForm
    End Function

    ''' <summary>
    ''' 设置拖动窗体按下的效果
    ''' </summary>
    Private Sub SetEffect(newValue As DragDropEffects)
        Me._effect = newValue
    End Sub

    ''' <summary>
    ''' 获取拖动窗体按下的效果
    ''' </summary>
    Friend Function GetEffect() As DragDropEffects
        Return Me._effect
    End Function
    Private _effect As DragDropEffects
    ''' <summary>
    ''' 是否进行拖动
    ''' </summary>
    Private Sub SetActive(newValue As Boolean)
        Me._active = newValue
    End Sub
    Private _active As Boolean
    ''' <summary>
    ''' 获取是否进行拖动
    ''' </summary>
    Friend Function IsActive() As Boolean
        Return Me._active
    End Function

    ''' <summary>
    ''' 获取拖动窗体的尺寸
    ''' </summary>
    Friend Function GetSize() As Size
        ' Calling this creates the shared form if none exists yet; with no image set it returns
        ' Size.Empty instead of failing.
        Dim lBitmap As Bitmap = GetForm().GetImage()
        If lBitmap Is Nothing Then
            Return Size.Empty
        End If
        Return lBitmap.Size

    End Function

    ''' <summary>
    ''' 获取自定义手型光标
    ''' </summary>
    Private Shared Function GetDragCursor() As Cursor
        Dim result As Cursor = _cursor
        If result Is Nothing Then
            result = ResourceImageHelper.CreateCursorFromResources(StringTable.GetString(1600731564), GetType(DragFeedback).Assembly)
            _cursor = result
        End If
        Return result
    End Function

    ''' <summary>
    ''' 开始拖动窗体
    ''' </summary>
    ''' <param name="bitmap">拖动窗体图像</param>
    ''' <param name="location">拖动窗体相对于控件的位置</param>
    ''' <param name="effects">鼠标指针</param>
    Friend Sub StartDrag(bitmap As Bitmap, location As Point, effects As DragDropEffects)
        ' Clearing first hides any overlay left from an earlier drag and resets active and effect
        ' before the new values are set.
        Me.ClearDrag()
        Me.SetActive(True)
        Me.SetEffect(effects)
        ' The steps run in order (z-order refresh, image, show), so the form is already holding
        ' the new image when it becomes visible.
        GetForm().RefreshZOrder()
        GetForm().SetImage(bitmap)
        GetForm().ShowAt(location)
        Me.UpdateCursor(effects)
    End Sub

    ''' <summary>
    ''' 停止拖动窗体
    ''' </summary>
    Friend Sub ClearDrag()
        Me.SetActive(False)
        Me.SetEffect(DragDropEffects.None)
        GetForm().HideOverlay()
    End Sub

    ''' <summary>
    ''' 设置拖动窗体指针
    ''' </summary>
    Friend Sub UpdateCursor(newValue As DragDropEffects)
        ' DragDropEffects.None picks the custom cursor, loaded once from resources; any other
        ' effect, such as Copy or Move, restores the default cursor.
        Cursor.Current = If(newValue = DragDropEffects.None, GetDragCursor(), Cursors.[Default])
    End Sub

    ''' <summary>
    ''' 移动拖动窗体
    ''' </summary>
    ''' <param name="newLocation">鼠标相对于屏幕的位置</param>
    ''' <param name="effects">拖动的效果</param>
    ''' <param name="refreshCursor">是否更新拖动窗体指针</param>
    Friend Sub UpdateDrag(newLocation As Point, effects As DragDropEffects, refreshCursor As Boolean)
        ' Moves that arrive before StartDrag or after ClearDrag are ignored, so the effect and
        ' cursor stay untouched.
        If Not Me.IsActive() Then
            Return
        End If
        Me.SetEffect(effects)
        If refreshCursor Then
            Me.UpdateCursor(effects)
        End If
        GetForm().MoveIfShown(newLocation)
    End Sub

    ''' <summary>
    ''' 当拖动到DrageForm上时停止拖动
    ''' </summary>
    Friend Sub EndDrag()
        ' Clears only while active, so a second call does nothing.
        If Me.IsActive() Then
            Me.ClearDrag()
        End If
    End Sub

    ''' <summary>
    ''' 当拖动跳出DrageForm时停止拖动
    ''' </summary>
    Friend Sub CancelDrag()
        ' Same behaviour as EndDrag: clears only while active.
        If Me.IsActive() Then
            Me.ClearDrag()
        End If
    End Sub
End Class
