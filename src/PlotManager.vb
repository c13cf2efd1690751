' Runs a batch plot over a list of drawings on a background thread and reports progress, session
' context and completion through three public delegate fields. SendDwgInfos starts RunPlot, which
' makes sure a companion server is connected and fetches a session from it. For each drawing not
' yet plotted, RunPlot opens it, can apply fonts and layer visibility, scans the chosen spaces for
' shapes, fits the view, can wait for the user to confirm, and then plots every frame. Each CAD
' step is a small nested worker whose fields are filled before its method is sent to the UI thread
' and read back afterwards. Plot output is encoded into section buffers and sent with each frame
' to the server. One shared cancel flag stops both the drawing loop and the per-frame loop, and it
' is also raised when the batch ends.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.PlottingServices
Imports CyvoVel.Geometry
Imports CALVOVEL.CAD.Persistence
Imports CALVOVEL.CAD.Plot
Imports CALVOVEL.CAD.Windows
Imports CALVOVEL.Common.Contracts.CAD
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports ContractConstants = CALVOVEL.Common.Contracts.Constants

''' <summary>
''' Drives one batch at a time. SendDwgInfos registers the instance as the one GetInstance returns,
''' so starting another batch replaces it.
''' </summary>
Friend NotInheritable Class PlotManager

    ''' <summary>
    ''' Index into _dwgInfos of the drawing being processed. The nested workers read it directly for
    ''' progress text, and it also advances past drawings that are already plotted.
    ''' </summary>
    Private _currentIndex As Integer

    ''' <summary>
    ''' Set by SendDwgInfos. RunPlot and the nested workers read it for the total count, and they
    ''' change its entries in place: status, frame lists and plot buffers.
    ''' </summary>
    Private _dwgInfos As List(Of DwgInfo)

    Private _plotThread As Threading.Thread

    ''' <summary>
    ''' Serves both as a user cancel request and as a batch-ended marker. RunPlot and PlotFrames
    ''' check it before each drawing or frame, and RunPlot, StartPlot and a failing frame set it to
    ''' True.
    ''' </summary>
    Private _cancelRequested As Boolean

    Private Shared _instance As PlotManager

    ''' <summary>
    ''' These are public delegate fields rather than events. Callers assign handlers directly and
    ''' the code invokes them with ?.Invoke or through a local copy, so a Nothing field just means
    ''' no notification. Finished is invoked at the end of RunPlot on the worker thread.
    ''' </summary>
    Public Finished As EventHandler(Of FailureEventArgs)
    Public ProgressChanged As EventHandler(Of PlotProgressEventArgs)
    Public DataReceived As EventHandler(Of ContextEventArgs)

    ''' <summary>
    ''' ObjectIds of the marker polylines drawn over plotted frames. PlotFrames appends to it for
    ''' each frame, then erases all of them and clears the list once its frame loop ends.
    ''' </summary>
    Private ReadOnly _markerIds As New List(Of ObjectId)()

    Public Sub New()
    End Sub

    Public Sub SetCancelRequested(value As Boolean)
        _cancelRequested = value
    End Sub

    Public Function IsCancelRequested() As Boolean
        Return _cancelRequested
    End Function

    Private Shared Sub SetInstance(manager As PlotManager)
        _instance = manager
    End Sub

    ''' <summary>
    ''' Returns Nothing until the first SendDwgInfos call has registered an instance.
    ''' </summary>
    Public Shared Function GetInstance() As PlotManager
        Return _instance
    End Function

    ''' <summary>
    ''' The cancel flag must be cleared before the thread starts. Every batch ends by setting it, so
    ''' a stale True would make RunPlot's loop exit at once. The thread is a background thread, so
    ''' it does not keep the process alive.
    ''' </summary>
    Public Sub SendDwgInfos(dwgInfos As List(Of DwgInfo))
        _dwgInfos = dwgInfos
        SetCancelRequested(False)
        SetInstance(Me)
        _plotThread = New Threading.Thread(AddressOf RunPlot) With {.IsBackground = True}
        _plotThread.Start()
    End Sub

    ''' <summary>
    ''' Sets the cancel flag, which stops RunPlot and PlotFrames at their next loop check. It then
    ''' sends PlotStarting on a thread-pool thread so the caller is not held up by the 15000 ms
    ''' send.
    ''' </summary>
    Public Sub StartPlot()
        SetCancelRequested(True)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf StartSpooler)
    End Sub

    ''' <summary>
    ''' Worker-thread body. result starts with cancelled set to True and is overwritten both on
    ''' normal completion and on any exception. Finished receives it only after the cancel flag has
    ''' been raised.
    ''' </summary>
    Private Sub RunPlot()
        Dim serverReady As Boolean
        WindowManager.PumpMessages(200)
        Dim result As New FailureEventArgs()
        result.SetCancelled(True)
        Try
            serverReady = False
            Dim createdNew As Boolean
            ' Creating the named mutex shows whether the name already existed. When createdNew is
            ' True the server is treated as not running: the mutex is released at once and the
            ' executable, whose path comes from the registry, is launched with a hidden window.
            Dim serverMutex As New Threading.Mutex(False, StringTable.GetString(1600724383), createdNew)
            If createdNew Then
                serverMutex.Dispose()
                Dim serverPath As String = ZTUtils.GetRegistryValue(StringTable.GetString(1600724402))
                If ValueChecks.IsEmpty(serverPath) Then
                    Throw New FileMissingException(StringTable.GetString(1600723520))
                End If
                ProgressChanged?.Invoke(Me, New PlotProgressEventArgs(StringTable.GetString(1600724169), StringTable.GetString(1600723465), _currentIndex))
                Process.Start(New ProcessStartInfo() With {.FileName = serverPath, .Arguments = String.Empty, .WindowStyle = ProcessWindowStyle.Hidden})
                ' Worst-case wait is a fixed 3000 ms sleep, then IsConnected polled every 500 ms
                ' while at most 3000 ms have passed by TickCount. That gives seven polls at 0, 500
                ' … 3000 ms, so roughly 6.5 s in total before giving up.
                Threading.Thread.Sleep(3000)
                Dim startTick As Integer = Environment.TickCount
                While Environment.TickCount - startTick <= 3000
                    serverReady = PlotPresentation.AppState.Settings.IsConnected()
                    If serverReady Then
                        Exit While
                    End If
                    Threading.Thread.Sleep(500)
                End While
            Else
                serverMutex.Dispose()
                ' When the name already existed the server is assumed to be started, and it is
                ' checked only once with no waiting.
                serverReady = PlotPresentation.AppState.Settings.IsConnected()
            End If
            ' Both branches meet here. Without a connection the whole batch fails through the
            ' catch below, before any drawing is touched.
            If Not serverReady Then
                Throw New FileMissingException(StringTable.GetString(1600723496))
            End If

            ' The geometry library is pointed at the server connection before any scan runs.
            ' JobRunner later casts GetGeometryBackend to ExchangeClient, and that cast depends on
            ' this assignment.
            GeometryMath.SetLogger(New DiagnosticLogger())
            GeometryMath.SetGeometryBackend(New ExchangeClient(PlotPresentation.AppState.Settings.GetLoader()))

            Dim request As New SessionState()
            ' Session request with a 15000 ms timeout. The returned session reaches DataReceived
            ' subscribers inside a ContextEventArgs, and the handler is copied to a local so it
            ' cannot turn to Nothing between the check and the call.
            Dim session As SessionState = PlotPresentation.AppState.Settings.Send(Of SessionState)(request, MessageKind.SessionRequest, 15000)
            Newtonsoft.Json.JsonConvert.SerializeObject(session)
            Dim contextHandler As EventHandler(Of ContextEventArgs) = DataReceived
            If contextHandler IsNot Nothing Then
                Dim contextArgs As New ContextEventArgs()
                contextArgs.SetContext(session)
                contextHandler.Invoke(Me, contextArgs)
            End If

            ' Drawings already marked IsPlotted are skipped but still advance _currentIndex. The
            ' cancel flag is read once per drawing here and again just before plotting, so a
            ' cancel raised during a drawing takes effect at its plotting step or at the next
            ' drawing.
            _currentIndex = 0
            While _currentIndex < _dwgInfos.Count AndAlso Not IsCancelRequested()
                Dim dwg As DwgInfo = _dwgInfos(_currentIndex)
                If Not dwg.IsPlotted Then
                    Dim opener As New DrawingOpener()
                    opener.Owner = Me
                    opener.Dwg = dwg
                    ' Both frame lists are cleared before opening, so results from an earlier run
                    ' of the same DwgInfo do not mix with this scan. LayoutScanner refills
                    ' FrameAnalyzeRuntimeInfos.
                    opener.Dwg.FrameInfos.Clear()
                    opener.Dwg.FrameAnalyzeRuntimeInfos.Clear()
                    opener.FileOpened = False
                    ' The workers exchange data only through their public fields. Their results
                    ' are read straight after InvokeOnUiThread returns, so the checks that follow
                    ' rely on the method having finished by then.
                    WindowManager.InvokeOnUiThread(New Action(AddressOf opener.OpenDrawing))
                    opener.Dwg.Status = StringTable.GetString(1600723697)
                    ProgressChanged?.Invoke(Me, New PlotProgressEventArgs(StringTable.GetString(1600724169), String.Format(StringTable.GetString(1600723584), _currentIndex, _dwgInfos.Count), _currentIndex))

                    ' A font failure ends the whole batch, not just this drawing: the exception
                    ' leaves the loop and goes to the catch.
                    If PlotPresentation.AppState.Analyzer.FontSet.Enable Then
                        Dim checker As New FontChecker()
                        checker.FontsValid = False
                        WindowManager.InvokeOnUiThread(New Action(AddressOf checker.CheckFonts))
                        If Not checker.FontsValid Then
                            opener.Dwg.Status = StringTable.GetString(1600723615)
                            ProgressChanged?.Invoke(Me, New PlotProgressEventArgs(_currentIndex))
                            Throw New FileMissingException(StringTable.GetString(1600723634))
                        End If
                    End If

                    ' Layer options are combined as flags. For example, OpenFreezeLayer plus
                    ' OpenUnPlotLayer gives ThawFrozen Or EnablePlot, and with all three off the
                    ' applier still runs with LayerOptions.None.
                    If PlotPresentation.AppState.Analyzer.LayerPrintSet.Enable Then
                        Dim applier As New LayerPrintApplier()
                        applier.LayerFlags = LayerOptions.None
                        If PlotPresentation.AppState.Analyzer.LayerPrintSet.OpenFreezeLayer Then
                            applier.LayerFlags = applier.LayerFlags Or LayerOptions.ThawFrozen
                        End If
                        If PlotPresentation.AppState.Analyzer.LayerPrintSet.OpenHiddenLayer Then
                            applier.LayerFlags = applier.LayerFlags Or LayerOptions.ShowHidden
                        End If
                        If PlotPresentation.AppState.Analyzer.LayerPrintSet.OpenUnPlotLayer Then
                            applier.LayerFlags = applier.LayerFlags Or LayerOptions.EnablePlot
                        End If
                        WindowManager.InvokeOnUiThread(New Action(AddressOf applier.ApplyLayerFlags))
                    End If

                    Dim scanner As New LayoutScanner() With {.Owner = Me, .Dwg = opener.Dwg}
                    WindowManager.InvokeOnUiThread(New Action(AddressOf scanner.ScanLayouts))
                    ' A scan failure is rethrown on this thread so it aborts the batch through the
                    ' catch below.
                    If scanner.Error IsNot Nothing Then Throw scanner.Error
                    ' Recognising the frames of the collected shapes (FrameInfos) is the companion
                    ' server's work; nothing here adds to FrameInfos.
                    Dim fitter As New ViewFitter() With {.Dwg = opener.Dwg, .Owner = Me}
                    WindowManager.InvokeOnUiThread(New Action(AddressOf fitter.FitViewToFrames))
                    ' Blocks this worker thread until the frame signal is set. FitViewToFrames
                    ' resets the signal just before it shows the window, so a set left over from
                    ' an earlier drawing cannot release this wait.
                    If PlotPresentation.AppState.Analyzer.ConfirmFrameResult Then
                        ' WindowFrameDetail sets the signal when it closes; closing it without
                        ' confirming ends the batch.
                        WindowManager.GetFrameSignal().WaitOne()
                        ' Declining the result cancels the rest of the batch: the flag skips the
                        ' plotting below and stops the loop.
                        If Not WindowFrameDetail.ConfirmPlot Then SetCancelRequested(True)
                    End If

                    If Not IsCancelRequested() Then
                        ' With confirmation on, a drawing with no frames is an error that ends the
                        ' batch. With confirmation off it passes through with zero frames and just
                        ' gets its final status.
                        If opener.Dwg.FrameInfos.Count <= 0 AndAlso PlotPresentation.AppState.Analyzer.ConfirmFrameResult Then
                            Throw New FileMissingException(StringTable.GetString(1600723783))
                        End If
                        Dim plotter As New FramePlotter() With {.Source = opener.Dwg, .Owner = Me}
                        WindowManager.InvokeOnUiThread(New Action(AddressOf plotter.PlotFrames))
                        If plotter.Error IsNot Nothing Then Throw plotter.Error
                        ' The drawing is closed only when SwitchDocument reported that it was
                        ' opened and the setting asks for closing.
                        If PlotPresentation.AppState.Analyzer.CloseOpenedFile And opener.FileOpened Then
                            WindowManager.InvokeOnUiThread(New Action(AddressOf CadHelpers.CloseActiveDocument))
                        End If
                    End If

                    ' Analyzer settings are saved after every processed drawing, cancelled ones
                    ' included. Without ContinuousMode only the first unplotted drawing is
                    ' processed.
                    PlotPresentation.AppState.Analyzer.Save()
                    If Not PlotPresentation.AppState.Analyzer.ContinuousMode Then
                        Exit While
                    End If
                End If
                _currentIndex += 1
            End While
            ' The value passed is True only when no cancel was raised and ConfirmPlot is True.
            ' FitViewToFrames sets ConfirmPlot to False for every drawing, so it can only be True
            ' here if the confirmation window set it.
            result.SetCancelled(Not IsCancelRequested() AndAlso WindowFrameDetail.ConfirmPlot)
        Catch ex As Exception
            result.SetCancelled(False)
            result.SetError(ex)
            PlotPresentation.AppState.GetLogger().Error(StringTable.GetString(1600724366), ex, 0)
        End Try
        ' The flag is raised on every exit path, so any frame loop still checking it stops. This
        ' is also why SendDwgInfos has to clear it.
        SetCancelRequested(True)
        Finished?.Invoke(Me, result)
    End Sub

    ''' <summary>
    ''' Thread-pool callback queued by StartPlot; the state argument is not used. A failed send is
    ''' not rethrown; it is reported as progress text with the exception message appended.
    ''' </summary>
    Private Sub StartSpooler(state As Object)
        Try
            ProgressChanged?.Invoke(Me, New PlotProgressEventArgs(StringTable.GetString(1600724169), StringTable.GetString(1600723102), _currentIndex))
            PlotPresentation.AppState.Settings.Send(Of String)(String.Empty, MessageKind.PlotStarting, 15000)
        Catch ex As Exception
            ProgressChanged?.Invoke(Me, New PlotProgressEventArgs(StringTable.GetString(1600724169), StringTable.GetString(1600723133) & ex.Message, _currentIndex))
        End Try
    End Sub

    ''' <summary>
    ''' Plots every frame of Source on the UI thread. For each frame it switches to the frame's
    ''' layout, zooms once per new layout and reports progress. It then plots each PlotAreaSection
    ''' to a temporary file, encodes that file into the section's PltBuff, sends the frame to the
    ''' server, and draws a marker over it. The first exception stops the loop and is stored in
    ''' Error for RunPlot to rethrow.
    ''' </summary>
    Private NotInheritable Class FramePlotter

        Public Source As DwgInfo
        Public Owner As PlotManager
        ''' <summary>
        ''' SheetIndex numbers the frames in progress text, and it advances only when a
        ''' ProgressChanged handler is attached. PlottedCount counts only frames that were plotted
        ''' and sent without an exception.
        ''' </summary>
        Public SheetIndex As Integer
        Public [Error] As Exception
        Public PlottedCount As Integer

        Friend Sub PlotFrames()
            Dim layoutName As String
            Dim useLock As Boolean
            Dim switcher As CadHelpers.LayoutSwitcher
            Dim switchAction As Action
            Dim frame As FrameInfo
            ' filter remembers the last layout zoomed to, so the zoom block runs only when a
            ' frame's layout differs from the previous frame's. Frames of one layout that are not
            ' adjacent in the list cause repeated zooms.
            Dim filter As New LayoutFilterState()
            filter.LastLayout = String.Empty
            Dim frameIndex As Integer = 0
            Do While frameIndex < Source.FrameInfos.Count AndAlso Not Owner.IsCancelRequested()
                frame = Source.FrameInfos(frameIndex)
                Try
                    layoutName = frame.LayoutName
                    useLock = True
                    switcher = New CadHelpers.LayoutSwitcher()
                    switcher.LayoutName = layoutName
                    ' The switch is skipped when the frame is already on the current layout or has
                    ' no layout name. Otherwise it runs under a document lock.
                    If LayoutManager.Current.CurrentLayout <> switcher.LayoutName AndAlso Not ValueChecks.IsEmpty(switcher.LayoutName) Then
                        switcher.ActiveDocument = AcadApp.DocumentManager.MdiActiveDocument
                        switchAction = New Action(AddressOf switcher.SwitchToLayout)
                        If useLock Then
                            Using switcher.ActiveDocument.LockDocument()
                                switchAction.Invoke()
                            End Using
                        Else
                            switchAction.Invoke()
                        End If
                    End If

                    If frame.LayoutName <> filter.LastLayout Then
                        filter.LastLayout = frame.LayoutName
                        Dim framesList As List(Of FrameInfo) = Source.FrameInfos
                        ' The predicate is created once and bound to filter. Updating
                        ' filter.LastLayout above changes which frames it matches without
                        ' rebuilding it.
                        Dim predicate As Func(Of FrameInfo, Boolean) = filter.LayoutFilter
                        If predicate Is Nothing Then
                            filter.LayoutFilter = New Func(Of FrameInfo, Boolean)(AddressOf filter.MatchesLastLayout)
                            predicate = filter.LayoutFilter
                        End If
                        ' Each frame rectangle's min and max corners are mapped through the
                        ' frame's MatUCS and rebuilt with the original angle. This is the same
                        ' mapping as PlotHelpers.GetRotatedRect.
                        Dim rects As IList(Of RectangleW2d) = framesList.Where(predicate).ToList().Select(
                            Function(frameItem As FrameInfo) As RectangleW2d
                                Dim sourceRect As RectangleW2d = frameItem.RuntimeFrameCorrected.GetBaseRectangle()
                                Dim sourceMatrix As Transform2D = frameItem.MatUCS
                                Dim lowPoint As PointW2d = sourceRect.GetMinPoint()
                                Dim highPoint As PointW2d = sourceRect.GetMaxPoint()
                                lowPoint = lowPoint.TransformBy(sourceMatrix)
                                highPoint = highPoint.TransformBy(sourceMatrix)
                                Return New RectangleW2d(lowPoint, sourceRect.GetAngle(), highPoint)
                            End Function).ToList()

                        If rects IsNot Nothing AndAlso rects.Count <> 0 Then
                            ' The bounding box takes both stored corners of every rectangle,
                            ' because after mapping the min corner need not hold the smaller
                            ' coordinates. For example, rectangles (0,0)-(420,297) and
                            ' (500,0)-(920,297) give extents (0,0)-(920,297).
                            Dim minX As Double = Double.MaxValue
                            Dim minY As Double = Double.MaxValue
                            Dim maxX As Double = Double.MinValue
                            Dim maxY As Double = Double.MinValue
                            For Each rect As RectangleW2d In rects
                                minX = Math.Min(rect.GetMinPoint().GetX(), minX)
                                minX = Math.Min(rect.GetMaxPoint().GetX(), minX)
                                minY = Math.Min(rect.GetMinPoint().GetY(), minY)
                                minY = Math.Min(rect.GetMaxPoint().GetY(), minY)
                                maxX = Math.Max(rect.GetMinPoint().GetX(), maxX)
                                maxX = Math.Max(rect.GetMaxPoint().GetX(), maxX)
                                maxY = Math.Max(rect.GetMinPoint().GetY(), maxY)
                                maxY = Math.Max(rect.GetMaxPoint().GetY(), maxY)
                            Next

                            Dim extents As New Extents3d(New Point3d(minX, minY, 0), New Point3d(maxX, maxY, 0))
                            Dim zoomDoc As Document = AcadApp.DocumentManager.MdiActiveDocument
                            Dim zoomDb As Database = zoomDoc.Database
                            Dim minPoint As Point3d = extents.MinPoint
                            Dim maxPoint As Point3d = extents.MaxPoint
                            Dim zoomWidth As Double
                            Dim zoomHeight As Double
                            ' Fallback applies only when both corners equal the origin. The
                            ' drawing's extents are used instead, or its paper extents when the
                            ' system variable named by the string table parses to 1. A Nothing
                            ' variable leaves tileValue as Nothing, and comparing it with 1 is
                            ' then not True.
                            If maxPoint.Equals(New Point3d()) Then
                                If minPoint.Equals(New Point3d()) Then
                                    minPoint = zoomDb.Extmin
                                    maxPoint = zoomDb.Extmax
                                    Dim spaceValue As Object = AcadApp.GetSystemVariable(StringTable.GetString(1600722074))
                                    Dim tileValue As Integer?
                                    If spaceValue Is Nothing Then
                                        tileValue = Nothing
                                    Else
                                        tileValue = New Integer?(StringParsing.ParseInt(spaceValue.ToString(), 0))
                                    End If
                                    If tileValue = 1 Then
                                        minPoint = zoomDb.Pextmin
                                        maxPoint = zoomDb.Pextmax
                                    End If
                                End If
                            End If
                            ' Extents are moved into the current view's eye coordinates by
                            ' inverting a chain of three steps: plane-to-world for the view
                            ' direction, displacement to the view target, then rotation by minus
                            ' the view twist.
                            Using zoomTr As Transaction = zoomDoc.TransactionManager.StartTransaction()
                                Using view As ViewTableRecord = zoomDoc.Editor.GetCurrentView()
                                    Dim worldToEye As Matrix3d
                                    Using currentView As ViewTableRecord = AcadApp.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
                                        worldToEye = Matrix3d.PlaneToWorld(currentView.ViewDirection)
                                        worldToEye = Matrix3d.Displacement(currentView.Target - Point3d.Origin) * worldToEye
                                        worldToEye = Matrix3d.Rotation(-currentView.ViewTwist, currentView.ViewDirection, currentView.Target) * worldToEye
                                        worldToEye = worldToEye.Inverse()
                                    End Using
                                    Dim eyeExtents As New Extents3d(minPoint, maxPoint)
                                    eyeExtents.TransformBy(worldToEye)
                                    maxPoint = eyeExtents.MaxPoint
                                    minPoint = eyeExtents.MinPoint
                                    ' Padding is 15% on one axis only: height when the extents are
                                    ' relatively taller than the view, otherwise width. For a view
                                    ' of 800×400 (ratio 2) and extents of 100×100, 1 < 2, so
                                    ' height becomes 115 and width stays 100. A zero height makes
                                    ' the quotient infinite or NaN, which both take the width
                                    ' branch.
                                    Dim ratio As Double = view.Width / view.Height
                                    Dim center As New Point2d((maxPoint.X + minPoint.X) / 2, (maxPoint.Y + minPoint.Y) / 2)
                                    zoomWidth = Math.Abs(maxPoint.X - minPoint.X)
                                    zoomHeight = Math.Abs(maxPoint.Y - minPoint.Y)
                                    If zoomWidth / zoomHeight < ratio Then
                                        zoomHeight *= 1.15F
                                    Else
                                        zoomWidth *= 1.15F
                                    End If
                                    view.Width = zoomWidth
                                    view.Height = zoomHeight
                                    view.CenterPoint = center
                                    zoomDoc.Editor.SetCurrentView(view)
                                    zoomTr.Commit()
                                End Using
                            End Using
                        End If
                        CadHelpers.UpdateScreen()
                        WindowManager.FlushDispatcher()
                    End If

                    ' The handler is copied to a local before the null check. values feeds the
                    ' format string with the drawing index, the drawing count, SheetIndex before
                    ' its increment, and the frame count.
                    Dim progressHandler As EventHandler(Of PlotProgressEventArgs) = Owner.ProgressChanged
                    If progressHandler IsNot Nothing Then
                        Dim caption As String = StringTable.GetString(1600724169)
                        Dim formatText As String = StringTable.GetString(1600724229)
                        Dim values As Object() = New Object(3) {}
                        values(0) = Owner._currentIndex
                        values(1) = Owner._dwgInfos.Count
                        values(2) = SheetIndex
                        SheetIndex += 1
                        values(3) = Source.FrameInfos.Count
                        progressHandler.Invoke(Owner, New PlotProgressEventArgs(caption, String.Format(formatText, values), Owner._currentIndex))
                    End If

                    ' Frames with a zero or negative ActualScale get their progress report and
                    ' possibly a zoom. They are not plotted, sent or marked, and are not counted
                    ' in PlottedCount.
                    If frame.ActualScale <= 0 Then
                        frameIndex += 1
                        Continue Do
                    End If

                    ' Each PlotAreaSection becomes its own plot. Its Rect of X, Y, Width, Height
                    ' becomes the window (X,Y)-(X+Width,Y+Height); for example 10, 20, 400, 300
                    ' gives (10,20)-(410,320). The window is then mapped through MatUCS and into
                    ' eye coordinates.
                    Dim dataIndex As Integer = 0
                    While dataIndex < frame.PlotDataList.Count
                        Dim section As PlotAreaSection = frame.PlotDataList(dataIndex)
                        Dim plotDoc As Document = AcadApp.DocumentManager.MdiActiveDocument
                        Dim plotDb As Database = plotDoc.Database
                        Dim area As New Extents3d(New Point3d(section.Rect.X, section.Rect.Y, 0), New Point3d(section.Rect.X + section.Rect.Width, section.Rect.Y + section.Rect.Height, 0))
                        Dim eyeMatrix As Matrix3d
                        Using plotView As ViewTableRecord = AcadApp.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
                            eyeMatrix = Matrix3d.PlaneToWorld(plotView.ViewDirection)
                            eyeMatrix = Matrix3d.Displacement(plotView.Target - Point3d.Origin) * eyeMatrix
                            eyeMatrix = Matrix3d.Rotation(-plotView.ViewTwist, plotView.ViewDirection, plotView.Target) * eyeMatrix
                            eyeMatrix = eyeMatrix.Inverse()
                        End Using
                        ' The frame's UCS matrix acts first and the world-to-eye matrix second,
                        ' because the right operand of a Matrix3d product is applied to points
                        ' first.
                        Dim plotTransform As Matrix3d = eyeMatrix * MatrixFactory.ToMatrix3d(frame.MatUCS)
                        area.TransformBy(plotTransform)
                        ' Each section gets its own GUID-named file under the shared data path.
                        Dim fileName As String = IO.Path.Combine(ZTUtils.GetSharedDataPath(), StringTable.GetString(1600723165), Guid.NewGuid().ToString(StringTable.GetString(1600724881)) & StringTable.GetString(1600723174))
                        FileUtilities.EnsureDirectoryExists(fileName, False)

                        ' Layout settings are copied into a new PlotSettings that serves only as
                        ' the override in PlotInfo. The layout is opened for read and the
                        ' transaction is aborted afterwards, so the drawing's stored page setup
                        ' stays as it was.
                        Using plotTr As Transaction = plotDb.TransactionManager.StartTransaction()
                            Dim currentSpace As BlockTableRecord = DirectCast(plotTr.GetObject(plotDb.CurrentSpaceId, OpenMode.ForRead, False, True), BlockTableRecord)
                            Dim plotLayout As Layout = DirectCast(plotTr.GetObject(currentSpace.LayoutId, OpenMode.ForRead), Layout)
                            Dim info As New PlotInfo() With {.Layout = plotLayout.Id}
                            Dim plotSettings As New PlotSettings(plotLayout.ModelType)
                            plotSettings.CopyFrom(plotLayout)
                            Dim validator As PlotSettingsValidator = PlotSettingsValidator.Current
                            validator.SetPlotWindowArea(plotSettings, New Extents2d(New Point2d(area.MinPoint.X, area.MinPoint.Y), New Point2d(area.MaxPoint.X, area.MaxPoint.Y)))
                            validator.SetPlotType(plotSettings, PlotType.Window)
                            validator.RefreshLists(plotSettings)
                            plotSettings.PlotPlotStyles = True
                            plotSettings.PrintLineweights = True
                            plotSettings.PlotTransparency = True
                            validator.SetCurrentStyleSheet(plotSettings, frame.PlotStyle)
                            validator.SetUseStandardScale(plotSettings, False)
                            ' Custom scale is PrintScale:1, with the origin at 0,0 and no
                            ' centering. Rotate selects 270 degrees instead of 0.
                            validator.SetCustomPrintScale(plotSettings, New CustomScale(frame.PrintScale, 1))
                            validator.SetPlotCentered(plotSettings, False)
                            validator.SetPlotOrigin(plotSettings, New Point2d(0, 0))
                            validator.SetPlotRotation(plotSettings, If(frame.Rotate, PlotRotation.Degrees270, PlotRotation.Degrees000))
                            Dim reporter As New StatusReporter()
                            ' StatusReporter is given the mapped area, the scale and the rotation.
                            ' It supplies the two names passed to SetPlotConfigurationName as
                            ' device and media.
                            reporter.ReportExtents(area, frame.PrintScale, frame.Rotate)
                            validator.SetPlotConfigurationName(plotSettings, reporter.GetPrimaryPath(), reporter.GetLastMessage())
                            validator.SetPlotPaperUnits(plotSettings, PlotPaperUnit.Millimeters)
                            info.OverrideSettings = plotSettings
                            Dim infoValidator As New PlotInfoValidator() With {.MediaMatchingPolicy = MatchingPolicy.MatchEnabled}
                            ' The completed override settings are validated with media matching
                            ' enabled.
                            infoValidator.Validate(info)
                            AcadApp.SetSystemVariable(StringTable.GetString(1600723184), 0)

                            ' Publish-engine order for one sheet: BeginPlot, BeginDocument writing
                            ' to fileName, BeginPage, generate graphics, EndPage. EndDocument sits
                            ' in Finally so the document is closed even if a page step throws, and
                            ' EndPlot follows. The progress dialog is created but hidden.
                            Using engine As PlotEngine = PlotFactory.CreatePublishEngine()
                                Using progress As New PlotProgressDialog(False, 1, True)
                                    progress.LowerPlotProgressRange = 0
                                    progress.UpperPlotProgressRange = 100
                                    progress.PlotProgressPos = 0
                                    progress.OnBeginPlot()
                                    progress.IsVisible = False
                                    Try
                                        engine.BeginPlot(progress, Nothing)
                                        engine.BeginDocument(info, plotDoc.Name, Nothing, 1, True, fileName)
                                        progress.OnBeginSheet()
                                        progress.LowerSheetProgressRange = 0
                                        progress.UpperSheetProgressRange = 100
                                        progress.SheetProgressPos = 0
                                        Dim pageInfo As New PlotPageInfo()
                                        engine.BeginPage(pageInfo, info, True, Nothing)
                                        engine.BeginGenerateGraphics(Nothing)
                                        engine.EndGenerateGraphics(Nothing)
                                        engine.EndPage(Nothing)
                                        progress.SheetProgressPos = 100
                                        progress.OnEndSheet()
                                    Finally
                                        engine.EndDocument(Nothing)
                                    End Try
                                    progress.PlotProgressPos = 100
                                    progress.OnEndPlot()
                                    engine.EndPlot(Nothing)
                                End Using
                            End Using

                            ' Aborting discards the transaction; the plot settings were only used
                            ' as overrides.
                            plotTr.Abort()
                            plotSettings.Dispose()
                            reporter.ReportPaths()

                            ' When the engine produced no file, the section keeps whatever PltBuff
                            ' it already had.
                            If IO.File.Exists(fileName) Then
                                Dim plotData As Byte() = IO.File.ReadAllBytes(fileName)
                                ' Framing: a 4-byte little-endian length header, then the data in
                                ' 1024-byte blocks. Each block is XORed with its own random mask
                                ' byte from 0 to 254 and followed by that mask. Example: 2500
                                ' bytes gives 3 blocks and 2507 output bytes. Block 0 fills
                                ' 4..1027 with its mask at 1028, block 1 fills 1029..2052 with its
                                ' mask at 2053, and block 2 fills 2054..2505 with its mask at
                                ' 2506. The header for 2500 is C4 09 00 00.
                                Dim blockCount As Integer = Convert.ToInt32(Math.Ceiling(CDbl(plotData.Length / 1024.0F)))
                                Dim masks As Byte() = New Byte(blockCount - 1) {}
                                Dim rng As New Random(Environment.TickCount)
                                For maskIndex As Integer = 0 To blockCount - 1
                                    masks(maskIndex) = CByte(rng.Next(0, 255))
                                Next
                                Dim output As Byte() = New Byte(plotData.Length + blockCount + 4 - 1) {}
                                For shift As Integer = 0 To 3
                                    ' Each pass masks one byte of the length and shifts it down:
                                    ' shift 0 takes bits 0–7 and shift 3 takes bits 24–31.
                                    output(shift) = CByte(((255 << (shift * 8)) And plotData.Length) >> (shift * 8))
                                Next
                                For dataPos As Integer = 0 To plotData.Length - 1
                                    Dim block As Integer = dataPos \ 1024
                                    Dim mask As Byte = masks(block)
                                    output(dataPos + 4 + block) = CByte(plotData(dataPos) Xor mask)
                                    ' The mask goes after the last byte of a full block or after
                                    ' the final data byte, so a short last block still ends with
                                    ' its mask.
                                    If (dataPos + 1) Mod 1024 = 0 OrElse dataPos = plotData.Length - 1 Then
                                        output(dataPos + 4 + block + 1) = mask
                                    End If
                                Next

                                ' A second pass runs a 256-entry permutation stream cipher over
                                ' the framed output in 2048-byte chunks. The box and the i and j
                                ' counters are rebuilt for every chunk, so each chunk is XORed
                                ' with the same keystream from its first byte. Example: 2507 bytes
                                ' gives chunks 0..2047 and 2048..2506, the second being 459 bytes.
                                Dim keyBytes As Byte() = New Byte() {0, 0, 0, 0, 0, 0}
                                Dim chunkSize As Integer = 2048
                                For chunk As Integer = 0 To (output.Length - 1) \ chunkSize
                                    Dim offset As Integer = chunk * chunkSize
                                    Dim chunkEnd As Integer = offset + chunkSize
                                    If chunkEnd > output.Length Then
                                        chunkEnd = output.Length
                                    End If
                                    Dim chunkLength As Integer = chunkEnd - offset
                                    Dim chunkBytes As Byte() = New Byte(chunkLength - 1) {}
                                    Array.Copy(output, offset, chunkBytes, 0, chunkLength)
                                    Dim box As Byte() = New Byte(255) {}
                                    For n As Integer = 0 To 255
                                        box(n) = CByte(n)
                                    Next
                                    Dim i As Byte = 0
                                    Dim j As Byte = 0
                                    Dim keyIndex As Integer = 0
                                    Dim k As Byte = 0
                                    Dim keyLength As Integer = keyBytes.Length
                                    For n As Integer = 0 To 255
                                        ' Key schedule: visits all 256 box positions, adding key
                                        ' bytes in turn to the running index k, and exchanges
                                        ' entries n and k with three XORs.
                                        k = CByte((keyBytes(keyIndex) Mod 256 + box(n) + k) Mod 256)
                                        box(n) = box(n) Xor box(k)
                                        box(k) = box(n) Xor box(k)
                                        box(n) = box(n) Xor box(k)
                                        keyIndex = (keyIndex + 1) Mod keyLength
                                    Next
                                    ' Per byte: advance i, add box(i) to j, exchange those two
                                    ' entries, then XOR the data byte with the box entry at their
                                    ' sum modulo 256.
                                    For bytePos As Integer = chunkBytes.GetLowerBound(0) To chunkBytes.GetUpperBound(0)
                                        i = CByte((i + 1) Mod 256)
                                        j = CByte((box(i) Mod 256 + j) Mod 256)
                                        box(i) = box(i) Xor box(j)
                                        box(j) = box(i) Xor box(j)
                                        box(i) = box(i) Xor box(j)
                                        Dim t As Byte = CByte((box(i) Mod 256 + box(j)) Mod 256)
                                        chunkBytes(bytePos) = chunkBytes(bytePos) Xor box(t)
                                    Next
                                    Array.Copy(chunkBytes, 0, output, offset, chunkLength)
                                Next
                                ' The temporary file is deleted only after the encoded buffer is
                                ' complete. PltBuff then holds the framed, masked and
                                ' stream-encoded bytes.
                                IO.File.Delete(fileName)
                                section.PltBuff = output
                            End If
                        End Using
                        dataIndex += 1
                    End While

                    ' Sent once per frame after all its sections are done, carrying the filled
                    ' PltBuff values. A timeout or error here takes the catch below like any plot
                    ' failure.
                    PlotPresentation.AppState.Settings.Send(Of FrameInfo)(frame, MessageKind.FramePlotted, 15000)
                Catch ex As Exception
                    Source.Status = StringTable.GetString(1600724286)
                    Owner.SetCancelRequested(True)
                    [Error] = ex
                    Exit Do
                End Try

                ' The marker is an outline of the frame's corrected rectangle mapped through
                ' MatUCS, plus two diagonals, in colour index 6 on the layer named by
                ' ContractConstants.ProductId.
                Dim markColor As Integer = 6
                Dim corners As List(Of PointW2d) = frame.RuntimeFrameCorrected.GetBaseRectangle().GetVertexes()
                Dim markPoints As New List(Of PointW2d)()
                For Each corner As PointW2d In corners
                    markPoints.Add(corner.TransformBy(frame.MatUCS))
                Next
                Dim markerIds As List(Of ObjectId)
                Try
                    Dim outlineId As ObjectId
                    Dim diagonalId1 As ObjectId
                    Dim diagonalId2 As ObjectId
                    ' The marker layer is made non-plottable, or created non-plottable with colour
                    ' 1 if it is missing. Any failure in this step is ignored and drawing
                    ' continues.
                    Try
                        Dim layerDoc As Document = AcadApp.DocumentManager.MdiActiveDocument
                        Dim layerDb As Database = layerDoc.Database
                        Using layerDoc.LockDocument()
                            Using layerTr As Transaction = layerDb.TransactionManager.StartTransaction()
                                Dim layers As LayerTable = DirectCast(layerTr.GetObject(layerDb.LayerTableId, OpenMode.ForRead), LayerTable)
                                If layers.Has(ContractConstants.ProductId) Then
                                    DirectCast(layerTr.GetObject(layers(ContractConstants.ProductId), OpenMode.ForWrite), LayerTableRecord).IsPlottable = False
                                Else
                                    Dim newLayer As New LayerTableRecord() With {.IsPlottable = False}
                                    newLayer.Name = ContractConstants.ProductId
                                    newLayer.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 1)
                                    layers.UpgradeOpen()
                                    layers.Add(newLayer)
                                    layerTr.AddNewlyCreatedDBObject(newLayer, True)
                                End If
                                layerTr.Commit()
                            End Using
                        End Using
                    Catch
                    End Try

                    Dim drawDoc As Document = AcadApp.DocumentManager.MdiActiveDocument
                    Dim drawDb As Database = drawDoc.Database
                    Using drawDoc.LockDocument()
                        Using drawTr As Transaction = drawDb.TransactionManager.StartTransaction()
                            Dim blocks As BlockTable = DirectCast(drawTr.GetObject(drawDb.BlockTableId, OpenMode.ForRead), BlockTable)
                            ' Markers go into model space when TileMode is on, and into paper
                            ' space otherwise.
                            Dim spaceName As String = If(drawDb.TileMode, BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace)
                            Dim targetSpace As BlockTableRecord = DirectCast(drawTr.GetObject(blocks(spaceName), OpenMode.ForWrite), BlockTableRecord)
                            ' Start and end width of every segment is one hundredth of the x
                            ' distance between the first two vertices; for example, 420 apart
                            ' gives 4.2. At least four vertices are needed, and fewer makes the
                            ' outer catch leave an empty id list.
                            Dim lineWidth As Double = Math.Abs(markPoints(0).GetX() - markPoints(1).GetX()) / 100
                            Dim corner0 As New Point2d(markPoints(0).GetX(), markPoints(0).GetY())
                            Dim corner1 As New Point2d(markPoints(1).GetX(), markPoints(1).GetY())
                            Dim corner2 As New Point2d(markPoints(2).GetX(), markPoints(2).GetY())
                            Dim corner3 As New Point2d(markPoints(3).GetX(), markPoints(3).GetY())

                            Dim outline As New Polyline()
                            outline.SetDatabaseDefaults()
                            outline.AddVertexAt(0, corner0, 0, lineWidth, lineWidth)
                            outline.AddVertexAt(1, corner1, 0, lineWidth, lineWidth)
                            outline.AddVertexAt(2, corner2, 0, lineWidth, lineWidth)
                            outline.AddVertexAt(3, corner3, 0, lineWidth, lineWidth)
                            outline.Closed = True
                            outline.ColorIndex = markColor
                            outline.Layer = ContractConstants.ProductId
                            outlineId = targetSpace.AppendEntity(outline)
                            drawTr.AddNewlyCreatedDBObject(outline, True)

                            Dim diagonal1 As New Polyline()
                            diagonal1.SetDatabaseDefaults()
                            diagonal1.AddVertexAt(0, corner0, 0, lineWidth, lineWidth)
                            diagonal1.AddVertexAt(1, corner2, 0, lineWidth, lineWidth)
                            diagonal1.ColorIndex = markColor
                            diagonal1.Layer = ContractConstants.ProductId
                            diagonalId1 = targetSpace.AppendEntity(diagonal1)
                            drawTr.AddNewlyCreatedDBObject(diagonal1, True)

                            Dim diagonal2 As New Polyline()
                            diagonal2.SetDatabaseDefaults()
                            diagonal2.AddVertexAt(0, corner1, 0, lineWidth, lineWidth)
                            diagonal2.AddVertexAt(1, corner3, 0, lineWidth, lineWidth)
                            diagonal2.Layer = ContractConstants.ProductId
                            diagonal2.ColorIndex = markColor
                            diagonalId2 = targetSpace.AppendEntity(diagonal2)
                            drawTr.AddNewlyCreatedDBObject(diagonal2, True)

                            drawTr.Commit()
                        End Using
                    End Using
                    ' Ids are recorded only when the whole transaction committed. Any failure
                    ' yields an empty list, so a failed marker never stops plotting.
                    markerIds = New List(Of ObjectId) From {outlineId, diagonalId1, diagonalId2}
                Catch
                    markerIds = New List(Of ObjectId)()
                End Try
                Owner._markerIds.AddRange(markerIds)
                CadHelpers.UpdateScreen()
                PlottedCount += 1
                frameIndex += 1
            Loop

            ' Every recorded marker is erased once the loop ends, whether it completed, was
            ' cancelled or stopped on an error.
            CadHelpers.EraseObjects(Owner._markerIds.ToArray())
            CadHelpers.UpdateScreen()
            Owner._markerIds.Clear()
            ' Final status depends on the cancel flag at this point, and a failure inside the loop
            ' also raises that flag.
            Source.PlotFrameCount = PlottedCount
            Source.Status = If(Owner.IsCancelRequested(), StringTable.GetString(1600724452), StringTable.GetString(1600724437))
            Owner.ProgressChanged?.Invoke(Owner, New PlotProgressEventArgs(Owner._currentIndex))
            Source.Refresh()
        End Sub

    End Class

    ''' <summary>
    ''' Predicates bound to one layout name. MatchesLayout compares a space's layout name;
    ''' IsDistinct compares by reference against the matched space, so the same space is not added
    ''' twice.
    ''' </summary>
    Friend NotInheritable Class LayoutMatcher

        Public LayoutName As String
        Public Match As EntityEnumerator

        Friend Function MatchesLayout(candidate As EntityEnumerator) As Boolean
            Return candidate.GetLayoutName() = LayoutName
        End Function

        Friend Function IsDistinct(candidate As EntityEnumerator) As Boolean
            Return candidate IsNot Match
        End Function

    End Class

    ''' <summary>
    ''' Runs on the UI thread. FontsValid ends True only when font replacement is enabled, the SHX,
    ''' big and Windows font names are all non-empty, and ApplyFontStyle reports success. The
    ''' drawing is regenerated only after success, and the document access context is disposed even
    ''' when applying throws.
    ''' </summary>
    Private NotInheritable Class FontChecker

        Public FontsValid As Boolean

        Friend Sub CheckFonts()
            Dim styleSetup As CadHelpers.StyleSetup = Nothing
            Dim applied As Boolean
            Dim valid As Boolean
            If Not PlotPresentation.AppState.Analyzer.FontSet.Enable Then
                valid = False
            ElseIf ValueChecks.IsEmpty(PlotPresentation.AppState.Analyzer.FontSet.SHXFont) OrElse ValueChecks.IsEmpty(PlotPresentation.AppState.Analyzer.FontSet.BigFont) OrElse ValueChecks.IsEmpty(PlotPresentation.AppState.Analyzer.FontSet.WindowsFont) Then
                valid = False
            Else
                Using AcadApp.DocumentManager.MdiActiveDocument.LockDocument()
                    styleSetup = New CadHelpers.StyleSetup()
                    styleSetup.Context = DocumentAccess.FromActiveDocument()
                    Try
                        Dim ok As Boolean = ControlDialogs.RunAndWait(Of Boolean)(New Func(Of Boolean)(AddressOf styleSetup.ApplyFontStyle), Nothing)
                        If ok Then
                            CadHelpers.RegenDrawing()
                        End If
                        applied = ok
                    Finally
                        If styleSetup.Context IsNot Nothing Then
                            styleSetup.Context.Dispose()
                        End If
                    End Try
                End Using
                valid = applied
            End If
            FontsValid = valid
        End Sub

    End Class

    ''' <summary>
    ''' Applies the combined LayerOptions to the active document's layers under a document lock.
    ''' </summary>
    Private NotInheritable Class LayerPrintApplier

        Public LayerFlags As LayerOptions

        Friend Sub ApplyLayerFlags()
            Using AcadApp.DocumentManager.MdiActiveDocument.LockDocument()
                Using access As DocumentAccess = DocumentAccess.FromActiveDocument()
                    LayerStateApplier.ApplyLayerStates(access, LayerFlags)
                End Using
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Shared delegate fields that start as Nothing. The scanner and the view fitter fill KeyOrder
    ''' and FrameRectangle on first use with methods or lambdas and reuse them afterwards.
    ''' </summary>
    <Serializable>
    Friend NotInheritable Class PlotHelpers

        Public Shared JoinFirst As Func(Of String, String, String)
        Public Shared JoinSecond As Func(Of String, String, String)
        Public Shared JoinThird As Func(Of String, String, String)
        Public Shared JoinFourth As Func(Of String, String, String)
        Public Shared IsUnscaled As Func(Of FrameInfo, Boolean)
        Public Shared IsScaled As Func(Of FrameInfo, Boolean)
        Public Shared FrameRectangle As Func(Of FrameInfo, RectangleW2d)
        Public Shared FrameRectangleAlt As Func(Of FrameInfo, RectangleW2d)
        Public Shared KeyOrder As Func(Of Integer, Integer)
        Public Shared ReadOnly Instance As New PlotHelpers()

        ''' <summary>
        ''' The four join methods behave identically: each puts the same string table entry between
        ''' first and second.
        ''' </summary>
        Friend Function JoinFirstWithText(first As String, second As String) As String
            Return first & StringTable.GetString(1600719649) & second
        End Function

        Friend Function JoinSecondWithText(first As String, second As String) As String
            Return first & StringTable.GetString(1600719649) & second
        End Function

        Friend Function JoinThirdWithText(first As String, second As String) As String
            Return first & StringTable.GetString(1600719649) & second
        End Function

        Friend Function JoinFourthWithText(first As String, second As String) As String
            Return first & StringTable.GetString(1600719649) & second
        End Function

        ''' <summary>
        ''' Complementary tests on ActualScale, where zero or negative counts as invalid. This is
        ''' the same rule PlotFrames uses to skip a frame.
        ''' </summary>
        Friend Function IsScaleInvalid(frameItem As FrameInfo) As Boolean
            Return frameItem.ActualScale <= 0
        End Function

        Friend Function IsScaleValid(frameItem As FrameInfo) As Boolean
            Return frameItem.ActualScale > 0
        End Function

        ''' <summary>
        ''' Maps the frame rectangle's min and max corners through MatUCS and keeps its original
        ''' angle. GetRotatedRectCopy computes the same result.
        ''' </summary>
        Friend Function GetRotatedRect(frameItem As FrameInfo) As RectangleW2d
            Dim sourceRect As RectangleW2d = frameItem.RuntimeFrameCorrected.GetBaseRectangle()
            Dim sourceMatrix As Transform2D = frameItem.MatUCS
            Dim lowPoint As PointW2d = sourceRect.GetMinPoint()
            Dim highPoint As PointW2d = sourceRect.GetMaxPoint()
            lowPoint = lowPoint.TransformBy(sourceMatrix)
            highPoint = highPoint.TransformBy(sourceMatrix)
            Return New RectangleW2d(lowPoint, sourceRect.GetAngle(), highPoint)
        End Function

        Friend Function GetRotatedRectCopy(frameItem As FrameInfo) As RectangleW2d
            Dim sourceRect As RectangleW2d = frameItem.RuntimeFrameCorrected.GetBaseRectangle()
            Dim sourceMatrix As Transform2D = frameItem.MatUCS
            Dim lowPoint As PointW2d = sourceRect.GetMinPoint()
            Dim highPoint As PointW2d = sourceRect.GetMaxPoint()
            lowPoint = lowPoint.TransformBy(sourceMatrix)
            highPoint = highPoint.TransformBy(sourceMatrix)
            Return New RectangleW2d(lowPoint, sourceRect.GetAngle(), highPoint)
        End Function

        ''' <summary>
        ''' Used as the OrderBy key, so layout tab orders sort ascending; for example, keys 3, 1, 2
        ''' give 1, 2, 3.
        ''' </summary>
        Friend Function Identity(value As Integer) As Integer
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Mutable state behind the per-layout predicate in PlotFrames. MatchesLastLayout reads
    ''' LastLayout at the moment it is called.
    ''' </summary>
    Private NotInheritable Class LayoutFilterState

        Public LastLayout As String
        Public LayoutFilter As Func(Of FrameInfo, Boolean)

        Friend Function MatchesLastLayout(frameItem As FrameInfo) As Boolean
            Return frameItem.LayoutName = LastLayout
        End Function

    End Class

    ''' <summary>
    ''' Configures a BlockConverter on its own thread and sets Done in Finally, so the waiting
    ''' scanner is released whether or not configuration failed. Any exception is handed back
    ''' through Failure.
    ''' </summary>
    Private NotInheritable Class JobRunner

        Public Job As BlockConverter
        Public Failure As Exception
        Public Done As Threading.AutoResetEvent

        Friend Sub RunJob()
            Try
                ' The cast expects the backend installed by RunPlot. Any other backend type makes
                ' the cast throw, and that exception becomes Failure.
                CType(GeometryMath.GetGeometryBackend(), ExchangeClient).SetCommand(MessageKind.ProfileReset)
                ProfileConfigurator.Configure(Job)
            Catch ex As Exception
                Failure = ex
            Finally
                Done.Set()
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Predicate that matches a labelled point by name against the frame's ShowFrameShowText.
    ''' </summary>
    Private NotInheritable Class FrameTextFilter

        Public Frame As FrameInfo

        Friend Function MatchesFrameText(point As LabeledPoint) As Boolean
            Return point.Name = Frame.ShowFrameShowText
        End Function

    End Class

    ''' <summary>
    ''' Runs on the UI thread under a document lock. It picks spaces from Analyzer.ScanSpace, then
    ''' for each space configures a fresh BlockConverter, sets its include pattern and region
    ''' filter, and collects the space's shapes into a FrameAnalyzeRuntimeInfo added to Dwg. The
    ''' first failure is stored in Error and ends the scan, and runtime infos added before it stay
    ''' in place.
    ''' </summary>
    Private NotInheritable Class LayoutScanner

        Public Owner As PlotManager
        Public [Error] As Exception
        Public Dwg As DwgInfo

        Friend Sub ScanLayouts()
            Dim layoutIndex As Integer
            Dim converter As BlockConverter
            Dim spaces As List(Of EntityEnumerator)
            Dim progressArgs As PlotProgressEventArgs
            Dim regions As List(Of BoundedRegion)
            Dim outputLayout As TableLayout
            Dim direction As EntityHandle
            Using AcadApp.DocumentManager.MdiActiveDocument.LockDocument()
                Using access As DocumentAccess = DocumentAccess.FromActiveDocument()
                    Dim found As New List(Of EntityEnumerator)()
                    ' Current and Model each add one space. Paper adds the layouts in tab order,
                    ' and ModelAndPaper adds model space followed by the same layout list. Any
                    ' other value leaves the list empty, so nothing is scanned.
                    If PlotPresentation.AppState.Analyzer.ScanSpace = PlotPresentation.ScanArea.Current Then
                        found.Add(access.GetCurrentSpace())
                    ElseIf PlotPresentation.AppState.Analyzer.ScanSpace = PlotPresentation.ScanArea.Model Then
                        found.Add(access.GetModelSpace())
                    ElseIf PlotPresentation.AppState.Analyzer.ScanSpace = PlotPresentation.ScanArea.Paper Then
                        Dim scanDb As Database = AcadApp.DocumentManager.MdiActiveDocument.Database
                        ' tabNames maps each layout's tab order to its name and skips names
                        ' already seen. The read-only transaction is aborted because nothing is
                        ' changed.
                        Dim tabNames As New Dictionary(Of Integer, String)()
                        Using layoutTr As Transaction = scanDb.TransactionManager.StartTransaction()
                            Dim objectId As ObjectId = scanDb.BlockTableId
                            For Each recordId As ObjectId In TryCast(objectId.GetObject(OpenMode.ForRead), BlockTable)
                                Dim record As BlockTableRecord = DirectCast(recordId.GetObject(OpenMode.ForRead), BlockTableRecord)
                                If record.IsLayout Then
                                    objectId = record.LayoutId
                                    Dim layoutObject As Layout = DirectCast(objectId.GetObject(OpenMode.ForRead), Layout)
                                    If Not tabNames.Values.Contains(layoutObject.LayoutName) Then
                                        tabNames.Add(layoutObject.TabOrder, layoutObject.LayoutName)
                                    End If
                                End If
                            Next
                            layoutTr.Abort()
                        End Using
                        Dim layouts As New List(Of EntityEnumerator)()
                        Dim paperSpaces As List(Of EntityEnumerator) = access.GetPaperSpaces()
                        If PlotHelpers.KeyOrder Is Nothing Then
                            PlotHelpers.KeyOrder = New Func(Of Integer, Integer)(AddressOf PlotHelpers.Instance.Identity)
                        End If
                        ' Layouts are taken in ascending tab order and matched to the paper spaces
                        ' by name. Names with no matching space are dropped, and a space already
                        ' in the list is not added again. For example, tabs {2: B, 1: A} give A
                        ' then B.
                        For Each tabOrder As Integer In tabNames.Keys.ToList().OrderBy(PlotHelpers.KeyOrder).ToList()
                            Dim matcher As New LayoutMatcher()
                            matcher.LayoutName = tabNames(tabOrder)
                            matcher.Match = paperSpaces.FirstOrDefault(New Func(Of EntityEnumerator, Boolean)(AddressOf matcher.MatchesLayout))
                            If matcher.Match IsNot Nothing AndAlso layouts.All(New Func(Of EntityEnumerator, Boolean)(AddressOf matcher.IsDistinct)) Then
                                layouts.Add(matcher.Match)
                            End If
                        Next
                        found.AddRange(layouts)
                    ElseIf PlotPresentation.AppState.Analyzer.ScanSpace = PlotPresentation.ScanArea.ModelAndPaper Then
                        found.Add(access.GetModelSpace())
                        Dim scanDb As Database = AcadApp.DocumentManager.MdiActiveDocument.Database
                        Dim tabNames As New Dictionary(Of Integer, String)()
                        Using layoutTr As Transaction = scanDb.TransactionManager.StartTransaction()
                            Dim objectId As ObjectId = scanDb.BlockTableId
                            For Each recordId As ObjectId In TryCast(objectId.GetObject(OpenMode.ForRead), BlockTable)
                                Dim record As BlockTableRecord = DirectCast(recordId.GetObject(OpenMode.ForRead), BlockTableRecord)
                                If record.IsLayout Then
                                    objectId = record.LayoutId
                                    Dim layoutObject As Layout = DirectCast(objectId.GetObject(OpenMode.ForRead), Layout)
                                    If Not tabNames.Values.Contains(layoutObject.LayoutName) Then
                                        tabNames.Add(layoutObject.TabOrder, layoutObject.LayoutName)
                                    End If
                                End If
                            Next
                            layoutTr.Abort()
                        End Using
                        Dim layouts As New List(Of EntityEnumerator)()
                        Dim paperSpaces As List(Of EntityEnumerator) = access.GetPaperSpaces()
                        If PlotHelpers.KeyOrder Is Nothing Then
                            PlotHelpers.KeyOrder = New Func(Of Integer, Integer)(AddressOf PlotHelpers.Instance.Identity)
                        End If
                        For Each tabOrder As Integer In tabNames.Keys.ToList().OrderBy(PlotHelpers.KeyOrder).ToList()
                            Dim matcher As New LayoutMatcher()
                            matcher.LayoutName = tabNames(tabOrder)
                            matcher.Match = paperSpaces.FirstOrDefault(New Func(Of EntityEnumerator, Boolean)(AddressOf matcher.MatchesLayout))
                            If matcher.Match IsNot Nothing AndAlso layouts.All(New Func(Of EntityEnumerator, Boolean)(AddressOf matcher.IsDistinct)) Then
                                layouts.Add(matcher.Match)
                            End If
                        Next
                        found.AddRange(layouts)
                    End If

                    spaces = found
                    layoutIndex = 0
                    While layoutIndex < spaces.Count
                        Dim space As EntityEnumerator = spaces(layoutIndex)
                        converter = New BlockConverter()
                        ' Each space's converter is configured on a separate thread while this UI
                        ' thread blocks on Done. A configuration failure ends the scan with that
                        ' exception.
                        Dim runner As New JobRunner() With {.Job = converter, .Done = New Threading.AutoResetEvent(False)}
                        Call New Threading.Thread(AddressOf runner.RunJob).Start()
                        runner.Done.WaitOne()
                        [Error] = runner.Failure
                        If [Error] IsNot Nothing Then
                            Return
                        End If

                        Dim progressHandler As EventHandler(Of PlotProgressEventArgs) = Owner.ProgressChanged
                        If progressHandler IsNot Nothing Then
                            progressArgs = New PlotProgressEventArgs()
                            progressArgs.Caption = StringTable.GetString(1600724169)
                            ' The progress format receives the drawing index, the drawing count,
                            ' the space index and the space count.
                            progressArgs.Description = String.Format(StringTable.GetString(1600724205), New Object() {Owner._currentIndex, Owner._dwgInfos.Count, layoutIndex, spaces.Count})
                            progressHandler.Invoke(Owner, progressArgs)
                        End If
                        WindowManager.FlushDispatcher()

                        regions = New List(Of BoundedRegion)()
                        ' With no bounding documents there is one unbounded region using the
                        ' global output direction. Otherwise there is one region per entry, with
                        ' its rectangle and that entry's direction. ColumnBeforeRow gives
                        ' ColumnFirst, RightToLeft adds RightToLeft, and BottomToTop off adds
                        ' TopToBottom; column-first, left-to-right and top-down yields ColumnFirst
                        ' Or TopToBottom.
                        If PlotPresentation.AppState.Documents.Count <= 0 Then
                            outputLayout = PlotPresentation.AppState.Analyzer.OutputDirectionSet
                            direction = EntityHandle.None
                            If outputLayout.ColumnBeforeRow Then
                                direction = EntityHandle.ColumnFirst
                            End If
                            If outputLayout.RightToLeft Then
                                direction = direction Or EntityHandle.RightToLeft
                            End If
                            If Not outputLayout.BottomToTop Then
                                direction = direction Or EntityHandle.TopToBottom
                            End If
                            regions.Add(New BoundedRegion(Nothing, direction))
                        Else
                            For Each entry As BoundingEntry In PlotPresentation.AppState.Documents
                                Dim entryRect As RectangleW2d = entry.ToRectangle()
                                outputLayout = entry.GetEntity()
                                direction = EntityHandle.None
                                If outputLayout.ColumnBeforeRow Then
                                    direction = EntityHandle.ColumnFirst
                                End If
                                If outputLayout.RightToLeft Then
                                    direction = direction Or EntityHandle.RightToLeft
                                End If
                                If Not outputLayout.BottomToTop Then
                                    direction = direction Or EntityHandle.TopToBottom
                                End If
                                regions.Add(New BoundedRegion(entryRect, direction))
                            Next
                        End If

                        Dim pattern As Regex
                        ' Each sheet name gets two substitutions and is placed twice among three
                        ' fixed string table pieces. The parts are concatenated, and any '|'
                        ' characters at the very end are trimmed before compiling. With no sheets
                        ' the pattern is Nothing.
                        If PlotPresentation.AppState.Sheets.Any() Then
                            Dim builder As New StringBuilder()
                            For Each sheet As NamedItem In PlotPresentation.AppState.Sheets
                                Dim escaped As String = sheet.Name.Replace(StringTable.GetString(1600719042), StringTable.GetString(1600723037)).Replace(StringTable.GetString(1600723046), StringTable.GetString(1600723054))
                                Dim part As String = String.Concat(New String() {StringTable.GetString(1600723063), escaped, StringTable.GetString(1600723071), escaped, StringTable.GetString(1600722958)})
                                builder.Append(part)
                            Next
                            pattern = New Regex(builder.ToString().TrimEnd(New Char() {"|"c}))
                        Else
                            pattern = Nothing
                        End If
                        converter.SetIncludePattern(pattern)
                        converter.SetLayerFilter(New EntityGroup(regions))
                        ' A collection failure is logged with the original exception, while Error
                        ' receives a FileMissingException instead.
                        Try
                            converter.Collect(space)
                        Catch ex As Exception
                            PlotPresentation.AppState.GetLogger().Error(StringTable.GetString(1600724134), ex, 0)
                            [Error] = New FileMissingException(StringTable.GetString(1600724153))
                            Return
                        End Try
                        ' Links the space's layout name to the converter that holds its collected
                        ' shapes.
                        Dim runtimeInfo As New FrameAnalyzeRuntimeInfo() With {.LayoutName = space.GetLayoutName(), .ShapeCollector = converter}
                        Dwg.FrameAnalyzeRuntimeInfos.Add(runtimeInfo)
                        layoutIndex += 1
                    End While
                    Return
                End Using
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Reports the opening step, then switches to the drawing at Dwg.FilePath. FileOpened keeps
    ''' SwitchDocument's result, which RunPlot uses to decide whether to close the drawing
    ''' afterwards.
    ''' </summary>
    Private NotInheritable Class DrawingOpener

        Public Owner As PlotManager
        Public FileOpened As Boolean
        Public Dwg As DwgInfo

        Friend Sub OpenDrawing()
            Owner.ProgressChanged?.Invoke(Owner, New PlotProgressEventArgs(StringTable.GetString(1600724169), StringTable.GetString(1600724184), Owner._currentIndex))
            FileOpened = CadHelpers.SwitchDocument(Dwg.FilePath, False)
        End Sub

    End Class

    ''' <summary>
    ''' Zooms the current view to all of the drawing's frames across layouts, whereas PlotFrames
    ''' later zooms per layout. It then marks the frames on the current layout with temporary
    ''' vectors. When confirmation is on, it also hides the wait dialog and shows WindowFrameDetail
    ''' for this drawing.
    ''' </summary>
    Private NotInheritable Class ViewFitter

        Public Dwg As DwgInfo
        Public Owner As PlotManager

        Friend Sub FitViewToFrames()
            Dim frames As List(Of FrameInfo) = Dwg.FrameInfos
            ' The rectangle selector is built once and cached in PlotHelpers.FrameRectangle for
            ' later drawings.
            Dim selector As Func(Of FrameInfo, RectangleW2d) = PlotHelpers.FrameRectangle
            If selector Is Nothing Then
                selector = New Func(Of FrameInfo, RectangleW2d)(
                    Function(frameItem As FrameInfo) As RectangleW2d
                        Dim itemRect As RectangleW2d = frameItem.RuntimeFrameCorrected.GetBaseRectangle()
                        Dim itemMatrix As Transform2D = frameItem.MatUCS
                        Dim itemMin As PointW2d = itemRect.GetMinPoint()
                        Dim itemMax As PointW2d = itemRect.GetMaxPoint()
                        itemMin = itemMin.TransformBy(itemMatrix)
                        itemMax = itemMax.TransformBy(itemMatrix)
                        Return New RectangleW2d(itemMin, itemRect.GetAngle(), itemMax)
                    End Function)
                PlotHelpers.FrameRectangle = selector
            End If
            Dim currentLayout As String
            Dim rects As IList(Of RectangleW2d) = frames.Select(selector).ToList()
            If rects IsNot Nothing AndAlso rects.Count <> 0 Then
                Dim minX As Double = Double.MaxValue
                Dim minY As Double = Double.MaxValue
                Dim maxX As Double = Double.MinValue
                Dim maxY As Double = Double.MinValue
                For Each rect As RectangleW2d In rects
                    minX = Math.Min(rect.GetMinPoint().GetX(), minX)
                    minX = Math.Min(rect.GetMaxPoint().GetX(), minX)
                    minY = Math.Min(rect.GetMinPoint().GetY(), minY)
                    minY = Math.Min(rect.GetMaxPoint().GetY(), minY)
                    maxX = Math.Max(rect.GetMinPoint().GetX(), maxX)
                    maxX = Math.Max(rect.GetMaxPoint().GetX(), maxX)
                    maxY = Math.Max(rect.GetMinPoint().GetY(), maxY)
                    maxY = Math.Max(rect.GetMaxPoint().GetY(), maxY)
                Next

                Dim extents As New Extents3d(New Point3d(minX, minY, 0), New Point3d(maxX, maxY, 0))
                Dim zoomDoc As Document = AcadApp.DocumentManager.MdiActiveDocument
                Dim zoomDb As Database = zoomDoc.Database
                Dim minPoint As Point3d = extents.MinPoint
                Dim maxPoint As Point3d = extents.MaxPoint
                Dim zoomWidth As Double
                Dim zoomHeight As Double
                ' Same fallback and zoom as in PlotFrames: extents at the origin switch to the
                ' drawing's extents, then the view is centred and padded by 15% on one axis.
                If maxPoint.Equals(New Point3d()) Then
                    If minPoint.Equals(New Point3d()) Then
                        minPoint = zoomDb.Extmin
                        maxPoint = zoomDb.Extmax
                        Dim spaceValue As Object = AcadApp.GetSystemVariable(StringTable.GetString(1600722074))
                        Dim tileValue As Integer?
                        If spaceValue Is Nothing Then
                            tileValue = Nothing
                        Else
                            tileValue = New Integer?(StringParsing.ParseInt(spaceValue.ToString(), 0))
                        End If
                        If tileValue = 1 Then
                            minPoint = zoomDb.Pextmin
                            maxPoint = zoomDb.Pextmax
                        End If
                    End If
                End If
                Using zoomTr As Transaction = zoomDoc.TransactionManager.StartTransaction()
                    Using view As ViewTableRecord = zoomDoc.Editor.GetCurrentView()
                        Dim worldToEye As Matrix3d
                        Using currentView As ViewTableRecord = AcadApp.DocumentManager.MdiActiveDocument.Editor.GetCurrentView()
                            worldToEye = Matrix3d.PlaneToWorld(currentView.ViewDirection)
                            worldToEye = Matrix3d.Displacement(currentView.Target - Point3d.Origin) * worldToEye
                            worldToEye = Matrix3d.Rotation(-currentView.ViewTwist, currentView.ViewDirection, currentView.Target) * worldToEye
                            worldToEye = worldToEye.Inverse()
                        End Using
                        Dim eyeExtents As New Extents3d(minPoint, maxPoint)
                        eyeExtents.TransformBy(worldToEye)
                        maxPoint = eyeExtents.MaxPoint
                        minPoint = eyeExtents.MinPoint
                        Dim ratio As Double = view.Width / view.Height
                        Dim center As New Point2d((maxPoint.X + minPoint.X) / 2, (maxPoint.Y + minPoint.Y) / 2)
                        zoomWidth = Math.Abs(maxPoint.X - minPoint.X)
                        zoomHeight = Math.Abs(maxPoint.Y - minPoint.Y)
                        If zoomWidth / zoomHeight < ratio Then
                            zoomHeight *= 1.15F
                        Else
                            zoomWidth *= 1.15F
                        End If
                        view.Width = zoomWidth
                        view.Height = zoomHeight
                        view.CenterPoint = center
                        zoomDoc.Editor.SetCurrentView(view)
                        zoomTr.Commit()
                    End Using
                End Using
            End If

            ' The highlight uses the frame rectangle without the MatUCS mapping, unlike the zoom
            ' above. Each frame gets four sides and two diagonals in colour 1, and drawing errors
            ' are ignored.
            currentLayout = LayoutManager.Current.CurrentLayout
            For Each frame As FrameInfo In Dwg.FrameInfos
                If frame.LayoutName = currentLayout Then
                    Dim frameRect As RectangleW2d = frame.RuntimeFrameCorrected.GetBaseRectangle()
                    Dim vectorColor As Integer = 1
                    Try
                        Dim lowerLeft As New Point3d(frameRect.GetMinPoint().GetX(), frameRect.GetMinPoint().GetY(), 0)
                        Dim upperRight As New Point3d(frameRect.GetMaxPoint().GetX(), frameRect.GetMaxPoint().GetY(), 0)
                        Dim upperLeft As New Point3d(lowerLeft.X, upperRight.Y, 0)
                        Dim lowerRight As New Point3d(upperRight.X, lowerLeft.Y, 0)
                        Dim ed As Editor = AcadApp.DocumentManager.MdiActiveDocument.Editor
                        ed.DrawVector(lowerLeft, upperLeft, vectorColor, True)
                        ed.DrawVector(lowerLeft, upperRight, vectorColor, True)
                        ed.DrawVector(lowerLeft, lowerRight, vectorColor, True)
                        ed.DrawVector(upperRight, upperLeft, vectorColor, True)
                        ed.DrawVector(upperRight, lowerRight, vectorColor, True)
                        ed.DrawVector(upperLeft, lowerRight, vectorColor, True)
                    Catch
                    End Try
                End If
            Next
            CadHelpers.UpdateScreen()
            ' ConfirmPlot is cleared for every drawing, so only the confirmation window can make
            ' it True for RunPlot's checks.
            WindowFrameDetail.ConfirmPlot = False
            If PlotPresentation.AppState.Analyzer.ConfirmFrameResult Then
                Dwg.Status = StringTable.GetString(1600724338)
                Owner.ProgressChanged?.Invoke(Owner, New PlotProgressEventArgs(Owner._currentIndex))
                WindowManager.InvokeOnUiThread(New Action(AddressOf WaitDialog.Hide))
                ' The signal is reset before the window opens, so RunPlot's WaitOne waits for this
                ' window to close rather than for an earlier one.
                WindowManager.GetFrameSignal().Reset()
                WindowFrameDetail.DwgInfo = Dwg
                WindowManager.ShowWindow(Of WindowFrameDetail)()
            End If
        End Sub

    End Class

End Class
