''' <summary>
''' Progress of a plot run: Index is the row of the drawing list (-1 when none is named), Caption and
''' Description the texts of the wait dialog.
''' </summary>
Friend NotInheritable Class PlotProgressEventArgs
    Inherits EventArgs

    Public Property Caption As String
    Public Property Description As String
    Public Property Index As Integer = -1

    Public Sub New()
    End Sub

    Public Sub New(index As Integer)
        Me.Index = index
    End Sub

    Public Sub New(caption As String, description As String, index As Integer)
        Me.Caption = caption
        Me.Description = description
        Me.Index = index
    End Sub
End Class
