Imports System.Windows.Forms

Partial Class OverlayForm
    Inherits DevExpress.Utils.Win.TopFormBase

    Private ReadOnly _pictureBox As PictureBox

End Class
