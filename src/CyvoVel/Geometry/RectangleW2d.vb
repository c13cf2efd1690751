' Models a possibly rotated 2D rectangle from two opposite corners, a start corner that also
' carries the rotation angle and an end corner, and derives from them its size, vertices, edges,
' diagonals, bounds, clipping and containment tests. Derived values are cached behind refresh
' flags that NotifyChanged raises again together whenever the corners are changed after
' construction, and NotifyChanged also fires BaseValueChanged. The constructors, the copy setter
' and both TransformBy methods end with ApplyAngle, which normalizes the start angle against the
' diagonal angle; Width, Height, the vertices and the edges all depend on that pair. Intersection
' and location tests take an axis-aligned path when both rectangles test orthogonal and otherwise
' rotate into a rectangle's own frame by its negated start angle. A fixed-size binary form stores
' the two corners followed by the layer as a 32-bit integer.
Imports System.IO

Namespace CyvoVel.Geometry
''' <summary>
''' 矩形
''' </summary>
<Serializable()>
Public NotInheritable Class RectangleW2d
    Implements ILayerVisible
    Implements ITransformable
    Implements ICopyable(Of RectangleW2d)

    ''' <summary>
    ''' 起始点：左下角坐标
    ''' </summary>
    Protected _StartPoint As PolarPoint
    ''' <summary>
    ''' 对角线点：右上角坐标
    ''' </summary>
    Protected _EndPoint As PointW2d


    ''' <summary>
    ''' 实体的所在图层，空间（模型、布局）
    ''' </summary>
    Private _LayerVisible As EntityLayerVisible

    ''' <summary>
    ''' The end corner is taken as given, while ApplyAngle then replaces the start's angle with its
    ''' value normalized against the diagonal from start to end.
    ''' </summary>
    Public Sub New(ByVal aleft_bottom As PolarPoint, ByVal aright_top As PointW2d)
        _StartPoint = aleft_bottom
        _EndPoint = aright_top

        ApplyAngle()
    End Sub

    ''' <summary>
    ''' Builds the angled start corner from the plain point's coordinates and the given angle, then
    ''' normalizes it like the other constructors.
    ''' </summary>
    Public Sub New(ByVal aleft_bottom As PointW2d, angle As Double, ByVal aright_top As PointW2d)
        _StartPoint = New PolarPoint(aleft_bottom.GetX, aleft_bottom.GetY, angle)
        _EndPoint = aright_top

        ApplyAngle()
    End Sub

    ''' <summary>
    ''' Same as the point overload but from raw coordinates; GetIntersectionOrthogonal uses it with
    ''' angle 0 to build axis-aligned overlaps.
    ''' </summary>
    Public Sub New(ByVal left_bottomX As Double, ByVal left_bottomY As Double, angle As Double, ByVal right_topX As Double, ByVal right_topY As Double)
        _StartPoint = New PolarPoint(left_bottomX, left_bottomY, angle)
        _EndPoint = New PointW2d(right_topX, right_topY)

        ApplyAngle()
    End Sub

#Region "属性"
    ''' <summary>
    ''' 左下角点
    ''' </summary>
    ''' <returns></returns>
    Public Function GetStartPoint() As PolarPoint '左下角
        Return _StartPoint
    End Function
    ''' <summary>
    ''' Only marks the caches stale and raises BaseValueChanged; unlike the constructors it does not
    ''' call ApplyAngle, so the passed angle is kept as given.
    ''' </summary>
    Public Sub SetStartPoint(aleft_bottom As PolarPoint)
        _StartPoint = aleft_bottom
        NotifyChanged()
    End Sub


    ''' <summary>
    ''' 右上角点
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEndPoint() As PointW2d '右上角
        Return _EndPoint
    End Function
    ''' <summary>
    ''' Clears every cached value, but the start angle is not normalized again against the new
    ''' diagonal here.
    ''' </summary>
    Public Sub SetEndPoint(aright_top As PointW2d)
        _EndPoint = aright_top
        NotifyChanged()
    End Sub


    ''' <summary>
    ''' Reading returns this same instance, not a copy. Writing takes the other rectangle's corners,
    ''' then NotifyChanged clears the cached diagonal angle before ApplyAngle reads it; in the
    ''' reverse order ApplyAngle would normalize against the old diagonal.
    ''' </summary>
    Private Property ICopyable_Value As RectangleW2d Implements ICopyable(Of RectangleW2d).Value
        Get
            Return Me
        End Get
        Set(value As RectangleW2d)
            Me._StartPoint = value.GetStartPoint
            Me._EndPoint = value.GetEndPoint
            NotifyChanged()
            ApplyAngle()
        End Set
    End Property


    ''' <summary>
    ''' The rotation of the rectangle is the angle stored on the start corner, which is whatever
    ''' ApplyAngle or SetStartPoint last left there.
    ''' </summary>
    Public Function GetAngle() As Double
        Return _StartPoint.GetAngle
    End Function


    ''' <summary>
    ''' 实体的所在图层，空间（模型、布局）
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLayerVisible() As EntityLayerVisible Implements ILayerVisible.GetLayerVisible
        Return _LayerVisible
    End Function
    ''' <summary>
    ''' Changing the layer does not call NotifyChanged, so no caches are cleared and
    ''' BaseValueChanged is not raised.
    ''' </summary>
    Public Sub SetLayerVisible(value As EntityLayerVisible) Implements ILayerVisible.SetLayerVisible
        _LayerVisible = value
    End Sub
#End Region

    ''' <summary>
    ''' Must match the Serialize layout: the start corner's bytes, the end corner's bytes, then 4
    ''' bytes for the layer written as an Int32.
    ''' </summary>
    Public Shared Function SerializedSize() As Integer
        Return PolarPoint.SerializedSize + PointW2d.GetSerializedSize + 4
    End Function

    ''' <summary>
    ''' Reads the cached diagonal angle, so code that has just moved the corners must call
    ''' NotifyChanged first, or the old diagonal is used.
    ''' </summary>
    Public Sub ApplyAngle()
        _StartPoint.SetAngle(GeometryMath.NormalizeAngle(GetAngle, GetDiagonalAngle))
    End Sub

    ''' <summary>
    ''' Two rectangles are equal when their diagonal pairs match in either order, so the same
    ''' rectangle built from a different start corner still compares equal. Both operands must be
    ''' non-Nothing, as their diagonals are read directly; the lines are compared with LineW2d's own
    ''' = operator.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal a As RectangleW2d, ByVal b As RectangleW2d) As Boolean
        '判断矩形的对角线相等：对角线在一起，对角线顺序不同，另一个对角线在一起（点的顺序不一样）
        Dim al = a.GetDiagonalLines
        Dim bl = b.GetDiagonalLines
        Return (al(0) = bl(0) AndAlso al(1) = bl(1)) OrElse (al(0) = bl(1) AndAlso al(1) = bl(0))
    End Operator
    Public Overloads Shared Operator <>(ByVal a As RectangleW2d, ByVal b As RectangleW2d) As Boolean
        Return Not (a = b)
    End Operator
