' A two-point line segment that lazily caches its length, bounding extent, direction angle and
' CurveFunction, each behind its own dirty flag; the flags start True, and OnChanged sets them all
' back to True after setters or transforms. Intersection queries are layered: ClassifyLine calls
' GetOverlap, which for non-parallel segments calls GetIntersectionPoint, and all three combine
' the curve's slope (no value for a vertical segment), the angle-based parallel test and the
' extent boxes. Serialize writes the two point blocks and then the layer as an Int32, and
' Deserialize reads them back in that same order.
Namespace CyvoVel.Geometry

Public NotInheritable Class LineW2d
    Implements IByteSerializable, ILinearEntity
    ''' <summary>
    ''' Endpoints are PointW2d structures, so callers of the getters receive copies; calling
    ''' SetCoordinates on such a copy changes neither the segment nor its caches.
    ''' </summary>
    Protected StartPoint As PointW2d
    Protected EndPoint As PointW2d

    ''' <summary>
    ''' Constructors assign fields without calling OnChanged; this is safe only because every dirty
    ''' flag is initialised to True.
    ''' </summary>
    Sub New(p1 As PointW2d, p2 As PointW2d)

        StartPoint = p1
        EndPoint = p2

    End Sub

    Sub New(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        StartPoint = New PointW2d(x1, y1)
        EndPoint = New PointW2d(x2, y2)

    End Sub
    Public Function GetStartPoint() As PointW2d
        Return StartPoint
    End Function

    ''' <summary>
    ''' Use the setters rather than writing the protected fields, because only OnChanged clears the
    ''' cached values and raises Changed.
    ''' </summary>
    Public Sub SetStartPoint(ByVal p1 As PointW2d)
        StartPoint = p1

        OnChanged()

    End Sub

    Public Function GetEndPoint() As PointW2d
        Return EndPoint

    End Function

    Public Sub SetEndPoint(ByVal p2 As PointW2d)
        EndPoint = p2

        OnChanged()

    End Sub

    ''' <summary>
    ''' Equality ignores direction: endpoints are matched either start-to-start and end-to-end or
    ''' crosswise, each through PointW2d's = operator. Both operands are dereferenced, so comparing
    ''' with Nothing throws; callers test Is Nothing first.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal a As LineW2d, ByVal b As LineW2d) As Boolean
        '确定2条直线相等
        Return (a.GetStartPoint() = b.GetStartPoint() AndAlso a.GetEndPoint() = b.GetEndPoint()) OrElse (a.GetStartPoint() = b.GetEndPoint() AndAlso _
                                                                                         a.GetEndPoint() = b.GetStartPoint())
    End Operator

    Public Overloads Shared Operator <>(ByVal a As LineW2d, ByVal b As LineW2d) As Boolean
        Return Not (a = b)
    End Operator


    Protected CachedLength As Double
    Private m_bLengthDirty As Boolean = True

    ''' <summary>
    ''' Euclidean distance, computed once per change; for (0,0)-(3,4) this gives 5.
    ''' </summary>
    Public Function GetLength() As Double
        If (m_bLengthDirty) Then
            Dim diffx = GetEndPoint().GetX() - GetStartPoint().GetX()
            Dim diffy = GetEndPoint().GetY() - GetStartPoint().GetY()
            CachedLength = System.Math.Sqrt(diffx * diffx + diffy * diffy)
            m_bLengthDirty = False
        End If
        Return CachedLength
    End Function

    Protected MinX, MaxX, MinY, MaxY As Double
    Private m_bExtentDirty As Boolean = True

    ''' <summary>
    ''' Fills the axis-aligned box used by the range checks in the intersection, overlap and
    ''' classification methods. When the coordinates are equal the Else branch runs, which gives the
    ''' same result.
    ''' </summary>
    Private Sub CalLineExtent()
        Dim v1 = GetStartPoint().GetX()
        Dim v2 = GetEndPoint().GetX()
        If v1 < v2 Then
            MinX = GetStartPoint().GetX()
            MaxX = GetEndPoint().GetX()
        Else
            MinX = GetEndPoint().GetX()
            MaxX = GetStartPoint().GetX()
        End If

        v1 = GetStartPoint().GetY()
        v2 = GetEndPoint().GetY()
        If v1 < v2 Then
            MinY = GetStartPoint().GetY()
            MaxY = GetEndPoint().GetY()
        Else
            MinY = GetEndPoint().GetY()
            MaxY = GetStartPoint().GetY()
        End If
    End Sub

    ''' <summary>
    ''' All four extent getters share one dirty flag, so the first call after a change computes the
    ''' whole box.
    ''' </summary>
    Public Function GetMinX() As Double
        If (m_bExtentDirty) Then
            CalLineExtent()
            m_bExtentDirty = False
        End If
        Return MinX

    End Function

    Public Function GetMaxX() As Double
        If (m_bExtentDirty) Then
            CalLineExtent()
            m_bExtentDirty = False
        End If
        Return MaxX

    End Function

    Public Function GetMinY() As Double
        If (m_bExtentDirty) Then
            CalLineExtent()
            m_bExtentDirty = False
        End If
        Return MinY

    End Function

    Public Function GetMaxY() As Double
        If (m_bExtentDirty) Then
            CalLineExtent()
            m_bExtentDirty = False
        End If
        Return MaxY

    End Function

    Protected Angle As Double
    Private m_bAngleDirty As Boolean = True

    ''' <summary>
    ''' Only direction angles are compared, so the segments' positions play no part. Directions
    ''' differ by a multiple of π exactly when, turned a further π/2, they are perpendicular.
    ''' </summary>
    Public Function IsParallelTo(ByVal line As LineW2d) As Boolean

        Return Tolerance.IsDiagonalAligned(line.GetAngle() - GetAngle() + Math.PI / 2)
    End Function

    Public Function IsParallelToAngle(otherAngle As Double) As Boolean

        Return Tolerance.IsDiagonalAligned(otherAngle - GetAngle() + Math.PI / 2)
    End Function

    Public Function IsParallelToVector(ByVal v As PolarPoint) As Boolean
        Return Tolerance.IsDiagonalAligned(v.GetAngle() - GetAngle() + Math.PI / 2)
    End Function

    '是否是垂直的
    Public Function IsPerpendicularTo(ByVal line As LineW2d) As Boolean

        ' The perpendicular tests pass the raw angle difference to the same predicate that the
        ' parallel tests call with a π/2 shift.
        Return Tolerance.IsDiagonalAligned(line.GetAngle() - GetAngle())
    End Function

    '是否是垂直的
    Public Function IsPerpendicularToVector(ByVal v As PolarPoint) As Boolean
        Return Tolerance.IsDiagonalAligned(v.GetAngle() - GetAngle())
    End Function

    Public Function IsPerpendicularToAngle(otherAngle As Double) As Boolean
        Return Tolerance.IsDiagonalAligned(otherAngle - GetAngle())
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no crossing inside both segments. Two vertical segments always
    ''' return Nothing, even when they lie on the same line. With one vertical segment, its x is
    ''' taken from the curve constant and checked against the other segment's x range, y is
    ''' evaluated on the other curve and then checked against the vertical segment's y range. For
    ''' example, x=2 from (2,0) to (2,5) against (0,0)-(4,4) gives (2,2).
    ''' </summary>
    Public Function GetIntersectionPoint(ByVal line As LineW2d) As PointW2d?
        Dim s1 = GetCurve()
        Dim s2 = line.GetCurve()

        If (Not s1.GetSlope().HasValue OrElse Not s2.GetSlope().HasValue) Then
            If Not s1.GetSlope().HasValue AndAlso Not s2.GetSlope().HasValue Then
                Return Nothing
            End If
            If (Not s1.GetSlope().HasValue) Then
                '垂线在s1上
                Dim x = s1.GetConstant()
                If x <= line.GetMaxX() AndAlso x >= line.GetMinX() Then
                    Dim v = New PointW2d(x, s2.GetY(x))
                    If v.GetY() <= GetMaxY() AndAlso v.GetY() >= GetMinY() Then
                        Return v
                    End If
                End If
            Else
                '垂线在s2上
                Dim x = s2.GetConstant()
                If x <= GetMaxX() AndAlso x >= GetMinX() Then
                    Dim v = New PointW2d(x, s1.GetY(x))
                    If v.GetY() <= line.GetMaxY() AndAlso v.GetY() >= line.GetMinY() Then
                        Return v
                    End If
                End If


            End If


            Return Nothing

        End If

        ' Parallel non-vertical segments are rejected before IntersectWith is called.
        If Me.IsParallelTo(line) Then
            Return Nothing
        End If

        Dim crossing = s1.IntersectWith(s2)

        If crossing Is Nothing Then

            Return Nothing
        End If
        Dim point = crossing.Value()

        ' Only x is range-checked, because a point lying on two non-vertical lines within both x
        ' ranges is inside both segments. The bounds are compared exactly, with no tolerance.
        If (point.GetX() <= GetMaxX() AndAlso point.GetX() >= GetMinX()) AndAlso _
            (point.GetX() <= line.GetMaxX() AndAlso point.GetX() >= line.GetMinX()) Then

            Return crossing
        End If


        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the shared part of two segments, or Nothing. Parallel segments whose curve constants
    ''' agree within FineTolerance are clipped to the common range. Segments that touch at a single
    ''' point yield a zero-length segment. Non-parallel segments yield a zero-length segment at
    ''' their crossing point.
    ''' </summary>
    Public Function GetOverlap(ByVal line As LineW2d) As LineW2d
        If (Me.IsParallelTo(line)) Then
            '还有可能部分重合，判断是否有交集,或者点相交
            If Math.Abs(Me.GetCurve().GetConstant() - line.GetCurve().GetConstant()) <= Tolerance.FineTolerance Then
                ' When the segments are equal in either direction, the argument instance itself is
                ' returned rather than a copy.
                If (line = Me) Then
                    Return line
                Else

                    If GetCurve().GetSlope().HasValue Then


                        ' Sloped case: intersect the x ranges and rebuild the endpoints on this
                        ' segment's curve. For example, x ranges [0,4] and [2,6] give the part
                        ' from x=2 to x=4.
                        Dim lowX = Math.Max(GetMinX(), line.GetMinX())
                        Dim highX = Math.Min(GetMaxX(), line.GetMaxX())
                        If highX >= lowX Then
                            Return New LineW2d(New PointW2d(lowX, GetCurve().GetY(lowX)), New PointW2d(highX, GetCurve().GetY(highX)))

                        Else
                            Return Nothing

                        End If
                    Else
                        Dim lowY = Math.Max(GetMinY(), line.GetMinY())
                        Dim highY = Math.Min(GetMaxY(), line.GetMaxY())
                        If highY >= lowY Then
                            ' For a vertical segment MinX equals MaxX, so GetMinX supplies the
                            ' shared x.
                            Return New LineW2d(New PointW2d(GetMinX(), lowY), New PointW2d(GetMinX(), highY))

                        Else
                            Return Nothing

                        End If
                    End If

                End If

            Else
                Return Nothing

            End If

        Else
            Dim r = GetIntersectionPoint(line)

            If r.HasValue Then
                Return New LineW2d(r.Value, r.Value)
            Else
                Return Nothing

            End If
        End If
    End Function

    ''' <summary>
    ''' A point counts as on the segment when it lies inside the extent box widened by FineTolerance
    ''' and its y is within FineTolerance of the curve. For a vertical segment, lying inside the
    ''' widened box is enough. Every other point, whether beyond the ends or off the line, gets
    ''' 点在延长线上.
    ''' </summary>
    Public Function ClassifyPoint(ByVal p As PointW2d) As IntersectionResult

        If p.GetX() <= GetMaxX() + Tolerance.FineTolerance AndAlso p.GetX() >= GetMinX() - Tolerance.FineTolerance AndAlso
           p.GetY() <= GetMaxY() + Tolerance.FineTolerance AndAlso p.GetY() >= GetMinY() - Tolerance.FineTolerance Then
            Dim v = GetCurve().GetSlope()

            If Not v.HasValue Then
                Return IntersectionResult.点在线段上
            End If
            Dim y = GetCurve().GetY(p.GetX())
            If Math.Abs(p.GetY() - y) < Tolerance.FineTolerance Then
                Return IntersectionResult.点在线段上
            Else
                Return IntersectionResult.点在延长线上
            End If

        Else
            Return IntersectionResult.点在延长线上
        End If
    End Function
    '两条线段是否有交点
    Public Function ClassifyLine(ByVal line As LineW2d) As IntersectionResult
        ' Checks run in this order: a missing overlap, then an overlap equal to the argument, then
        ' an overlap equal to this segment. If both segments are equal, the first of those
        ' equality checks decides the result.
        Dim inter = GetOverlap(line)

        If inter Is Nothing Then
            Return IntersectionResult.点在延长线上
        Else
            If inter = line Then Return IntersectionResult.点在线段上
            If inter = Me Then Return IntersectionResult.一条线段是另一条的延伸
            Return IntersectionResult.相交
        End If
    End Function


    ''' <summary>
    ''' Both endpoints are replaced, then OnChanged invalidates every cache and notifies listeners.
    ''' </summary>
    Public Sub TransformBy(ByVal tf As Transform2D) Implements ILinearEntity.ApplyTransform
        StartPoint = StartPoint.TransformBy(tf)
        EndPoint = EndPoint.TransformBy(tf)

        OnChanged()
    End Sub

    Public Sub TransformByInverse(ByVal t As Transform2D) Implements ILinearEntity.ApplyInverseTransform
        StartPoint = StartPoint.TransformByInverse(t)
        EndPoint = EndPoint.TransformByInverse(t)

        OnChanged()
    End Sub


    ''' <summary>
    ''' Builds a new segment and copies the layer; this segment and its Changed subscribers are left
    ''' untouched.
    ''' </summary>
    Public Function GetTransformed(ByVal t As Transform2D) As LineW2d
        Dim p1 = StartPoint.TransformBy(t)
        Dim p2 = EndPoint.TransformBy(t)
        Dim lw = New LineW2d(p1, p2)
        lw.SetLayer(GetLayer())
        Return lw
    End Function


    Public Function GetTransformedInverse(ByVal t As Transform2D) As LineW2d
        Dim p1 = StartPoint.TransformByInverse(t)
        Dim p2 = EndPoint.TransformByInverse(t)
        Dim lw = New LineW2d(p1, p2)
        lw.SetLayer(GetLayer())
        Return lw
    End Function

    ''' <summary>
    ''' Returns True when any single endpoint of this segment matches any endpoint of the other, so
    ''' sharing one point is enough.
    ''' </summary>
    Public Function HasSameEndpoints(ByVal line As LineW2d) As Boolean

        Return (GetStartPoint() = line.GetStartPoint()) OrElse (GetStartPoint() = line.GetEndPoint()) OrElse (GetEndPoint() = line.GetStartPoint()) OrElse (GetEndPoint() = line.GetEndPoint())
    End Function

    ''' <summary>
    ''' Atan2 measures the angle from start to end in (-π, π], so reversing a segment changes the
    ''' value by π; a zero-length segment gives 0.
    ''' </summary>
    Public Function GetAngle() As Double
        If (m_bAngleDirty) Then


            Angle = Math.Atan2(GetEndPoint().GetY() - GetStartPoint().GetY(), GetEndPoint().GetX() - GetStartPoint().GetX())
            m_bAngleDirty = False
        End If
        Return Angle
    End Function

    Protected Curve As CurveFunction
    Private m_bCurveDirty As Boolean = True

    Public Function GetCurve() As CurveFunction
        If (m_bCurveDirty) Then
            ' The curve is built from this segment's current endpoints and is reused until
            ' OnChanged marks it dirty.
            Curve = CurveFunction.FromTwoPoints(Me)
            m_bCurveDirty = False
        End If
        Return Curve
    End Function

    ''' <summary>
    ''' Two point blocks plus 4 bytes for the Int32 layer; with 16-byte points that totals 36.
    ''' </summary>
    Public Shared Function GetSerializedSize() As Integer
        Return PointW2d.GetSerializedSize() * 2 + 4

    End Function

    Public Function Serialize() As Byte() Implements IByteSerializable.Serialize
        Using stream As New IO.MemoryStream
            Using writer As New IO.BinaryWriter(stream, Text.Encoding.Default)
                ' Writing a Byte() adds no length prefix, which is why Deserialize can read
                ' fixed-size chunks.
                writer.Write(StartPoint.Serialize())
                writer.Write(EndPoint.Serialize())
                writer.Write(CInt(GetLayer()))

                Return stream.ToArray()
            End Using
        End Using
    End Function

    Public Shared Function Deserialize(data As Byte()) As LineW2d
        Using stream As New IO.MemoryStream(data)
            Using reader As New IO.BinaryReader(stream, Text.Encoding.Default)
                ' If the data is short, ReadBytes returns fewer bytes than asked for, and
                ' ReadInt32 throws EndOfStreamException.
                Dim p1data = reader.ReadBytes(PointW2d.GetSerializedSize())
                Dim p2data = reader.ReadBytes(PointW2d.GetSerializedSize())

                Dim l = New LineW2d(PointW2d.Deserialize(p1data), PointW2d.Deserialize(p2data))
                l.SetLayer(CType(reader.ReadInt32(), EntityLayerVisible))


                Return l
            End Using
        End Using

    End Function


#Region "--------------- 实例方法 ---------------"


    ''' <summary>
    ''' 字符串输出
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return "线段: " & GetStartPoint().ToString & " -- " & GetEndPoint().ToString & StringTable.GetString(1600719895)
    End Function

    ''' <summary>
    ''' 精确到n位小数
    ''' </summary>
    ''' <param name="precision"></param>
    ''' <returns></returns>
    Public Function ToFormattedString(ByVal precision As Integer) As String
        Return "线段: " & GetStartPoint().ToFormattedString(precision) & " -- " & GetEndPoint().ToFormattedString(precision) & StringTable.GetString(1600719895)
    End Function

    ''' <summary>
    ''' 获取副本
    ''' </summary>
    ''' <returns></returns>
    Public Function Clone() As LineW2d
        ' Only the endpoints are copied; the clone's layer keeps its default value, unlike
        ' GetTransformed.
        Return New LineW2d(GetStartPoint(), GetEndPoint())
    End Function

#End Region


#Region "--------------- 视觉属性 ---------------"

    Private m_LineLayer As EntityLayerVisible

    ''' <summary>
    ''' 所在图层
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Function GetLayer() As EntityLayerVisible
        Return m_LineLayer
    End Function

    Public Sub SetLayer(v As EntityLayerVisible)
        m_LineLayer = v
    End Sub


#End Region


#Region "-------------- 提供事件 -----------------"

    Public Delegate Sub ChangedHandler(ByVal sender As Object)

    Public Event Changed As ChangedHandler

    ''' <summary>
    ''' Any new cached value must also have its flag reset here, otherwise it goes stale after a
    ''' change.
    ''' </summary>
    Protected Sub OnChanged()
        m_bAngleDirty = True
        m_bCurveDirty = True
        m_bLengthDirty = True
        m_bExtentDirty = True

        RaiseEvent Changed(Me)
    End Sub

#End Region
End Class
End Namespace
