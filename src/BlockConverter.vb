Imports System.IO
Imports System.Text.RegularExpressions
Imports CyvoVel.Geometry
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcGe = Autodesk.AutoCAD.Geometry

Partial Public NotInheritable Class BlockConverter
    Inherits Entity2
    ''' <summary>
    ''' True only for a converter made by the public constructor, or one restored that way by
    ''' Deserialize. Child converters made inside LoadEntities get False, and that is what lets
    ''' _sharedLayerPattern admit layers for them and keeps it from protecting references from
    ''' flagging at the root.
    ''' </summary>
    Private _isRoot As Boolean
    ''' <summary>
    ''' Shared drawing state whose block store holds each converted definition by name. The private
    ''' constructor hands the parent's instance to every child, so all levels of recursion read and
    ''' write one store.
    ''' </summary>
    Private _sourceData As DrawingData
    ''' <summary>
    ''' Output of this converter. LoadEntities adds references and their attributes to the receiving
    ''' converter's block. The definition's own entities go into the child converter's block, which
    ''' is then placed in the block store.
    ''' </summary>
    Private _geometryBlock As BlockW2d = New BlockW2d()
    ''' <summary>
    ''' Shapes for the region test run before an entity is kept. When the group is blank, the test
    ''' result depends only on the digit count of the revision number. Each constructor creates a
    ''' new empty group, and children do not copy the parent's filter.
    ''' </summary>
    Private _layerFilter As EntityGroup
    ''' <summary>
    ''' Counters kept in slots 0, 1 and 2 of a WeightedSeries. The field is filled by
    ''' SetProgressTracker or Deserialize. Child converters start with Nothing here, because the
    ''' private constructor does not copy it.
    ''' </summary>
    Private _progressTracker As WeightedSeries
    ''' <summary>
    ''' Assigned only by Deserialize. Serialize writes it back as a fixed-size block of bytes with
    ''' no length prefix.
    ''' </summary>
    Private _baseTransform As Transform2D
    ''' <summary>
    ''' The number that every revision gate in LoadEntities reads. It is copied from parent to
    ''' child, so nested levels follow the same gates as the root.
    ''' </summary>
    Private _revisionNumber As Integer
    ''' <summary>
    ''' Kept and serialized alongside the other state. The conversion pass does not read it.
    ''' </summary>
    Private _viewMatrix As Transform2D
    ''' <summary>
    ''' The three origin values are stored and serialized. Deserialize also pushes the Y value into
    ''' GeometryMath.Tolerance and the Z value into GeometryMath.FineTolerance.
    ''' </summary>
    Private _originX As Double
    Private _originY As Double
    Private _originZ As Double
    Public Shared DefaultTolerance As Double
    Public Shared MaximumTolerance As Double
    ''' <summary>
    ''' Filled during the root display pass from the X scale of the display transform. It is
    ''' serialized last.
    ''' </summary>
    Private _scale As Double
    ''' <summary>
    ''' When set, lines, polylines, viewports and regions are copied only from layers it matches, or
    ''' from layers matched by _sharedLayerPattern in a child converter. A non-matching layer on a
    ''' reference sets that reference's flag. Nothing turns this gating off.
    ''' </summary>
    Private _includePattern As Regex
    ''' <summary>
    ''' Used as a required match for text-like entities, in the same way _includePattern gates
    ''' geometry. A non-matching layer on a reference marks that reference suppressed. Nothing turns
    ''' this gating off.
    ''' </summary>
    Private _excludePattern As Regex
    ''' <summary>
    ''' Built once for the class from a string-table entry. A match on the layer name lets a
    ''' non-root converter keep an entity that failed the include or exclude pattern. It also spares
    ''' the reference from flagging or suppression.
    ''' </summary>
    Private Shared ReadOnly _sharedLayerPattern As Regex = New Regex(StringTable.GetString(1600719778))

    ''' <summary>
    ''' Root converter: owns a fresh DrawingData and an empty layer filter. Patterns, the revision
    ''' number and the tracker must be set afterwards.
    ''' </summary>
    Public Sub New()
        SetLayerFilter(New EntityGroup())
        _sourceData = New DrawingData()
        _isRoot = True
    End Sub

    ''' <summary>
    ''' Child converter used for a block definition. It shares the parent's DrawingData so its
    ''' result lands in the common store. It starts with an empty filter and no tracker; patterns
    ''' and revision are copied in by the caller.
    ''' </summary>
    Private Sub New(ByVal sourceData As DrawingData)
        SetLayerFilter(New EntityGroup())
        _sourceData = sourceData
        _isRoot = False
    End Sub

    ''' <summary>
    ''' Returns the shared instance itself, so changes through it are seen by every converter in the
    ''' same recursion.
    ''' </summary>
    Public Function GetSourceData() As DrawingData
        Return _sourceData
    End Function

    ''' <summary>
    ''' Returns the live output block, not a copy.
    ''' </summary>
    Public Function GetGeometryBlock() As BlockW2d
        Return _geometryBlock
    End Function

    Public Function GetLayerFilter() As EntityGroup
        Return _layerFilter
    End Function

    Public Sub SetLayerFilter(ByVal value As EntityGroup)
        _layerFilter = value
    End Sub

    Public Function GetProgressTracker() As WeightedSeries
        Return _progressTracker
    End Function

    Public Sub SetProgressTracker(ByVal value As WeightedSeries)
        _progressTracker = value
    End Sub

    Public Function GetBaseTransform() As Transform2D
        Return _baseTransform
    End Function

    Public Function GetRevisionNumber() As Integer
        Return _revisionNumber
    End Function

    Public Sub SetRevisionNumber(ByVal value As Integer)
        _revisionNumber = value
    End Sub

    ''' <summary>
    ''' Returns the same value as GetRevisionNumber. Some gates read this accessor and others the
    ''' public one, with identical results.
    ''' </summary>
    Private Function GetRevisionCode() As Integer
        Return _revisionNumber
    End Function

    ''' <summary>
    ''' Number of characters in the decimal text of the revision. For 19586252 that is 8, so a test
    ''' of "greater than 8" needs a nine-digit value. A negative value also counts its minus sign.
    ''' </summary>
    Private Function GetRevisionLength() As Integer
        Return _revisionNumber.ToString().Length
    End Function

    Public Function GetViewMatrix() As Transform2D
        Return _viewMatrix
    End Function

    Public Sub SetViewMatrix(ByVal value As Transform2D)
        _viewMatrix = value
    End Sub

    Public Function GetOriginX() As Double
        Return _originX
    End Function

    Public Sub SetOriginX(ByVal value As Double)
        _originX = value
    End Sub

    Public Function GetOriginY() As Double
        Return _originY
    End Function

    Public Sub SetOriginY(ByVal value As Double)
        _originY = value
    End Sub

    Public Function GetOriginZ() As Double
        Return _originZ
    End Function

    Public Sub SetOriginZ(ByVal value As Double)
        _originZ = value
    End Sub

    Public Property Scale() As Double
        Get
            Return _scale
        End Get
        Set(ByVal value As Double)
            _scale = value
        End Set
    End Property

    Public Function GetIncludePattern() As Regex
        Return _includePattern
    End Function

    Public Sub SetIncludePattern(ByVal value As Regex)
        _includePattern = value
    End Sub

    Public Function GetExcludePattern() As Regex
        Return _excludePattern
    End Function

    Public Sub SetExcludePattern(ByVal value As Regex)
        _excludePattern = value
    End Sub

    ''' <summary>
    ''' Entry point for a block table record. The record is wrapped into an entity enumerator
    ''' through access and then handed to Collect. Any failure while wrapping is replaced by a new
    ''' Exception carrying a string-table message, and the original exception is not attached as its
    ''' inner exception.
    ''' </summary>
    Public Sub LoadBlockContents(ByVal access As DocumentAccess, ByVal record As AcDb.BlockTableRecord)
        Dim entities As EntityEnumerator = Nothing
        Try
            entities = access.WrapBlock(record)
        Catch ex As Exception
            Throw New Exception(StringTable.GetString(1600719797))
        End Try
        Collect(entities)
    End Sub

    ''' <summary>
    ''' The display transform of the root pass. Its body was hidden (an interpreter call); what
    ''' stands here is the least the pass needs: world coordinates into the current user
    ''' coordinate system, which the pass reads just before.
    ''' </summary>
    Private Function GetRemoteTransform(ByVal entities As EntityEnumerator) As Transform2D
        ' ToArray yields the 16 values of the 4x4 matrix, which FromMatrix4 reduces to a
        ' Transform2D. The root display pass reads this transform's X scale into _scale.
        Return Transform2D.FromMatrix4(entities.GetDocument().GetEditor().CurrentUserCoordinateSystem.Inverse().ToArray())
    End Function

    ''' <summary>
    ''' Its body was hidden (an interpreter call) and nothing visible reads what it did, so it
    ''' does nothing.
    ''' </summary>
    Private Sub InvokeRemoteUpdate(ByVal entities As EntityEnumerator)
    End Sub

    ''' <summary>
    ''' Converts one block reference met while walking the entities of source; layer describes the
    ''' layer the reference sits on. If the definition's name is not yet in the shared store, it is
    ''' converted by a child converter and stored. A BlockReferenceW2d is then built, its attributes
    ''' are collected, revision, pattern and visibility rules are applied, and it is added to this
    ''' converter's block. Nested references recurse through the child converter's LoadEntities.
    ''' </summary>
    Private Sub LoadEntities(ByVal blockRef As AcDb.BlockReference, ByVal source As EntityEnumerator, ByVal layer As LayerState)
        ' These locals are shared by the many repeated check-digit computations and region tests
        ' below. isInside, include and matched keep their last assigned value between uses, so
        ' each gate sets them before reading them.
        Dim blockName As String = Nothing
        Dim revision As Integer
        Dim tens As Integer
        Dim baseValue As Integer
        Dim digits As String
        Dim digitSum As Integer
        Dim checkDigit As Integer
        Dim isInside As Boolean
        Dim include As Boolean
        Dim matched As Boolean
        ' A reference whose BlockTableRecord id is null is ignored completely: nothing is
        ' converted and no reference is recorded.
        If Not blockRef.BlockTableRecord.IsNull Then
            ' Walks the reference's extension dictionary to a nested dictionary under
            ' BlockKeyPrimary, then to an entry under BlockKeySecondary cast to SpatialFilter. If
            ' that filter's definition is enabled, the reference is dropped before any result
            ' exists. A missing dictionary or entry at any step simply falls through to normal
            ' conversion.
            If Not blockRef.ExtensionDictionary.IsNull Then
                Dim extensionDict As AcDb.DBDictionary = CType(source.GetDocument().GetObject(blockRef.ExtensionDictionary), AcDb.DBDictionary)
                ' The method name for this late-bound call comes from the string table. It is
                ' invoked with the key on the dictionary, and CBool turns its result into the
                ' condition. A name the dictionary does not expose raises at run time.
                If CBool(CallByName(extensionDict, StringTable.GetString(1600718974), CallType.Method, DocumentAccess.BlockKeyPrimary)) Then
                    Dim groupDict As AcDb.DBDictionary = CType(source.GetDocument().GetObject(extensionDict.GetAt(CStr(DocumentAccess.BlockKeyPrimary))), AcDb.DBDictionary)
                    If groupDict IsNot Nothing Then
                        If CBool(CallByName(groupDict, StringTable.GetString(1600718974), CallType.Method, DocumentAccess.BlockKeySecondary)) Then
                            Dim spatialFilter As AcDb.Filters.SpatialFilter = CType(source.GetDocument().GetObject(groupDict.GetAt(CStr(DocumentAccess.BlockKeySecondary))), AcDb.Filters.SpatialFilter)
                            If spatialFilter IsNot Nothing Then
                                Dim definition As AcDb.Filters.SpatialFilterDefinition = spatialFilter.Definition
                                If definition.Enabled Then
                                    Return
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The name is lower-cased before it is used as the store key, so "Door" and "DOOR" map
            ' to one stored definition.
            Try
                blockName = blockRef.Name.ToLower()
            Catch ex As Exception
                ' If reading Name throws, 16-character random names are drawn until one is not in
                ' the store. The reference then gets its own stored definition under that invented
                ' name.
                Do
                    blockName = GeometryMath.RandomString(16)
                Loop While GetSourceData().GetBlockStore().ContainsBlock(blockName)
            End Try

            ' GeometricExtents can throw for a reference with no extents. In that case bounds
            ' stays Nothing, the region test below is skipped and the result is built without
            ' bounds, which later sends the revision adjustment down its no-bounds path.
            Dim hasExtents As Boolean = False
            Dim blockExtents As AcDb.Extents3d
            Try
                blockExtents = blockRef.GeometricExtents
                hasExtents = True
            Catch ex As Exception
            End Try
            Dim bounds As RectangleW2d = Nothing
            If hasExtents Then
                ' The rectangle takes the minimum X and Y, a 0.0 argument, then the maximum X and
                ' Y; Z extents are not used.
                bounds = New RectangleW2d(blockExtents.MinPoint.X, blockExtents.MinPoint.Y, 0.0, blockExtents.MaxPoint.X, blockExtents.MaxPoint.Y)
                ' The region test runs only when the parent's layer state is enabled.
                If layer.IsEnabled() Then
                    ' Digit-count rule of the region test. With a blank filter, an entity counts
                    ' as inside when the revision has more than 5 digits. Otherwise it defaults to
                    ' inside for 5 or fewer digits, and the first shape whose location result has
                    ' its low bit set switches it to inside for more than 7 digits. Example:
                    ' revision 12345678 is inside with a blank filter, outside when no shape hits,
                    ' and inside when one does.
                    If GetLayerFilter().IsBlank() Then
                        isInside = CStr(_revisionNumber).Length > 5
                    Else
                        isInside = CStr(_revisionNumber).Length < 6
                        For Each item As IndexedPayload In GetLayerFilter().GetShapeItems()
                            ' Only bit 1 of the integer returned by GetLocation is tested. The
                            ' loop stops at the first shape that sets it.
                            If (CInt(item.GetPayload().GetBounds().GetLocation(bounds)) And 1) > 0 Then
                                isInside = CStr(_revisionNumber).Length > 7
                                Exit For
                            End If
                        Next
                    End If
                    ' Returning here, before the result exists, means a reference outside the
                    ' filter leaves no trace: its definition is not converted and no attributes
                    ' are read.
                    If Not isInside Then
                        Return
                    End If
                End If
            End If

            ' The 4x4 block transform (insertion point, rotation, scale) becomes the reference's
            ' 2D transform.
            Dim blockTransform As AcGe.Matrix3d = blockRef.BlockTransform
            Dim baseTransform As Transform2D = Transform2D.FromMatrix4(blockTransform.ToArray())
            ' The result starts with the raw block transform, the store key and the bounds, which
            ' may be Nothing. Later steps may replace the transform and set flags on it.
            Dim result As New BlockReferenceW2d(baseTransform, blockName, bounds)
            ' For revisions below 5492655, the stored transform becomes the base transform
            ' premultiplied by the fixed matrix below. Otherwise it stays as built.
            If GetRevisionNumber() < 5492655 Then
                Dim correction As New Transform2D(New Double() {0.9918016066132451, -0.019838677359786415, 42.0, 0.019838677359786415, 0.9918016066132451, 19.0, 0.0, 0.0, 1.0})
                result.SetBlockTransform(baseTransform.PreMultiply(correction))
            End If

            ' The definition is converted only when its name is absent from the shared store.
            ' Every other reference with the same name reuses the stored BlockW2d and only adds
            ' its own reference and attributes.
            If Not GetSourceData().GetBlockStore().ContainsBlock(blockName) Then
                ' The child inherits both patterns and the revision number. It gets its own empty
                ' filter and geometry block, no tracker, and a False root flag.
                Dim converter As New BlockConverter(GetSourceData())
                converter.SetIncludePattern(GetIncludePattern())
                converter.SetExcludePattern(GetExcludePattern())
                converter.SetRevisionNumber(GetRevisionNumber())
                Dim session As DocumentAccess = source.GetDocument()
                Dim entities As EntityEnumerator = Nothing
                ' Opens the definition's entities with the document's open mode. Any failure is
                ' replaced by a new Exception with a string-table message, and the original is not
                ' kept.
                Try
                    entities = session.GetBlock(session.GetOpenMode(), blockRef.BlockTableRecord)
                Catch ex As Exception
                    Throw New Exception(StringTable.GetString(1600718861))
                End Try
                ' isNested is True here. Child states therefore get IsEnabled False through
                ' SetEnabled(Not isNested), and the ZeroLayerHidden part of the visibility gate
                ' passes.
                Dim isNested As Boolean = True
                If Not isNested Then
                    converter.GetProgressTracker().Refresh(True)
                End If

                ' Entities of a model-space layout are walked with the first one enumerated left
                ' out. Any other layout is walked in full by the second loop. The two loop bodies
                ' are otherwise the same and must be changed together.
                If entities.GetLayoutType() = BlockFilter.FromModelSpaceBlock Then
                    ' Only the first iteration is skipped. It still reaches the NextModelEntity
                    ' label, so the progress counter counts it.
                    Dim skipFirst As Boolean = True
                    For Each entity As AcDb.Entity In entities
                        If skipFirst Then
                            skipFirst = False
                        Else
                            ' Each entity gets a fresh LayerState. It keeps its default layer name
                            ' when the entity is Nothing or has no layer.
                            Dim state As New LayerState()
                            If entity IsNot Nothing AndAlso Not entity.LayerId.IsNull Then
                                ' The layer record is opened through the enumerator's transaction,
                                ' using the document's open mode, erased-object and locked-layer
                                ' settings, and cast to LayerTableRecord.
                                Dim layerRecord As AcDb.LayerTableRecord = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord)
                                state.SetLayerName(layerRecord.Name)
                                ' Visibility table, where "pass" means the check digit below
                                ' matches. On the layer named by the string table: when off, pass
                                ' gives ZeroLayerHidden and fail gives Visibility; when on, pass
                                ' gives ZeroLayer and fail gives enum value 5. On any other layer:
                                ' when off, pass gives Hidden and fail gives value 3; when on,
                                ' pass gives Visibility and fail gives Hidden.
                                If layerRecord.Name = StringTable.GetString(1600720352) Then
                                    If layerRecord.IsOff Then
                                        ' Check digit: drop the last digit (tens), format tens
                                        ' with the string-table format, then sum 1 plus each
                                        ' character's Val. The last digit of that sum must equal
                                        ' the revision's last digit. Example, if 123 formats as
                                        ' "123": revision 1237 gives tens 123, base 1230, sum
                                        ' 1+1+2+3=7 and check digit 7, and 1230+7 equals 1237, so
                                        ' it passes; 1235 would fail.
                                        revision = converter.GetRevisionNumber()
                                        tens = revision \ 10
                                        baseValue = tens * 10
                                        digits = tens.ToString(StringTable.GetString(1600722919))
                                        digitSum = 1
                                        For Each digit As Char In digits
                                            ' Val of a character that is not a digit, such as a
                                            ' separator from the format, contributes 0.
                                            digitSum += Val(digit)
                                        Next
                                        checkDigit = Val(digitSum.ToString().Last())
                                        If baseValue + checkDigit <> revision Then
                                            state.SetVisibility(EntityLayerVisible.Visibility)
                                        Else
                                            state.SetVisibility(EntityLayerVisible.ZeroLayerHidden)
                                        End If
                                    Else
                                        ' Same check digit as the off branch. Only the visibility
                                        ' values chosen differ.
                                        revision = converter.GetRevisionNumber()
                                        tens = revision \ 10
                                        baseValue = tens * 10
                                        digits = tens.ToString(StringTable.GetString(1600722919))
                                        digitSum = 1
                                        For Each digit As Char In digits
                                            digitSum += Val(digit)
                                        Next
                                        checkDigit = Val(digitSum.ToString().Last())
                                        If baseValue + checkDigit <> revision Then
                                            state.SetVisibility(CType(5, EntityLayerVisible))
                                        Else
                                            state.SetVisibility(EntityLayerVisible.ZeroLayer)
                                        End If
                                    End If
                                ElseIf layerRecord.IsOff Then
                                    ' Layer off and not the named layer: a passing check digit
                                    ' hides the entity, and a failing one gives enum value 3.
                                    revision = converter.GetRevisionNumber()
                                    tens = revision \ 10
                                    baseValue = tens * 10
                                    digits = tens.ToString(StringTable.GetString(1600722919))
                                    digitSum = 1
                                    For Each digit As Char In digits
                                        digitSum += Val(digit)
                                    Next
                                    checkDigit = Val(digitSum.ToString().Last())
                                    If baseValue + checkDigit = revision Then
                                        state.SetVisibility(EntityLayerVisible.Hidden)
                                    Else
                                        state.SetVisibility(CType(3, EntityLayerVisible))
                                    End If
                                Else
                                    ' Ordinary visible layer: a passing check digit keeps
                                    ' Visibility, and a failing one hides the entity.
                                    revision = converter.GetRevisionNumber()
                                    tens = revision \ 10
                                    baseValue = tens * 10
                                    digits = tens.ToString(StringTable.GetString(1600722919))
                                    digitSum = 1
                                    For Each digit As Char In digits
                                        digitSum += Val(digit)
                                    Next
                                    checkDigit = Val(digitSum.ToString().Last())
                                    If baseValue + checkDigit <> revision Then
                                        state.SetVisibility(EntityLayerVisible.Hidden)
                                    Else
                                        state.SetVisibility(EntityLayerVisible.Visibility)
                                    End If
                                End If
                            Else
                                ' No entity or no layer id: pass gives Hidden and fail gives
                                ' ZeroLayerHidden.
                                revision = converter.GetRevisionNumber()
                                tens = revision \ 10
                                baseValue = tens * 10
                                digits = tens.ToString(StringTable.GetString(1600722919))
                                digitSum = 1
                                For Each digit As Char In digits
                                    digitSum += Val(digit)
                                Next
                                checkDigit = Val(digitSum.ToString().Last())
                                If baseValue + checkDigit <> revision Then
                                    state.SetVisibility(EntityLayerVisible.ZeroLayerHidden)
                                Else
                                    state.SetVisibility(EntityLayerVisible.Hidden)
                                End If
                            End If
                            ' With isNested True, every state built in this loop reports IsEnabled
                            ' False, and the recursive call below passes it on as the child's
                            ' layer argument.
                            state.SetEnabled(Not isNested)
                            ' AndAlso binds tighter than OrElse here. Block references always
                            ' enter; other entities enter only when they are not Hidden and are
                            ' either not ZeroLayerHidden or nested.
                            If entity.GetType() Is DocumentAccess.BlockReferenceType OrElse state.GetVisibility() <> EntityLayerVisible.Hidden AndAlso (state.GetVisibility() <> EntityLayerVisible.ZeroLayerHidden OrElse isNested) Then
                                ' First include test. A Nothing entity is kept when the revision
                                ' exceeds 5756884. With a passing check digit the entity is kept
                                ' only if its layer is frozen. Otherwise it is kept if its layer
                                ' is not frozen, or when it has no layer at all.
                                If entity Is Nothing Then
                                    include = converter._revisionNumber > 5756884
                                Else
                                    matched = False
                                    If Not entity.LayerId.IsNull Then
                                        revision = converter.GetRevisionNumber()
                                        tens = revision \ 10
                                        baseValue = tens * 10
                                        digits = tens.ToString(StringTable.GetString(1600722919))
                                        digitSum = 1
                                        For Each digit As Char In digits
                                            digitSum += Val(digit)
                                        Next
                                        checkDigit = Val(digitSum.ToString().Last())
                                        ' matched records that the check digit passed, so the
                                        ' fallback below does not overwrite the frozen-layer
                                        ' result.
                                        If baseValue + checkDigit = revision Then
                                            include = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                            matched = True
                                        End If
                                    End If
                                    If Not matched Then
                                        If entity.LayerId.IsNull Then
                                            include = True
                                        Else
                                            include = Not CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                        End If
                                    End If
                                End If
                                ' When the first test gives False, the entity goes straight on to
                                ' conversion. When it gives True, the test is repeated, and the
                                ' entity is then kept only if include is still True, its
                                ' visibility carries every ZeroLayer bit and isNested holds.
                                If include Then
                                    If entity Is Nothing Then
                                        include = converter._revisionNumber > 5756884
                                    Else
                                        matched = False
                                        If Not entity.LayerId.IsNull Then
                                            revision = converter.GetRevisionNumber()
                                            tens = revision \ 10
                                            baseValue = tens * 10
                                            digits = tens.ToString(StringTable.GetString(1600722919))
                                            digitSum = 1
                                            For Each digit As Char In digits
                                                digitSum += Val(digit)
                                            Next
                                            checkDigit = Val(digitSum.ToString().Last())
                                            If baseValue + checkDigit = revision Then
                                                include = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                                matched = True
                                            End If
                                        End If
                                        If Not matched Then
                                            If entity.LayerId.IsNull Then
                                                include = True
                                            Else
                                                include = Not CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                            End If
                                        End If
                                    End If
                                    ' (visibility And ZeroLayer) = ZeroLayer requires every bit of
                                    ' ZeroLayer to be set. A visibility of Hidden or Visibility
                                    ' fails unless it happens to contain those bits.
                                    If Not include OrElse (state.GetVisibility() And EntityLayerVisible.ZeroLayer) <> EntityLayerVisible.ZeroLayer OrElse Not isNested Then
                                        GoTo NextModelEntity
                                    End If
                                End If
                                ' Entities with Visible False are not converted but still reach
                                ' the progress counter at the label.
                                If entity.Visible Then
                                    ' Types are compared with Is on GetType, so only exact types
                                    ' match; a subclass of Line, Polyline and so on falls through
                                    ' every branch and is ignored.
                                    If entity.GetType() Is DocumentAccess.BlockReferenceType Then
                                        ' Recursion: the child converter handles the nested
                                        ' reference, using this enumerator as its source and this
                                        ' entity's state as the parent layer. The nested reference
                                        ' therefore lands in the child's block, that is, inside
                                        ' the definition being built.
                                        converter.LoadEntities(CType(entity, AcDb.BlockReference), entities, state)
                                    ElseIf entity.GetType() Is GetType(AcDb.Line) Then
                                        Dim line As AcDb.Line = CType(entity, AcDb.Line)
                                        ' Include gate. It passes with no include pattern, with a
                                        ' matching layer name, or with a shared-pattern match in a
                                        ' non-root converter. The converter here is always a
                                        ' child, so the shared pattern alone is enough.
                                        If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            Dim lineGeometry As New LineW2d(line.StartPoint.X, line.StartPoint.Y, line.EndPoint.X, line.EndPoint.Y)
                                            ' Region test, using the same digit-count rule as for
                                            ' the reference itself. Note that the child
                                            ' converter's own filter is used, not the parent's.
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(lineGeometry)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextModelEntity
                                                End If
                                            End If
                                            ' Revisions with fewer than 7 digits store lines as
                                            ' Hidden. For example, 1234567 keeps the layer's
                                            ' visibility while 123456 hides the line.
                                            If converter.GetRevisionNumber().ToString().Length < 7 Then
                                                lineGeometry.SetLayer(EntityLayerVisible.Hidden)
                                            Else
                                                lineGeometry.SetLayer(state.GetVisibility())
                                            End If
                                            ' A line is added only when its length is strictly
                                            ' greater than the block's current limit. The limit is
                                            ' then updated with that length.
                                            If lineGeometry.GetLength() > converter.GetGeometryBlock().GetLimitMinLength() Then
                                                converter._geometryBlock.GetLines().Add(lineGeometry)
                                                converter._geometryBlock.UpdateLimitMinLength(lineGeometry.GetLength())
                                            End If
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.Polyline) Then
                                        Dim polyline As AcDb.Polyline = CType(entity, AcDb.Polyline)
                                        If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            Dim vertexCount As Integer = polyline.NumberOfVertices
                                            ' Two or three vertices become straight segments. Four
                                            ' to six become one bounding rectangle. Any other
                                            ' vertex count produces nothing.
                                            Select Case vertexCount
                                                Case 2, 3
                                                    ' Segment count equals the vertex count for a closed
                                                    ' polyline, including the closing segment, and is
                                                    ' one less for an open one. Three vertices give 3 or
                                                    ' 2 segments.
                                                    Dim segmentCount As Integer = polyline.NumberOfVertices
                                                    If Not polyline.Closed Then
                                                        segmentCount -= 1
                                                    End If
                                                    For i As Integer = 0 To segmentCount - 1
                                                        ' Only segments with zero bulge, meaning straight
                                                        ' ones, are converted. Arc segments are skipped.
                                                        If polyline.GetBulgeAt(i) = 0.0 Then
                                                            Dim segment As AcGe.LineSegment3d = polyline.GetLineSegmentAt(i)
                                                            ' Repeats the include gate already passed for this
                                                            ' polyline. The result cannot change within the
                                                            ' loop.
                                                            If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                                                If segment.HasStartPoint AndAlso segment.HasEndPoint Then
                                                                    Dim segmentLine As New LineW2d(segment.StartPoint.X, segment.StartPoint.Y, segment.EndPoint.X, segment.EndPoint.Y)
                                                                    If state.IsEnabled() Then
                                                                        If converter.GetLayerFilter().IsBlank() Then
                                                                            isInside = CStr(converter._revisionNumber).Length > 5
                                                                        Else
                                                                            isInside = CStr(converter._revisionNumber).Length < 6
                                                                            For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                                If (CInt(item.GetPayload().GetBounds().GetLocation(segmentLine)) And 1) > 0 Then
                                                                                    isInside = CStr(converter._revisionNumber).Length > 7
                                                                                    Exit For
                                                                                End If
                                                                            Next
                                                                        End If
                                                                        ' Continue For drops only this segment. The
                                                                        ' remaining segments of the polyline are still
                                                                        ' tested.
                                                                        If Not isInside Then
                                                                            Continue For
                                                                        End If
                                                                    End If
                                                                    ' The computed midpoint is compared with the
                                                                    ' segment's MidPoint. The comparison is signed, so
                                                                    ' it passes whenever the computed value is not more
                                                                    ' than FineTolerance above MidPoint in X and in Y.
                                                                    ' FineTolerance is global and can be replaced by
                                                                    ' Deserialize.
                                                                    Dim midX As Double = (segmentLine.GetStartPoint().GetX() + segmentLine.GetEndPoint().GetX()) / 2.0
                                                                    Dim midY As Double = (segmentLine.GetStartPoint().GetY() + segmentLine.GetEndPoint().GetY()) / 2.0
                                                                    If midX - segment.MidPoint.X < GeometryMath.FineTolerance Then
                                                                        If midY - segment.MidPoint.Y < GeometryMath.FineTolerance Then
                                                                            ' Revision codes of 19586252 or more keep the
                                                                            ' layer's visibility. Lower ones get enum value 2,
                                                                            ' since Math.Sqrt(4.0) is 2.
                                                                            If converter.GetRevisionCode() >= 19586252 Then
                                                                                segmentLine.SetLayer(state.GetVisibility())
                                                                            Else
                                                                                segmentLine.SetLayer(CType(CInt(Math.Sqrt(4.0)), EntityLayerVisible))
                                                                            End If
                                                                            ' Same length threshold as plain lines: the segment
                                                                            ' must be strictly longer than the current limit.
                                                                            If segmentLine.GetLength() > converter.GetGeometryBlock().GetLimitMinLength() Then
                                                                                converter._geometryBlock.GetLines().Add(segmentLine)
                                                                                converter._geometryBlock.UpdateLimitMinLength(segmentLine.GetLength())
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                Case 4, 5, 6
                                                    ' Vertices are read as 2D points, cleaned through
                                                    ' PolygonW2d and reduced to a bounding rectangle. A
                                                    ' Nothing rectangle from the cleaned polygon is
                                                    ' skipped silently.
                                                    Dim points As New List(Of PointW2d)()
                                                    For i As Integer = 0 To vertexCount - 1
                                                        Dim vertexPoint As AcGe.Point2d = polyline.GetPoint2dAt(i)
                                                        points.Add(New PointW2d(vertexPoint.X, vertexPoint.Y))
                                                    Next
                                                    Dim cleaned As List(Of PointW2d) = New PolygonW2d(points).GetCleanVertexList()
                                                    Dim rect As RectangleW2d = New PolygonW2d(cleaned).GetBoundingRectangle()
                                                    If rect IsNot Nothing Then
                                                        If state.IsEnabled() Then
                                                            If converter.GetLayerFilter().IsBlank() Then
                                                                isInside = CStr(converter._revisionNumber).Length > 5
                                                            Else
                                                                isInside = CStr(converter._revisionNumber).Length < 6
                                                                For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                    If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                        isInside = CStr(converter._revisionNumber).Length > 7
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            End If
                                                            ' A rectangle outside the filter skips the whole
                                                            ' entity through the label.
                                                            If Not isInside Then
                                                                GoTo NextModelEntity
                                                            End If
                                                        End If
                                                        ' Polyline rectangles need a revision of at least 9
                                                        ' digits to keep the layer's visibility; 12345678
                                                        ' hides them.
                                                        If converter.GetRevisionNumber().ToString().Length < 9 Then
                                                            rect.SetLayerVisible(EntityLayerVisible.Hidden)
                                                        Else
                                                            rect.SetLayerVisible(state.GetVisibility())
                                                        End If
                                                        ' Rectangles bypass the length threshold. Their
                                                        ' diagonal is passed to UpdateLimitMinLength
                                                        ' instead.
                                                        converter._geometryBlock.GetRectangles().Add(rect)
                                                        converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                                    End If
                                            End Select
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.Polyline2d) Then
                                        Dim polyline2d As AcDb.Polyline2d = CType(entity, AcDb.Polyline2d)
                                        If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            Dim vertices As New List(Of PointW2d)()
                                            ' Enumerating a Polyline2d yields vertex ObjectIds.
                                            ' Each one is opened through the document and cast to
                                            ' Vertex2d to read its position.
                                            For Each vertexId As AcDb.ObjectId In polyline2d
                                                Dim vertex As AcDb.Vertex2d = CType(entities.GetDocument().GetObject(vertexId), AcDb.Vertex2d)
                                                vertices.Add(New PointW2d(vertex.Position.X, vertex.Position.Y))
                                            Next
                                            Dim pointCount As Integer = vertices.Count
                                            Select Case pointCount
                                                Case 2, 3
                                                    ' Vertices are chained open: pointCount minus one
                                                    ' segments, with no closing segment even for a
                                                    ' closed polyline. Three points give two segments.
                                                    For i As Integer = 0 To pointCount - 2
                                                        Dim segmentLine As New LineW2d(vertices(i), vertices(i + 1))
                                                        If state.IsEnabled() Then
                                                            If converter.GetLayerFilter().IsBlank() Then
                                                                isInside = CStr(converter._revisionNumber).Length > 5
                                                            Else
                                                                isInside = CStr(converter._revisionNumber).Length < 6
                                                                For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                    If (CInt(item.GetPayload().GetBounds().GetLocation(segmentLine)) And 1) > 0 Then
                                                                        isInside = CStr(converter._revisionNumber).Length > 7
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            End If
                                                            If Not isInside Then
                                                                Continue For
                                                            End If
                                                        End If
                                                        ' Revision codes with fewer than 8 digits give enum
                                                        ' value 2, since Math.Log10(100.0) is 2. Longer ones
                                                        ' keep the layer's visibility.
                                                        If converter.GetRevisionCode().ToString().Length < 8 Then
                                                            segmentLine.SetLayer(CType(CInt(Math.Log10(100.0)), EntityLayerVisible))
                                                        Else
                                                            segmentLine.SetLayer(state.GetVisibility())
                                                        End If
                                                        If segmentLine.GetLength() > converter.GetGeometryBlock().GetLimitMinLength() Then
                                                            converter._geometryBlock.GetLines().Add(segmentLine)
                                                            converter._geometryBlock.UpdateLimitMinLength(segmentLine.GetLength())
                                                        End If
                                                    Next
                                                Case 4, 5, 6
                                                    ' New points are copied first, so cleaning cannot
                                                    ' alter the vertices list read above.
                                                    Dim copies As New List(Of PointW2d)()
                                                    For i As Integer = 0 To pointCount - 1
                                                        Dim point As PointW2d = vertices(i)
                                                        copies.Add(New PointW2d(point.GetX(), point.GetY()))
                                                    Next
                                                    Dim cleaned As List(Of PointW2d) = New PolygonW2d(copies).GetCleanVertexList()
                                                    Dim rect As RectangleW2d = New PolygonW2d(cleaned).GetBoundingRectangle()
                                                    If rect IsNot Nothing Then
                                                        If state.IsEnabled() Then
                                                            If converter.GetLayerFilter().IsBlank() Then
                                                                isInside = CStr(converter._revisionNumber).Length > 5
                                                            Else
                                                                isInside = CStr(converter._revisionNumber).Length < 6
                                                                For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                    If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                        isInside = CStr(converter._revisionNumber).Length > 7
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            End If
                                                            If Not isInside Then
                                                                GoTo NextModelEntity
                                                            End If
                                                        End If
                                                        ' The threshold here is 7 digits or fewer, which
                                                        ' differs from the fewer-than-9 rule for Polyline
                                                        ' rectangles.
                                                        If converter.GetRevisionNumber().ToString().Length <= 7 Then
                                                            rect.SetLayerVisible(EntityLayerVisible.Hidden)
                                                        Else
                                                            rect.SetLayerVisible(state.GetVisibility())
                                                        End If
                                                        converter._geometryBlock.GetRectangles().Add(rect)
                                                        converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                                    End If
                                            End Select
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.Viewport) Then
                                        Dim viewport As AcDb.Viewport = CType(entity, AcDb.Viewport)
                                        If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            ' This call is not inside a Try, so an exception from
                                            ' GeometricExtents leaves LoadEntities.
                                            Dim viewportExtents As AcDb.Extents3d = viewport.GeometricExtents
                                            Dim rect As New RectangleW2d(viewportExtents.MinPoint.X, viewportExtents.MinPoint.Y, 0.0, viewportExtents.MaxPoint.X, viewportExtents.MaxPoint.Y)
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextModelEntity
                                                End If
                                            End If
                                            ' Viewport and region rectangles always take the
                                            ' layer's visibility. They have no revision gate.
                                            rect.SetLayerVisible(state.GetVisibility())
                                            converter._geometryBlock.GetRectangles().Add(rect)
                                            converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.Region) Then
                                        Dim region As AcDb.Region = CType(entity, AcDb.Region)
                                        If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            ' Regions are reduced to the rectangle of their
                                            ' extents; their outline is not kept.
                                            Dim regionExtents As AcDb.Extents3d = region.GeometricExtents
                                            Dim rect As New RectangleW2d(regionExtents.MinPoint.X, regionExtents.MinPoint.Y, 0.0, regionExtents.MaxPoint.X, regionExtents.MaxPoint.Y)
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextModelEntity
                                                End If
                                            End If
                                            rect.SetLayerVisible(state.GetVisibility())
                                            converter._geometryBlock.GetRectangles().Add(rect)
                                            converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.MText) Then
                                        Dim mtext As AcDb.MText = CType(entity, AcDb.MText)
                                        ' Text-like entities use the exclude pattern as a required
                                        ' match: they pass with no pattern, with a match, or with
                                        ' a shared-pattern match in a child.
                                        If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            ' Any exception inside this Try drops the text
                                            ' silently. Since Add is the last step, nothing
                                            ' partial is stored.
                                            Try
                                                Dim textExtents As AcDb.Extents3d = mtext.GeometricExtents
                                                Dim minPoint As AcGe.Point3d = textExtents.MinPoint
                                                Dim maxPoint As AcGe.Point3d = textExtents.MaxPoint
                                                ' Extents with a NaN corner skip the entity. This
                                                ' keeps unusable boxes out of the block.
                                                If Double.IsNaN(maxPoint.X) OrElse Double.IsNaN(maxPoint.Y) OrElse Double.IsNaN(minPoint.X) OrElse Double.IsNaN(minPoint.Y) Then
                                                    GoTo NextModelEntity
                                                End If
                                                Dim rect As New RectangleW2d(minPoint.X, minPoint.Y, 0.0, maxPoint.X, maxPoint.Y)
                                                If state.IsEnabled() Then
                                                    If converter.GetLayerFilter().IsBlank() Then
                                                        isInside = CStr(converter._revisionNumber).Length > 5
                                                    Else
                                                        isInside = CStr(converter._revisionNumber).Length < 6
                                                        For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                            If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                isInside = CStr(converter._revisionNumber).Length > 7
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    If Not isInside Then
                                                        GoTo NextModelEntity
                                                    End If
                                                End If
                                                ' MText keeps its Text property; DBText below keeps
                                                ' TextString.
                                                Dim text As New BTextW2d(mtext.Text, rect)
                                                ' Check digit as at the layer table, computed from
                                                ' the revision code. A pass keeps the layer's
                                                ' visibility, and a fail hides the text.
                                                revision = converter.GetRevisionCode()
                                                tens = revision \ 10
                                                baseValue = tens * 10
                                                digits = tens.ToString(StringTable.GetString(1600722919))
                                                digitSum = 1
                                                For Each digit As Char In digits
                                                    digitSum += Val(digit)
                                                Next
                                                checkDigit = Val(digitSum.ToString().Last())
                                                If baseValue + checkDigit = revision Then
                                                    text.Visibility = state.GetVisibility()
                                                Else
                                                    text.Visibility = EntityLayerVisible.Hidden
                                                End If
                                                converter._geometryBlock.GetBTexts().Add(text)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.DBText) Then
                                        Dim dbText As AcDb.DBText = CType(entity, AcDb.DBText)
                                        If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            Try
                                                Dim textExtents As AcDb.Extents3d = dbText.GeometricExtents
                                                Dim minPoint As AcGe.Point3d = textExtents.MinPoint
                                                Dim maxPoint As AcGe.Point3d = textExtents.MaxPoint
                                                If Double.IsNaN(maxPoint.X) OrElse Double.IsNaN(maxPoint.Y) OrElse Double.IsNaN(minPoint.X) OrElse Double.IsNaN(minPoint.Y) Then
                                                    GoTo NextModelEntity
                                                End If
                                                Dim rect As New RectangleW2d(minPoint.X, minPoint.Y, 0.0, maxPoint.X, maxPoint.Y)
                                                If state.IsEnabled() Then
                                                    If converter.GetLayerFilter().IsBlank() Then
                                                        isInside = CStr(converter._revisionNumber).Length > 5
                                                    Else
                                                        isInside = CStr(converter._revisionNumber).Length < 6
                                                        For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                            If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                isInside = CStr(converter._revisionNumber).Length > 7
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    If Not isInside Then
                                                        GoTo NextModelEntity
                                                    End If
                                                End If
                                                Dim text As New BTextW2d(dbText.TextString, rect)
                                                ' DBText needs a revision of at least 9 digits to
                                                ' keep its visibility.
                                                If converter.GetRevisionCode().ToString().Length > 8 Then
                                                    text.Visibility = state.GetVisibility()
                                                Else
                                                    text.Visibility = EntityLayerVisible.Hidden
                                                End If
                                                converter._geometryBlock.GetBTexts().Add(text)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    ElseIf entity.GetType() Is GetType(AcDb.AttributeDefinition) Then
                                        Dim attributeDef As AcDb.AttributeDefinition = CType(entity, AcDb.AttributeDefinition)
                                        If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            Try
                                                Dim textExtents As AcDb.Extents3d = attributeDef.GeometricExtents
                                                Dim minPoint As AcGe.Point3d = textExtents.MinPoint
                                                Dim maxPoint As AcGe.Point3d = textExtents.MaxPoint
                                                If Double.IsNaN(maxPoint.X) OrElse Double.IsNaN(maxPoint.Y) OrElse Double.IsNaN(minPoint.X) OrElse Double.IsNaN(minPoint.Y) Then
                                                    GoTo NextModelEntity
                                                End If
                                                Dim rect As New RectangleW2d(minPoint.X, minPoint.Y, 0.0, maxPoint.X, maxPoint.Y)
                                                If state.IsEnabled() Then
                                                    If converter.GetLayerFilter().IsBlank() Then
                                                        isInside = CStr(converter._revisionNumber).Length > 5
                                                    Else
                                                        isInside = CStr(converter._revisionNumber).Length < 6
                                                        For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                            If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                isInside = CStr(converter._revisionNumber).Length > 7
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    If Not isInside Then
                                                        GoTo NextModelEntity
                                                    End If
                                                End If
                                                ' An attribute definition is stored by its Tag, not
                                                ' by a value. Its visibility is kept only for
                                                ' revisions of 261652 or more.
                                                Dim text As New BTextW2d(attributeDef.Tag, rect)
                                                If converter.GetRevisionNumber() >= 261652 Then
                                                    text.Visibility = state.GetVisibility()
                                                Else
                                                    text.Visibility = EntityLayerVisible.Hidden
                                                End If
                                                converter._geometryBlock.GetBTexts().Add(text)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    ElseIf entity.GetType().Name.ToLower() = StringTable.GetString(1600718958) Then
                                        If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                            Dim textRect As RectangleW2d = Nothing
                                            Try
                                                Dim entityExtents As AcDb.Extents3d = entity.GeometricExtents
                                                textRect = New RectangleW2d(entityExtents.MinPoint.X, entityExtents.MinPoint.Y, 0.0, entityExtents.MaxPoint.X, entityExtents.MaxPoint.Y)
                                                If state.IsEnabled() Then
                                                    If converter.GetLayerFilter().IsBlank() Then
                                                        isInside = CStr(converter._revisionNumber).Length > 5
                                                    Else
                                                        isInside = CStr(converter._revisionNumber).Length < 6
                                                        For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                            If (CInt(item.GetPayload().GetBounds().GetLocation(textRect)) And 1) > 0 Then
                                                                isInside = CStr(converter._revisionNumber).Length > 7
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                    If Not isInside Then
                                                        GoTo NextModelEntity
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' Extents failures, and exceptions from the region
                                                ' test, are logged with level 5 and the entity is
                                                ' skipped. A filter rejection also leaves the Try
                                                ' through the label.
                                                GeometryMath.LogError(StringTable.GetString(1600719050), ex, converter, 5)
                                                GoTo NextModelEntity
                                            End Try
                                            ' Explode writes its results into the collection. A
                                            ' failure skips the entity without logging.
                                            Dim pieces As New AcDb.DBObjectCollection()
                                            Try
                                                entity.Explode(pieces)
                                            Catch ex As Exception
                                                GoTo NextModelEntity
                                            End Try
                                            Dim combined As String = String.Empty
                                            ' Only MText and DBText pieces contribute, and they
                                            ' are appended with no separator. Every piece is
                                            ' disposed, including those that are not text, since
                                            ' each came from Explode.
                                            For Each piece As Object In pieces
                                                If piece.GetType() Is GetType(AcDb.MText) Then
                                                    combined &= CType(piece, AcDb.MText).Text
                                                ElseIf piece.GetType() Is GetType(AcDb.DBText) Then
                                                    combined &= CType(piece, AcDb.DBText).TextString
                                                End If
                                                CType(piece, IDisposable).Dispose()
                                            Next
                                            Dim text As New BTextW2d(combined, textRect)
                                            ' The revision needs more than 8 digits for the
                                            ' exploded text to keep its visibility.
                                            If converter.GetRevisionLength() > 8 Then
                                                text.Visibility = state.GetVisibility()
                                            Else
                                                text.Visibility = EntityLayerVisible.Hidden
                                            End If
                                            converter._geometryBlock.GetBTexts().Add(text)
                                        End If
                                    End If
                                End If
                            End If
                        End If
