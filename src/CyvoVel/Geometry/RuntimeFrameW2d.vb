' Holds a drawing frame: a base rectangle with an optional clip rectangle, plus frame tags, a
' fallback print paper, texts, attributes, layer visibility and label lists with title and footer
' captions. The geometry methods derive an anchor ray at one corner of the base rectangle and
' reflect it to the diagonally opposite corner. The scale methods pick the top-priority tag,
' resolve it to a paper through PrintMedia.FindStandardSize or the fallback paper, and compare
' paper area with rectangle area. AddStyleVariants writes that fallback paper and a priority-20
' tag, so it feeds ResolvePaper and both scale methods. Frames are transformed in place or cloned
' transformed, and round-trip through a binary layout whose field order Serialize and Deserialize
' must keep identical.
Imports System.IO
Imports System.Text
Namespace CyvoVel.Geometry
    Public NotInheritable Class RuntimeFrameW2d
        Implements ILayerVisible, ITransformable, ICopyable

        Private WithEvents _rect As RectangleW2d
        ''' <summary>
        ''' Kept in step with _clipRect by the second constructor and UpdateClipRectangle;
        ''' TransformEntities, CloneTransformed, ComputeAnchorRay and Serialize test this flag
        ''' rather than _clipRect itself.
        ''' </summary>
        Private _hasClipRect As Boolean
        Private WithEvents _clipRect As RectangleW2d
        Private _frameTags As List(Of FrameTag)
        Private _fallbackPaper As PrintMedia
        Private _texts As List(Of BTextW2d)
        ''' <summary>
        ''' Neither constructor sets this list, so it stays Nothing until SetSecondaryTexts is
        ''' called; TransformEntities and CloneTransformed check for Nothing before using it.
        ''' </summary>
        Private _secondaryTexts As List(Of BTextW2d)
        Private _attributes As List(Of AttributeW2d)
        Private _layerVisibility As EntityLayerVisible
        Private _upperLabels As List(Of String)
        Private _lowerLabels As List(Of String)
        Private _titleText As String
        Private _leftLabels As List(Of String)
        Private _rightLabels As List(Of String)
        Private _footerText As String

        ''' <summary>
        ''' Gives every list a fresh empty instance and both captions String.Empty, so the label
        ''' summaries and Serialize can read Count and the strings without null checks; the clip
        ''' rectangle is left Nothing with the flag False.
        ''' </summary>
        Public Sub New(rect As RectangleW2d)
            Me.SetFrameTags(New List(Of FrameTag))
            Me._texts = New List(Of BTextW2d)
            Me._attributes = New List(Of AttributeW2d)
            Me.SetUpperLabels(New List(Of String))
            Me.SetLowerLabels(New List(Of String))
            Me.SetTitleText(String.Empty)
            Me.SetLeftLabels(New List(Of String))
            Me.SetRightLabels(New List(Of String))
            Me.SetFooterText(String.Empty)
            ' Stores the result of rect.Duplicate() rather than the caller's object, so later
            ' TransformEntities calls act on this frame's rectangle.
            Me._rect = rect.Duplicate()
            Me._hasClipRect = False
        End Sub
        ''' <summary>
        ''' clipRect must not be Nothing here, because it is duplicated. Use UpdateClipRectangle to
        ''' clear it.
        ''' </summary>
        Public Sub New(rect As RectangleW2d, clipRect As RectangleW2d)
            Me.SetFrameTags(New List(Of FrameTag))
            Me._texts = New List(Of BTextW2d)
            Me._attributes = New List(Of AttributeW2d)
            Me.SetUpperLabels(New List(Of String))
            Me.SetLowerLabels(New List(Of String))
            Me.SetTitleText(String.Empty)
            Me.SetLeftLabels(New List(Of String))
            Me.SetRightLabels(New List(Of String))
            Me.SetFooterText(String.Empty)
            Me._rect = rect.Duplicate()
            Me._clipRect = clipRect.Duplicate()
            Me._hasClipRect = True
        End Sub

        Public Function GetBaseRectangle() As RectangleW2d
            Return Me._rect
        End Function
        ''' <summary>
        ''' Unlike the constructors, stores the given reference as it is, without duplicating it.
        ''' </summary>
        Public Sub SetBaseRectangle(value As RectangleW2d)
            Me._rect = value
        End Sub

#Region "hasClipRect"
        Public Function HasClipRectangle() As Boolean
            Return Me._hasClipRect
        End Function
#End Region

#Region "clipRect"
        Public Function GetClipRectangle() As RectangleW2d
            Return Me._clipRect
        End Function
        ''' <summary>
        ''' Accepts Nothing to drop the clip: the flag is derived from the stored value, so passing
        ''' a rectangle turns clipping on and passing Nothing turns it off.
        ''' </summary>
        Public Sub UpdateClipRectangle(value As RectangleW2d)
            Me._clipRect = value
            If _clipRect Is Nothing Then
                Me._hasClipRect = False
                Return
            End If
            Me._hasClipRect = True
        End Sub
#End Region

        ''' <summary>
        ''' Returns a corner of the base rectangle together with a direction, as a PolarPoint. With
        ''' a clip rectangle the corner comes from the base edge that lies nearest the clip; without
        ''' one it comes from a long side of the base rectangle.
        ''' </summary>
        Public Function ComputeAnchorRay() As PolarPoint
            Dim angle As Double
            Dim result As PolarPoint
            If Me.HasClipRectangle() Then
                Dim distances As Double() = New Double(3) {}
                Dim minDistance As Double = Double.MaxValue
                Dim maxDistance As Double = Double.MinValue
                ' Copied into a list because base vertices are removed from it below while the
                ' rectangle itself is left unchanged.
                Dim vertexes As List(Of PointW2d) = Me.GetBaseRectangle().GetVertexes().ToList()
                For index As Integer = 0 To 3
                    Dim vertex As PointW2d = vertexes(index)
                    ' For this base vertex, the shortest distance to any of the clip rectangle's
                    ' vertices.
                    Dim nearest As Double = Double.MaxValue
                    For Each clipVertex As PointW2d In Me.GetClipRectangle().GetVertexes()
                        Dim line As LineW2d = New LineW2d(clipVertex, vertex)
                        If line.GetLength() < nearest Then
                            nearest = line.GetLength()
                        End If
                    Next
                    If nearest < minDistance Then
                        minDistance = nearest
                    End If
                    If nearest > maxDistance Then
                        maxDistance = nearest
                    End If
                    distances(index) = nearest
                Next
                ' Drops every base vertex whose nearest clip distance ties the maximum within
                ' FineTolerance, leaving the vertices that lie nearer the clip; walking from index
                ' 3 down keeps the indices still to be visited valid after each RemoveAt.
                For index As Integer = 3 To 0 Step -1
                    If Math.Abs(distances(index) - maxDistance) <= GeometryMath.FineTolerance Then
                        vertexes.RemoveAt(index)
                    End If
                Next
                ' The first two remaining vertices form the reference edge, and its angle becomes
                ' the origin's direction.
                Dim edge As LineW2d = New LineW2d(vertexes(0), vertexes(1))
                Dim origin As PolarPoint = New PolarPoint(vertexes(0), edge.GetAngle())
                Dim longSide As Double = Math.Max(Me.GetBaseRectangle().Width, Me.GetBaseRectangle().Height)
                ' Steps one long-side length from the origin, using Advance with a quarter turn,
                ' and tests whether that lands exactly on a base vertex. The outcome picks which
                ' end of the edge the ray starts from and which way it turns.
                Dim probe As PolarPoint = origin.Advance(longSide, Math.PI / 2)
                Dim found As Boolean = False
                For Each vertex As PointW2d In Me.GetBaseRectangle().GetVertexes()
                    If vertex = probe Then
                        found = True
                        Exit For
                    End If
                Next
                If found Then
                    ' The probe hit a corner, so the ray starts at the origin vertex, turned a
                    ' quarter turn clockwise from the edge angle.
                    result = New PolarPoint(origin.GetX(), origin.GetY(), origin.GetAngle() - Math.PI / 2)
                Else
                    ' The probe missed, so the ray starts at the edge's other vertex, turned a
                    ' quarter turn counter-clockwise from the edge angle.
                    result = New PolarPoint(vertexes(1).GetX(), vertexes(1).GetY(), origin.GetAngle() + Math.PI / 2)
                End If
            Else
                Dim longSide As Double = Math.Max(Me.GetBaseRectangle().Width, Me.GetBaseRectangle().Height)
                Dim shortSide As Double = Math.Min(Me.GetBaseRectangle().Width, Me.GetBaseRectangle().Height)
                Dim angleFound As Boolean = False
                ' For a square every side matches longSide. The first matching side fixes the
                ' angle, and each matching side is then tried as a starting side until one passes
                ' the corner test.
                For Each line As LineW2d In Me.GetBaseRectangle().GetLines()
                    If Math.Abs(line.GetLength() - longSide) <= GeometryMath.FineTolerance Then
                        If Not angleFound Then
                            ' The side angle is normalized two ways, once against -π/2 and once
                            ' against 0. The one closer to its own reference is kept, so the ray
                            ' points roughly downward or roughly flat.
                            Dim downAngle As Double = GeometryMath.NormalizeAngle(line.GetAngle(), -Math.PI / 2)
                            Dim flatAngle As Double = GeometryMath.NormalizeAngle(line.GetAngle(), 0.0)
                            If Math.Abs(downAngle + Math.PI / 2) < Math.Abs(flatAngle) Then
                                angle = downAngle
                            Else
                                angle = flatAngle
                            End If
                            angleFound = True
                        End If
                        Dim start As PolarPoint
                        ' If the side already runs in the chosen direction, the ray starts at its
                        ' end point; otherwise it starts at its start point. In both cases the ray
                        ' is turned a quarter turn for the probe.
                        If Math.Abs(line.GetAngle() - angle) <= GeometryMath.Tolerance Then
                            start = line.GetEndPoint().ToPoint3d(angle + Math.PI / 2)
                        Else
                            start = line.GetStartPoint().ToPoint3d(angle + Math.PI / 2)
                        End If
                        ' Stepping the short-side length from the start must land on a base
                        ' vertex. This confirms the start is a true corner with the short side
                        ' along the probe direction.
                        Dim probe As PolarPoint = start.Advance(shortSide)
                        Dim found As Boolean = False
                        For Each vertex As PointW2d In Me.GetBaseRectangle().GetVertexes()
                            If vertex = probe Then
                                found = True
                                Exit For
                            End If
                        Next
                        If found Then
                            result = New PolarPoint(start.GetX(), start.GetY(), angle)
                            Return result
                        End If
                    End If
                Next
                ' Reached only when no long side gave a start whose probe hit a vertex.
                Throw New Exception(StringTable.GetString(1600719691))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Finds the diagonal endpoint that equals the anchor's position and returns the other end
        ''' of that diagonal, with the anchor's angle turned by π. A ray from one corner therefore
        ''' becomes the matching ray from the opposite corner.
        ''' </summary>
        Public Function ReflectAnchor(anchor As PolarPoint) As PolarPoint
            Dim diagonals As List(Of LineW2d) = Me.GetBaseRectangle().GetDiagonalLines()
            Dim opposite As PointW2d
            Dim result As PolarPoint
            If diagonals(0).GetStartPoint() = anchor Then
                opposite = diagonals(0).GetEndPoint()
                result = opposite.ToPoint3d(anchor.GetAngle() + Math.PI)
            ElseIf diagonals(0).GetEndPoint() = anchor Then
                opposite = diagonals(0).GetStartPoint()
                result = opposite.ToPoint3d(anchor.GetAngle() + Math.PI)
            ElseIf diagonals(1).GetStartPoint() = anchor Then
                opposite = diagonals(1).GetEndPoint()
                result = opposite.ToPoint3d(anchor.GetAngle() + Math.PI)
            ElseIf diagonals(1).GetEndPoint() = anchor Then
                opposite = diagonals(1).GetStartPoint()
                result = opposite.ToPoint3d(anchor.GetAngle() + Math.PI)
            Else
                ' The anchor is not at any corner of the base rectangle.
                Throw New Exception(StringTable.GetString(1600719724))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns -1 when no tag has a positive priority. Otherwise it returns the square root of
        ''' paper area over base-rectangle area, a linear scale. Example: a 420 by 297 paper against
        ''' an 840 by 594 rectangle gives sqrt(124740 / 498960) = 0.5.
        ''' </summary>
        Public Function ComputeScaleFactor() As Double
            If Me.GetLargestTag() Is Nothing Then
                Return -1
            Else
                ' If the tag name is not found and no fallback paper is set, paper is Nothing and
                ' the next line throws.
                Dim paper As PrintMedia = Me.ResolvePaper()
                Return Math.Sqrt((paper.Width * paper.Height) / Me.GetBaseRectangle().GetArea())
            End If
        End Function

        ''' <summary>
        ''' Without a tag, finds the power of ten that brings the rectangle's long side into the
        ''' range 297 to under 2970. Example: a long side of 12 becomes 120 and then 1200, so the
        ''' result is 10^2 = 100. A long side of 50000 becomes 5000 and then 500, so the result is
        ''' 0.1^2 = 0.01.
        ''' </summary>
        Public Function ComputeSnapScale() As Double
            If Me.GetLargestTag() Is Nothing Then
                Dim number As Double = Math.Max(Me.GetBaseRectangle().Width, Me.GetBaseRectangle().Height)
                Dim times As Integer = 0
                If number < 297 Then
                    While number < 297
                        number *= 10
                        times += 1
                    End While
                    Return 10 ^ times
                ElseIf number >= 297 * 10 Then
                    While number >= 297 * 10
                        number *= 0.1
                        times += 1
                    End While
                    Return 0.1 ^ times
                Else
                    Return 1.0
                End If
            Else
                ' With a tag, the result is the same area-based ratio as ComputeScaleFactor.
                Dim paper As PrintMedia = Me.ResolvePaper()
                Return Math.Sqrt((paper.Width * paper.Height) / Me.GetBaseRectangle().GetArea())
            End If
        End Function

        ''' <summary>
        ''' The stretch above which a "-B" suffix is added to the generated paper name; 0.01 means 1
        ''' percent.
        ''' </summary>
        Const ExtentThreshold As Double = 0.01
        ''' <summary>
        ''' The largest gap allowed between the scaled short side and a default paper's Height for
        ''' that paper to count as a match.
        ''' </summary>
        Const WidthThreshold As Double = 20.0
        ''' <summary>
        ''' For each default standard paper whose Height is within WidthThreshold of the scaled
        ''' short side, builds a fallback paper. The new paper keeps that Height and takes the
        ''' scaled long side as its width. A later match overwrites an earlier one, so the last
        ''' matching size in GetStandardSizes wins.
        ''' </summary>
        Public Sub AddStyleVariants(scale As Double, clipRect As RectangleW2d)
            Me.GetBaseRectangle().GetLongShortRatio()
            Dim name As String = String.Empty
            For Each paperSize As PrintMedia In PrintMedia.GetStandardSizes()
                If paperSize.GetIsDefault() Then
                    ' The short side of the base rectangle is compared with the paper Height.
                    Dim side = Math.Min(Me.GetBaseRectangle().Width, Me.GetBaseRectangle().Height)
                    Dim targetSide As Double
                    Dim clipRatio As Double
                    If clipRect Is Nothing Then
                        clipRatio = 1
                        targetSide = side * scale
                    Else
                        ' With a clip rectangle, its short side sets the target, and clipRatio
                        ' carries the clip-to-base ratio onto the long side. Example: a clip short
                        ' side of 150 over a base of 300 gives 0.5.
                        Dim clipSide = Math.Min(clipRect.Width, clipRect.Height)
                        clipRatio = clipSide / side
                        targetSide = clipSide * scale
                    End If
                    If Math.Abs(targetSide - paperSize.Height) < WidthThreshold Then
                        ' The long side is scaled by both scale and clipRatio, so a clip rectangle
                        ' shrinks the width in the same proportion as the short side.
                        Dim x As Double = Math.Max(Me.GetBaseRectangle().Width, Me.GetBaseRectangle().Height) * scale * clipRatio
                        ' The fraction by which the new width exceeds the standard width. Example:
                        ' 504 over 420 gives ext = 0.2, which is above ExtentThreshold, so the
                        ' name becomes the paper name plus "-B" and 0.2 in the current culture's
                        ' P2 percent format.
                        Dim ext As Double = x / paperSize.Width - 1.0
                        ' Resolution is scaled by the same width ratio as the paper.
                        Dim resolution As Double = paperSize.GetResolution() * x / paperSize.Width
                        name = paperSize.Name
                        If ext > ExtentThreshold Then name = name + "-B" + String.Format("{0:P2}", ext)
                        Me.SetFallbackPaper(New PrintMedia(name, x, paperSize.Height, paperSize.GetMargins().ToArray(), resolution, False, True))
                    End If
                End If
            Next
            ' name stays empty when no paper matched; in that case the tags and the fallback paper
            ' are left as they were.
            If name <> String.Empty Then
                ' Removes every existing priority-20 tag before adding the new one, so repeated
                ' calls leave exactly one such tag. Iterating backwards keeps the indices valid
                ' while removing.
                For index = Me.GetFrameTags().Count - 1 To 0 Step -1
                    If Me.GetFrameTags()(index).GetTagPriority() = 20 Then Me.GetFrameTags().RemoveAt(index)
                Next
                Dim tag = New FrameTag(name)
                tag.SetTagPriority(20)
                Me.GetFrameTags().Add(tag)
            End If
        End Sub

        Public Function GetFrameTags() As List(Of FrameTag)
            Return Me._frameTags
        End Function
        Public Sub SetFrameTags(value As List(Of FrameTag))
            Me._frameTags = value
        End Sub

        ''' <summary>
        ''' Returns the first tag with the strictly highest priority. Because the search starts from
        ''' 0, tags with priority 0 or below are never chosen. The result is Nothing for an empty
        ''' list or when every priority is at most 0.
        ''' </summary>
        Public Function GetLargestTag() As FrameTag
            Dim largest As FrameTag = Nothing
            Dim highestPriority As Integer = 0
            For Each item As FrameTag In Me.GetFrameTags()
                If item.GetTagPriority() > highestPriority Then
                    highestPriority = item.GetTagPriority()
                    largest = item
                End If
            Next
            Return largest
        End Function

        Public Function GetFallbackPaper() As PrintMedia
            Return Me._fallbackPaper
        End Function
        Public Sub SetFallbackPaper(value As PrintMedia)
            Me._fallbackPaper = value
        End Sub

        ''' <summary>
        ''' Falls back to the stored fallback paper when PrintMedia.FindStandardSize gives Nothing for the top
        ''' tag's name. Returns Nothing when there is no tag, or when neither source gives a paper.
        ''' </summary>
        Public Function ResolvePaper() As PrintMedia
            If Me.GetLargestTag() Is Nothing Then Return Nothing
            ' The top tag's name is looked up as a standard size first. A name built by
            ' AddStyleVariants reaches the fallback paper only if FindStandardSize gives Nothing
            ' for it.
            Dim paper As PrintMedia = PrintMedia.FindStandardSize(Me.GetLargestTag().GetTagName())
            If paper Is Nothing Then
                paper = Me.GetFallbackPaper()
            End If
            Return paper
        End Function

        Public Function GetTexts() As List(Of BTextW2d)
            Return Me._texts
        End Function
        Friend Sub SetTexts(value As List(Of BTextW2d))
            Me._texts = value
        End Sub

        Public Function GetSecondaryTexts() As List(Of BTextW2d)
            Return Me._secondaryTexts
        End Function
        Public Sub SetSecondaryTexts(value As List(Of BTextW2d))
            Me._secondaryTexts = value
        End Sub

        Public Function GetAttributes() As List(Of AttributeW2d)
            Return Me._attributes
        End Function
        Friend Sub SetAttributes(value As List(Of AttributeW2d))
            Me._attributes = value
        End Sub

        Public Function GetLayerVisibility() As EntityLayerVisible Implements ILayerVisible.GetLayerVisible
            Return Me._layerVisibility
        End Function
        Public Sub SetLayerVisibility(value As EntityLayerVisible) Implements ILayerVisible.SetLayerVisible
            Me._layerVisibility = value
        End Sub

        Public Function GetUpperLabels() As List(Of String)
            Return Me._upperLabels
        End Function
        Public Sub SetUpperLabels(value As List(Of String))
            Me._upperLabels = value
        End Sub

        Public Function GetLowerLabels() As List(Of String)
            Return Me._lowerLabels
        End Function
        Public Sub SetLowerLabels(value As List(Of String))
            Me._lowerLabels = value
        End Sub

        Public Function GetTitleText() As String
            Return Me._titleText
        End Function
        Public Sub SetTitleText(value As String)
            Me._titleText = value
        End Sub

        ''' <summary>
        ''' Joins the upper labels with commas and appends the lower labels in braces. Example:
        ''' upper {"A","B"} and lower {"c"} give "A,B,{c}". Lower labels alone give "{c}", and two
        ''' empty lists give String.Empty.
        ''' </summary>
        Public Function BuildUpperLabelSummary() As String
            Dim values As String = String.Empty
            If Me.GetUpperLabels().Count > 0 Then values = String.Join(",", Me.GetUpperLabels())
            If Me.GetLowerLabels().Count > 0 Then
                If values <> String.Empty Then values += ","
                values += "{" + String.Join(",", Me.GetLowerLabels()) + "}"
            End If
            Return values
        End Function

        Public Function GetLeftLabels() As List(Of String)
            Return Me._leftLabels
        End Function
        Public Sub SetLeftLabels(value As List(Of String))
            Me._leftLabels = value
        End Sub

        Public Function GetRightLabels() As List(Of String)
            Return Me._rightLabels
        End Function
        Public Sub SetRightLabels(value As List(Of String))
            Me._rightLabels = value
        End Sub

        Public Function GetFooterText() As String
            Return Me._footerText
        End Function
        Public Sub SetFooterText(value As String)
            Me._footerText = value
        End Sub

        ''' <summary>
        ''' Same format as BuildUpperLabelSummary, using the left labels and then the right labels
        ''' in braces.
        ''' </summary>
        Public Function BuildLeftLabelSummary() As String
            Dim values As String = String.Empty
            If Me.GetLeftLabels().Count > 0 Then values = String.Join(",", Me.GetLeftLabels())
            If Me.GetRightLabels().Count > 0 Then
                If values <> String.Empty Then values += ","
                values += "{" + String.Join(",", Me.GetRightLabels()) + "}"
            End If
            Return values
        End Function

        ''' <summary>
        ''' Mutates this frame's own rectangles, texts and attributes in place. The clip rectangle
        ''' is skipped while the flag is False, and secondary texts are skipped while that list is
        ''' Nothing.
        ''' </summary>
        Public Sub TransformEntities(tr As Transform2D)
            Me.GetBaseRectangle().TransformBy(tr)
            If Me.HasClipRectangle() Then Me.GetClipRectangle().TransformBy(tr)
            For Each BText As BTextW2d In Me.GetTexts()
                BText.TransformBy(tr)
            Next
            If Me.GetSecondaryTexts() IsNot Nothing Then
                For Each BText As BTextW2d In Me.GetSecondaryTexts()
                    BText.TransformBy(tr)
                Next
            End If
            For Each ATT As AttributeW2d In Me.GetAttributes()
                ATT.ApplyTransform(tr)
            Next
        End Sub
        ''' <summary>
        ''' Moves the entities by the inverse of tr.
        ''' </summary>
        Public Sub TransformEntitiesInverse(tr As Transform2D)
            TransformEntities(tr.Inverse())
        End Sub

        ''' <summary>
        ''' The copy gets its own transformed rectangles, texts and attributes, and its own tag and
        ''' label lists, so AddStyleVariants on the copy leaves this frame's tags alone.
        ''' </summary>
        Public Function CloneTransformed(tr As Transform2D) As RuntimeFrameW2d
            ' Each geometric element is cloned with the transform applied, so this frame is not
            ' modified.
            Dim rect = Me.GetBaseRectangle().GetTransformed(tr)
            Dim texts As New List(Of BTextW2d)
            For Each tn In Me.GetTexts()
                texts.Add(tn.CloneTransformed(tr))
            Next
            Dim secondaryTexts As List(Of BTextW2d)
            If Me.GetSecondaryTexts() IsNot Nothing Then
                secondaryTexts = New List(Of BTextW2d)
                For Each tn In Me.GetSecondaryTexts()
                    secondaryTexts.Add(tn.CloneTransformed(tr))
                Next
            Else
                secondaryTexts = Nothing
            End If
            Dim attributes As New List(Of AttributeW2d)
            For Each tn In Me.GetAttributes()
                attributes.Add(tn.CloneTransformed(tr))
            Next
            ' The two branches differ only in the constructor used, so the clip flag is carried
            ' over to the copy. Both constructors duplicate the already-transformed rectangles
            ' again.
            If Me.HasClipRectangle() Then
                Dim clipRect = Me.GetClipRectangle().GetTransformed(tr)
                Dim Rfw = New RuntimeFrameW2d(rect, clipRect)
                Rfw.SetLayerVisibility(Me.GetLayerVisibility())
                ' ToList gives the copy its own tag list, but the FrameTag objects inside are
                ' shared. A SetTagPriority call on one of them therefore changes both frames. The
                ' fallback paper reference is shared in the same way.
                Rfw.SetFrameTags(Me.GetFrameTags().ToList)
                Rfw.SetFallbackPaper(Me.GetFallbackPaper())
                Rfw.SetTexts(texts)
                Rfw.SetAttributes(attributes)
                Rfw.SetSecondaryTexts(secondaryTexts)
                Rfw.SetUpperLabels(Me.GetUpperLabels().ToList)
                Rfw.SetLowerLabels(Me.GetLowerLabels().ToList)
                Rfw.SetTitleText(Me.GetTitleText())
                Rfw.SetLeftLabels(Me.GetLeftLabels().ToList)
                Rfw.SetRightLabels(Me.GetRightLabels().ToList)
                Rfw.SetFooterText(Me.GetFooterText())
                Return Rfw
            Else
                Dim Rfw = New RuntimeFrameW2d(rect)
                Rfw.SetLayerVisibility(Me.GetLayerVisibility())
                Rfw.SetFrameTags(Me.GetFrameTags().ToList)
                Rfw.SetFallbackPaper(Me.GetFallbackPaper())
                Rfw.SetTexts(texts)
                Rfw.SetAttributes(attributes)
                Rfw.SetSecondaryTexts(secondaryTexts)
                Rfw.SetUpperLabels(Me.GetUpperLabels().ToList)
                Rfw.SetLowerLabels(Me.GetLowerLabels().ToList)
                Rfw.SetTitleText(Me.GetTitleText())
                Rfw.SetLeftLabels(Me.GetLeftLabels().ToList)
                Rfw.SetRightLabels(Me.GetRightLabels().ToList)
                Rfw.SetFooterText(Me.GetFooterText())
                Return Rfw
            End If
        End Function
        Public Function CloneTransformedInverse(tr As Transform2D) As RuntimeFrameW2d
            Return CloneTransformed(tr.Inverse())
        End Function

