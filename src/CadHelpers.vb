' Wraps AutoCAD .NET calls for the active drawing: command-line messages, picking a rectangle or
' an entity, opening or switching drawings, erasing objects, refreshing the view, closing the
' drawing and switching layouts. The shared methods read MdiActiveDocument when they are called,
' so they act on whichever drawing is active at that moment. The picking and erasing methods hold
' a document lock around their prompts and database work. Failures in SwitchDocument, EraseObjects
' and CloseActiveDocument are logged through the AppState logger rather than thrown. The nested
' StyleSetup and LayoutSwitcher take their inputs in public fields, which must be filled before
' their one method is called.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' 与AutoCad内核操作相关的方法分装类
''' </summary>
Friend NotInheritable Class CadHelpers

#Region "命令行消息"

    ''' <summary>
    ''' 在命令行输出消息
    ''' </summary>
    ''' <param name="message"></param>
    Friend Shared Sub ShowMessage(ByVal message As String)
        ' The StringTable suffix is added only when message does not already end with it, so
        ' passing an already-terminated message does not double it; a Nothing message throws from
        ' EndsWith.
        If message.EndsWith(StringTable.GetString(1600720051)) Then
            Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(message)
        Else
            Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(message & StringTable.GetString(1600720051))
        End If
    End Sub

#End Region

#Region "文本操作"

    ''' <summary>
    ''' Context must be set before the call. Font names come from the shared AppState font set, and
    ''' the return value is whatever IsEmpty reports.
    ''' </summary>
    Friend NotInheritable Class StyleSetup
        ''' <summary>
        ''' Only ApplyFontStyle reads this field, so a missing Context fails when that method runs,
        ''' not when the object is built.
        ''' </summary>
        Public Context As DocumentAccess
        Friend Function ApplyFontStyle() As Boolean
            Dim textStyles As TextStyleEnumerator2 = Context.GetTextStyleTable()
            ' A new FontSettings2 is built on every call, so no values carry over from an earlier
            ' call.
            Dim settings As FontSettings2 = New FontSettings2()
            With settings
                .WindowsFont = PlotPresentation.AppState.Analyzer.FontSet.WindowsFont
                .SetBigFont(PlotPresentation.AppState.Analyzer.FontSet.BigFont)
                .FileName = PlotPresentation.AppState.Analyzer.FontSet.SHXFont
            End With

            Return TextStyleFontUpdater.UpdateTextStyleFont(textStyles, settings).IsEmpty()
        End Function
    End Class
#End Region

    ''' <summary>
    ''' 获得一对点坐标
    ''' </summary>
    ''' <returns>返回点坐标</returns>
    Friend Shared Function PickRectangle() As Extents3d
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument

        ' The lock spans both prompts and the point normalisation, so the document cannot change
        ' between the first point and the corner.
        Using doc.LockDocument

            Dim pointOptions As New PromptPointOptions(StringTable.GetString(1600721927))
            ' An empty Enter is not accepted as an answer to the first prompt.
            pointOptions.AllowNone = False

            Dim result As PromptPointResult = doc.Editor.GetPoint(pointOptions)
            Dim extent3d As New Extents3d

            ' Cancelling either prompt returns the default-constructed Extents3d instead of
            ' throwing.
            If result.Status <> PromptStatus.OK Then Return extent3d

            Dim startPoint As Point3d = result.Value
            ' The corner prompt is based on startPoint, so the rubber-band rectangle is drawn from
            ' the first pick.
            Dim cornerOptions As New PromptCornerOptions(StringTable.GetString(1600721952), startPoint)
            result = doc.Editor.GetCorner(cornerOptions)

            If result.Status = PromptStatus.OK Then
                Dim endPoint As Point3d = result.Value
                ' The corners are ordered per axis whichever way the user dragged, and Z is forced
                ' to 0; start (10,5,3) with corner (2,8,0) gives min (2,5,0) and max (10,8,0).
                Dim minPoint As New Point3d(Math.Min(startPoint.X, endPoint.X), Math.Min(startPoint.Y, endPoint.Y), 0)
                Dim maxPoint As New Point3d(Math.Max(startPoint.X, endPoint.X), Math.Max(startPoint.Y, endPoint.Y), 0)
                extent3d = New Extents3d(minPoint, maxPoint)
            End If

            Return extent3d
        End Using
    End Function

    ''' <summary>
    ''' 选择图元并返回其图层名称或图块名称
    ''' </summary>
    ''' <returns>返回图层名称或图块名称</returns>
    Friend Shared Function PickEntityName(ByRef isEntityLayer As Boolean, ByRef pickedPoint As Point3d) As String
        Dim result As PromptEntityResult
        ' The ByRef outputs are reset first, so a cancelled pick returns False, the origin point
        ' and an empty string.
        isEntityLayer = False
        pickedPoint = New Point3d
        Dim layerName As String = String.Empty
        Dim tr As Transaction
        Dim obj As DBObject
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument

        Using doc.LockDocument


            result = doc.Editor.GetEntity(StringTable.GetString(1600721977))
            If result.Status = PromptStatus.OK Then
                Dim entityId As ObjectId = result.ObjectId
                ' pickedPoint is set before the type test, so it is returned even when the name
                ' ends up empty.
                pickedPoint = result.PickedPoint

                tr = doc.Database.TransactionManager.StartTransaction()
                Using tr
                    ' False means erased objects are not opened.
                    obj = tr.GetObject(entityId, OpenMode.ForRead, False)

                    '这里要区分图块和直线的不同的区别。

                    Dim blockRef As BlockReference
                    Dim ent As Entity

                    ' The exact type match means that only BlockReference itself takes this
                    ' branch; subclasses of BlockReference fall through to the Entity branch and
                    ' return their layer.
                    If obj.[GetType]() = GetType(BlockReference) Then
                        blockRef = DirectCast(obj, BlockReference)
                        ' This returns the name of the referenced block definition, not a layer,
                        ' and isEntityLayer stays False to mark that case.
                        layerName = DirectCast(tr.GetObject(blockRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
                    ElseIf TypeOf obj Is Entity Then
                        ent = DirectCast(obj, Entity)
                        isEntityLayer = True
                        layerName = ent.Layer
                    Else
                        ' The transaction is never committed; it only reads, so the abort on
                        ' disposal loses nothing.
                        Return String.Empty
                    End If
                End Using
            End If

            Return layerName
        End Using
    End Function

    ''' <summary>
    ''' 指定要打开的文件名称
    ''' </summary>
    ''' <param name="fileName">文件名称</param>
    ''' <param name="switchToIt">是否需要打开的文件窗体切换到前台显示</param>
    ''' <returns>是否指定文件名称成功或切换窗体成功</returns>
    Friend Shared Function SwitchDocument(ByVal fileName As String, ByVal switchToIt As Boolean) As Boolean
        Try
            Dim dm As DocumentCollection = Core.Application.DocumentManager


            ' With no active document, the null-propagated comparison yields Nothing, which If
            ' treats as False, so the search goes on.
            If dm.MdiActiveDocument?.[Name] = fileName Then
                Return False
            End If

            For Each doc As Document In dm
                If doc.Name = fileName Then
                    ' An open but inactive match is made active and still returns False. True
                    ' comes only from a new dm.Open, so the result means "a file was opened".
                    dm.MdiActiveDocument = doc

                    Return False
                End If
            Next


            ' When switchToIt is set, the main plug-in window is hidden and the dispatcher is
            ' flushed before Open. The window is shown again afterwards, also when Open fails.
            Core.Application.MainWindow.WindowState = Autodesk.AutoCAD.Windows.Window.State.Maximized
            If switchToIt Then
                WindowManager.HideWindow(Of CALVOVEL.CAD.Windows.WindowMain)()
                WindowManager.FlushDispatcher()
            End If
            Try
                ' False opens the drawing for writing, not read-only.
                dm.Open(fileName, False)
            Finally
                If switchToIt Then
                    WindowManager.ShowWindow(Of CALVOVEL.CAD.Windows.WindowMain)()
                    WindowManager.FlushDispatcher()
                End If
            End Try
            Return True
        Catch ex As Exception
            ' Any exception, including a failed Open, is logged together with fileName and yields
            ' False, the same value as the already-open paths.
            PlotPresentation.AppState.GetLogger().Error(StringTable.GetString(1600722128) & fileName & StringTable.GetString(1600720336) & ex.Message, 0)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' 擦除指定ID的图元
    ''' </summary>
    ''' <param name="ids">指定的图元ID集合</param>
    Friend Shared Sub EraseObjects(ByVal ids As ObjectId())
        ' A Nothing or empty array returns before the active document is touched.
        If ids Is Nothing OrElse ids.Length = 0 Then
            Return
        End If
        Try
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Using doc.LockDocument

                For i As Integer = 0 To ids.Length - 1
                    Dim id As ObjectId = ids(i)
                    ' Null ids are skipped and never opened.
                    If id = ObjectId.Null Then
                        Continue For
                    End If
                    Try

                        ' Each id gets its own transaction and commit, so a failure on one id is
                        ' logged and does not undo the erasures already done.
                        Dim tr = doc.Database.TransactionManager.StartTransaction()
                        Using tr
                            ' With openErased False, an id that is already erased throws here and
                            ' ends up in the per-id log entry.
                            Dim ent As DBObject = tr.GetObject(id, OpenMode.ForWrite, False)
                            ent.Erase()
                            tr.Commit()
                        End Using
                    Catch ex As Exception
                        PlotPresentation.AppState.GetLogger().Error(String.Concat(StringTable.GetString(1600722143), id), ex, 0)
                    End Try
                Next
            End Using
        Catch ex As Exception
            ' This outer handler catches failures outside the per-id handler, such as a missing
            ' active document when the lock is taken.
            PlotPresentation.AppState.GetLogger().Error(StringTable.GetString(1600722164), ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' The null-conditional makes this method, like RegenDrawing, do nothing when no drawing is
    ''' active.
    ''' </summary>
    Friend Shared Sub UpdateScreen()
        Core.Application.DocumentManager.MdiActiveDocument?.Editor.UpdateScreen()
    End Sub

    Friend Shared Sub RegenDrawing()
        Core.Application.DocumentManager.MdiActiveDocument?.Editor.Regen()
    End Sub

    Friend Shared Sub CloseActiveDocument()
        Try

            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            ' CloseAndDiscard drops unsaved changes; with no active document the resulting
            ' NullReferenceException is caught and logged.
            doc.CloseAndDiscard()
        Catch ex As Exception
            PlotPresentation.AppState.GetLogger().Error(StringTable.GetString(1600722055), ex, 0)
        End Try
    End Sub

#Region "布局视口"

    Friend NotInheritable Class LayoutSwitcher
        Public LayoutName As String
        Public ActiveDocument As Document
        Friend Sub SwitchToLayout()
            ' One StringTable name sets the system variable to 1 and returns without touching
            ' layouts; any other name sets it to 0, makes that layout current and switches to
            ' paper space.
            If LayoutName = StringTable.GetString(1600722028) Then
                Core.Application.SetSystemVariable(StringTable.GetString(1600722040), 1)

                Return
            End If
            Core.Application.SetSystemVariable(StringTable.GetString(1600722040), 0)

            ' LayoutManager.Current works on the current document whatever ActiveDocument holds;
            ' only the paper-space switch uses that field.
            LayoutManager.Current.CurrentLayout = LayoutName
            ActiveDocument.Editor.SwitchToPaperSpace()
        End Sub
    End Class

#End Region

End Class
