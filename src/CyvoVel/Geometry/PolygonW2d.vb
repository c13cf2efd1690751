' Holds a closed polygon as an ordered vertex list and derives edges, a rectangle test, a bounding
' rectangle and an area from it. Edges come from a cleaned copy of the vertices, so the closing
' edge runs from the last kept vertex back to the first. SetVertexList, SetVertex and both
' in-place transforms go through OnValueChanged, which flags the area for recomputation and raises
' BaseValueChanged. Serialize writes the vertex count, each point's bytes and LayerVisible as an
' Int32, and Deserialize reads them back in that same order.
Imports System.IO
Imports System.Text
Namespace CyvoVel.Geometry
<Serializable>
Public NotInheritable Class PolygonW2d
    Inherits BlockBase
    Implements ILinearEntity

    ''' <summary>
    ''' 多边形的所有顶点
    ''' </summary>
    Protected _Vertexes As List(Of PointW2d)

    Public Sub New(a As List(Of PointW2d))
        ' ToList makes a new list, so later adds or removes on the caller's list do not reach this
        ' polygon.
        _Vertexes = a.ToList()
    End Sub

    Friend Function GetVertexList() As List(Of PointW2d)
        ' Returns the internal list itself; edits made through it skip OnValueChanged.
        Return _Vertexes
    End Function

    Public Sub SetVertexList(v As List(Of PointW2d))
        ' Stores the caller's list without copying, so the caller and the polygon share it.
        _Vertexes = v
        OnValueChanged()
    End Sub

    Public Function GetVertex(index As Integer) As PointW2d
        Return _Vertexes(index)
    End Function

    Public Sub SetVertex(index As Integer, value As PointW2d)
        _Vertexes(index) = value
        OnValueChanged()
    End Sub

    Public Property LayerVisible As Geometry.EntityLayerVisible

    Public Function CopyVertexList() As List(Of PointW2d)
        Return _Vertexes.ToList()
    End Function

    Public Function GetCleanVertexList() As List(Of PointW2d)
        Return CleanVertexList(_Vertexes)
    End Function
    ''' <summary>
    ''' Needs at least one point, since a(0) is read unguarded. Only adjacent repeats are dropped:
    ''' [A,A,B,C,A] gives [A,B,C], and the trailing A is dropped because it equals the first point.
    ''' </summary>
    Friend Shared Function CleanVertexList(a As List(Of PointW2d)) As List(Of PointW2d)
        Dim t As New List(Of PointW2d)
        t.Add(a(0))
        For i As Integer = 1 To a.Count - 1
            Dim point As PointW2d = a(i)
            If i = a.Count - 1 Then
                ' The last point is also compared with the first kept point, because keeping it
                ' would make the closing edge zero-length.
                If point = t((t.Count - 1)) = False AndAlso point = t(0) = False Then
                    t.Add(point)
                End If
            Else
                If point = t((t.Count - 1)) = False Then
                    t.Add(point)
                End If
            End If
        Next
        Return t
    End Function
    Public Function GetEdges() As List(Of LineW2d)
        Return BuildEdges(_Vertexes)
    End Function

    Friend Shared Function BuildEdges(a As List(Of PointW2d)) As List(Of LineW2d)
        Dim p As List(Of PointW2d) = CleanVertexList(a)
        Dim t As New List(Of LineW2d)
        ' n cleaned points give n edges: [A,B,C] yields AB, BC, CA. A single point yields one edge
        ' from that point to itself.
        For i As Integer = 0 To p.Count - 1
            If i = p.Count - 1 Then
                t.Add(New LineW2d(p(p.Count - 1), p(0)))
            Else
                t.Add(New LineW2d(p(i), p(i + 1)))
            End If
        Next
        Return t
    End Function
    ''' <summary>
    ''' 是否为矩形
    ''' </summary>
    Public Function IsRectangle() As Boolean
        Dim edges As List(Of LineW2d) = GetEdges()
        If edges.Count = 4 Then
            ' Opposite edges 0/2 and 1/3 must pass IsQuadrantAligned on their angle difference,
            ' and adjacent edges 0/1 must pass IsDiagonalAligned. Only a polygon with four edges
            ' after cleaning is tested.
            If Tolerance.IsQuadrantAligned(edges(0).GetAngle - edges(2).GetAngle) AndAlso
                Tolerance.IsQuadrantAligned(edges(1).GetAngle - edges(3).GetAngle) AndAlso
                Tolerance.IsDiagonalAligned(edges(0).GetAngle - edges(1).GetAngle) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' 获取多边形的最小框矩(只有符合矩框条件才返回)
    ''' </summary>
    Public Function GetBoundingRectangle() As Geometry.RectangleW2d
        Dim edges As List(Of LineW2d) = GetEdges()
        If edges.Count = 4 Then
            If Tolerance.IsQuadrantAligned(edges(0).GetAngle - edges(2).GetAngle) AndAlso
                Tolerance.IsQuadrantAligned(edges(1).GetAngle - edges(3).GetAngle) AndAlso
                Tolerance.IsDiagonalAligned(edges(0).GetAngle - edges(1).GetAngle) Then
                ' The corners come from the uncleaned list: vertex 0 with edge 0's direction is
                ' the start, and vertex 2 is the opposite corner.
                Dim sp As Geometry.PointW2d = _Vertexes(0)
                Dim start As New PolarPoint(sp.GetX, sp.GetY, edges(0).GetAngle)
                Return New RectangleW2d(start, _Vertexes(2))
            End If
        End If
        ' Callers get Nothing for any non-rectangle and must check for it.
        Return Nothing
    End Function
    ''' <summary>
    ''' 多边形面积
    ''' 需多边形是凸形
    ''' </summary>
    Dim _NeedRefreshArea As Boolean = True

    Dim _Area As Double
    Public Function GetArea() As Double
        If _NeedRefreshArea Then
            _Area = ComputeArea()
        End If
        Return _Area
    End Function
    ''' <summary>
    ''' Fans triangles out from vertex 0. Each triangle adds |v0 vi| * |v0 vi+1| * sin(angle) / 2,
    ''' using the angle Tolerance.ArcTangent gives for the two lines. For the unit square, the two
    ''' triangles give 0.5 each, for a total of 1. At least two vertices are required.
    ''' </summary>
    Private Function ComputeArea() As Double
        Dim arrL As New List(Of LineW2d)
        arrL.Add(New LineW2d(GetVertex(0), GetVertex(1)))
        Dim sum As Double = 0
        ' Uses the uncleaned vertex list, unlike GetEdges.
        For i As Integer = 1 To GetVertexList().Count - 2
            Dim p0 As LineW2d = arrL(i - 1)
            Dim p1 As New LineW2d(GetVertex(0), GetVertex(i + 1))
            arrL.Add(p1)
            Dim triangleArea As Double = System.Math.Sin(Tolerance.ArcTangent(p0, p1)) * p1.GetLength * p0.GetLength / 2
            sum += triangleArea
        Next
        ' Abs is applied to the total, not to each triangle.
        Return System.Math.Abs(sum)
    End Function
    Public Sub ApplyTransform(p As Transform2D) Implements ILinearEntity.ApplyTransform
        Dim n As New List(Of PointW2d)
        For Each i In _Vertexes
            n.Add(i.TransformBy(p))
        Next
        ' A new list replaces the old one, so a list obtained earlier from GetVertexList is left
        ' unchanged.
        _Vertexes = n
        OnValueChanged()
    End Sub
    ''' <summary>
    ''' Implements ApplyInverseTransform by mapping each vertex with TransformByInverse.
    ''' </summary>
    Public Sub ApplyCoordinateTransform(p As Transform2D) Implements ILinearEntity.ApplyInverseTransform
        Dim n As New List(Of PointW2d)
        For Each i In _Vertexes
            n.Add(i.TransformByInverse(p))
        Next
        _Vertexes = n
        OnValueChanged()
    End Sub
    Public Function GetTransformedCopy(p As Transform2D) As PolygonW2d
        Dim n As New List(Of PointW2d)
        For Each i In _Vertexes
            n.Add(i.TransformBy(p))
        Next
        Dim pline As New PolygonW2d(n)
        ' The copy keeps LayerVisible, but handlers attached to BaseValueChanged are not carried
        ' over.
        pline.LayerVisible = LayerVisible
        Return pline
    End Function
    Public Function GetInverseTransformedCopy(p As Transform2D) As PolygonW2d
        Dim n As New List(Of PointW2d)
        For Each i In _Vertexes
            n.Add(i.TransformByInverse(p))
        Next
        Dim pline As New PolygonW2d(n)
        pline.LayerVisible = LayerVisible
        Return pline
    End Function
    Protected Sub OnValueChanged()
        _NeedRefreshArea = True
        RaiseEvent BaseValueChanged(Me)
    End Sub
    Public Event BaseValueChanged As ValueChangedHandler

    Public Overrides Function ToString() As String
        Dim pattr = GetVertexList()
        Dim item As String = String.Empty
        For Each i In pattr
            If item = String.Empty Then
                item = i.ToString()
            Else
                ' Vertices are joined with a separator, and none is added after the last vertex.
                item = item & StringTable.GetString(1600719588) & i.ToString()
            End If
        Next
        Return StringTable.GetString(1600719537) & item & StringTable.GetString(1600719895)
    End Function
    Public Function FormatVertexList(d As Integer) As String
        Dim pattr = GetVertexList()
        Dim item As String = String.Empty
        For Each i In pattr
            If item = String.Empty Then
                ' d is handed unchanged to each point's ToFormattedString.
                item = i.ToFormattedString(d)
            Else
                item = item & StringTable.GetString(1600719588) & i.ToFormattedString(d)
            End If
        Next
        Return StringTable.GetString(1600719537) & item & StringTable.GetString(1600719895)
    End Function
    Public Function Clone() As PolygonW2d
        ' The constructor copies the list, so the clone does not share it with this polygon.
        Dim m As New PolygonW2d(_Vertexes)
        m.LayerVisible = LayerVisible
        Return m
    End Function
    Public Function Serialize() As Byte()
        Using m As New MemoryStream()
            Using w As New BinaryWriter(m, Encoding.Default)
                ' The layout is an Int32 count, then the point bytes, then an Int32 for
                ' LayerVisible.
                w.Write(_Vertexes.Count)
                For Each i As PointW2d In _Vertexes
                    w.Write(i.Serialize())
                Next
                w.Write(CInt(LayerVisible))
                Return m.ToArray()
            End Using
        End Using
    End Function
    Public Shared Function Deserialize(v As Byte()) As PolygonW2d
        Using m As New MemoryStream(v)
            Using r As New BinaryReader(m, Encoding.Default)
                Dim count = r.ReadInt32()
                Dim points As New List(Of PointW2d)
                For i As Integer = 0 To count - 1
                    ' Each point is read as a fixed block of GetSerializedSize bytes, so
                    ' PointW2d.Serialize must write exactly that many bytes.
                    Dim pt = r.ReadBytes(PointW2d.GetSerializedSize())
                    points.Add(PointW2d.Deserialize(pt))
                Next
                Dim polygon As New PolygonW2d(points)
                ' LayerVisible is read last, matching where Serialize wrote it.
                polygon.LayerVisible = CType(r.ReadInt32(), EntityLayerVisible)
                Return polygon
            End Using
        End Using
    End Function

    Public Delegate Sub ValueChangedHandler(sender As Object)

End Class
End Namespace