#Region "不管方向，矩形是宽大于高的,认为水平放置的"

    ''' <summary>
    ''' One flag guards both Width and Height; whichever is read first refreshes both.
    ''' </summary>
    Private _NeedRefreshWidthHeight As Boolean = True
    Private _Width As Double
    ''' <summary>
    ''' 宽
    ''' 宽大于高
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Width As Double
        Get
            If _NeedRefreshWidthHeight Then
                RefreshWidthHeight()
                _NeedRefreshWidthHeight = False
            End If
            Return _Width
        End Get
    End Property

    Private _Height As Double
    ''' <summary>
    ''' 高
    ''' 宽大于高
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Height As Double
        Get
            If _NeedRefreshWidthHeight Then
                RefreshWidthHeight()
                _NeedRefreshWidthHeight = False
            End If
            Return _Height
        End Get
    End Property
    ''' <summary>
    ''' 刷新宽高
    ''' </summary>
    Private Sub RefreshWidthHeight()
        ' Splits the diagonal into the two sides by the angle between the rotation and the
        ' diagonal. If GetDiagonalAngle gives about 0.6435 rad for corners (0,0) and (4,3) with
        ' rotation 0, rectAngle is -0.6435, so Width = |5 × 0.8| = 4 and Height = |5 × -0.6| = 3.
        ' The absolute values keep both non-negative whatever the sign of the angle.
        Dim rectAngle = Me.GetAngle - GetDiagonalAngle()
        Dim length = Me.GetDiagonalLength
        Me._Width = Math.Abs(length * Math.Cos(rectAngle))
        Me._Height = Math.Abs(length * Math.Sin(rectAngle))
    End Sub
#End Region

#Region "正交的矩形（无角度），方向一样"

    ''' <summary>
    ''' X方向的宽
    ''' </summary>
    ''' <returns></returns>
    Public Function GetWidthX() As Double
        ' Axis-aligned extent taken from the bounding corners, so it is never negative even when
        ' the end corner lies left of the start; it ignores rotation, unlike Width.
        Dim p = Me.GetMaxPoint
        Dim x1 = p.GetX
        Dim p2 = Me.GetMinPoint
        Return x1 - p2.GetX
    End Function
    ''' <summary>
    ''' Y方向的高
    ''' </summary>
    ''' <returns></returns>
    Public Function GetHeightY() As Double
        ' Same as GetWidthX along Y; for start (5,1) and end (2,4) it gives 4 - 1 = 3.
        Dim p = Me.GetMaxPoint
        Dim y1 = p.GetY
        Dim p2 = Me.GetMinPoint
        Return y1 - p2.GetY
    End Function

    ''' <summary>
    ''' 起点
    ''' </summary>
    ''' <returns></returns>
    Public Function GetMinX() As Double
        ' Returns the start corner's X as stored; it is the smaller X only when the start really
        ' lies left of the end, which is why GetMinPoint takes Math.Min of both corners.
        Return _StartPoint.GetX
    End Function
    Public Function GetMinY() As Double
        Return _StartPoint.GetY
    End Function
    ''' <summary>
    ''' 终点
    ''' </summary>
    ''' <returns></returns>
    Public Function GetMaxX() As Double
        ' Raw end-corner coordinate, paired with GetMinX and GetMinY by the bounds methods.
        Return _EndPoint.GetX
    End Function
    Public Function GetMaxY() As Double
        Return _EndPoint.GetY
    End Function


#End Region

