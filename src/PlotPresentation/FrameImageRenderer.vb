Imports System.Drawing

Namespace PlotPresentation

    ''' <summary>
    ''' Draws the order in which a TableLayout visits the frames of a sheet: a 3 × 3 grid of cells,
    ''' a line through their centres in visiting order and a dot on the first cell.
    ''' </summary>
    Friend Module FrameImageRenderer
        Public Function Render(layout As TableLayout) As Bitmap
            Const cells As Integer = 3
            Const size As Integer = 12
            Dim centres As New List(Of Point)()
            For outer As Integer = 0 To cells - 1
                For inner As Integer = 0 To cells - 1
                    Dim column As Integer = If(layout.ColumnBeforeRow, outer, inner)
                    Dim row As Integer = If(layout.ColumnBeforeRow, inner, outer)
                    If layout.RightToLeft Then
                        column = cells - 1 - column
                    End If
                    ' Image rows grow downwards, so bottom-to-top starts from the last one.
                    If layout.BottomToTop Then
                        row = cells - 1 - row
                    End If
                    centres.Add(New Point(column * size + size \ 2, row * size + size \ 2))
                Next
            Next
            Dim image As New Bitmap(cells * size, cells * size)
            Using g As Graphics = Graphics.FromImage(image)
                g.Clear(Color.White)
                For Each centre As Point In centres
                    g.DrawRectangle(Pens.Gray, centre.X - size \ 2, centre.Y - size \ 2, size - 1, size - 1)
                Next
                g.DrawLines(Pens.Black, centres.ToArray())
                g.FillEllipse(Brushes.Red, centres(0).X - 2, centres(0).Y - 2, 5, 5)
            End Using
            Return image
        End Function
    End Module

End Namespace
