' Keeps one layout together with its index and its 3D extents. ToString gives text only when a
' layout is set, and ToRectangle flattens the extents into a 2D rectangle.
Imports Autodesk.AutoCAD.DatabaseServices
Imports CyvoVel.Geometry

Friend NotInheritable Class BoundingEntry
    Private _index As Integer
    Private _extents As Extents3d
    Private _entity As TableLayout

    Public Sub SetIndex(value As Integer)
        _index = value
    End Sub

    Public Function GetIndex() As Integer
        Return _index
    End Function

    Public Sub SetExtents(value As Extents3d)
        _extents = value
    End Sub

    Public Function GetExtents() As Extents3d
        Return _extents
    End Function

    Public Sub SetEntity(value As TableLayout)
        _entity = value
    End Sub

    Public Function GetEntity() As TableLayout
        Return _entity
    End Function

    Public Overrides Function ToString() As String
        ' With no layout set the result is empty, whatever the index holds.
        If GetEntity() Is Nothing Then
            Return String.Empty
        End If

        Return String.Concat(StringTable.GetString(1600723991), GetIndex(), StringTable.GetString(1600719649), GetEntity())
    End Function

    Public Function ToRectangle() As RectangleW2d
        ' The rectangle takes min X, min Y, then 0.0, then max X and max Y, so the Z values of the
        ' extents are not used.
        Return New RectangleW2d(GetExtents().MinPoint.X, GetExtents().MinPoint.Y, 0.0, GetExtents().MaxPoint.X, GetExtents().MaxPoint.Y)
    End Function
End Class