#Region "顶点圈:点至少排的是还原角度前的图形"
    Private _NeedRefreshVertexes As Boolean = True
    Private _Vertexes As List(Of PointW2d)
    ''' <summary>
    ''' 返回矩形顶点列表:此列表的点代表的线可能和Me自身的线不一样
    ''' </summary>
    ''' <returns></returns>
    Public Function GetVertexes() As List(Of PointW2d)
        ' Builds the corners in ring order: the start, a point Width along the start angle, the
        ' end corner, and a point Height along the start angle turned by a quarter turn and
        ' normalized. Vertices 0 and 2 are thus opposite, as are 1 and 3, which GetDiagonalLines
        ' relies on.
        If _NeedRefreshVertexes Then
            Dim vertexes As New List(Of PointW2d)
            Dim p = Me.GetStartPoint
            vertexes.Add(p.ToPointW2d())
            vertexes.Add(p.ToPoint(Width))
            vertexes.Add(Me.GetEndPoint())
            p.SetAngle(GeometryMath.NormalizeAngle(p.GetAngle + Math.PI / 2, GetDiagonalAngle))
            vertexes.Add(p.ToPoint(Height))
            Me._Vertexes = vertexes
            Me._NeedRefreshVertexes = False
        End If
        Return Me._Vertexes
    End Function
    ''' <summary>
    ''' 获取顶点：不使用缓存
    ''' </summary>
    ''' <returns></returns>
    Public Function ComputeVertexes() As List(Of PointW2d)
        ' Builds the same four corners as GetVertexes without reading or filling the vertex cache;
        ' Width and Height are still read through their cached properties.
        Dim vertexes As New List(Of PointW2d)
        Dim p = Me.GetStartPoint
        vertexes.Add(p.ToPointW2d())
        vertexes.Add(p.ToPoint(Width))
        vertexes.Add(Me.GetEndPoint())
        p.SetAngle(GeometryMath.NormalizeAngle(p.GetAngle + Math.PI / 2, GetDiagonalAngle))
        vertexes.Add(p.ToPoint(Height))
        Return vertexes
    End Function
#End Region

