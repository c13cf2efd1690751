Imports CyvoVel.Geometry

''' <summary>
''' GeometryMath's shared values are those the server's payload sets; each test sets the ones it
''' needs and puts them back, and the collection keeps such tests from running at once.
''' </summary>
<Collection("GeometryMath state")>
Public Class GeometryTests
    ''' <summary>
    ''' Sets GeometryMath's shared index only while the test runs and restores the previous value in
    ''' Finally, so a failing assertion cannot leave it set for later tests.
    ''' </summary>
    Private Shared Sub WithStoredIndex(value As Integer, test As Action)
        Dim saved = GeometryMath._storedIndex
        GeometryMath._storedIndex = value
        Try
            test()
        Finally
            GeometryMath._storedIndex = saved
        End Try
    End Sub

    <Fact>
    Public Sub TransformIsUndoneByItsInverseAndComposesInOrder()
        Dim t As New Transform2D(Math.PI / 6, New ScaleValue(2, 2), 10, -5)
        Dim moved = New PointW2d(3, 4).TransformBy(t)
        ' Rotate by 30 degrees, scale by 2, then shift by (10,-5): x = 2*(3*0.866 - 4*0.5) + 10 ≈
        ' 11.196.
        Assert.Equal(2 * (3 * Math.Cos(Math.PI / 6) - 4 * Math.Sin(Math.PI / 6)) + 10, moved.GetX(), 9)
        Dim back = moved.TransformByInverse(t)
        Assert.Equal(3, back.GetX(), 9)
        Assert.Equal(4, back.GetY(), 9)

        ' PreMultiply(m) applies this first, then m.
        Dim shift As New Transform2D(0, New ScaleValue(1, 1), 1, 0)
        Dim turn As New Transform2D(Math.PI / 2)
        ' (1,0) is shifted to (2,0), then a quarter turn gives (0,2); turning first would give
        ' (1,1) instead.
        Dim p = New PointW2d(1, 0).TransformBy(shift.PreMultiply(turn))
        Assert.Equal(0, p.GetX(), 9)
        Assert.Equal(2, p.GetY(), 9)

        ' A round trip through bytes must give back both the array form and the rotation.
        Dim copy = Transform2D.FromBytes(t.ToBytes())
        Assert.Equal(t.ToArray(), copy.ToArray())
        Assert.Equal(t.GetRotation(), copy.GetRotation())
    End Sub

    <Fact>
    Public Sub PolarPointMovesAlongItsAngleAndComparesOnlyOnceThePayloadIsSet()
        Dim a As New PolarPoint(1, 1, Math.PI / 2)
        Dim b = a.Advance(2)
        Assert.Equal(1, b.GetX(), 9)
        Assert.Equal(3, b.GetY(), 9)
        ' The second argument turns the heading by -π/2 before moving, so from heading π/2 the
        ' point moves along x to (3,1) and ends with angle 0.
        Dim c = a.Advance(2, -Math.PI / 2)
        Assert.Equal(3, c.GetX(), 9)
        Assert.Equal(0, c.GetAngle(), 9)
        ' A quarter turn about the origin moves (1,1) to (-1,1) and adds π/2 to the heading, which
        ' gives π.
        Dim turned = a.Transform(New Transform2D(Math.PI / 2))
        Assert.Equal(-1, turned.GetX(), 9)
        Assert.Equal(Math.PI, turned.GetAngle(), 9)

        ' Equality depends on GeometryMath's shared index: with 0, even identical points compare
        ' unequal; with the value used in these tests they compare equal.
        WithStoredIndex(0, Sub() Assert.False(a = New PolarPoint(1, 1, Math.PI / 2)))
        WithStoredIndex(904882, Sub() Assert.True(a = New PolarPoint(1, 1, Math.PI / 2)))
    End Sub

    <Fact>
    Public Sub LinesCrossOverlapAndStayApart()
        WithStoredIndex(904882,
            Sub()
                Dim cross = New LineW2d(0, 0, 4, 2).GetIntersectionPoint(New LineW2d(0, 2, 4, 0))
                Assert.Equal(2, cross.Value.GetX(), 9)
                Assert.Equal(1, cross.Value.GetY(), 9)
                Dim upright = New LineW2d(0, 1, 4, 1).GetIntersectionPoint(New LineW2d(3, 0, 3, 5))
                Assert.Equal(3, upright.Value.GetX(), 9)
                Assert.False(New LineW2d(0, 0, 4, 0).GetIntersectionPoint(New LineW2d(0, 1, 4, 1)).HasValue)
                ' These lines would meet at (1.5,1.5), past the end of the first segment, so only
                ' crossings that lie inside both segments count.
                Assert.False(New LineW2d(0, 0, 1, 1).GetIntersectionPoint(New LineW2d(3, 0, 5, -2)).HasValue)
                ' Two crossing diagonals of a 2x2 square overlap only where they cross, which
                ' comes back as a zero-length line at (1,1).
                Dim square = New LineW2d(0, 0, 2, 2).GetOverlap(New LineW2d(0, 2, 2, 0))
                Assert.True(square = New LineW2d(1, 1, 1, 1))

                Dim shared_ = New LineW2d(0, 0, 4, 0).GetOverlap(New LineW2d(2, 0, 6, 0))
                Assert.True(shared_ = New LineW2d(2, 0, 4, 0))
                Assert.Equal(IntersectionResult.点在线段上, New LineW2d(0, 0, 4, 0).ClassifyPoint(New PointW2d(1, 0)))
                Assert.Equal(IntersectionResult.点在延长线上, New LineW2d(0, 0, 4, 0).ClassifyPoint(New PointW2d(5, 0)))
            End Sub)
    End Sub
    <Fact>
    Public Sub RectangleKnowsItsSidesCornersAndWhatLiesInIt()
        WithStoredIndex(904882,
            Sub()
                Dim flat As New RectangleW2d(0, 0, 0, 4, 3)
                Assert.Equal(4, flat.Width, 9)
                Assert.Equal(3, flat.Height, 9)
                Assert.True(flat.CheckOrthogonal())
                ' Corners run from the base corner along the width and then round, so index 1 is
                ' (4,0) and index 3 is (0,3).
                Dim corners = flat.GetVertexes()
                Assert.Equal(4, corners(1).GetX(), 9)
                Assert.Equal(3, corners(3).GetY(), 9)

                Dim angle = Math.PI / 6
                Dim u As New PointW2d(Math.Cos(angle), Math.Sin(angle))
                Dim far As New PointW2d(4 * u.GetX() - 3 * u.GetY(), 4 * u.GetY() + 3 * u.GetX())
                ' Built from the base corner, the first side's angle and the opposite corner,
                ' which lies 4 along u and 3 across it, so width and height come back as 4 and 3.
                Dim turned As New RectangleW2d(New PointW2d(0, 0), angle, far)
                Assert.False(turned.CheckOrthogonal())
                Assert.Equal(4, turned.Width, 9)
                Assert.Equal(3, turned.Height, 9)
                Assert.True(turned.GetVertexes()(1) = New PointW2d(4 * u.GetX(), 4 * u.GetY()))
                Assert.Equal(SpatialRelation.IsInclusion, turned.GetLocation(New PointW2d(0.5, 1.5)))
                ' (3.9,0.1) lies inside an unturned 4x3 box, but in the turned frame its
                ' coordinates are about (3.43,-1.86), below the first side, so it is outside.
                Assert.Equal(SpatialRelation.IsOutOf, turned.GetLocation(New PointW2d(3.9, 0.1)))

                ' Against the 4x3 rectangle, the 2x2 at (1,1) lies inside, the one at (3,2)
                ' crosses its edge and the one at (5,5) lies beyond it; the first line crosses the
                ' left edge at x=0.
                Assert.Equal(SpatialRelation.IsInclusion, flat.GetLocation(New RectangleW2d(1, 1, 0, 2, 2)))
                Assert.Equal(SpatialRelation.Intersection, flat.GetLocation(New RectangleW2d(3, 2, 0, 6, 6)))
                Assert.Equal(SpatialRelation.IsOutOf, flat.GetLocation(New RectangleW2d(5, 5, 0, 6, 6)))
                Assert.Equal(SpatialRelation.Intersection, flat.GetLocation(New LineW2d(-1, 1, 2, 1)))
                Assert.Equal(SpatialRelation.IsInclusion, flat.GetLocation(New LineW2d(1, 1, 2, 2)))

                ' TransformBy changes the rectangle in place: a shift of (10,20) moves min x from
                ' 0 to 10 and max y from 3 to 23.
                flat.TransformBy(New Transform2D(0, New ScaleValue(1, 1), 10, 20))
                Assert.Equal(10, flat.GetMinPoint().GetX(), 9)
                Assert.Equal(23, flat.GetMaxPoint().GetY(), 9)
                Dim copy = RectangleW2d.Deserialize(turned.Serialize())
                Assert.True(copy = turned)

                ' Assigning through the interface's Value replaces this rectangle's own size and
                ' position, so flat itself now reports width 8.
                CType(flat, ICopyable(Of RectangleW2d)).Value = New RectangleW2d(0, 0, 0, 8, 5)
                Assert.Equal(8, flat.Width, 9)
                Assert.Equal(8, flat.GetMaxPoint().GetX(), 9)
            End Sub)
    End Sub

    <Fact>
    Public Sub FrameCopyTakesItsOwnPaperTagAndTheUcsMatrixKeepsDepth()
        Dim frame As New RuntimeFrameW2d(New RectangleW2d(0, 0, 0, 420, 297))
        ' The copy gets its own tag list: adding variants to it names the 420x297 frame A3 and
        ' leaves the original's list empty.
        Dim copy = frame.CloneTransformed(Transform2D.Identity)
        copy.AddStyleVariants(1, Nothing)
        Assert.Equal("A3", copy.GetFrameTags().Single().GetTagName())
        Assert.Empty(frame.GetFrameTags())

        ' The identity transform turned into a 3D matrix must keep z, so a point at depth 3 stays
        ' at depth 3.
        Dim p = New Autodesk.AutoCAD.Geometry.Point3d(1, 2, 3).TransformBy(MatrixFactory.ToMatrix3d(Transform2D.Identity))
        Assert.Equal({1.0, 2.0, 3.0}, {p.X, p.Y, p.Z})
    End Sub

    <Fact>
    Public Sub ColoursComeBackFromXyz()
        For Each level In {64, 255}
            ' A round trip through XYZ may come back one level low but never high, so each channel
            ' must land between level-1 and level.
            Dim back = ColorConverter.XyzToRgb(ColorConverter.ToXyz(level, level, level))
            For Each channel In {back.GetRed(), back.GetGreen(), back.GetBlue()}
                Assert.InRange(channel, level - 1, level)
            Next
        Next
    End Sub
End Class
