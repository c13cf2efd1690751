' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace, part 2: entities (line,
' polylines, viewport, region, texts, attributes, block references) with their geometry.
Imports System.Collections
Imports Autodesk.AutoCAD.Geometry
Imports AcRx = Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject

        Private _layer As String = "0"
        Private _visible As Boolean = True
        Private _colorIndex As Integer = 256

        ''' <summary>Layer name; the id is found in the layer table of the entity's database.</summary>
        Public Property Layer As String
            Get
                Return _layer
            End Get
            Set(ByVal value As String)
                _layer = value
            End Set
        End Property

        Public ReadOnly Property LayerId As ObjectId
            Get
                If Database Is Nothing Then Return ObjectId.Null
                Dim layers As LayerTable = DirectCast(Database.Lookup(Database.LayerTableId), LayerTable)
                Return If(layers.Has(_layer), layers(_layer), ObjectId.Null)
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
            End Set
        End Property

        Public Property ColorIndex As Integer
            Get
                Return _colorIndex
            End Get
            Set(ByVal value As Integer)
                _colorIndex = value
            End Set
        End Property

        ''' <summary>Current layer and colour ByLayer.</summary>
        Public Sub SetDatabaseDefaults()
            ' Layer "0" and colour 256 are set here whatever the drawing's current layer and
            ' colour are. AutoCAD's SetDatabaseDefaults instead takes the current layer, colour,
            ' linetype and other defaults from the entity's database.
            _layer = "0"
            _colorIndex = 256
        End Sub

        ''' <summary>Throws for an entity without geometry, as AutoCAD does.</summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidExtents)
            End Get
        End Property

        Public Overridable Sub TransformBy(ByVal transform As Matrix3d)
            ' Every type that does not override this throws here, among them Region, MText and
            ' Polyline2d, while AutoCAD transforms those entities.
            Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable)
        End Sub

        Public Overridable Sub Explode(ByVal entitySet As DBObjectCollection)
            ' Only BlockReference overrides this, so a Polyline or a Region throws here, while
            ' AutoCAD explodes them into lines, arcs and other simpler entities.
            Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable)
        End Sub

        ''' <summary>A copy outside any database (what Explode hands out).</summary>
        Friend Function CopyOutside() As Entity
            Dim copy As Entity = DirectCast(Snapshot(), Entity)
            copy.Attach(Nothing, ObjectId.Null)
            Return copy
        End Function

        Friend Shared Function BoxOf(ByVal points As IEnumerable(Of Point3d)) As Extents3d
            If Not points.Any() Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidExtents)
            Dim box As New Extents3d(points.First(), points.First())
            For Each p As Point3d In points
                box.AddPoint(p)
            Next
            Return box
        End Function
    End Class

    Public NotInheritable Class Line
        Inherits Entity

        Private _start As Point3d
        Private _end As Point3d

        Public Sub New(ByVal pointer1 As Point3d, ByVal pointer2 As Point3d)
            _start = pointer1
            _end = pointer2
        End Sub

        ''' <summary>
        ''' Start and end are set only by the constructor and by TransformBy, while AutoCAD's Line
        ''' also lets StartPoint and EndPoint be assigned.
        ''' </summary>
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return _start
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return _end
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return BoxOf({_start, _end})
            End Get
        End Property

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            _start = _start.TransformBy(transform)
            _end = _end.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>Lightweight polyline: 2D vertices with bulge and widths.</summary>
    Public NotInheritable Class Polyline
        Inherits Entity

        Private Structure Vertex
            Public Point As Point2d
            Public Bulge As Double
            Public StartWidth As Double
            Public EndWidth As Double
        End Structure

        Private ReadOnly _vertices As New List(Of Vertex)
        Private _closed As Boolean

        Public Sub New()
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _vertices.Count
            End Get
        End Property

        Public Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(ByVal value As Boolean)
                _closed = value
            End Set
        End Property

        Public Sub AddVertexAt(ByVal index As Integer, ByVal pt As Point2d, ByVal bulge As Double, ByVal startWidth As Double, ByVal endWidth As Double)
            _vertices.Insert(index, New Vertex() With {.Point = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Function GetPoint2dAt(ByVal index As Integer) As Point2d
            Return _vertices(index).Point
        End Function

        Public Function GetBulgeAt(ByVal index As Integer) As Double
            Return _vertices(index).Bulge
        End Function

        ''' <summary>The straight segment from vertex index to the next (the first again when closed).</summary>
        Public Function GetLineSegmentAt(ByVal index As Integer) As LineSegment3d
            Dim last As Integer = If(_closed, _vertices.Count - 1, _vertices.Count - 2)
            If index < 0 OrElse index > last Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "no segment " & index)
            Dim a As Point2d = _vertices(index).Point
            Dim b As Point2d = _vertices((index + 1) Mod _vertices.Count).Point
            Return New LineSegment3d(New Point3d(a.X, a.Y, 0), New Point3d(b.X, b.Y, 0))
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                ' Only the vertices make the box, so the arc of a bulged segment can reach outside
                ' it. AutoCAD's extents for a polyline cover such arcs.
                Return BoxOf(_vertices.Select(Function(v) New Point3d(v.Point.X, v.Point.Y, 0)))
            End Get
        End Property

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            For i As Integer = 0 To _vertices.Count - 1
                Dim v As Vertex = _vertices(i)
                Dim p As Point3d = New Point3d(v.Point.X, v.Point.Y, 0).TransformBy(transform)
                v.Point = New Point2d(p.X, p.Y)
                _vertices(i) = v
            Next
        End Sub
    End Class

    ''' <summary>A vertex of a Polyline2d, held in the database on its own.</summary>
    Public NotInheritable Class Vertex2d
        Inherits Entity

        Private _position As Point3d

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(ByVal value As Point3d)
                _position = value
            End Set
        End Property
    End Class

    ''' <summary>Old-style 2D polyline; enumerating it gives its vertex ids.</summary>
    Public NotInheritable Class Polyline2d
        Inherits Entity
        Implements IEnumerable

        ''' <summary>
        ''' Nothing in this stub adds ids to this list, so enumerating gives nothing and
        ''' GeometricExtents always throws. An AutoCAD Polyline2d with vertices gives their ids and
        ''' a box around them.
        ''' </summary>
        Private ReadOnly _vertexIds As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _vertexIds.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return BoxOf(_vertexIds.Select(Function(id) Database.Lookup(id)).OfType(Of Vertex2d)().Where(Function(v) Not v.IsErased).Select(Function(v) v.Position).ToList())
            End Get
        End Property
    End Class

    ''' <summary>A viewport; the stand-in keeps no view of it, so it has no extents.</summary>
    Public NotInheritable Class Viewport
        Inherits Entity
    End Class

    ''' <summary>A region; the stand-in keeps no boundary, so it has no extents.</summary>
    Public NotInheritable Class Region
        Inherits Entity
    End Class

    ''' <summary>
    ''' Only two justifications exist here, while AutoCAD's TextHorizontalMode also has TextRight,
    ''' TextAlign, TextMid and TextFit.
    ''' </summary>
    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
    End Enum

    ''' <summary>
    ''' Only two modes exist here, while AutoCAD's TextVerticalMode also has TextBottom and TextTop.
    ''' </summary>
    Public Enum TextVerticalMode
        TextBase = 0
        TextVerticalMid = 1
    End Enum

    ''' <summary>
    ''' Single-line text. Its extents take each character as 0.7 of the height wide; left/base
    ''' text is placed by Position, any other justification by AlignmentPoint.
    ''' </summary>
    Public Class DBText
        Inherits Entity

        Private _position As Point3d
        Private _alignmentPoint As Point3d
        Private _textString As String = String.Empty
        Private _height As Double = 2.5
        Private _thickness As Double
        ''' <summary>
        ''' No Rotation property reads or sets this, so only TransformBy changes it. AutoCAD's
        ''' DBText has a settable Rotation.
        ''' </summary>
        Private _rotation As Double
        Private _horizontalMode As TextHorizontalMode
        Private _verticalMode As TextVerticalMode
        Private _textStyleId As ObjectId

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(ByVal value As Point3d)
                _position = value
            End Set
        End Property

        Public Property AlignmentPoint As Point3d
            Get
                Return _alignmentPoint
            End Get
            Set(ByVal value As Point3d)
                _alignmentPoint = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return _textString
            End Get
            Set(ByVal value As String)
                _textString = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(ByVal value As Double)
                _height = value
            End Set
        End Property

        Public Property Thickness As Double
            Get
                Return _thickness
            End Get
            Set(ByVal value As Double)
                _thickness = value
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return _horizontalMode
            End Get
            Set(ByVal value As TextHorizontalMode)
                _horizontalMode = value
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return _verticalMode
            End Get
            Set(ByVal value As TextVerticalMode)
                _verticalMode = value
            End Set
        End Property

        Public Property TextStyleId As ObjectId
            Get
                Return _textStyleId
            End Get
            Set(ByVal value As ObjectId)
                _textStyleId = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim width As Double = _textString.Length * _height * 0.7
                If width = 0 Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidExtents)
                Dim anchor As Point3d = If(_horizontalMode = TextHorizontalMode.TextLeft AndAlso _verticalMode = TextVerticalMode.TextBase, _position, _alignmentPoint)
                Dim dx As Double = If(_horizontalMode = TextHorizontalMode.TextLeft, 0, -width / 2)
                Dim dy As Double = If(_verticalMode = TextVerticalMode.TextVerticalMid, -_height / 2, 0)
                Dim place As Matrix3d = Matrix3d.Rotation(_rotation, Vector3d.ZAxis, anchor)
                Dim corners As New List(Of Point3d)
                For Each x As Double In {dx, dx + width}
                    For Each y As Double In {dy, dy + _height}
                        corners.Add(New Point3d(anchor.X + x, anchor.Y + y, anchor.Z).TransformBy(place))
                    Next
                Next
                Return BoxOf(corners)
            End Get
        End Property

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            Dim xAxis As Vector3d = New Point3d(Math.Cos(_rotation), Math.Sin(_rotation), 0).TransformBy(transform) - Point3d.Origin.TransformBy(transform)
            _rotation = Math.Atan2(xAxis.Y, xAxis.X)
            _height *= xAxis.Length
            _position = _position.TransformBy(transform)
            _alignmentPoint = _alignmentPoint.TransformBy(transform)
        End Sub
    End Class

    Public NotInheritable Class AttributeDefinition
        Inherits DBText

        Private _tag As String = String.Empty

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(ByVal value As String)
                _tag = value
            End Set
        End Property
    End Class

    Public NotInheritable Class AttributeReference
        Inherits DBText

        Private _tag As String = String.Empty

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(ByVal value As String)
                _tag = value
            End Set
        End Property
    End Class

    ''' <summary>Multi-line text; nothing the plug-in calls gives it contents, so it has none.</summary>
    Public NotInheritable Class MText
        Inherits Entity

        Public ReadOnly Property Text As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class

    ''' <summary>The attribute ids of a block reference.</summary>
    Public NotInheritable Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly _owner As BlockReference

        Friend Sub New(ByVal owner As BlockReference)
            _owner = owner
        End Sub

        Public Function AppendAttribute(ByVal attributeToAppend As AttributeReference) As ObjectId
            Return _owner.AppendAttributeCore(attributeToAppend)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _owner.AttributeIds().GetEnumerator()
        End Function
    End Class

    ''' <summary>An insert of a block, placed by its BlockTransform.</summary>
    Public Class BlockReference
        Inherits Entity

        Private _blockTableRecord As ObjectId
        ''' <summary>
        ''' Placement is reachable only through BlockTransform here, while AutoCAD's BlockReference
        ''' also has Position, Rotation and ScaleFactors properties.
        ''' </summary>
        Private _transform As Matrix3d = Matrix3d.Identity
        Private ReadOnly _attributeIds As New List(Of ObjectId)

        Public Sub New(ByVal position As Point3d, ByVal blockTableRecord As ObjectId)
            _blockTableRecord = blockTableRecord
            _transform = Matrix3d.Displacement(position - Point3d.Origin)
        End Sub

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return _blockTableRecord
            End Get
        End Property

        ''' <summary>Name of the inserted block; throws when the block cannot be reached.</summary>
        Public ReadOnly Property Name As String
            Get
                Dim record As BlockTableRecord = TryCast(If(_blockTableRecord.IsNull, Nothing, _blockTableRecord.Database.Lookup(_blockTableRecord)), BlockTableRecord)
                If record Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NullObjectId, "block not found")
                Return record.Name
            End Get
        End Property

        Public Property BlockTransform As Matrix3d
            Get
                Return _transform
            End Get
            Set(ByVal value As Matrix3d)
                _transform = value
            End Set
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        Friend Function AppendAttributeCore(ByVal attributeToAppend As AttributeReference) As ObjectId
            If Database Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "block reference is not in a database")
            Dim id As ObjectId = Database.AddObject(attributeToAppend)
            _attributeIds.Add(id)
            Return id
        End Function

        Friend Function AttributeIds() As List(Of ObjectId)
            Return _attributeIds.Where(Function(id) Not id.IsErased).ToList()
        End Function

        Private Function Record() As BlockTableRecord
            If _blockTableRecord.IsNull Then Return Nothing
            Return TryCast(_blockTableRecord.Database.Lookup(_blockTableRecord), BlockTableRecord)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim rec As BlockTableRecord = Record()
                Dim box As Extents3d? = If(rec Is Nothing, Nothing, rec.ContentExtents(_transform))
                If box Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidExtents)
                Dim result As Extents3d = box.Value
                For Each id As ObjectId In _attributeIds
                    Dim att As AttributeReference = TryCast(Database.Lookup(id), AttributeReference)
                    If att Is Nothing OrElse att.IsErased Then Continue For
                    Try
                        result.AddExtents(att.GeometricExtents)
                    Catch ex As AcRx.Exception
                    End Try
                Next
                Return result
            End Get
        End Property

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            _transform = transform * _transform
            For Each id As ObjectId In _attributeIds
                Dim att As AttributeReference = TryCast(Database.Lookup(id), AttributeReference)
                If att IsNot Nothing Then att.TransformBy(transform)
            Next
        End Sub

        ''' <summary>Copies of the block's entities, placed where this reference shows them.</summary>
        Public Overrides Sub Explode(ByVal entitySet As DBObjectCollection)
            Dim rec As BlockTableRecord = Record()
            If rec Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NullObjectId, "block not found")
            For Each id As ObjectId In rec.EntityIds()
                Dim ent As Entity = TryCast(rec.Database.Lookup(id), Entity)
                If ent Is Nothing OrElse TypeOf ent Is AttributeDefinition Then Continue For
                Dim copy As Entity = ent.CopyOutside()
                copy.TransformBy(_transform)
                entitySet.Add(copy)
            Next
        End Sub
    End Class

End Namespace