#Region "边圈：点至少排的是还原角度前的图形"
    Private _NeedRefreshLines As Boolean = True
    Private _Lines As List(Of LineW2d)
    ''' <summary>
    ''' 线
    ''' </summary>
    ''' <returns></returns>
    Public Function GetLines() As List(Of LineW2d)
        ' Edges run 0→1, 1→2, 2→3 and 3→0, so the ring closes and edge m starts at vertex m.
        If _NeedRefreshLines Then
            Dim outlines As New List(Of LineW2d)
            Dim vertexes = Me.GetVertexes
            For m = 0 To 3
                If m = 3 Then
                    outlines.Add(New LineW2d(vertexes(3), vertexes(0)))
                    Continue For
                End If
                outlines.Add(New LineW2d(vertexes(m), vertexes(m + 1)))
            Next
            Me._Lines = outlines
            Me._NeedRefreshLines = False
        End If
        Return Me._Lines
    End Function
    ''' <summary>
    ''' Returns a new list on each call, but its vertices come from the cached GetVertexes.
    ''' </summary>
    Friend Function ComputeLines() As List(Of LineW2d)
        Dim outlines As New List(Of LineW2d)
        Dim vertexes = Me.GetVertexes
        For m = 0 To 3
            If m = 3 Then
                outlines.Add(New LineW2d(vertexes(3), vertexes(0)))
                Continue For
            End If
            outlines.Add(New LineW2d(vertexes(m), vertexes(m + 1)))
        Next
        Return outlines
    End Function

#End Region

#Region "对角线"
    Private _NeedRefreshDiagonalLines As Boolean = True
    Private _DiagonalLines As List(Of LineW2d)
    ''' <summary>
    ''' 对角线
    ''' </summary>
    ''' <returns></returns>
    Public Function GetDiagonalLines() As List(Of LineW2d)
        ' Diagonal 0 joins vertices 0 and 2 and diagonal 1 joins vertices 1 and 3; the = operator
        ' compares rectangles through this pair.
        If _NeedRefreshDiagonalLines Then
            Dim dl As New List(Of LineW2d)
            Dim vertexes = Me.GetVertexes
            dl.Add(New LineW2d(vertexes(0), vertexes(2)))
            dl.Add(New LineW2d(vertexes(1), vertexes(3)))
            _DiagonalLines = dl
            _NeedRefreshDiagonalLines = False
        End If
        Return _DiagonalLines
    End Function
#End Region

#Region "不管方向"

    Private _NeedRefreshDiagonalLength As Boolean = True
    Private _DiagonalLength As Double
    ''' <summary>
    ''' 对角线长：就是重中心标注时到角点的距离，分宽和高两个方向
    ''' </summary>
    ''' <returns></returns>
    Public Function GetDiagonalLength() As Double
        ' Plain Euclidean distance between the two stored corners, for example 5 for (0,0) and
        ' (4,3); it does not depend on the angle.
        If _NeedRefreshDiagonalLength Then
            Dim dx, dy As Double
            Dim p = Me.GetEndPoint
            dx = p.GetX - Me.GetStartPoint.GetX
            p = Me.GetEndPoint()
            dy = p.GetY - Me.GetStartPoint.GetY
            _DiagonalLength = Math.Sqrt(dx * dx + dy * dy)
            _NeedRefreshDiagonalLength = False
        End If
        Return _DiagonalLength
    End Function


    Private _NeedRefreshDiagonalAngle As Boolean = True
    Private _DiagonalAngle As Double
    ''' <summary>
    ''' 矩形夹角:和X轴的偏角:弧度
    ''' </summary>
    ''' <returns></returns>
    Public Function GetDiagonalAngle() As Double
        ' Taken from the start position and the end corner and cached until NotifyChanged;
        ' ApplyAngle and RefreshWidthHeight both read it.
        If _NeedRefreshDiagonalAngle Then
            Dim p = Me.GetStartPoint
            _DiagonalAngle = GeometryMath.ArcSine(p.ToPointW2d, GetEndPoint)
            _NeedRefreshDiagonalAngle = False
        End If
        Return _DiagonalAngle
    End Function

    Private _NeedRefreshLongShortRatio As Boolean = True
    Private _LongShortRatio As Double
    ''' <summary>
    ''' 长短比
    ''' </summary>
    ''' <returns></returns>
    Public Function GetLongShortRatio() As Double
        ' Divides the longer side by the shorter, so the result is at least 1; Width 4 and Height
        ' 2 give 2. A single zero side gives positive infinity under Double division, and two zero
        ' sides give NaN.
        If _NeedRefreshLongShortRatio Then
            Dim l = Me.Width, s = Me.Height
            If l > s Then
                _LongShortRatio = l / s
            Else
                _LongShortRatio = s / l
            End If
            _NeedRefreshLongShortRatio = False
        End If
        Return _LongShortRatio
    End Function


    Private _NeedRefreshIsOrthogonal As Boolean = True
    Private _IsOrthogonal As Boolean
    ''' <summary>
    ''' 是否正交矩形
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckOrthogonal() As Boolean
        ' Decided only from the start angle through GeometryMath.IsOffsetAligned; the corner
        ' positions play no part.
        If _NeedRefreshIsOrthogonal Then
            _IsOrthogonal = GeometryMath.IsOffsetAligned(Me.GetAngle)
        End If
        Return _IsOrthogonal
    End Function


    Private _NeedRefreshArea As Boolean = True
    Private _Area As Double
    ''' <summary>
    ''' 面积
    ''' </summary>
    ''' <returns></returns>
    Public Function GetArea() As Double
        ' Uses the rotation-aware Width and Height, not the axis-aligned GetWidthX and GetHeightY,
        ' so a turned rectangle keeps its true area.
        If _NeedRefreshArea Then
            _Area = Me.Width * Me.Height
        End If
        Return _Area
    End Function
#End Region

#Region "边界:Min和Max"

    Private _NeedRefreshMinPoint As Boolean = True
    Private _MinPoint As PointW2d
    ''' <summary>
    ''' 最小点：左下
    '''     1----矩形----2    s1为线1，s2为线2
    '''     |            |   s1为min哪边的交点-min
    '''     min----------S2  min和max是边界
    '''     |            S1
    '''     |            | 
    '''     3------------4
    ''' </summary>
    ''' <returns></returns>
    Public Function GetMinPoint() As PointW2d
        ' Takes the minimum of each coordinate across the two corners, so the result holds
        ' whichever corner was stored as start; for start (5,1) and end (2,4) it is (2,1). For a
        ' rotated rectangle this box spans only the two stored corners, not the other two
        ' vertices.
        If _NeedRefreshMinPoint Then
            Dim minX = Math.Min(Me.GetMinX, Me.GetMaxX)
            Dim minY = Math.Min(Me.GetMinY, Me.GetMaxY)

            _MinPoint = New PointW2d(minX, minY)
            _NeedRefreshMinPoint = False
        End If
        Return _MinPoint
    End Function

    Private _NeedRefreshMaxPoint As Boolean = True
    Private _MaxPoint As PointW2d
    ''' <summary>
    ''' 最大点
    '''     1----矩形----2    e1为该线起始端的最高值，e2为对面端的最高值
    '''     |            |   e1为max哪边的交点-max
    '''     min----------e2  min和max是边界
    '''     |            e1
    '''     |            | 
    '''     3------------4
    ''' </summary>
    ''' <returns></returns>
    Public Function GetMaxPoint() As PointW2d
        If _NeedRefreshMaxPoint Then
            ' Mirror of GetMinPoint using maxima; for start (5,1) and end (2,4) it is (5,4).
            Dim end1x = Math.Max(Me.GetMinX, Me.GetMaxX)
            Dim end1y = Math.Max(Me.GetMinY, Me.GetMaxY)
            _MaxPoint = New PointW2d(end1x, end1y)
        End If
        Return _MaxPoint
    End Function

    Private _NeedRefreshMidPoint As Boolean = True
    Private _MidPoint As PointW2d
    Public Function GetMidPoint() As PointW2d
        If _NeedRefreshMidPoint Then
            ' Average of the two stored corners, (3.5, 2.5) for the example above; since they are
            ' opposite vertices, this is the centre.
            Dim xx = (Me.GetMinX + Me.GetMaxX) / 2.0
            Dim yy = (Me.GetMinY + Me.GetMaxY) / 2.0
            _MidPoint = New PointW2d(xx, yy)
        End If
        Return _MidPoint
    End Function
#End Region

#Region "求交"
    ''' <summary>
    ''' 求交：只支持正交矩形，非正交也有算法，分正交或者非正交（点坐标)
    ''' </summary>
    ''' <param name="rect"></param>
    ''' <returns></returns>
    Public Overloads Function Intersect(ByVal rect As RectangleW2d) As PolygonW2d

        ' The axis-aligned shortcut needs both rectangles orthogonal; the overlap comes back as a
        ' polygon of its four vertices, and no overlap gives Nothing.
        If Me.CheckOrthogonal AndAlso rect.CheckOrthogonal Then
            Dim newrect = GetIntersectionOrthogonal(rect)
            If newrect Is Nothing Then
                Return Nothing
            Else
                Return New PolygonW2d(newrect.GetVertexes)
            End If

        Else
            Return Me.GetIntersectNonOrthogonal(rect)
        End If

    End Function
    ''' <summary>
    ''' 正交求交：求交结果不是多边形，而是矩形，没有求交不存在，非要弄一个矩形
    ''' </summary>
    ''' <param name="rect"></param>
    ''' <returns></returns>
    Private Function GetIntersectionOrthogonal(ByVal rect As RectangleW2d) As RectangleW2d
        Dim x1Min, x2Min As Double
        Dim y1Min, y2Min As Double
        Dim min1 = GetMinPoint(), max1 = GetMaxPoint()
        Dim min2 = rect.GetMinPoint, max2 = rect.GetMaxPoint

        ' The overlap on each axis runs from the larger of the minima to the smaller of the
        ' maxima. For (0,0)-(4,3) and (2,1)-(6,5) that is X 2..4 and Y 1..3.
        x1Min = Math.Max(min1.GetX, min2.GetX)
        x2Min = Math.Min(max1.GetX, max2.GetX) '求出最小值的最大值
        y1Min = Math.Max(min1.GetY, min2.GetY)
        y2Min = Math.Min(max1.GetY, max2.GetY)

        ' The >= test lets rectangles that only touch along an edge or at a corner still give a
        ' zero-width or zero-height rectangle instead of Nothing; the result always has angle 0.
        If x2Min >= x1Min AndAlso y2Min >= y1Min Then
            Return New RectangleW2d(x1Min, y1Min, 0, x2Min, y2Min)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' 非正交矩形求交：取得一个多边形，多边形是最小的边框包括相交部分
    ''' </summary>
    ''' <param name="rect"></param>
    ''' <returns></returns>
    Private Function GetIntersectNonOrthogonal(ByVal rect As RectangleW2d) As PolygonW2d

        ' Each edge of Me is clipped against rect, and each edge of rect against Me on the
        ' following step. Misses and pieces shrunk to a single point are dropped, so every
        ' remaining entry is a segment of nonzero length.
        Dim lines1 As List(Of LineW2d) = (From ln In Me.GetLines Select l = rect.Intersect(ln) Where l IsNot Nothing AndAlso Not (l.GetStartPoint = l.GetEndPoint)).ToList '确保不为空，经过此处过滤后，已经不需要判断为空了

        '循环线对线，求出所有的交点 
        ''形成点边框：也可以直接和模型取交点，包括多边形内外，多边形外的交点不需要，所以需要裁剪后才能取交点
        lines1.AddRange(From ln In rect.GetLines Select l = Me.Intersect(ln) Where l IsNot Nothing AndAlso Not (l.GetStartPoint = l.GetEndPoint))

        ' Duplicates arise where both rectangles share part of an edge. The outer walk goes from
        ' the last index down to 1 and compares only with earlier entries, so a removal does not
        ' shift an index still to be visited.
        Dim len1 = lines1.Count - 1
        Dim item3 As LineW2d
        '删除相同的线
        For m = len1 To 1 Step -1 '这排序很重要，要倒序删除
            item3 = lines1(m)
            For mm = 0 To m - 1 '这排序很重要,还快了一倍，只判断更index前面的
                If item3 = lines1(mm) Then
                    lines1.Remove(item3)
                    Exit For
                End If
            Next
        Next

        Dim points As New List(Of PointW2d)
        ' ml counts passes of the loop below; leaving after len + 1 passes ends it when no
        ' remaining segment connects to the chain's last point.
        Dim ml = 0
        Dim len = lines1.Count
        Do While lines1.Count > 0
            ' The first pass seeds the chain with both ends of the first segment; later passes
            ' append the far end of a segment that shares the chain's last point, whichever way
            ' round it is stored.
            If points.Count = 0 Then
                Dim l1 = lines1(0) '起始点先找个随便的  '现在的难点在于要考虑起点连多条线的情况，只取第一条的话，会不连续
                points.Add(l1.GetStartPoint)
                points.Add(l1.GetEndPoint)
                lines1.RemoveAt(0)
            Else
                Dim p1 = points.Last
                Dim p2 = points.Item(points.Count - 2)

                ' Each match removes the segment and leaves the For Each at once, before the
                ' enumerator moves on over the changed list.
                For Each item In lines1
                    If p1 = item.GetStartPoint Then
                        points.Add(item.GetEndPoint)
                        lines1.Remove(item)
                        Exit For
                    ElseIf p1 = item.GetEndPoint Then
                        points.Add(item.GetStartPoint)
                        lines1.Remove(item)
                        Exit For
                    End If
                Next
            End If

            ml += 1
            If ml > len Then
                Exit Do
            End If
        Loop


        ' A closed chain ends on its starting point, and that repeat is dropped so the polygon
        ' gets each corner once; an open chain keeps both ends.
        If points.Count >= 2 Then
            If points(0) = points.Last Then '加了这个条件可以排除不连续，即：求此面积时，面积会闭合
                points.RemoveAt(points.Count - 1)
            End If
        End If


        ' Fewer than three points cannot enclose an area, so overlaps that reduce to a point or a
        ' segment come back as Nothing, as does any exception from the PolygonW2d constructor
        ' below.
        If points.Count < 3 Then
            Return Nothing
        End If

        Dim pp As PolygonW2d
        Try
            pp = New PolygonW2d(points)
        Catch ex As Exception
            Return Nothing
        End Try

        Return pp

    End Function

    ''' <summary>
    ''' 求某线段与矩形的交点
    '''     交点有：1.2条线段端点，2.与一边的交点
    '''     
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    Public Overloads Function Intersect(ByVal line As LineW2d) As LineW2d
        '设计思路：起点在框内，并且不重合
        '设计思路，不考虑正交的，此时，矩形就是多边形了,求线段与多边形的交点    

        Dim p1, p2 As Integer '各个点的是否在矩形的位置标记
        Dim l1p As New List(Of PointW2d) '交点列表：第一条线的端点和多边形的端点
        ' Endpoints are tested with GetLocation, which accepts points on the border within
        ' FineTolerance; inside endpoints are added first, the start before the end.
        p1 = GetLocation(line.GetStartPoint)
        If (p1 And SpatialRelation.IsInclusion) = SpatialRelation.IsInclusion Then
            l1p.Add(line.GetStartPoint)
        End If
        p2 = GetLocation(line.GetEndPoint)
        If (p2 And SpatialRelation.IsInclusion) = SpatialRelation.IsInclusion Then
            l1p.Add(line.GetEndPoint)
        End If


        ' With both endpoints inside, the segment is already clipped and the edges are not
        ' searched. Otherwise edge crossings are added, skipping any already held, until two
        ' points are found. For a line from (-1,1) to (2,1) and a rectangle (0,0)-(4,3), the
        ' inside end (2,1) comes first and the crossing at (0,1) second, so the result can run
        ' opposite to the input.
        If l1p.Count < 2 Then
            '求框线与矩形的交点
            For Each item As LineW2d In Me.GetLines
                Dim p As PointW2d? = item.GetIntersectionPoint(line)
                If p.HasValue Then '不处理相交的情况，认为相交会有端点在内部
                    Dim b As Boolean = False
                    For Each item2 In l1p
                        If item2 = p.Value Then
                            b = True
                            Exit For
                        End If
                    Next
                    If Not b Then l1p.Add(p.Value)
                    If l1p.Count = 2 Then
                        Exit For
                    End If
                End If
            Next
        End If


        Dim re As LineW2d
        ' One point means the segment only touches the rectangle, and it comes back as a
        ' zero-length line; no point gives Nothing.
        If l1p.Count = 1 Then
            re = New LineW2d(l1p(0), l1p(0))
        ElseIf l1p.Count = 2 Then
            re = New LineW2d(l1p(0), l1p(1))
        Else
            re = Nothing
        End If

        Return re
    End Function

