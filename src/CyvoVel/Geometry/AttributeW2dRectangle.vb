Namespace CyvoVel.Geometry
    Partial Public NotInheritable Class AttributeW2d
        ''' <summary>
        ''' Keeps the rectangle itself (WithEvents), so its changes raise Changed.
        ''' </summary>
        Public Sub New(ByVal rect As RectangleW2d)
            _rectangle = rect
        End Sub
    End Class
End Namespace