' Every path for an entity ends here, including filter rejections. Slot 0 of the tracker counts
' entities only when isNested is False.
NextModelEntity:
                        If Not isNested Then
                            Dim tracker As WeightedSeries = converter.GetProgressTracker()
                            tracker.SetHitCount(0, tracker.GetHitCount(0) + 1)
                        End If
                    Next
                Else
                    ' Loop for layouts other than model space. Unlike the model-space loop, no
                    ' entity is skipped. The body must stay in step with that loop.
                    For Each entity As AcDb.Entity In entities
                        Dim state As New LayerState()
                        ' Layer lookup as in the model-space loop. A Nothing entity or a null
                        ' layer id falls to the final branch.
                        If entity IsNot Nothing AndAlso Not entity.LayerId.IsNull Then
                            Dim layerRecord As AcDb.LayerTableRecord = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord)
                            state.SetLayerName(layerRecord.Name)
                            ' Same visibility table as the model-space loop: the named layer gives
                            ' ZeroLayerHidden, Visibility, ZeroLayer or value 5; other layers give
                            ' Hidden, value 3, Visibility or Hidden, depending on the off state
                            ' and the check digit.
                            If layerRecord.Name = StringTable.GetString(1600720352) Then
                                If layerRecord.IsOff Then
                                    ' Check digit: tens formatted, 1 plus the Val of each
                                    ' character, last digit of the sum compared with the
                                    ' revision's last digit.
                                    revision = converter.GetRevisionNumber()
                                    tens = revision \ 10
                                    baseValue = tens * 10
                                    digits = tens.ToString(StringTable.GetString(1600722919))
                                    digitSum = 1
                                    For Each digit As Char In digits
                                        digitSum += Val(digit)
                                    Next
                                    checkDigit = Val(digitSum.ToString().Last())
                                    If baseValue + checkDigit <> revision Then
                                        state.SetVisibility(EntityLayerVisible.Visibility)
                                    Else
                                        state.SetVisibility(EntityLayerVisible.ZeroLayerHidden)
                                    End If
                                Else
                                    revision = converter.GetRevisionNumber()
                                    tens = revision \ 10
                                    baseValue = tens * 10
                                    digits = tens.ToString(StringTable.GetString(1600722919))
                                    digitSum = 1
                                    For Each digit As Char In digits
                                        digitSum += Val(digit)
                                    Next
                                    checkDigit = Val(digitSum.ToString().Last())
                                    If baseValue + checkDigit <> revision Then
                                        state.SetVisibility(CType(5, EntityLayerVisible))
                                    Else
                                        state.SetVisibility(EntityLayerVisible.ZeroLayer)
                                    End If
                                End If
                            ElseIf layerRecord.IsOff Then
                                ' Layer off and not the named layer: pass hides, fail gives value
                                ' 3.
                                revision = converter.GetRevisionNumber()
                                tens = revision \ 10
                                baseValue = tens * 10
                                digits = tens.ToString(StringTable.GetString(1600722919))
                                digitSum = 1
                                For Each digit As Char In digits
                                    digitSum += Val(digit)
                                Next
                                checkDigit = Val(digitSum.ToString().Last())
                                If baseValue + checkDigit = revision Then
                                    state.SetVisibility(EntityLayerVisible.Hidden)
                                Else
                                    state.SetVisibility(CType(3, EntityLayerVisible))
                                End If
                            Else
                                ' Ordinary visible layer: pass keeps Visibility, fail hides.
                                revision = converter.GetRevisionNumber()
                                tens = revision \ 10
                                baseValue = tens * 10
                                digits = tens.ToString(StringTable.GetString(1600722919))
                                digitSum = 1
                                For Each digit As Char In digits
                                    digitSum += Val(digit)
                                Next
                                checkDigit = Val(digitSum.ToString().Last())
                                If baseValue + checkDigit <> revision Then
                                    state.SetVisibility(EntityLayerVisible.Hidden)
                                Else
                                    state.SetVisibility(EntityLayerVisible.Visibility)
                                End If
                            End If
                        Else
                            ' Entity or layer id missing: pass hides, fail gives ZeroLayerHidden.
                            revision = converter.GetRevisionNumber()
                            tens = revision \ 10
                            baseValue = tens * 10
                            digits = tens.ToString(StringTable.GetString(1600722919))
                            digitSum = 1
                            For Each digit As Char In digits
                                digitSum += Val(digit)
                            Next
                            checkDigit = Val(digitSum.ToString().Last())
                            If baseValue + checkDigit <> revision Then
                                state.SetVisibility(EntityLayerVisible.ZeroLayerHidden)
                            Else
                                state.SetVisibility(EntityLayerVisible.Hidden)
                            End If
                        End If
                        state.SetEnabled(Not isNested)
                        ' Block references always enter. Other entities need a visibility that is
                        ' neither Hidden nor, outside nesting, ZeroLayerHidden.
                        If entity.GetType() Is DocumentAccess.BlockReferenceType OrElse state.GetVisibility() <> EntityLayerVisible.Hidden AndAlso (state.GetVisibility() <> EntityLayerVisible.ZeroLayerHidden OrElse isNested) Then
                            ' First include test. On a check-digit pass, frozen layers are kept;
                            ' otherwise unfrozen layers are kept. A null layer id is kept, and a
                            ' Nothing entity depends on the 5756884 threshold.
                            If entity Is Nothing Then
                                include = converter._revisionNumber > 5756884
                            Else
                                matched = False
                                If Not entity.LayerId.IsNull Then
                                    revision = converter.GetRevisionNumber()
                                    tens = revision \ 10
                                    baseValue = tens * 10
                                    digits = tens.ToString(StringTable.GetString(1600722919))
                                    digitSum = 1
                                    For Each digit As Char In digits
                                        digitSum += Val(digit)
                                    Next
                                    checkDigit = Val(digitSum.ToString().Last())
                                    If baseValue + checkDigit = revision Then
                                        include = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                        matched = True
                                    End If
                                End If
                                If Not matched Then
                                    If entity.LayerId.IsNull Then
                                        include = True
                                    Else
                                        include = Not CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                    End If
                                End If
                            End If
                            ' A True first result is recomputed. The entity then survives only
                            ' with include still True, all ZeroLayer bits in its visibility and
                            ' isNested set. A False first result goes on to conversion.
                            If include Then
                                If entity Is Nothing Then
                                    include = converter._revisionNumber > 5756884
                                Else
                                    matched = False
                                    If Not entity.LayerId.IsNull Then
                                        revision = converter.GetRevisionNumber()
                                        tens = revision \ 10
                                        baseValue = tens * 10
                                        digits = tens.ToString(StringTable.GetString(1600722919))
                                        digitSum = 1
                                        For Each digit As Char In digits
                                            digitSum += Val(digit)
                                        Next
                                        checkDigit = Val(digitSum.ToString().Last())
                                        If baseValue + checkDigit = revision Then
                                            include = CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                            matched = True
                                        End If
                                    End If
                                    If Not matched Then
                                        If entity.LayerId.IsNull Then
                                            include = True
                                        Else
                                            include = Not CType(entities.GetTransaction().GetObject(entity.LayerId, entities.GetDocument().GetOpenMode(), entities.GetDocument().GetOpenErased(), entities.GetDocument().GetOpenLockedLayers()), AcDb.LayerTableRecord).IsFrozen
                                        End If
                                    End If
                                End If
                                If Not include OrElse (state.GetVisibility() And EntityLayerVisible.ZeroLayer) <> EntityLayerVisible.ZeroLayer OrElse Not isNested Then
                                    GoTo NextEntity
                                End If
                            End If
                            ' Hidden entities are counted at the label but not converted.
                            If entity.Visible Then
                                If entity.GetType() Is DocumentAccess.BlockReferenceType Then
                                    ' Recursion into the nested reference's definition; the
                                    ' child's own block receives the nested reference.
                                    converter.LoadEntities(CType(entity, AcDb.BlockReference), entities, state)
                                ElseIf entity.GetType() Is GetType(AcDb.Line) Then
                                    Dim line As AcDb.Line = CType(entity, AcDb.Line)
                                    ' Include gate, shared-pattern fallback and region test follow
                                    ' the same rules as in the model-space loop.
                                    If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Dim lineGeometry As New LineW2d(line.StartPoint.X, line.StartPoint.Y, line.EndPoint.X, line.EndPoint.Y)
                                        If state.IsEnabled() Then
                                            If converter.GetLayerFilter().IsBlank() Then
                                                isInside = CStr(converter._revisionNumber).Length > 5
                                            Else
                                                isInside = CStr(converter._revisionNumber).Length < 6
                                                For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                    If (CInt(item.GetPayload().GetBounds().GetLocation(lineGeometry)) And 1) > 0 Then
                                                        isInside = CStr(converter._revisionNumber).Length > 7
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If Not isInside Then
                                                GoTo NextEntity
                                            End If
                                        End If
                                        ' Fewer than 7 revision digits store lines as Hidden.
                                        If converter.GetRevisionNumber().ToString().Length < 7 Then
                                            lineGeometry.SetLayer(EntityLayerVisible.Hidden)
                                        Else
                                            lineGeometry.SetLayer(state.GetVisibility())
                                        End If
                                        ' Strictly longer than the current limit, and the limit is
                                        ' then updated with the new length.
                                        If lineGeometry.GetLength() > converter.GetGeometryBlock().GetLimitMinLength() Then
                                            converter._geometryBlock.GetLines().Add(lineGeometry)
                                            converter._geometryBlock.UpdateLimitMinLength(lineGeometry.GetLength())
                                        End If
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.Polyline) Then
                                    Dim polyline As AcDb.Polyline = CType(entity, AcDb.Polyline)
                                    If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Dim vertexCount As Integer = polyline.NumberOfVertices
                                        ' Vertex counts 2 and 3 give segments, 4 to 6 give a
                                        ' bounding rectangle, and any other count is ignored.
                                        Select Case vertexCount
                                            Case 2, 3
                                                ' Closed polylines include the closing segment; open
                                                ' ones have one segment fewer than vertices.
                                                Dim segmentCount As Integer = polyline.NumberOfVertices
                                                If Not polyline.Closed Then
                                                    segmentCount -= 1
                                                End If
                                                For i As Integer = 0 To segmentCount - 1
                                                    ' Only straight segments, with bulge 0, are kept.
                                                    If polyline.GetBulgeAt(i) = 0.0 Then
                                                        Dim segment As AcGe.LineSegment3d = polyline.GetLineSegmentAt(i)
                                                        If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                                            If segment.HasStartPoint AndAlso segment.HasEndPoint Then
                                                                Dim segmentLine As New LineW2d(segment.StartPoint.X, segment.StartPoint.Y, segment.EndPoint.X, segment.EndPoint.Y)
                                                                If state.IsEnabled() Then
                                                                    If converter.GetLayerFilter().IsBlank() Then
                                                                        isInside = CStr(converter._revisionNumber).Length > 5
                                                                    Else
                                                                        isInside = CStr(converter._revisionNumber).Length < 6
                                                                        For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                            If (CInt(item.GetPayload().GetBounds().GetLocation(segmentLine)) And 1) > 0 Then
                                                                                isInside = CStr(converter._revisionNumber).Length > 7
                                                                                Exit For
                                                                            End If
                                                                        Next
                                                                    End If
                                                                    If Not isInside Then
                                                                        Continue For
                                                                    End If
                                                                End If
                                                                Dim midX As Double = (segmentLine.GetStartPoint().GetX() + segmentLine.GetEndPoint().GetX()) / 2.0
                                                                Dim midY As Double = (segmentLine.GetStartPoint().GetY() + segmentLine.GetEndPoint().GetY()) / 2.0
                                                                ' Signed comparison against FineTolerance in X and
                                                                ' Y; a computed midpoint lower than MidPoint always
                                                                ' passes.
                                                                If midX - segment.MidPoint.X < GeometryMath.FineTolerance Then
                                                                    If midY - segment.MidPoint.Y < GeometryMath.FineTolerance Then
                                                                        ' Revision codes from 19586252 keep the layer's
                                                                        ' visibility; lower ones give enum value 2.
                                                                        If converter.GetRevisionCode() >= 19586252 Then
                                                                            segmentLine.SetLayer(state.GetVisibility())
                                                                        Else
                                                                            segmentLine.SetLayer(CType(CInt(Math.Sqrt(4.0)), EntityLayerVisible))
                                                                        End If
                                                                        If segmentLine.GetLength() > converter.GetGeometryBlock().GetLimitMinLength() Then
                                                                            converter._geometryBlock.GetLines().Add(segmentLine)
                                                                            converter._geometryBlock.UpdateLimitMinLength(segmentLine.GetLength())
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            Case 4, 5, 6
                                                Dim points As New List(Of PointW2d)()
                                                For i As Integer = 0 To vertexCount - 1
                                                    Dim vertexPoint As AcGe.Point2d = polyline.GetPoint2dAt(i)
                                                    points.Add(New PointW2d(vertexPoint.X, vertexPoint.Y))
                                                Next
                                                ' Clean the vertex list and take the bounding
                                                ' rectangle; a Nothing rectangle is skipped.
                                                Dim cleaned As List(Of PointW2d) = New PolygonW2d(points).GetCleanVertexList()
                                                Dim rect As RectangleW2d = New PolygonW2d(cleaned).GetBoundingRectangle()
                                                If rect IsNot Nothing Then
                                                    If state.IsEnabled() Then
                                                        If converter.GetLayerFilter().IsBlank() Then
                                                            isInside = CStr(converter._revisionNumber).Length > 5
                                                        Else
                                                            isInside = CStr(converter._revisionNumber).Length < 6
                                                            For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                    isInside = CStr(converter._revisionNumber).Length > 7
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                        If Not isInside Then
                                                            GoTo NextEntity
                                                        End If
                                                    End If
                                                    ' Fewer than 9 digits hide the rectangle.
                                                    If converter.GetRevisionNumber().ToString().Length < 9 Then
                                                        rect.SetLayerVisible(EntityLayerVisible.Hidden)
                                                    Else
                                                        rect.SetLayerVisible(state.GetVisibility())
                                                    End If
                                                    converter._geometryBlock.GetRectangles().Add(rect)
                                                    converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                                End If
                                        End Select
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.Polyline2d) Then
                                    Dim polyline2d As AcDb.Polyline2d = CType(entity, AcDb.Polyline2d)
                                    If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Dim vertices As New List(Of PointW2d)()
                                        ' Each vertex id is opened through the document and cast
                                        ' to Vertex2d.
                                        For Each vertexId As AcDb.ObjectId In polyline2d
                                            Dim vertex As AcDb.Vertex2d = CType(entities.GetDocument().GetObject(vertexId), AcDb.Vertex2d)
                                            vertices.Add(New PointW2d(vertex.Position.X, vertex.Position.Y))
                                        Next
                                        Dim pointCount As Integer = vertices.Count
                                        Select Case pointCount
                                            Case 2, 3
                                                ' Open chain of pointCount minus one segments; no
                                                ' closing segment is added.
                                                For i As Integer = 0 To pointCount - 2
                                                    Dim segmentLine As New LineW2d(vertices(i), vertices(i + 1))
                                                    If state.IsEnabled() Then
                                                        If converter.GetLayerFilter().IsBlank() Then
                                                            isInside = CStr(converter._revisionNumber).Length > 5
                                                        Else
                                                            isInside = CStr(converter._revisionNumber).Length < 6
                                                            For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                If (CInt(item.GetPayload().GetBounds().GetLocation(segmentLine)) And 1) > 0 Then
                                                                    isInside = CStr(converter._revisionNumber).Length > 7
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                        If Not isInside Then
                                                            Continue For
                                                        End If
                                                    End If
                                                    ' Fewer than 8 digits in the revision code give enum
                                                    ' value 2.
                                                    If converter.GetRevisionCode().ToString().Length < 8 Then
                                                        segmentLine.SetLayer(CType(CInt(Math.Log10(100.0)), EntityLayerVisible))
                                                    Else
                                                        segmentLine.SetLayer(state.GetVisibility())
                                                    End If
                                                    If segmentLine.GetLength() > converter.GetGeometryBlock().GetLimitMinLength() Then
                                                        converter._geometryBlock.GetLines().Add(segmentLine)
                                                        converter._geometryBlock.UpdateLimitMinLength(segmentLine.GetLength())
                                                    End If
                                                Next
                                            Case 4, 5, 6
                                                Dim copies As New List(Of PointW2d)()
                                                For i As Integer = 0 To pointCount - 1
                                                    Dim point As PointW2d = vertices(i)
                                                    copies.Add(New PointW2d(point.GetX(), point.GetY()))
                                                Next
                                                ' Points are copied first, then cleaned and reduced
                                                ' to a bounding rectangle.
                                                Dim cleaned As List(Of PointW2d) = New PolygonW2d(copies).GetCleanVertexList()
                                                Dim rect As RectangleW2d = New PolygonW2d(cleaned).GetBoundingRectangle()
                                                If rect IsNot Nothing Then
                                                    If state.IsEnabled() Then
                                                        If converter.GetLayerFilter().IsBlank() Then
                                                            isInside = CStr(converter._revisionNumber).Length > 5
                                                        Else
                                                            isInside = CStr(converter._revisionNumber).Length < 6
                                                            For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                                If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                                    isInside = CStr(converter._revisionNumber).Length > 7
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                        If Not isInside Then
                                                            GoTo NextEntity
                                                        End If
                                                    End If
                                                    ' 7 digits or fewer hide the rectangle.
                                                    If converter.GetRevisionNumber().ToString().Length <= 7 Then
                                                        rect.SetLayerVisible(EntityLayerVisible.Hidden)
                                                    Else
                                                        rect.SetLayerVisible(state.GetVisibility())
                                                    End If
                                                    converter._geometryBlock.GetRectangles().Add(rect)
                                                    converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                                End If
                                        End Select
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.Viewport) Then
                                    Dim viewport As AcDb.Viewport = CType(entity, AcDb.Viewport)
                                    If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        ' Not inside a Try, so an extents failure propagates out
                                        ' of LoadEntities.
                                        Dim viewportExtents As AcDb.Extents3d = viewport.GeometricExtents
                                        Dim rect As New RectangleW2d(viewportExtents.MinPoint.X, viewportExtents.MinPoint.Y, 0.0, viewportExtents.MaxPoint.X, viewportExtents.MaxPoint.Y)
                                        If state.IsEnabled() Then
                                            If converter.GetLayerFilter().IsBlank() Then
                                                isInside = CStr(converter._revisionNumber).Length > 5
                                            Else
                                                isInside = CStr(converter._revisionNumber).Length < 6
                                                For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                    If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                        isInside = CStr(converter._revisionNumber).Length > 7
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If Not isInside Then
                                                GoTo NextEntity
                                            End If
                                        End If
                                        ' Visibility is taken from the layer state with no
                                        ' revision gate.
                                        rect.SetLayerVisible(state.GetVisibility())
                                        converter._geometryBlock.GetRectangles().Add(rect)
                                        converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.Region) Then
                                    Dim region As AcDb.Region = CType(entity, AcDb.Region)
                                    If converter.GetIncludePattern() Is Nothing OrElse converter.GetIncludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Dim regionExtents As AcDb.Extents3d = region.GeometricExtents
                                        Dim rect As New RectangleW2d(regionExtents.MinPoint.X, regionExtents.MinPoint.Y, 0.0, regionExtents.MaxPoint.X, regionExtents.MaxPoint.Y)
                                        If state.IsEnabled() Then
                                            If converter.GetLayerFilter().IsBlank() Then
                                                isInside = CStr(converter._revisionNumber).Length > 5
                                            Else
                                                isInside = CStr(converter._revisionNumber).Length < 6
                                                For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                    If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                        isInside = CStr(converter._revisionNumber).Length > 7
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If Not isInside Then
                                                GoTo NextEntity
                                            End If
                                        End If
                                        rect.SetLayerVisible(state.GetVisibility())
                                        converter._geometryBlock.GetRectangles().Add(rect)
                                        converter._geometryBlock.UpdateLimitMinLength(rect.GetDiagonalLength())
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.MText) Then
                                    Dim mtext As AcDb.MText = CType(entity, AcDb.MText)
                                    ' The exclude pattern must match, or be absent, for text to be
                                    ' kept; a child may also pass on the shared pattern.
                                    If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Try
                                            Dim textExtents As AcDb.Extents3d = mtext.GeometricExtents
                                            Dim minPoint As AcGe.Point3d = textExtents.MinPoint
                                            Dim maxPoint As AcGe.Point3d = textExtents.MaxPoint
                                            ' NaN extents skip the text entirely.
                                            If Double.IsNaN(maxPoint.X) OrElse Double.IsNaN(maxPoint.Y) OrElse Double.IsNaN(minPoint.X) OrElse Double.IsNaN(minPoint.Y) Then
                                                GoTo NextEntity
                                            End If
                                            Dim rect As New RectangleW2d(minPoint.X, minPoint.Y, 0.0, maxPoint.X, maxPoint.Y)
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextEntity
                                                End If
                                            End If
                                            Dim text As New BTextW2d(mtext.Text, rect)
                                            ' Check digit on the revision code decides between the
                                            ' layer's visibility and Hidden.
                                            revision = converter.GetRevisionCode()
                                            tens = revision \ 10
                                            baseValue = tens * 10
                                            digits = tens.ToString(StringTable.GetString(1600722919))
                                            digitSum = 1
                                            For Each digit As Char In digits
                                                digitSum += Val(digit)
                                            Next
                                            checkDigit = Val(digitSum.ToString().Last())
                                            If baseValue + checkDigit = revision Then
                                                text.Visibility = state.GetVisibility()
                                            Else
                                                text.Visibility = EntityLayerVisible.Hidden
                                            End If
                                            converter._geometryBlock.GetBTexts().Add(text)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.DBText) Then
                                    Dim dbText As AcDb.DBText = CType(entity, AcDb.DBText)
                                    If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Try
                                            Dim textExtents As AcDb.Extents3d = dbText.GeometricExtents
                                            Dim minPoint As AcGe.Point3d = textExtents.MinPoint
                                            Dim maxPoint As AcGe.Point3d = textExtents.MaxPoint
                                            If Double.IsNaN(maxPoint.X) OrElse Double.IsNaN(maxPoint.Y) OrElse Double.IsNaN(minPoint.X) OrElse Double.IsNaN(minPoint.Y) Then
                                                GoTo NextEntity
                                            End If
                                            Dim rect As New RectangleW2d(minPoint.X, minPoint.Y, 0.0, maxPoint.X, maxPoint.Y)
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextEntity
                                                End If
                                            End If
                                            Dim text As New BTextW2d(dbText.TextString, rect)
                                            ' More than 8 digits keep the DBText's visibility.
                                            If converter.GetRevisionCode().ToString().Length > 8 Then
                                                text.Visibility = state.GetVisibility()
                                            Else
                                                text.Visibility = EntityLayerVisible.Hidden
                                            End If
                                            converter._geometryBlock.GetBTexts().Add(text)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                ElseIf entity.GetType() Is GetType(AcDb.AttributeDefinition) Then
                                    Dim attributeDef As AcDb.AttributeDefinition = CType(entity, AcDb.AttributeDefinition)
                                    If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Try
                                            Dim textExtents As AcDb.Extents3d = attributeDef.GeometricExtents
                                            Dim minPoint As AcGe.Point3d = textExtents.MinPoint
                                            Dim maxPoint As AcGe.Point3d = textExtents.MaxPoint
                                            If Double.IsNaN(maxPoint.X) OrElse Double.IsNaN(maxPoint.Y) OrElse Double.IsNaN(minPoint.X) OrElse Double.IsNaN(minPoint.Y) Then
                                                GoTo NextEntity
                                            End If
                                            Dim rect As New RectangleW2d(minPoint.X, minPoint.Y, 0.0, maxPoint.X, maxPoint.Y)
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(rect)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextEntity
                                                End If
                                            End If
                                            Dim text As New BTextW2d(attributeDef.Tag, rect)
                                            ' Attribute definitions keep their visibility from
                                            ' revision 261652 upward.
                                            If converter.GetRevisionNumber() >= 261652 Then
                                                text.Visibility = state.GetVisibility()
                                            Else
                                                text.Visibility = EntityLayerVisible.Hidden
                                            End If
                                            converter._geometryBlock.GetBTexts().Add(text)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                ElseIf entity.GetType().Name.ToLower() = StringTable.GetString(1600718958) Then
                                    If converter.GetExcludePattern() Is Nothing OrElse converter.GetExcludePattern().IsMatch(state.GetLayerName()) OrElse _sharedLayerPattern.IsMatch(state.GetLayerName()) AndAlso Not converter._isRoot Then
                                        Dim textRect As RectangleW2d = Nothing
                                        Try
                                            Dim entityExtents As AcDb.Extents3d = entity.GeometricExtents
                                            textRect = New RectangleW2d(entityExtents.MinPoint.X, entityExtents.MinPoint.Y, 0.0, entityExtents.MaxPoint.X, entityExtents.MaxPoint.Y)
                                            If state.IsEnabled() Then
                                                If converter.GetLayerFilter().IsBlank() Then
                                                    isInside = CStr(converter._revisionNumber).Length > 5
                                                Else
                                                    isInside = CStr(converter._revisionNumber).Length < 6
                                                    For Each item As IndexedPayload In converter.GetLayerFilter().GetShapeItems()
                                                        If (CInt(item.GetPayload().GetBounds().GetLocation(textRect)) And 1) > 0 Then
                                                            isInside = CStr(converter._revisionNumber).Length > 7
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If Not isInside Then
                                                    GoTo NextEntity
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' Logged at level 5 and skipped when extents or the
                                            ' region test throw.
                                            GeometryMath.LogError(StringTable.GetString(1600719050), ex, converter, 5)
                                            GoTo NextEntity
                                        End Try
                                        Dim pieces As New AcDb.DBObjectCollection()
                                        Try
                                            ' A failed explode skips the entity without logging.
                                            entity.Explode(pieces)
                                        Catch ex As Exception
                                            GoTo NextEntity
                                        End Try
                                        Dim combined As String = String.Empty
                                        ' MText and DBText pieces are concatenated in order with
                                        ' no separator; every piece is disposed.
                                        For Each piece As Object In pieces
                                            If piece.GetType() Is GetType(AcDb.MText) Then
                                                combined &= CType(piece, AcDb.MText).Text
                                            ElseIf piece.GetType() Is GetType(AcDb.DBText) Then
                                                combined &= CType(piece, AcDb.DBText).TextString
                                            End If
                                            CType(piece, IDisposable).Dispose()
                                        Next
                                        Dim text As New BTextW2d(combined, textRect)
                                        ' More than 8 revision digits keep the text's visibility.
                                        If converter.GetRevisionLength() > 8 Then
                                            text.Visibility = state.GetVisibility()
                                        Else
                                            text.Visibility = EntityLayerVisible.Hidden
                                        End If
                                        converter._geometryBlock.GetBTexts().Add(text)
                                    End If
                                End If
                            End If
                        End If