#End Region

#Region "点位置于矩形关系"
    ''' <summary>
    ''' 点包含判断
    ''' IsInclusion  包含
    ''' IsOutOf  超出
    ''' </summary>
    ''' <param name="p"></param>
    ''' <returns></returns>
    Public Function GetLocation(ByVal p As PointW2d) As SpatialRelation
        ' An orthogonal rectangle is tested against its bounding box widened by FineTolerance on
        ' every side, so border points count as inside.
        If Me.CheckOrthogonal Then
            Dim minP = Me.GetMinPoint
            Dim maxP = Me.GetMaxPoint
            If p.GetX >= minP.GetX - GeometryMath.FineTolerance AndAlso p.GetX <= maxP.GetX + GeometryMath.FineTolerance AndAlso p.GetY >= minP.GetY - GeometryMath.FineTolerance AndAlso p.GetY <= maxP.GetY + GeometryMath.FineTolerance Then
                '不需要判断是不是相等，在 = 处理时，包含点也会作为一个基本条件
                Return SpatialRelation.IsInclusion
            Else
                Return SpatialRelation.IsOutOf
            End If

        Else
            ' A rotated rectangle is turned back by its own angle together with the point, and the
            ' test repeats on the rebuilt rectangle; the recursion ends only once that rebuilt
            ' rectangle tests orthogonal.
            Dim ma = New Transform2D(-Me.GetAngle)
            Dim ps = Me.GetStartPoint.Transform(ma), pe = Me.GetEndPoint.TransformBy(ma), px = p.TransformBy(ma)
            Dim r As New RectangleW2d(ps, pe)
            Return r.GetLocation(px)
        End If

    End Function

    ''' <summary>
    ''' 线段位置关系：在线内，跨线，线外
    ''' IsInclusion 线段被包含
    ''' Intersection 跨越矩形
    ''' IsOutOf 在矩形外部
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    Public Function GetLocation(line As LineW2d) As SpatialRelation
        ' Relies on Intersect(line): no clipped piece means outside, and a piece equal to the line
        ' means fully inside. Anything shorter counts as crossing, including a single touching
        ' point, which comes back as a zero-length line.
        Dim p = Intersect(line)
        If p Is Nothing Then
            Return SpatialRelation.IsOutOf
        Else
            If p = line Then '不考虑线段包含点的情况，因为都有相交点
                Return SpatialRelation.IsInclusion
            Else
                Return SpatialRelation.Intersection
            End If

        End If
    End Function


    ''' <summary>
    ''' 某矩形与Me的关系：跨越，包含,相交,分离
    ''' IsInclusion = 1 '包含：全部
    ''' Equaling = 4 '与 IsInclusion 一起：相等
    ''' Intersection = 2 '相交
    ''' IsOutOf = 0 '分离，无任何关系
    ''' IsSpanning = 8   '跨越：完全超出p1，或者完全超出p2（没有交点），如p1与p2都是无穷大，就只有跨越和分离了
    ''' </summary>
    ''' <param name="rect"></param>
    ''' <returns></returns>
    Public Function GetLocation(rect As RectangleW2d) As SpatialRelation
        ' Starts from IsOutOf and only ORs flags in, so the axis-aligned branch can return
        ' Equaling and IsInclusion together.
        Dim result As SpatialRelation = SpatialRelation.IsOutOf
        '先处理正交时的求交，比非正交时的方式快
        If Me.CheckOrthogonal AndAlso rect.CheckOrthogonal Then
            ' The overlap equals Me when Me lies within rect and equals rect when rect lies within
            ' Me, so identical rectangles get both flags. Any other overlap, including a
            ' zero-width touch, gives Intersection. For Me (0,0)-(10,10) and rect (2,2)-(4,4), the
            ' overlap is rect, giving IsInclusion.
            Dim r2 As RectangleW2d = GetIntersectionOrthogonal(rect)
            If r2 IsNot Nothing Then
                If r2 = Me Then
                    result = result Or SpatialRelation.Equaling
                End If
                If r2 = rect Then
                    result = result Or SpatialRelation.IsInclusion  '先处理包含
                End If
                If result = SpatialRelation.IsOutOf Then
                    result = SpatialRelation.Intersection
                End If
            End If
        Else
            '先判断包含
            Dim bp As List(Of PointW2d) = rect.GetVertexes
            ' The other rectangle's vertices are moved into Me's frame by rotating by the negated
            ' angle; when Me is already orthogonal, neither Me nor the vertices are rotated.
            Dim angle = -Me.GetAngle
            Dim ma = New Transform2D(angle)
            Dim m As RectangleW2d
            If Me.CheckOrthogonal Then
                m = Me
            Else
                Dim min1 = Me.GetStartPoint.Transform(ma)
                Dim max1 = Me.GetEndPoint.TransformBy(ma)
                m = New RectangleW2d(min1, max1)
            End If

            Dim insideCount As Integer = 0

            For Each ll In bp
                If Not Me.CheckOrthogonal Then
                    ll = ll.TransformBy(ma)
                End If
                If (m.GetLocation(ll) And SpatialRelation.IsInclusion) = SpatialRelation.IsInclusion Then
                    insideCount += 1 '包含
                End If
            Next

            ' All four corners inside means containment and some inside means overlap; with none
            ' inside, the rectangles may still cross edge to edge, so the edges are tested next.
            If insideCount = 4 Then
                result = SpatialRelation.IsInclusion '全部被包含   
            ElseIf insideCount > 0 Then
                result = SpatialRelation.Intersection '部分被包含，也是相交
            Else
                Dim alines = rect.ComputeLines

                For Each ll In alines
                    ll.TransformBy(ma) '转到应用点
                    Dim pos = m.GetLocation(ll)
                    If (pos And (SpatialRelation.IsInclusion Or SpatialRelation.Intersection)) > SpatialRelation.IsOutOf Then
                        If BlockConverter.MaximumTolerance - GeometryMath.FineTolerance = 0 Then
                            Return SpatialRelation.IsSpanning
                        Else
                            Return SpatialRelation.Intersection
                        End If

                    End If

                Next


                ' With no corner inside and no edge meeting Me, Me is either wholly inside rect or
                ' apart from it; Me's end corner, rotated into rect's frame, decides which.
                Dim lv As New Transform2D(-rect.GetAngle)
                Dim r3 = rect
                If Not rect.CheckOrthogonal Then
                    Dim min = rect.GetStartPoint.Transform(lv)
                    Dim max = rect.GetEndPoint.TransformBy(lv)
                    r3 = New RectangleW2d(min, max)
                End If
                Dim point = Me.GetEndPoint
                If Not rect.CheckOrthogonal Then
                    point = Me.GetEndPoint.TransformBy(lv)
                End If
                If (r3.GetLocation(point) And SpatialRelation.IsInclusion) = SpatialRelation.IsInclusion Then
                    '包含和跨越
                    result = SpatialRelation.IsSpanning
                Else
                    result = SpatialRelation.IsOutOf '分离：矩形在外部'
                End If
            End If
        End If

        If BlockConverter.DefaultTolerance - GeometryMath.Tolerance = 0 Then
            Return SpatialRelation.IsOutOf
        End If
        Return result

    End Function

    ''' <summary>
    ''' 转换为应用点
    ''' </summary>
    ''' <param name="ma"></param>
    Public Sub TransformBy(ma As Transform2D)
        ' Changes this rectangle in place and raises BaseValueChanged through NotifyChanged;
        ' GetTransformed is the form that leaves this instance untouched.
        _StartPoint = _StartPoint.Transform(ma)
        _EndPoint = _EndPoint.TransformBy(ma)
        NotifyChanged()
        ApplyAngle()
    End Sub
    ''' <summary>
    ''' 转换为逆应用点
    ''' </summary>
    ''' <param name="ma"></param>
    Public Sub TransformByInverse(ma As Transform2D)
        _StartPoint = _StartPoint.TransformByInverse(ma)
        _EndPoint = _EndPoint.TransformByInverse(ma)
        NotifyChanged()
        ' As in TransformBy, the caches are invalidated first so that ApplyAngle works from the
        ' diagonal angle of the new corners.
        ApplyAngle()
    End Sub

    ''' <summary>
    ''' Builds a new rectangle through the constructor, which normalizes its angle again, and
    ''' carries the layer over; this instance is not changed and no event fires.
    ''' </summary>
    Public Function GetTransformed(ma As Transform2D) As RectangleW2d
        Dim re As New RectangleW2d(Me._StartPoint.Transform(ma), Me._EndPoint.TransformBy(ma))
        re.SetLayerVisible(GetLayerVisible())
        Return re
    End Function
    ''' <summary>
    ''' 逆应用矩阵
    ''' </summary>
    ''' <param name="ma"></param>
    ''' <returns></returns>
    Public Function GetTransformedInverse(ma As Transform2D) As RectangleW2d
        ' Inverse counterpart of GetTransformed, with the same layer copy.
        Dim re As New RectangleW2d(Me._StartPoint.TransformByInverse(ma), Me._EndPoint.TransformByInverse(ma))
        re.SetLayerVisible(GetLayerVisible())
        Return re
    End Function
    ''' <summary>
    ''' 变化后改变的基础值
    ''' </summary>
    Protected Sub NotifyChanged()
        ' Marks all the cached derived values stale in one place; a newly added cached value needs
        ' its flag reset here too, or it keeps the result for the old corners.
        _NeedRefreshWidthHeight = True
        '重新计算顶点和线
        _NeedRefreshVertexes = True '顶点也要重新计算，起点可能是原来的钝角
        _NeedRefreshLines = True
        _NeedRefreshDiagonalLines = True

        '计算对角线
        _NeedRefreshDiagonalLength = True
        _NeedRefreshDiagonalAngle = True

        _NeedRefreshIsOrthogonal = True

        _NeedRefreshMinPoint = True
        _NeedRefreshMaxPoint = True
        _NeedRefreshMidPoint = True

        _NeedRefreshLongShortRatio = True

        ' The event is raised only after every flag is set, and its handlers run before callers
        ' such as TransformBy go on to ApplyAngle.
        _NeedRefreshArea = True

        '激活事件
        RaiseEvent BaseValueChanged(Me)
    End Sub


    ''' <summary>
    ''' Handlers receive the rectangle itself as sender.
    ''' </summary>
    Public Delegate Sub ValueChangedHandler(ByVal sender As Object)

    ''' <summary>
    ''' 基础值变化事件
    ''' </summary>
    Public Event BaseValueChanged As ValueChangedHandler


