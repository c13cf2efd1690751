Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports CyvoVel.Geometry
Imports AcCore = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' The shape collection of the batch plot's scan, over a drawing of the AutoCAD stand-in. The
''' revision number and the tolerances are what the server's payload would set; the tests set
''' their own (a revision with a valid check digit) and put GeometryMath's values back.
''' </summary>
<Collection("GeometryMath state")>
Public Class BlockConverterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so these values are captured before every test
    ''' and put back by Dispose; the shared collection keeps classes that touch the same static
    ''' state from running in parallel.
    ''' </summary>
    Private ReadOnly _saved As (Integer, Double, Double) = (GeometryMath._storedIndex, GeometryMath.Tolerance, GeometryMath.FineTolerance)

    Public Sub Dispose() Implements IDisposable.Dispose
        GeometryMath._storedIndex = _saved.Item1
        GeometryMath.Tolerance = _saved.Item2
        GeometryMath.FineTolerance = _saved.Item3
    End Sub

    ''' <summary>
    ''' Builds a revision with a check digit: one plus the value of each character of the formatted
    ''' number (Val gives zero for a non-digit), with the last digit of that sum appended, so the
    ''' result is tens times ten plus that digit.
    ''' </summary>
    Private Shared Function ValidRevision(tens As Integer) As Integer
        Dim sum As Integer = 1
        For Each digit As Char In tens.ToString(StringTable.GetString(1600722919))
            sum += Val(digit)
        Next
        Return tens * 10 + CInt(Val(sum.ToString().Last()))
    End Function

    Private Shared Function Collect(regions As List(Of BoundedRegion), pattern As Regex) As BlockConverter
        ' A new GUID gives every call its own file name.
        Dim doc = AcCore.DocumentManager.Open("collect-" & Guid.NewGuid().ToString("N") & ".dwg", False)
        Dim db = doc.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim layers = CType(tr.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            ' OFF is switched off and ICE frozen; the second test expects lines on these two
            ' layers to be left out even with no pattern and no region.
            For Each name In {"FRAME", "NOTES", "OFF", "ICE"}
                Dim layer As New LayerTableRecord() With {.Name = name, .IsOff = name = "OFF", .IsFrozen = name = "ICE"}
                layers.Add(layer)
                tr.AddNewlyCreatedDBObject(layer, True)
            Next
            Dim blocks = CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            ' The two lines of the TITLE block are expected in the block store under the
            ' lower-case name "title", not among the model's lines.
            Dim title As New BlockTableRecord() With {.Name = "TITLE"}
            Dim titleId = blocks.Add(title)
            tr.AddNewlyCreatedDBObject(title, True)
            title.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(20, 0, 0)) With {.Layer = "FRAME"})
            title.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(0, 10, 0)) With {.Layer = "FRAME"})

            Dim model = CType(tr.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            model.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(50, 0, 0)) With {.Layer = "FRAME"})
            model.AppendEntity(New Line(New Point3d(0, 40, 0), New Point3d(50, 40, 0)) With {.Layer = "NOTES"})
            ' This line lies far from the other shapes: the first test's region leaves it out,
            ' while the second test's region, which has no rectangle, keeps it.
            model.AppendEntity(New Line(New Point3d(200, 200, 0), New Point3d(250, 200, 0)) With {.Layer = "FRAME"})
            model.AppendEntity(New Line(New Point3d(0, 5, 0), New Point3d(50, 5, 0)) With {.Layer = "OFF"})
            model.AppendEntity(New Line(New Point3d(0, 6, 0), New Point3d(50, 6, 0)) With {.Layer = "ICE"})
            Dim outline As New Polyline() With {.Layer = "FRAME"}
            For Each corner In {New Point2d(10, 10), New Point2d(40, 10), New Point2d(40, 30), New Point2d(10, 30)}
                outline.AddVertexAt(outline.NumberOfVertices, corner, 0, 0, 0)
            Next
            outline.Closed = True
            model.AppendEntity(outline)
            ' The note is on NOTES, yet the first test still expects it to be collected under the
            ' ^FRAME$ pattern.
            model.AppendEntity(New DBText() With {.Layer = "NOTES", .Position = New Point3d(5, 45, 0), .TextString = "Note"})
            Dim insert As New BlockReference(New Point3d(60, 0, 0), titleId) With {.Layer = "FRAME"}
            model.AppendEntity(insert)
            insert.AttributeCollection.AppendAttribute(New AttributeReference() With {.Tag = "NO", .TextString = "A-01", .Position = New Point3d(62, 2, 0)})
            tr.Commit()
        End Using

        Dim converter As New BlockConverter()
        ' The converter's revision is copied into GeometryMath's stored index so the two agree
        ' while shapes are collected.
        converter.SetRevisionNumber(ValidRevision(12345678))
        GeometryMath._storedIndex = converter.GetRevisionNumber()
        converter.SetProgressTracker(New WeightedSeries(New List(Of Double) From {1, 1, 1}))
        converter.SetLayerFilter(New EntityGroup(regions))
        converter.SetIncludePattern(pattern)
        Using access As New DocumentAccess(doc)
            converter.Collect(access.GetModelSpace())
        End Using
        Return converter
    End Function

    <Fact>
    Public Sub CollectKeepsTheShapesInTheRegionsOnTheChosenLayers()
        ' Of the five model lines only the 50-unit FRAME line at y = 0 is expected: the NOTES line
        ' fails the pattern, the line at (200, 200) lies outside the region, and the OFF and ICE
        ' lines are dropped; the 30 by 20 rectangle is the closed polyline from (10, 10) to (40,
        ' 30).
        Dim regions As New List(Of BoundedRegion) From {New BoundedRegion(New RectangleW2d(-5, -5, 0, 100, 50), EntityHandle.TopToBottom)}
        Dim block = Collect(regions, New Regex("^FRAME$")).GetGeometryBlock()

        Dim line = Assert.Single(block.GetLines())
        Assert.Equal(50, line.GetLength(), 9)
        Assert.Equal(0, line.GetStartPoint().GetY(), 9)
        Dim rect = Assert.Single(block.GetRectangles())
        Assert.Equal(30, rect.Width, 9)
        Assert.Equal(20, rect.Height, 9)
        Assert.Equal("Note", Assert.Single(block.GetBTexts()).GetText())
        Dim insert = Assert.Single(block.GetBlockReferences())
        Assert.Equal("title", insert.GetBlockName())
        Assert.Equal("A-01", insert.GetAttributes()("NO"))
        Assert.False(insert.IsFlagged())
        Assert.Equal("A-01", Assert.Single(block.GetAttributes()).GetValue())
    End Sub

    <Fact>
    Public Sub CollectedShapesSurviveSerializeAndDeserialize()
        ' With no rectangle in the region and no pattern, every line on a visible, thawed layer is
        ' kept: three of the five.
        Dim converter = Collect(New List(Of BoundedRegion) From {New BoundedRegion(Nothing, EntityHandle.None)}, Nothing)
        ' Non-default origin values and a 0.5 view matrix give the round trip something to carry;
        ' the copy's rotation is expected to read back as 0.5.
        converter.SetOriginY(GeometryMath.Tolerance)
        converter.SetOriginZ(GeometryMath.FineTolerance)
        converter.SetViewMatrix(New Transform2D(0.5))
        Dim copy = BlockConverter.Deserialize(converter.Serialize())

        Dim before = converter.GetGeometryBlock(), after = copy.GetGeometryBlock()
        Assert.Equal(3, after.GetLines().Count)
        Assert.True(after.GetLines()(2) = before.GetLines()(2))
        Assert.True(Assert.Single(after.GetRectangles()) = before.GetRectangles()(0))
        Assert.Equal("A-01", Assert.Single(after.GetBlockReferences()).GetAttributes()("NO"))
        Assert.Equal(2, copy.GetSourceData().GetBlockStore().GetBlock("title").GetLines().Count)
        Assert.Equal(converter.GetRevisionNumber(), copy.GetRevisionNumber())
        Assert.Equal(0.5, copy.GetViewMatrix().GetRotation(), 9)
        Assert.True(copy.GetLayerFilter().IsBlank())
    End Sub
End Class