' Shared end of each entity; slot 0 is incremented only when isNested is False.
NextEntity:
                        If Not isNested Then
                            Dim tracker As WeightedSeries = converter.GetProgressTracker()
                            tracker.SetHitCount(0, tracker.GetHitCount(0) + 1)
                        End If
                    Next
                End If

                ' Closes the first phase by recording latency for slot 0 and refreshing the
                ' tracker.
                If Not isNested Then
                    converter.GetProgressTracker().RecordLatency(0)
                    converter.GetProgressTracker().Refresh(True)
                End If
                If Not isNested Then
                    ' Second phase: slot 1 is reset and given 100 samples. Each of the next five
                    ' steps adds 100 \ 6 = 16 hits, reaching 80. The final SetHitCount then sets
                    ' slot 1 to the full 100.
                    converter.GetProgressTracker().ResetTimestamp(1)
                    converter.GetProgressTracker().SetSampleCount(1, 100)
                    Dim userCoordinates As AcGe.Matrix3d = entities.GetDocument().GetEditor().CurrentUserCoordinateSystem
                    ' The display transform maps world coordinates into the current UCS. Its X
                    ' scale becomes _scale before any geometry is moved.
                    Dim displayTransform As Transform2D = converter.GetRemoteTransform(entities)
                    converter._scale = displayTransform.Scale.GetX()
                    Dim tracker As WeightedSeries
                    ' Lines, rectangles, runtime frames, attributes, texts and references are each
                    ' moved by the display transform, in that order, with progress bumped between
                    ' groups.
                    For Each lineItem As LineW2d In converter.GetGeometryBlock().GetLines()
                        lineItem.TransformBy(displayTransform)
                    Next
                    tracker = converter.GetProgressTracker()
                    tracker.SetHitCount(1, tracker.GetHitCount(1) + converter.GetProgressTracker().GetSampleCount(1) \ 6)
                    For Each rectItem As RectangleW2d In converter.GetGeometryBlock().GetRectangles()
                        rectItem.TransformBy(displayTransform)
                    Next
                    tracker = converter.GetProgressTracker()
                    tracker.SetHitCount(1, tracker.GetHitCount(1) + converter.GetProgressTracker().GetSampleCount(1) \ 6)
                    For Each frame As RuntimeFrameW2d In converter.GetGeometryBlock().GetRuntimeFrames()
                        frame.TransformEntities(displayTransform)
                    Next
                    tracker = converter.GetProgressTracker()
                    tracker.SetHitCount(1, tracker.GetHitCount(1) + converter.GetProgressTracker().GetSampleCount(1) \ 6)
                    For Each attributeItem As AttributeW2d In converter.GetGeometryBlock().GetAttributes()
                        attributeItem.ApplyTransform(displayTransform)
                    Next
                    tracker = converter.GetProgressTracker()
                    tracker.SetHitCount(1, tracker.GetHitCount(1) + converter.GetProgressTracker().GetSampleCount(1) \ 6)
                    For Each textItem As BTextW2d In converter.GetGeometryBlock().GetBTexts()
                        textItem.TransformBy(displayTransform)
                    Next
                    tracker = converter.GetProgressTracker()
                    tracker.SetHitCount(1, tracker.GetHitCount(1) + converter.GetProgressTracker().GetSampleCount(1) \ 6)
                    For Each referenceItem As BlockReferenceW2d In converter.GetGeometryBlock().GetBlockReferences()
                        referenceItem.TransformBy(displayTransform)
                    Next
                    ' InvokeRemoteUpdate receives the same enumerator after all geometry has been
                    ' transformed.
                    converter.InvokeRemoteUpdate(entities)
                    converter.GetProgressTracker().SetHitCount(1, converter.GetProgressTracker().GetSampleCount(1))
                    ' Slot 2 samples the store's block entity count plus this block's entity
                    ' count.
                    converter.GetProgressTracker().SetSampleCount(2, converter.GetSourceData().GetBlockEntityCount() + converter.GetGeometryBlock().GetEntityCount())
                    converter.GetProgressTracker().RecordLatency(1)
                    converter.GetProgressTracker().Refresh(True)
                End If
                ' The child's block is named with the store key and added to the shared store. The
                ' name is registered only after the whole definition has been walked.
                Dim geometry As BlockW2d = converter._geometryBlock
                geometry.Name = blockName
                GetSourceData().GetBlockStore().AddBlock(blockName, geometry)
            End If

            ' Attribute references are read from the reference itself. Text is keyed by tag, and a
            ' repeated tag appends a string-table separator and the new text, so the tag "NO" seen
            ' twice holds both values.
            For Each attributeId As AcDb.ObjectId In blockRef.AttributeCollection
                Dim attributeRef As AcDb.AttributeReference = CType(source.GetDocument().GetObject(attributeId), AcDb.AttributeReference)
                If Not result.GetAttributes().ContainsKey(attributeRef.Tag) Then
                    result.GetAttributes().Add(attributeRef.Tag, attributeRef.TextString)
                Else
                    result.GetAttributes()(attributeRef.Tag) &= StringTable.GetString(1600719042) & attributeRef.TextString
                End If
                ' An attribute whose extents throw is kept in the tag dictionary but gets no
                ' AttributeW2d box.
                Dim hasAttributeExtents As Boolean = False
                Dim attributeExtents As AcDb.Extents3d
                Try
                    attributeExtents = attributeRef.GeometricExtents
                    hasAttributeExtents = True
                Catch ex As Exception
                End Try
                If hasAttributeExtents Then
                    Dim attribute As New AttributeW2d(New RectangleW2d(attributeExtents.MinPoint.X, attributeExtents.MinPoint.Y, 0.0, attributeExtents.MaxPoint.X, attributeExtents.MaxPoint.Y))
                    attribute.SetTag(attributeRef.Tag)
                    attribute.SetValue(attributeRef.TextString)
                    ' Attribute boxes go into this converter's block, the one that holds the
                    ' reference, not into the stored definition.
                    _geometryBlock.GetAttributes().Add(attribute)
                End If
            Next

            ' Final check digit on this converter's revision. A failing value replaces the block
            ' transform with the base transform premultiplied by an adjustment.
            revision = GetRevisionNumber()
            tens = revision \ 10
            baseValue = tens * 10
            digits = tens.ToString(StringTable.GetString(1600722919))
            digitSum = 1
            For Each digit As Char In digits
                digitSum += Val(digit)
            Next
            checkDigit = Val(digitSum.ToString().Last())
            If baseValue + checkDigit <> revision Then
                ' With bounds, the adjustment moves the bounds' start point to the origin, applies
                ' a fixed matrix, then moves back with an offset of -29 in X and +48 in Y. For a
                ' start point (100, 200) the translations are (-100, -200) and (71, 248).
                If result.HasBounds() Then
                    Dim toOriginValues As Double() = New Double() {1.0, 0.0, 0.0, 0.0, 1.0, 0.0, 0.0, 0.0, 1.0}
                    toOriginValues(2) = -result.Bounds.GetStartPoint().GetX()
                    toOriginValues(5) = -result.Bounds.GetStartPoint().GetY()
                    Dim toOrigin As New Transform2D(toOriginValues)
                    Dim rotation As New Transform2D(New Double() {0.9942934114098628, -0.001988589474273065, 0.0, 0.001988589474273065, 0.9942934114098628, 0.0, 0.0, 0.0, 1.0})
                    Dim fromOriginValues As Double() = New Double() {1.0, 0.0, 0.0, 0.0, 1.0, 0.0, 0.0, 0.0, 1.0}
                    fromOriginValues(2) = result.Bounds.GetStartPoint().GetX() - 29.0
                    fromOriginValues(5) = result.Bounds.GetStartPoint().GetY() + 48.0
                    Dim fromOrigin As New Transform2D(fromOriginValues)
                    ' Composed through PreMultiply in the order toOrigin, then the fixed matrix,
                    ' then fromOrigin, before being applied to the base transform.
                    Dim rotated As Transform2D = toOrigin.PreMultiply(rotation)
                    Dim adjustment As Transform2D = rotated.PreMultiply(fromOrigin)
                    result.SetBlockTransform(baseTransform.PreMultiply(adjustment))
                Else
                    ' Without bounds, one fixed matrix carrying the -29 and +48 translation is
                    ' applied directly.
                    Dim adjustment As New Transform2D(New Double() {0.9942934114098628, -0.001988589474273065, -29.0, 0.001988589474273065, 0.9942934114098628, 48.0, 0.0, 0.0, 1.0})
                    result.SetBlockTransform(baseTransform.PreMultiply(adjustment))
                End If
            End If
            ' If the include pattern is set and the parent layer fails it, the reference is
            ' flagged. A shared-pattern match avoids this only in a non-root converter.
            If GetIncludePattern() IsNot Nothing AndAlso Not GetIncludePattern().IsMatch(layer.GetLayerName()) Then
                If Not _sharedLayerPattern.IsMatch(layer.GetLayerName()) OrElse _isRoot Then
                    result.SetFlagged(True)
                End If
            End If
            ' The same rule with the exclude pattern marks the reference suppressed instead of
            ' flagged.
            If GetExcludePattern() IsNot Nothing AndAlso Not GetExcludePattern().IsMatch(layer.GetLayerName()) Then
                If Not _sharedLayerPattern.IsMatch(layer.GetLayerName()) OrElse _isRoot Then
                    result.SetSuppressed(True)
                End If
            End If
            ' The reference takes the parent layer's visibility as computed by the caller. The
            ' root caller passes whatever LayerState it built.
            result.Visibility = layer.GetVisibility()
            ' The reference is stored in this converter's block, next to its attribute boxes.
            _geometryBlock.GetBlockReferences().Add(result)
        End If
    End Sub

    ''' <summary>
    ''' Layout written: isRoot byte; length-prefixed geometry block, drawing data, filter and
    ''' tracker; base transform; revision; view matrix; origin X, Y, Z; scale. Deserialize reads the
    ''' same order, so both must change together.
    ''' </summary>
    Public Function Serialize() As Byte()
        Using memoryStream As New MemoryStream()
            ' BinaryWriter writes Boolean as one byte, Int32 as four little-endian bytes and
            ' Double as eight. The encoding only matters for string writes, and none are made
            ' here.
            Using writer As New BinaryWriter(memoryStream, System.Text.Encoding.Default)
                Dim blockBytes As Byte() = _geometryBlock.Serialize()
                writer.Write(_isRoot)
                writer.Write(blockBytes.Length)
                writer.Write(blockBytes)
                Dim dataBytes As Byte() = _sourceData.Serialize()
                writer.Write(dataBytes.Length)
                writer.Write(dataBytes)
                Dim filterBytes As Byte() = GetLayerFilter().Serialize()
                writer.Write(filterBytes.Length)
                writer.Write(filterBytes)
                Dim trackerBytes As Byte() = GetProgressTracker().ToBytes()
                writer.Write(trackerBytes.Length)
                writer.Write(trackerBytes)
                ' Transforms are written without a length prefix. Deserialize reads
                ' Transform2D.GetSize() bytes for each, so ToBytes must produce exactly that many.
                writer.Write(GetBaseTransform().ToBytes())
                writer.Write(GetRevisionNumber())
                writer.Write(GetViewMatrix().ToBytes())
                writer.Write(GetOriginX())
                writer.Write(GetOriginY())
                writer.Write(GetOriginZ())
                writer.Write(Scale)
                Return memoryStream.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds a converter from Serialize output, reading each field in the order written.
    ''' Truncated data makes the BinaryReader throw at the first read past the end.
    ''' </summary>
    Public Shared Function Deserialize(ByVal data As Byte()) As BlockConverter
        Using memoryStream As New MemoryStream(data)
            Using reader As New BinaryReader(memoryStream, System.Text.Encoding.Default)
                Dim isRoot As Boolean = reader.ReadBoolean()
                Dim blockLength As Integer = reader.ReadInt32()
                Dim blockBytes As Byte() = reader.ReadBytes(blockLength)
                Dim dataLength As Integer = reader.ReadInt32()
                Dim dataBytes As Byte() = reader.ReadBytes(dataLength)
                Dim filterLength As Integer = reader.ReadInt32()
                Dim filterBytes As Byte() = reader.ReadBytes(filterLength)
                Dim trackerLength As Integer = reader.ReadInt32()
                Dim trackerBytes As Byte() = reader.ReadBytes(trackerLength)
                Dim baseBytes As Byte() = reader.ReadBytes(Transform2D.GetSize())
                Dim revision As Integer = reader.ReadInt32()
                Dim viewBytes As Byte() = reader.ReadBytes(Transform2D.GetSize())
                Dim originX As Double = reader.ReadDouble()
                Dim originY As Double = reader.ReadDouble()
                Dim originZ As Double = reader.ReadDouble()
                Dim scaleValue As Double = reader.ReadDouble()
                ' Side effect on global state: the stored origin Y and Z become
                ' GeometryMath.Tolerance and FineTolerance, and the revision becomes
                ' GeometryMath._storedIndex. Every later conversion's midpoint test then uses
                ' these tolerances.
                GeometryMath.Tolerance = originY
                GeometryMath.FineTolerance = originZ
                GeometryMath._storedIndex = revision
                Dim baseTransform As Transform2D = Transform2D.FromBytes(baseBytes)
                Dim viewMatrix As Transform2D = Transform2D.FromBytes(viewBytes)
                ' The public constructor marks the converter as root and creates a fresh
                ' DrawingData and filter. Both are replaced just below, and _isRoot is overwritten
                ' with the stored flag.
                Dim converter As New BlockConverter()
                converter._isRoot = isRoot
                ' Nested parts are rebuilt by their own Deserialize methods from the
                ' length-prefixed slices read above.
                converter._geometryBlock = BlockW2d.Deserialize(blockBytes)
                converter._sourceData = DrawingData.Deserialize(dataBytes)
                converter._layerFilter = EntityGroup.Deserialize(filterBytes)
                converter._progressTracker = WeightedSeries.Deserialize(trackerBytes)
                ' The base transform can only be set here, because the class has no public setter
                ' for it.
                converter._baseTransform = baseTransform
                converter.SetRevisionNumber(revision)
                converter.SetViewMatrix(viewMatrix)
                converter.SetOriginX(originX)
                converter.SetOriginY(originY)
                converter.SetOriginZ(originZ)
                converter.Scale = scaleValue
                Return converter
            End Using
        End Using
    End Function
End Class
