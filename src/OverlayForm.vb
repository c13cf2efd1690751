' Floats a bitmap over the screen in a small form that is not selectable and starts hidden,
' disabled, zero-sized and parked at HiddenLocation. SetImage puts the bitmap both in the tiled
' background and in a PictureBox, sizes the form to it and records its centre as the offset.
' ShowAt must come first: it sets _isVisibleUpdated, which MoveIfShown and HideOverlay require
' before they act, and HideOverlay clears the flag again.
Imports DevExpress.Utils.Win
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Friend NotInheritable Class OverlayForm

    ''' <summary>
    ''' 无效位置
    ''' </summary>
    Friend Shared ReadOnly HiddenLocation As System.Drawing.Point = New System.Drawing.Point(-8888, -8888)

    ''' <summary>
    ''' 是否已更新可见性。
    ''' </summary>
    Private _isVisibleUpdated As Boolean

    Private _image As Bitmap

    Private _offset As System.Drawing.Point

#Region "构造"
    Friend Sub New()
        SetOffset(System.Drawing.Point.Empty)
        _isVisibleUpdated = False
        Me.SetStyle(ControlStyles.Selectable, False)
        Me.Size = System.Drawing.Size.Empty
        Me.ShowInTaskbar = False
        _pictureBox = New PictureBox() With {.Size = Me.Size}
        Me.Controls.Add(_pictureBox)

        Me.StartPosition = FormStartPosition.Manual

        _image = Nothing

        Me.Enabled = False
        Me.Size = System.Drawing.Size.Empty
        Me.Location = HiddenLocation

        Me.Visible = False

        Me.TabStop = False
    End Sub
#End Region


    Friend Sub SetOffset(ByVal value As System.Drawing.Point)
        _offset = value
    End Sub
    ''' <summary>
    ''' 比例点
    ''' </summary>
    Friend Function GetOffset() As System.Drawing.Point
        Return _offset
    End Function

    ''' <summary>
    ''' 内容
    ''' </summary>
    Friend Function GetImage() As Bitmap
        Return _image
    End Function
    Friend Sub SetImage(ByVal value As Bitmap)

        Me.BackgroundImage = value
        Me.BackgroundImageLayout = ImageLayout.Tile
        If value Is Nothing Then
            HideOverlay()
        Else
            ' The offset is the image centre by integer division, so a 33 by 21 bitmap gives (16,
            ' 10).
            SetOffset(New System.Drawing.Point(value.Size.Width \ 2, value.Size.Height \ 2))
        End If
        _image = value
        ' With Nothing the form keeps its previous size, and the PictureBox is then matched to
        ' that size.
        If Me.BackgroundImage IsNot Nothing Then
            Me.Size = Me.BackgroundImage.Size
        End If
        _pictureBox.Size = Me.Size
        _pictureBox.Image = value
    End Sub


    Friend Sub RefreshZOrder()
        MyBase.UpdateZOrder()
    End Sub

    ''' <summary>
    ''' (线程不安全)
    ''' </summary>
    Private Sub UnSafeLocation(ByVal value As System.Drawing.Point)
        SuspendLayout()


        Me.Location = value


        ResumeLayout()
    End Sub

    Friend Function ShowAt(ByVal value As System.Drawing.Point) As Boolean
        ' Without a background image nothing is shown and the flag stays unchanged.
        If Me.BackgroundImage Is Nothing Then
            Return False
        End If

        '' 是否为首次更新
        _isVisibleUpdated = True


        Me.Visible = True
        Me.Refresh()
        UnSafeLocation(value)
        Return True

    End Function

    Friend Function MoveIfShown(ByVal value As System.Drawing.Point) As Boolean
        If Not _isVisibleUpdated Then
            Return False
        End If

        UnSafeLocation(value)

        Return True
    End Function

    Friend Function HideOverlay() As Boolean
        If Not _isVisibleUpdated Then
            Return False
        End If
        ' Only the background is cleared; _image and the PictureBox keep the last bitmap, so
        ' GetImage still returns it.
        Me.Visible = False
        Me.BackgroundImage = Nothing
        _isVisibleUpdated = False

        SuspendLayout()

        Me.Size = System.Drawing.Size.Empty
        Me.Location = HiddenLocation

        ResumeLayout()



        Return True
    End Function

End Class
