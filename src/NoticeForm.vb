''' <summary>
''' Dialog that shows a long report (an exception's full text) in a read-only, scrollable box.
''' </summary>
Friend NotInheritable Class NoticeForm
    Inherits Form

    Public Sub New(ByVal message As String)
        Dim box As New TextBox() With {
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Both,
            .WordWrap = False,
            .Dock = DockStyle.Fill,
            .Text = message
        }
        Dim closeButton As New Button() With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Controls.Add(box)
        Controls.Add(closeButton)
        AcceptButton = closeButton
        ClientSize = New System.Drawing.Size(600, 400)
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
    End Sub
End Class