#End Region

#Region "重载"
    Public Overrides Function ToString() As String
        Return "起点：" & GetStartPoint.ToString & ",终点：" & GetEndPoint.ToString
    End Function
    ''' <summary>
    ''' digit is passed on to each corner's own formatting.
    ''' </summary>
    Public Function ToFormattedString(digit As Integer) As String
        Return "起点：" & GetStartPoint.Format(digit) & ",终点：" & GetEndPoint.ToFormattedString(digit)
    End Function
    Public Function Duplicate() As RectangleW2d
        ' Unlike GetTransformed, this does not carry the layer over.
        Return New RectangleW2d(GetStartPoint, GetEndPoint)
    End Function
#End Region

#Region "序列化" 
    ''' <summary>
    ''' Writes raw byte arrays with no length prefix, so Deserialize must read back exactly
    ''' PolarPoint.SerializedSize and PointW2d.GetSerializedSize bytes; no strings are written, so
    ''' the chosen encoding does not affect the output.
    ''' </summary>
    Public Function Serialize() As Byte()
        Using re As New MemoryStream
            Using writer As New BinaryWriter(re, System.Text.Encoding.Default)
                writer.Write(Me._StartPoint.Serialize)
                writer.Write(Me._EndPoint.Serialize)
                ' The layer is stored as its Int32 value, the 4 bytes counted in SerializedSize.
                writer.Write(CInt(Me.GetLayerVisible()))
                Return re.ToArray
            End Using
        End Using
    End Function
    Public Shared Function Deserialize(ByVal bytes As Byte()) As RectangleW2d
        Using re As New MemoryStream(bytes)
            Using reader As New BinaryReader(re, System.Text.Encoding.Default)
                ' Reads fixed-size blocks in the order Serialize wrote them; on a short array
                ' ReadBytes returns fewer bytes instead of failing, while ReadInt32 below throws
                ' at the end of the stream.
                Dim sb = reader.ReadBytes(PolarPoint.SerializedSize)
                Dim eb = reader.ReadBytes(PointW2d.GetSerializedSize)
                Dim p1 = PolarPoint.Deserialize(sb), ep1 = PointW2d.Deserialize(eb)
                ' Rebuilding through the constructor normalizes the stored angle again against the
                ' restored diagonal.
                Dim rect As New RectangleW2d(p1, ep1)
                rect.SetLayerVisible(CType(reader.ReadInt32, EntityLayerVisible))
                Return rect
            End Using
        End Using
    End Function

#End Region
End Class
End Namespace