#Region "Serialize"
        ''' <summary>
        ''' Writes fields in a fixed order that Deserialize reads back one for one. Any field added,
        ''' removed or reordered here must change there in the same way, or every later read is
        ''' misaligned.
        ''' </summary>
        Public Function Serialize() As Byte() Implements ICopyable.Serialize
            Using ms As New IO.MemoryStream
                Using writer As BinaryWriter = New BinaryWriter(ms, Encoding.Default)
                    ' The rectangle bytes have no length prefix, so Deserialize relies on
                    ' RectangleW2d.SerializedSize() matching what this writes.
                    writer.Write(Me._rect.Serialize())
                    writer.Write(Me._hasClipRect)
                    If Me._hasClipRect Then
                        ' The clip rectangle bytes are present only when the flag just written is
                        ' True.
                        writer.Write(Me._clipRect.Serialize())
                    End If
                    writer.Write(Me.GetFrameTags().Count)
                    For Each di As FrameTag In Me.GetFrameTags()
                        ' BinaryWriter writes strings length-prefixed, which is what ReadString
                        ' expects on the way back.
                        writer.Write(di.GetTagName())
                        writer.Write(di.GetTagPriority())
                    Next
                    ' A presence flag precedes the paper, so a missing fallback paper is written
                    ' as a single False.
                    Dim hasPaper As Boolean = If(Me.GetFallbackPaper() Is Nothing, False, True)
                    writer.Write(hasPaper)
                    If hasPaper Then
                        ' Papers, texts and attributes are each written with a length prefix, so
                        ' the reader can take exactly their bytes before handing them to the
                        ' matching Deserialize.
                        Dim bytes As Byte() = Me.GetFallbackPaper().Serialize()
                        writer.Write(bytes.Length)
                        writer.Write(bytes)
                    End If
                    writer.Write(Me.GetTexts().Count)
                    For Each ta In Me.GetTexts()
                        Dim bytes As Byte() = ta.Serialize()
                        writer.Write(bytes.Length)
                        writer.Write(bytes)
                    Next
                    writer.Write(Me.GetAttributes().Count)
                    For Each ta In Me.GetAttributes()
                        Dim bytes As Byte() = ta.Serialize()
                        writer.Write(bytes.Length)
                        writer.Write(bytes)
                    Next
                    ' Deserialize reads this value back as a 32-bit integer.
                    writer.Write(Me.GetLayerVisibility())
                    writer.Write(Me.GetUpperLabels().Count)
                    For Each str As String In Me.GetUpperLabels()
                        writer.Write(str)
                    Next
                    writer.Write(Me.GetLowerLabels().Count)
                    For Each str As String In Me.GetLowerLabels()
                        writer.Write(str)
                    Next
                    writer.Write(Me.GetTitleText())
                    writer.Write(Me.GetLeftLabels().Count)
                    For Each str As String In Me.GetLeftLabels()
                        writer.Write(str)
                    Next
                    writer.Write(Me.GetRightLabels().Count)
                    For Each str As String In Me.GetRightLabels()
                        writer.Write(str)
                    Next
                    writer.Write(Me.GetFooterText())
                    Return ms.ToArray
                End Using
            End Using
        End Function
#End Region

#Region "静态函数"
        ''' <summary>
        ''' Reads the fields in the same order Serialize writes them, then builds the frame through
        ''' whichever constructor matches the stored clip flag.
        ''' </summary>
        Public Shared Function Deserialize(bytes As Byte()) As RuntimeFrameW2d
            Using ms As New IO.MemoryStream(bytes)
                Using reader As BinaryReader = New BinaryReader(ms, Encoding.Default)
                    ' Reads exactly SerializedSize() bytes, because the rectangle was written
                    ' without a length prefix.
                    Dim rectBytes As Byte() = reader.ReadBytes(RectangleW2d.SerializedSize())
                    Dim hasClipRect As Boolean = reader.ReadBoolean()

                    ' Left empty when there is no clip. It is only deserialized on the hasClipRect
                    ' branch.
                    Dim clipRectBytes As Byte() = New Byte() {}
                    If hasClipRect Then
                        clipRectBytes = reader.ReadBytes(RectangleW2d.SerializedSize())
                    End If
                    Dim count As Integer = reader.ReadInt32
                    Dim frameTags As New List(Of FrameTag)
                    For index = 1 To count
                        Dim tagName As String = reader.ReadString()
                        ' The stored priority is restored, so GetLargestTag gives the same tag
                        ' after a round trip.
                        Dim priority As Int32 = reader.ReadInt32
                        Dim tag = New FrameTag(tagName)
                        tag.SetTagPriority(priority)
                        frameTags.Add(tag)
                    Next
                    Dim hasPaper As Boolean = reader.ReadBoolean
                    Dim paper As PrintMedia = Nothing
                    If hasPaper Then
                        Dim length As Integer = reader.ReadInt32()
                        paper = PrintMedia.Deserialize(reader.ReadBytes(length))
                    End If
                    Dim textCount As Integer = reader.ReadInt32
                    Dim texts As New List(Of BTextW2d)
                    For index = 1 To textCount
                        Dim length As Integer = reader.ReadInt32()
                        Dim itemBytes As Byte() = reader.ReadBytes(length)
                        texts.Add(BTextW2d.Deserialize(itemBytes))
                    Next
                    Dim attributeCount As Integer = reader.ReadInt32
                    Dim attributes As New List(Of AttributeW2d)
                    For index = 1 To attributeCount
                        Dim length As Integer = reader.ReadInt32()
                        Dim itemBytes As Byte() = reader.ReadBytes(length)
                        attributes.Add(AttributeW2d.Deserialize(itemBytes))
                    Next
                    ' The layer-visibility value, passed to SetLayerVisibility below.
                    Dim filter As Integer = reader.ReadInt32()
                    Dim upperCount As Integer = reader.ReadInt32
                    Dim upperLabels As New List(Of String)
                    For index = 1 To upperCount
                        upperLabels.Add(reader.ReadString())
                    Next
                    Dim lowerCount As Integer = reader.ReadInt32
                    Dim lowerLabels As New List(Of String)
                    For index = 1 To lowerCount
                        lowerLabels.Add(reader.ReadString())
                    Next
                    Dim titleText = reader.ReadString()
                    Dim leftCount As Integer = reader.ReadInt32
                    Dim leftLabels As New List(Of String)
                    For index = 1 To leftCount
                        leftLabels.Add(reader.ReadString())
                    Next
                    Dim rightCount As Integer = reader.ReadInt32
                    Dim rightLabels As New List(Of String)
                    For index = 1 To rightCount
                        rightLabels.Add(reader.ReadString())
                    Next
                    Dim footerText = reader.ReadString()

                    If hasClipRect Then
                        ' The constructors duplicate these freshly deserialized rectangles, and
                        ' the remaining fields are then set from the values read above.
                        Dim rfw = New RuntimeFrameW2d(RectangleW2d.Deserialize(rectBytes), RectangleW2d.Deserialize(clipRectBytes))
                        rfw.SetLayerVisibility(filter)
                        rfw.SetFrameTags(frameTags)
                        rfw.SetFallbackPaper(paper)
                        rfw.SetTexts(texts)
                        rfw.SetAttributes(attributes)
                        rfw.SetUpperLabels(upperLabels)
                        rfw.SetLowerLabels(lowerLabels)
                        rfw.SetTitleText(titleText)
                        rfw.SetLeftLabels(leftLabels)
                        rfw.SetRightLabels(rightLabels)
                        rfw.SetFooterText(footerText)
                        Return rfw
                    Else
                        Dim rfw = New RuntimeFrameW2d(RectangleW2d.Deserialize(rectBytes))
                        rfw.SetLayerVisibility(filter)
                        rfw.SetFrameTags(frameTags)
                        rfw.SetFallbackPaper(paper)
                        rfw.SetTexts(texts)
                        rfw.SetAttributes(attributes)
                        rfw.SetUpperLabels(upperLabels)
                        rfw.SetLowerLabels(lowerLabels)
                        rfw.SetTitleText(titleText)
                        rfw.SetLeftLabels(leftLabels)
                        rfw.SetRightLabels(rightLabels)
                        rfw.SetFooterText(footerText)
                        Return rfw
                    End If
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Writes the item count, then each frame's Serialize bytes preceded by their length. An
        ''' empty list yields only the 4-byte count.
        ''' </summary>
        Public Shared Function SerializeAll(items As List(Of RuntimeFrameW2d)) As Byte()
            Using ms As New IO.MemoryStream
                Using writer As BinaryWriter = New BinaryWriter(ms, Encoding.Default)
                    writer.Write(items.Count)
                    For Each item In items
                        Dim array As Byte() = item.Serialize()
                        writer.Write(array.Length)
                        writer.Write(array)
                    Next
                    Dim bytes As Byte() = ms.ToArray
                    Return bytes
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Reverses SerializeAll: reads the count, then for each frame reads a length and exactly
        ''' that many bytes and passes them to Deserialize.
        ''' </summary>
        Public Shared Function DeserializeAll(bytes() As Byte) As List(Of RuntimeFrameW2d)
            Using ms As New System.IO.MemoryStream(bytes)
                Using reader As BinaryReader = New BinaryReader(ms, Encoding.Default)
                    Dim count As Integer = reader.ReadInt32

                    Dim frames As New List(Of RuntimeFrameW2d)
                    For index = 0 To count - 1
                        Dim length As Integer = reader.ReadInt32()
                        Dim frameBytes As Byte() = reader.ReadBytes(length)
                        Dim frame As RuntimeFrameW2d = RuntimeFrameW2d.Deserialize(frameBytes)
                        frames.Add(frame)
                    Next
                    Return frames
                End Using
            End Using
        End Function
#End Region

        ''' <summary>
        ''' A named tag on a frame. Its priority starts at 0, and GetLargestTag never selects a 0
        ''' priority, so a tag needs a positive SetTagPriority to take part in paper resolution.
        ''' </summary>
        Public NotInheritable Class FrameTag
            Private _name As String
            Private _priority As Integer
            Public Sub New(name As String)
                Me._name = name
            End Sub
            Public Function GetTagName() As String
                Return Me._name
            End Function
            Public Function GetTagPriority() As Integer
                Return Me._priority
            End Function
            Public Sub SetTagPriority(value As Integer)
                Me._priority = value
            End Sub
        End Class

    End Class
End Namespace
