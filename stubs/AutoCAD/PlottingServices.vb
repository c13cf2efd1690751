' Stand-in for AutoCAD's Autodesk.AutoCAD.PlottingServices namespace: plot-style list, plot
' validation and a plot engine that writes its output file (a plain-text sheet: the settings and
' every visible entity of the layout inside the plot window).
Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcRx = Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.PlottingServices

    Public NotInheritable Class PlotConfigManager
        Private Sub New()
        End Sub

        ''' <summary>Full paths of the .ctb files in the plot-style folder.</summary>
        Public Shared ReadOnly Property ColorDependentPlotStyles As Specialized.StringCollection
            Get
                Dim result As New Specialized.StringCollection()
                result.AddRange(Directory.GetFiles(HostEnvironment.PlotStylesFolder, "*.ctb").OrderBy(Function(f) f).ToArray())
                Return result
            End Get
        End Property
    End Class

    Public Enum MatchingPolicy
        MatchEnabled = 0
    End Enum

    ''' <summary>Paper bounds of a medium (only carried as a value by the plug-in).</summary>
    Public NotInheritable Class MediaBounds
    End Class

    Public NotInheritable Class PlotInfo
        Private _layout As ObjectId
        Private _overrideSettings As PlotSettings
        Private _validatedSettings As PlotSettings

        Public Property Layout As ObjectId
            Get
                Return _layout
            End Get
            Set(ByVal value As ObjectId)
                _layout = value
            End Set
        End Property

        Public Property OverrideSettings As PlotSettings
            Get
                Return _overrideSettings
            End Get
            Set(ByVal value As PlotSettings)
                _overrideSettings = value
            End Set
        End Property

        Public ReadOnly Property ValidatedSettings As PlotSettings
            Get
                Return _validatedSettings
            End Get
        End Property

        Friend Sub SetValidated(ByVal value As PlotSettings)
            _validatedSettings = value
        End Sub
    End Class

    Public NotInheritable Class PlotInfoValidator
        Private _mediaMatchingPolicy As MatchingPolicy

        Public Property MediaMatchingPolicy As MatchingPolicy
            Get
                Return _mediaMatchingPolicy
            End Get
            Set(ByVal value As MatchingPolicy)
                _mediaMatchingPolicy = value
            End Set
        End Property

        ''' <summary>Settles the settings a plot uses: the override, else the layout's own.</summary>
        Public Sub Validate(ByVal info As PlotInfo)
            If info.Layout.IsNull Then Throw New AcRx.Exception(AcRx.ErrorStatus.NullObjectId, "plot info has no layout")
            ' Here the chosen settings pass through unchanged, and MediaMatchingPolicy is never
            ' read. AutoCAD's validator checks the settings against the plot device and its media,
            ' so its validated settings can differ from the ones given.
            Dim settings As PlotSettings = info.OverrideSettings
            If settings Is Nothing Then settings = TryCast(info.Layout.Database.Lookup(info.Layout), Layout)
            If settings Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "plot info has no layout")
            info.SetValidated(settings)
        End Sub
    End Class

    Public NotInheritable Class PlotPageInfo
    End Class

    ''' <summary>Progress of a plot; the console host shows none of it.</summary>
    Public NotInheritable Class PlotProgressDialog
        Implements IDisposable

        Public Property LowerPlotProgressRange As Integer
        Public Property UpperPlotProgressRange As Integer
        Public Property PlotProgressPos As Integer
        Public Property LowerSheetProgressRange As Integer
        Public Property UpperSheetProgressRange As Integer
        Public Property SheetProgressPos As Integer
        Public Property IsVisible As Boolean

        Public Sub New(ByVal isPreview As Boolean, ByVal numberOfSheets As Integer, ByVal showCancelSheetButton As Boolean)
        End Sub

        Public Sub OnBeginPlot()
        End Sub

        Public Sub OnEndPlot()
        End Sub

        Public Sub OnBeginSheet()
        End Sub

        Public Sub OnEndSheet()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class PlotFactory
        Private Sub New()
        End Sub

        Public Shared Function CreatePublishEngine() As PlotEngine
            Return New PlotEngine()
        End Function
    End Class

    ''' <summary>
    ''' Runs Begin/End Plot, Document, Page and GenerateGraphics in AutoCAD's order (out of order
    ''' throws). Plotting to a file writes that file at BeginDocument and a page per BeginPage; a
    ''' name without folder is put in the host's plot-output folder.
    ''' </summary>
    Public NotInheritable Class PlotEngine
        Implements IDisposable

        Private _stage As Integer
        Private _fileName As String

        Friend Sub New()
        End Sub

        Private Sub Advance(ByVal expected As Integer, ByVal [next] As Integer)
            If _stage <> expected Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "plot steps out of order")
            _stage = [next]
        End Sub

        Public Sub BeginPlot(ByVal plotProgress As PlotProgressDialog, ByVal parameters As Object)
            Advance(0, 1)
        End Sub

        Public Sub BeginDocument(ByVal plotInfo As PlotInfo, ByVal documentName As String, ByVal parameters As Object, ByVal copies As Integer, ByVal plotToFile As Boolean, ByVal fileName As String)
            Advance(1, 2)
            If Not plotToFile Then Return
            ' A file name without folder (or none) lands in the host's plot-output folder.
            If String.IsNullOrEmpty(fileName) Then fileName = IO.Path.GetFileNameWithoutExtension(documentName) & ".plt"
            _fileName = IO.Path.Combine(HostEnvironment.PlotOutputFolder, HostEnvironment.NormalizePath(fileName))
            File.WriteAllText(_fileName, "PLOT" & vbLf & "document" & vbTab & documentName & vbLf & "copies" & vbTab & copies & vbLf)
        End Sub

        Public Sub BeginPage(ByVal pageInfo As PlotPageInfo, ByVal plotInfo As PlotInfo, ByVal lastPage As Boolean, ByVal parameters As Object)
            Advance(2, 3)
            If _fileName Is Nothing Then Return
            Dim settings As PlotSettings = plotInfo.ValidatedSettings
            If settings Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "plot info not validated")
            Dim layout As Layout = DirectCast(plotInfo.Layout.Database.Lookup(plotInfo.Layout), Layout)
            File.AppendAllText(_fileName, DescribePage(layout, settings))
        End Sub

        Private Shared Function DescribePage(ByVal layout As Layout, ByVal settings As PlotSettings) As String
            Dim text As New Text.StringBuilder()
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim window As Extents2d = settings.PlotWindowArea
            text.Append("page" & vbTab & layout.LayoutName & vbLf)
            text.Append("device" & vbTab & settings.PlotConfigurationName & vbTab & settings.CanonicalMediaName & vbLf)
            text.Append("style" & vbTab & settings.CurrentStyleSheet & vbLf)
            text.Append(String.Format(inv, "scale{0}{1}:{2}{0}rotation{0}{3}{0}units{0}{4}{5}", vbTab, settings.CustomPrintScale.Numerator, settings.CustomPrintScale.Denominator, settings.PlotRotation, settings.PlotPaperUnits, vbLf))
            text.Append(String.Format(inv, "window{0}{1},{2}{0}{3},{4}{5}", vbTab, window.MinPoint.X, window.MinPoint.Y, window.MaxPoint.X, window.MaxPoint.Y, vbLf))
            Dim db As Database = layout.Database
            Dim space As BlockTableRecord = DirectCast(db.Lookup(layout.BlockTableRecordId), BlockTableRecord)
            For Each id As ObjectId In space.EntityIds()
                Dim ent As Entity = TryCast(db.Lookup(id), Entity)
                If ent Is Nothing OrElse Not ent.Visible Then Continue For
                Dim layer As LayerTableRecord = If(ent.LayerId.IsNull, Nothing, TryCast(db.Lookup(ent.LayerId), LayerTableRecord))
                If layer IsNot Nothing AndAlso (layer.IsOff OrElse layer.IsFrozen OrElse Not layer.IsPlottable) Then Continue For
                Dim box As Extents3d
                Try
                    box = ent.GeometricExtents
                Catch ex As AcRx.Exception
                    Continue For
                End Try
                If settings.PlotType = PlotType.Window AndAlso (box.MaxPoint.X < window.MinPoint.X OrElse box.MinPoint.X > window.MaxPoint.X OrElse box.MaxPoint.Y < window.MinPoint.Y OrElse box.MinPoint.Y > window.MaxPoint.Y) Then Continue For
                text.Append(String.Format(inv, "{1}{0}{2}{0}{3},{4}{0}{5},{6}{7}", vbTab, ent.GetType().Name, ent.Layer, box.MinPoint.X, box.MinPoint.Y, box.MaxPoint.X, box.MaxPoint.Y, vbLf))
            Next
            Return text.ToString()
        End Function

        Public Sub BeginGenerateGraphics(ByVal parameters As Object)
            Advance(3, 4)
        End Sub

        Public Sub EndGenerateGraphics(ByVal parameters As Object)
            Advance(4, 5)
        End Sub

        Public Sub EndPage(ByVal parameters As Object)
            Advance(5, 2)
            If _fileName IsNot Nothing Then File.AppendAllText(_fileName, "end page" & vbLf)
        End Sub

        Public Sub EndDocument(ByVal parameters As Object)
            If _stage < 2 Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "plot steps out of order")
            _stage = 6
        End Sub

        Public Sub EndPlot(ByVal parameters As Object)
            Advance(6, 7)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
