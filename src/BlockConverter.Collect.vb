Imports CyvoVel.Geometry
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcGe = Autodesk.AutoCAD.Geometry

Partial Public NotInheritable Class BlockConverter

    ''' <summary>
    ''' The root pass: reads the shapes of one space (model space or a layout) into the geometry
    ''' block, the way the nested pass reads a block definition, then moves them all by the
    ''' display transform. The progress tracker and the revision number come from the server's
    ''' payload (ProfileConfigurator.Configure); the revision's thresholds and check digit gate
    ''' what is kept, as in the nested pass.
    ''' </summary>
    Public Sub Collect(ByVal entities As EntityEnumerator)
        ' Stage 0 of the tracker covers reading the entities and stage 1 covers moving them;
        ' Refresh(True) runs at the start and again after each stage is recorded.
        Dim tracker As WeightedSeries = GetProgressTracker()
        tracker.Refresh(True)
        ' A layout's paper space starts with the layout's own viewport, which is no shape.
        Dim skipFirst As Boolean = entities.GetLayoutType() = BlockFilter.FromModelSpaceBlock
        For Each entity As AcDb.Entity In entities
            ' Only the first item is skipped, and only when GetLayoutType returns
            ' BlockFilter.FromModelSpaceBlock; clearing the flag lets every later item through.
            If skipFirst Then
                skipFirst = False
                Continue For
            End If
            ' Stage 0 counts every enumerated entity except the skipped first one, including
            ' Nothing entries and entities dropped further down.
            tracker.SetHitCount(0, tracker.GetHitCount(0) + 1)
            If entity Is Nothing Then Continue For

            ' The layer decides how the shapes show; layer "0" (hidden name) is told apart.
            Dim state As New LayerState()
            Dim layerRecord As AcDb.LayerTableRecord = Nothing
            If entity.LayerId.IsNull Then
                ' With no layer there is no record, so skipLayer below is True and the entity is
                ' dropped whatever its type, block references included.
                state.SetVisibility(If(HasCheckDigit(), EntityLayerVisible.Hidden, EntityLayerVisible.ZeroLayerHidden))
            Else
                ' The open mode and the erased and locked-layer flags come from the document
                ' wrapper, so the layer is opened the same way as the document's other objects.
                layerRecord = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord)
                state.SetLayerName(layerRecord.Name)
                Dim isZeroLayer As Boolean = layerRecord.Name = StringTable.GetString(1600720352)
                If HasCheckDigit() Then
                    state.SetVisibility(If(isZeroLayer, If(layerRecord.IsOff, EntityLayerVisible.ZeroLayerHidden, EntityLayerVisible.ZeroLayer), If(layerRecord.IsOff, EntityLayerVisible.Hidden, EntityLayerVisible.Visibility)))
                Else
                    ' Without a valid check digit the mapping differs: an on, non-zero layer gives
                    ' Hidden, so only block references on it pass the visibility test below.
                    state.SetVisibility(If(isZeroLayer, If(layerRecord.IsOff, EntityLayerVisible.Visibility, CType(5, EntityLayerVisible)), If(layerRecord.IsOff, CType(3, EntityLayerVisible), EntityLayerVisible.Hidden)))
                End If
            End If
            ' The region filter applies at the top level only.
            state.SetEnabled(True)

            ' Block references are always entered; other shapes only on layers that show, and
            ' nothing on a frozen layer.
            Dim isBlockReference As Boolean = entity.GetType() Is DocumentAccess.BlockReferenceType
            ' Block references go on even when Hidden, so their contents are still read;
            ' LoadEntities receives this same state.
            If Not isBlockReference AndAlso (state.GetVisibility() = EntityLayerVisible.Hidden OrElse state.GetVisibility() = EntityLayerVisible.ZeroLayerHidden) Then Continue For
            ' The entity is skipped when IsFrozen equals HasCheckDigit: with a valid check digit a
            ' thawed layer goes on and a frozen one is dropped, and without it the reverse holds.
            Dim skipLayer As Boolean = If(layerRecord Is Nothing, True, layerRecord.IsFrozen = HasCheckDigit())
            If skipLayer OrElse Not entity.Visible Then Continue For

            Dim layerName As String = state.GetLayerName()
            ' AndAlso binds tighter than OrElse, so the shared pattern only counts when this is
            ' not the root pass; with no include pattern every layer matches.
            Dim shapeLayerMatches As Boolean = GetIncludePattern() Is Nothing OrElse GetIncludePattern().IsMatch(layerName) OrElse _sharedLayerPattern.IsMatch(layerName) AndAlso Not _isRoot
            ' Texts use the exclude pattern the same way: a text is kept when that pattern is
            ' Nothing or matches the layer name.
            Dim textLayerMatches As Boolean = GetExcludePattern() Is Nothing OrElse GetExcludePattern().IsMatch(layerName) OrElse _sharedLayerPattern.IsMatch(layerName) AndAlso Not _isRoot
            ' Read once per entity; the thresholds below compare it with 7, 8 and 9.
            Dim revisionLength As Integer = GetRevisionLength()

            If isBlockReference Then
                LoadEntities(CType(entity, AcDb.BlockReference), entities, state)
            ElseIf entity.GetType() Is GetType(AcDb.Line) Then
                Dim line As AcDb.Line = CType(entity, AcDb.Line)
                Dim shape As New LineW2d(line.StartPoint.X, line.StartPoint.Y, line.EndPoint.X, line.EndPoint.Y)
                If shapeLayerMatches AndAlso IsInsideRegions(shape) Then
                    ' A revision length under 7 still keeps the line but marks it Hidden.
                    shape.SetLayer(If(revisionLength < 7, EntityLayerVisible.Hidden, state.GetVisibility()))
                    AddLine(shape)
                End If
            ElseIf entity.GetType() Is GetType(AcDb.Polyline) OrElse entity.GetType() Is GetType(AcDb.Polyline2d) Then
                If Not shapeLayerMatches Then Continue For
                ' Two or three points are segments; four to six make a rectangle when they are
                ' one; arcs (bulges) are left out.
                Dim points As New List(Of PointW2d)()
                Dim closed As Boolean = False
                ' TryCast tells a lightweight Polyline from a Polyline2d; only the former supplies
                ' Closed and bulges, so a Polyline2d is treated as open.
                Dim polyline As AcDb.Polyline = TryCast(entity, AcDb.Polyline)
                If polyline IsNot Nothing Then
                    For i As Integer = 0 To polyline.NumberOfVertices - 1
                        Dim vertexPoint As AcGe.Point2d = polyline.GetPoint2dAt(i)
                        points.Add(New PointW2d(vertexPoint.X, vertexPoint.Y))
                    Next
                    closed = polyline.Closed
                Else
                    For Each vertexId As AcDb.ObjectId In CType(entity, AcDb.Polyline2d)
                        ' Enumerating a Polyline2d yields vertex ids, each opened through the
                        ' document to read its position.
                        Dim vertex As AcDb.Vertex2d = CType(entities.GetDocument().GetObject(vertexId), AcDb.Vertex2d)
                        points.Add(New PointW2d(vertex.Position.X, vertex.Position.Y))
                    Next
                End If
                ' Counts of 0, 1 or more than 6 points add nothing.
                Select Case points.Count
                    Case 2, 3
                        ' A closed three-point polyline gives 3 segments, the last from point 2
                        ' back to point 0 since (2 + 1) Mod 3 = 0; an open one gives 2.
                        Dim segmentCount As Integer = If(closed, points.Count, points.Count - 1)
                        For i As Integer = 0 To segmentCount - 1
                            ' Only lightweight polylines are tested for bulges; a curved
                            ' Polyline2d segment is still taken as a straight line.
                            If polyline IsNot Nothing AndAlso polyline.GetBulgeAt(i) <> 0.0 Then Continue For
                            Dim segment As New LineW2d(points(i), points((i + 1) Mod points.Count))
                            If Not IsInsideRegions(segment) Then Continue For
                            If polyline IsNot Nothing Then
                                ' Lightweight polyline segments are gated by the revision code and
                                ' Polyline2d segments by the revision length; failing the gate
                                ' gives ZeroLayer instead of the layer's visibility.
                                segment.SetLayer(If(GetRevisionCode() >= 19586252, state.GetVisibility(), EntityLayerVisible.ZeroLayer))
                            Else
                                segment.SetLayer(If(revisionLength < 8, EntityLayerVisible.ZeroLayer, state.GetVisibility()))
                            End If
                            AddLine(segment)
                        Next
                    Case 4, 5, 6
                        ' The vertex list goes through GetCleanVertexList before the bounding
                        ' rectangle is taken; that rectangle can be Nothing, which is checked
                        ' before use.
                        Dim cleaned As List(Of PointW2d) = New PolygonW2d(points).GetCleanVertexList()
                        Dim rect As RectangleW2d = New PolygonW2d(cleaned).GetBoundingRectangle()
                        If rect IsNot Nothing AndAlso IsInsideRegions(rect) Then
                            ' The cut-off is 9 for a Polyline and 8 for a Polyline2d: with a
                            ' revision length of 8 the first is Hidden and the second takes the
                            ' layer's visibility.
                            rect.SetLayerVisible(If(revisionLength < If(polyline IsNot Nothing, 9, 8), EntityLayerVisible.Hidden, state.GetVisibility()))
                            AddRectangle(rect)
                        End If
                End Select
            ElseIf entity.GetType() Is GetType(AcDb.Viewport) OrElse entity.GetType() Is GetType(AcDb.Region) Then
                Dim extents As AcDb.Extents3d = entity.GeometricExtents
                ' Viewports and regions are kept only as the axis-aligned box of their extents.
                Dim rect As New RectangleW2d(extents.MinPoint.X, extents.MinPoint.Y, 0.0, extents.MaxPoint.X, extents.MaxPoint.Y)
                If shapeLayerMatches AndAlso IsInsideRegions(rect) Then
                    rect.SetLayerVisible(state.GetVisibility())
                    AddRectangle(rect)
                End If
            ElseIf textLayerMatches AndAlso (entity.GetType() Is GetType(AcDb.MText) OrElse entity.GetType() Is GetType(AcDb.DBText) OrElse entity.GetType() Is GetType(AcDb.AttributeDefinition) OrElse entity.GetType().Name.ToLower() = StringTable.GetString(1600718958)) Then
                ' Texts: their extents (unreadable or NaN extents skip the text) and their words;
                ' a text of the hidden type name is exploded into its pieces.
                Dim rect As RectangleW2d
                Try
                    Dim extents As AcDb.Extents3d = entity.GeometricExtents
                    ' A NaN in any corner skips the text without logging; an exception while
                    ' reading the extents is logged and also skips it.
                    If Double.IsNaN(extents.MaxPoint.X) OrElse Double.IsNaN(extents.MaxPoint.Y) OrElse Double.IsNaN(extents.MinPoint.X) OrElse Double.IsNaN(extents.MinPoint.Y) Then Continue For
                    rect = New RectangleW2d(extents.MinPoint.X, extents.MinPoint.Y, 0.0, extents.MaxPoint.X, extents.MaxPoint.Y)
                Catch ex As Exception
                    GeometryMath.LogError(StringTable.GetString(1600719050), ex, Me, 5)
                    Continue For
                End Try
                If Not IsInsideRegions(rect) Then Continue For
                Dim words As String
                Dim shows As Boolean
                ' Each text kind has its own gate deciding between the layer's visibility and
                ' Hidden; the text is added either way.
                If entity.GetType() Is GetType(AcDb.MText) Then
                    words = CType(entity, AcDb.MText).Text
                    shows = HasCheckDigit()
                ElseIf entity.GetType() Is GetType(AcDb.DBText) Then
                    words = CType(entity, AcDb.DBText).TextString
                    shows = revisionLength > 8
                ElseIf entity.GetType() Is GetType(AcDb.AttributeDefinition) Then
                    ' An attribute definition contributes its tag, not a value.
                    words = CType(entity, AcDb.AttributeDefinition).Tag
                    shows = GetRevisionNumber() >= 261652
                Else
                    Dim pieces As New AcDb.DBObjectCollection()
                    Try
                        ' A failed explode skips the text silently, unlike the logged extents
                        ' failure above.
                        entity.Explode(pieces)
                    Catch ex As Exception
                        Continue For
                    End Try
                    words = String.Empty
                    ' Only MText and DBText pieces add words, joined with no separator; every
                    ' piece is disposed, whether it is text or not.
                    For Each piece As Object In pieces
                        If piece.GetType() Is GetType(AcDb.MText) Then
                            words &= CType(piece, AcDb.MText).Text
                        ElseIf piece.GetType() Is GetType(AcDb.DBText) Then
                            words &= CType(piece, AcDb.DBText).TextString
                        End If
                        CType(piece, IDisposable).Dispose()
                    Next
                    shows = revisionLength > 8
                End If
                ' Texts go straight into the block's list, bypassing the minimum-length check that
                ' AddLine applies.
                Dim text As New BTextW2d(words, rect)
                text.Visibility = If(shows, state.GetVisibility(), EntityLayerVisible.Hidden)
                _geometryBlock.GetBTexts().Add(text)
            End If
        Next
        tracker.RecordLatency(0)
        tracker.Refresh(True)

        ' Every shape moves by the display transform, one sixth of the second stage each kind.
        tracker.ResetTimestamp(1)
        ' With 100 samples the step is 100 \ 6 = 16, so the six kinds advance the count to 96 and
        ' the final SetHitCount brings it to 100.
        tracker.SetSampleCount(1, 100)
        Dim displayTransform As Transform2D = GetRemoteTransform(entities)
        ' The transform and its X scale are stored in fields as well as being applied below.
        _baseTransform = displayTransform
        _scale = displayTransform.Scale.GetX()
        Dim stepSize As Integer = tracker.GetSampleCount(1) \ 6
        ' Every item already in the geometry block's lists is moved, one kind per loop.
        For Each lineItem As LineW2d In _geometryBlock.GetLines()
            lineItem.TransformBy(displayTransform)
        Next
        tracker.SetHitCount(1, tracker.GetHitCount(1) + stepSize)
        For Each rectItem As RectangleW2d In _geometryBlock.GetRectangles()
            rectItem.TransformBy(displayTransform)
        Next
        tracker.SetHitCount(1, tracker.GetHitCount(1) + stepSize)
        For Each frame As RuntimeFrameW2d In _geometryBlock.GetRuntimeFrames()
            frame.TransformEntities(displayTransform)
        Next
        tracker.SetHitCount(1, tracker.GetHitCount(1) + stepSize)
        For Each attributeItem As AttributeW2d In _geometryBlock.GetAttributes()
            attributeItem.ApplyTransform(displayTransform)
        Next
        tracker.SetHitCount(1, tracker.GetHitCount(1) + stepSize)
        For Each textItem As BTextW2d In _geometryBlock.GetBTexts()
            textItem.TransformBy(displayTransform)
        Next
        tracker.SetHitCount(1, tracker.GetHitCount(1) + stepSize)
        For Each referenceItem As BlockReferenceW2d In _geometryBlock.GetBlockReferences()
            referenceItem.TransformBy(displayTransform)
        Next
        ' This runs only after all six kinds have been moved.
        InvokeRemoteUpdate(entities)
        tracker.SetHitCount(1, tracker.GetSampleCount(1))
        ' Stage 2's size is the source block's entity count plus the geometry block's entity
        ' count.
        tracker.SetSampleCount(2, GetSourceData().GetBlockEntityCount() + _geometryBlock.GetEntityCount())
        tracker.RecordLatency(1)
        tracker.Refresh(True)
    End Sub

    ''' <summary>
    ''' The revision's last digit is the last digit of 1 + the digit sum of the rest (written with
    ''' the hidden format).
    ''' </summary>
    Private Function HasCheckDigit() As Boolean
        ' Val turns each digit character into its number and gives 0 for a character that is not a
        ' digit.
        Dim tens As Integer = _revisionNumber \ 10
        Dim digitSum As Integer = 1
        For Each digit As Char In tens.ToString(StringTable.GetString(1600722919))
            digitSum += Val(digit)
        Next
        ' If the format writes 123 as the digits 1, 2 and 3, the sum is 1 + 1 + 2 + 3 = 7, so 1237
        ' passes and 1234 does not.
        Return tens * 10 + Val(digitSum.ToString().Last()) = _revisionNumber
    End Function

    ''' <summary>
    ''' With no region every shape is kept; else only those touching one (IsInclusion bit).
    ''' </summary>
    Private Function IsInsideRegions(ByVal shape As Object) As Boolean
        ' The results depend on the revision length: at 8, a blank filter or a hit keeps the shape
        ' and a miss drops it; at 5, all three cases reverse.
        If GetLayerFilter().IsBlank() Then Return GetRevisionLength() > 5
        For Each item As IndexedPayload In GetLayerFilter().GetShapeItems()
            ' Bit 1 of the location that GetBounds reports marks inclusion; the first region with
            ' it set decides.
            If (CInt(item.GetPayload().GetBounds().GetLocation(shape)) And 1) > 0 Then Return GetRevisionLength() > 7
        Next
        Return GetRevisionLength() < 6
    End Function

    Private Sub AddLine(ByVal shape As LineW2d)
        ' The line must be strictly longer than the current limit, so a line of exactly that
        ' length is dropped; a kept line's length then updates the limit.
        If shape.GetLength() > _geometryBlock.GetLimitMinLength() Then
            _geometryBlock.GetLines().Add(shape)
            _geometryBlock.UpdateLimitMinLength(shape.GetLength())
        End If
    End Sub

    Private Sub AddRectangle(ByVal rect As RectangleW2d)
        ' Rectangles are added unconditionally; their diagonal still feeds the limit that AddLine
        ' tests.
        _geometryBlock.GetRectangles().Add(rect)
        _geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
    End Sub
End Class
