' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace, part 3: layouts, plot
' settings and their validator, views.
Imports Autodesk.AutoCAD.Geometry
Imports AcRx = Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Only two plot types exist here, while AutoCAD's PlotType also has Extents, Limits, View and
    ''' Layout.
    ''' </summary>
    Public Enum PlotType
        Display = 0
        Window = 1
    End Enum

    ''' <summary>
    ''' Only two rotations exist here, and Degrees270 has the value 1. AutoCAD's PlotRotation also
    ''' has Degrees090 and Degrees180, with Degrees270 as 3.
    ''' </summary>
    Public Enum PlotRotation
        Degrees000 = 0
        Degrees270 = 1
    End Enum

    ''' <summary>
    ''' Only millimetres exist here, while AutoCAD's PlotPaperUnit also has Inches and Pixels.
    ''' </summary>
    Public Enum PlotPaperUnit
        Millimeters = 0
    End Enum

    Public Structure CustomScale
        Private ReadOnly _numerator As Double
        Private ReadOnly _denominator As Double

        Public Sub New(ByVal numerator As Double, ByVal denominator As Double)
            _numerator = numerator
            _denominator = denominator
        End Sub

        Public ReadOnly Property Numerator As Double
            Get
                Return _numerator
            End Get
        End Property

        Public ReadOnly Property Denominator As Double
            Get
                Return _denominator
            End Get
        End Property
    End Structure

    ''' <summary>How a sheet is plotted; set through PlotSettingsValidator.</summary>
    Public Class PlotSettings
        Inherits DBObject

        Private _modelType As Boolean
        Private _plotPlotStyles As Boolean
        Private _printLineweights As Boolean
        Private _plotTransparency As Boolean
        Private _plotWindowArea As Extents2d
        Private _plotType As PlotType = PlotType.Display
        Private _currentStyleSheet As String = String.Empty
        Private _customPrintScale As New CustomScale(1, 1)
        Private _plotRotation As PlotRotation
        Private _plotConfigurationName As String = "None"
        Private _canonicalMediaName As String = String.Empty
        Private _plotPaperUnits As PlotPaperUnit = PlotPaperUnit.Millimeters

        Public Sub New(ByVal modelType As Boolean)
            _modelType = modelType
        End Sub

        ''' <summary>Takes every plot setting of another PlotSettings (a Layout too).</summary>
        Public Sub CopyFrom(ByVal other As DBObject)
            Dim source As PlotSettings = DirectCast(other, PlotSettings)
            For Each field As Reflection.FieldInfo In GetType(PlotSettings).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                field.SetValue(Me, field.GetValue(source))
            Next
        End Sub

        Public ReadOnly Property ModelType As Boolean
            Get
                Return _modelType
            End Get
        End Property

        Public Property PlotPlotStyles As Boolean
            Get
                Return _plotPlotStyles
            End Get
            Set(ByVal value As Boolean)
                _plotPlotStyles = value
            End Set
        End Property

        Public Property PrintLineweights As Boolean
            Get
                Return _printLineweights
            End Get
            Set(ByVal value As Boolean)
                _printLineweights = value
            End Set
        End Property

        Public Property PlotTransparency As Boolean
            Get
                Return _plotTransparency
            End Get
            Set(ByVal value As Boolean)
                _plotTransparency = value
            End Set
        End Property

        Public ReadOnly Property PlotWindowArea As Extents2d
            Get
                Return _plotWindowArea
            End Get
        End Property

        Public ReadOnly Property PlotType As PlotType
            Get
                Return _plotType
            End Get
        End Property

        Public ReadOnly Property CurrentStyleSheet As String
            Get
                Return _currentStyleSheet
            End Get
        End Property

        Public ReadOnly Property CustomPrintScale As CustomScale
            Get
                Return _customPrintScale
            End Get
        End Property

        Public ReadOnly Property PlotRotation As PlotRotation
            Get
                Return _plotRotation
            End Get
        End Property

        Public ReadOnly Property PlotConfigurationName As String
            Get
                Return _plotConfigurationName
            End Get
        End Property

        Public ReadOnly Property CanonicalMediaName As String
            Get
                Return _canonicalMediaName
            End Get
        End Property

        Public ReadOnly Property PlotPaperUnits As PlotPaperUnit
            Get
                Return _plotPaperUnits
            End Get
        End Property

        Friend Sub SetWindow(ByVal value As Extents2d)
            _plotWindowArea = value
        End Sub

        Friend Sub SetType(ByVal value As PlotType)
            _plotType = value
        End Sub

        Friend Sub SetStyleSheet(ByVal value As String)
            _currentStyleSheet = value
        End Sub

        Friend Sub SetScale(ByVal value As CustomScale)
            _customPrintScale = value
        End Sub

        Friend Sub SetRotation(ByVal value As PlotRotation)
            _plotRotation = value
        End Sub

        Friend Sub SetDevice(ByVal device As String, ByVal media As String)
            _plotConfigurationName = device
            _canonicalMediaName = media
        End Sub

        Friend Sub SetUnits(ByVal value As PlotPaperUnit)
            _plotPaperUnits = value
        End Sub
    End Class

    ''' <summary>A layout: a tab of the drawing tied to model space or to a paper space block.</summary>
    Public NotInheritable Class Layout
        Inherits PlotSettings

        Private _layoutName As String = String.Empty
        Private _tabOrder As Integer
        Private _blockTableRecordId As ObjectId

        Public Sub New(ByVal modelType As Boolean)
            MyBase.New(modelType)
        End Sub

        Public Property LayoutName As String
            Get
                Return _layoutName
            End Get
            Set(ByVal value As String)
                _layoutName = value
            End Set
        End Property

        Public Property TabOrder As Integer
            Get
                Return _tabOrder
            End Get
            Set(ByVal value As Integer)
                _tabOrder = value
            End Set
        End Property

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return _blockTableRecordId
            End Get
        End Property

        Friend Sub SetBlockTableRecordId(ByVal value As ObjectId)
            _blockTableRecordId = value
        End Sub
    End Class

    ''' <summary>Switches layouts of the active drawing.</summary>
    Public NotInheritable Class LayoutManager
        Private Shared ReadOnly _current As New LayoutManager()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return _current
            End Get
        End Property

        Private Shared Function Db() As Database
            Dim doc = ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NoDocument)
            Return doc.Database
        End Function

        Private Shared Function Layouts(ByVal database As Database) As List(Of Layout)
            Dim blocks As BlockTable = DirectCast(database.Lookup(database.BlockTableId), BlockTable)
            Dim result As New List(Of Layout)
            For Each id As ObjectId In blocks
                Dim rec As BlockTableRecord = DirectCast(database.Lookup(id), BlockTableRecord)
                If rec.IsLayout Then result.Add(DirectCast(database.Lookup(rec.LayoutId), Layout))
            Next
            Return result
        End Function

        ''' <summary>Name of the current tab; setting a layout name makes it current.</summary>
        Public Property CurrentLayout As String
            Get
                Dim database As Database = Db()
                Dim space As BlockTableRecord = DirectCast(database.Lookup(database.CurrentSpaceId), BlockTableRecord)
                Return DirectCast(database.Lookup(space.LayoutId), Layout).LayoutName
            End Get
            Set(ByVal value As String)
                Dim database As Database = Db()
                Dim target As Layout = Layouts(database).FirstOrDefault(Function(l) String.Equals(l.LayoutName, value, StringComparison.OrdinalIgnoreCase))
                If target Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "no layout " & value)
                If target.ModelType Then
                    database.TileMode = True
                Else
                    database.SetCurrentPaperSpace(target.BlockTableRecordId)
                    database.TileMode = False
                End If
            End Set
        End Property
    End Class

    ''' <summary>Sets plot settings; the device must be "None" or a configuration in the plotter folder, the style sheet one in the plot-style folder.</summary>
    Public NotInheritable Class PlotSettingsValidator
        Private Shared ReadOnly _current As New PlotSettingsValidator()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As PlotSettingsValidator
            Get
                Return _current
            End Get
        End Property

        Public Sub SetPlotWindowArea(ByVal plotSet As PlotSettings, ByVal window As Extents2d)
            plotSet.SetWindow(window)
        End Sub

        Public Sub SetPlotType(ByVal plotSet As PlotSettings, ByVal type As PlotType)
            plotSet.SetType(type)
        End Sub

        ''' <summary>
        ''' The body is empty, so nothing is refreshed. AutoCAD's RefreshLists rebuilds the device
        ''' and media lists for the settings.
        ''' </summary>
        Public Sub RefreshLists(ByVal plotSet As PlotSettings)
        End Sub

        Public Sub SetCurrentStyleSheet(ByVal plotSet As PlotSettings, ByVal styleSheetName As String)
            If Not String.IsNullOrEmpty(styleSheetName) Then
                Dim found As Boolean = IO.Directory.GetFiles(HostEnvironment.PlotStylesFolder).Any(Function(f) String.Equals(IO.Path.GetFileName(f), IO.Path.GetFileName(HostEnvironment.NormalizePath(styleSheetName)), StringComparison.OrdinalIgnoreCase))
                If Not found Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "plot style not found: " & styleSheetName)
            End If
            plotSet.SetStyleSheet(styleSheetName)
        End Sub

        ''' <summary>The plot file records only the custom scale, so this one is not kept.</summary>
        Public Sub SetUseStandardScale(ByVal plotSet As PlotSettings, ByVal useStandard As Boolean)
        End Sub

        Public Sub SetCustomPrintScale(ByVal plotSet As PlotSettings, ByVal scale As CustomScale)
            If scale.Numerator <= 0 OrElse scale.Denominator <= 0 Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "scale must be positive")
            plotSet.SetScale(scale)
        End Sub

        ''' <summary>The plot file records no placement on the paper, so this one is not kept.</summary>
        Public Sub SetPlotCentered(ByVal plotSet As PlotSettings, ByVal isCentered As Boolean)
        End Sub

        ''' <summary>The plot file records no placement on the paper, so this one is not kept.</summary>
        Public Sub SetPlotOrigin(ByVal plotSet As PlotSettings, ByVal origin As Point2d)
        End Sub

        Public Sub SetPlotRotation(ByVal plotSet As PlotSettings, ByVal rotation As PlotRotation)
            plotSet.SetRotation(rotation)
        End Sub

        Public Sub SetPlotConfigurationName(ByVal plotSet As PlotSettings, ByVal plotDeviceName As String, ByVal mediaName As String)
            If Not String.Equals(plotDeviceName, "None", StringComparison.OrdinalIgnoreCase) Then
                Dim wanted As String = IO.Path.GetFileNameWithoutExtension(If(plotDeviceName, String.Empty))
                Dim found As Boolean = IO.Directory.GetFiles(HostEnvironment.PlottersFolder).Any(Function(f) String.Equals(IO.Path.GetFileNameWithoutExtension(f), wanted, StringComparison.OrdinalIgnoreCase))
                If Not found Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "plot device not found: " & plotDeviceName)
            End If
            ' Only the device is checked, and mediaName is stored as given. AutoCAD rejects a
            ' canonical media name that the chosen device does not offer.
            plotSet.SetDevice(plotDeviceName, mediaName)
        End Sub

        Public Sub SetPlotPaperUnits(ByVal plotSet As PlotSettings, ByVal units As PlotPaperUnit)
            plotSet.SetUnits(units)
        End Sub
    End Class

    ''' <summary>A view: what the screen shows.</summary>
    Public NotInheritable Class ViewTableRecord
        Inherits SymbolTableRecord

        Private _viewDirection As New Vector3d(0, 0, 1)
        Private _target As Point3d
        Private _viewTwist As Double
        Private _width As Double = 420
        Private _height As Double = 297
        Private _centerPoint As Point2d

        Public Property ViewDirection As Vector3d
            Get
                Return _viewDirection
            End Get
            Set(ByVal value As Vector3d)
                _viewDirection = value
            End Set
        End Property

        Public Property Target As Point3d
            Get
                Return _target
            End Get
            Set(ByVal value As Point3d)
                _target = value
            End Set
        End Property

        Public Property ViewTwist As Double
            Get
                Return _viewTwist
            End Get
            Set(ByVal value As Double)
                _viewTwist = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(ByVal value As Double)
                _width = value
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

        Public Property CenterPoint As Point2d
            Get
                Return _centerPoint
            End Get
            Set(ByVal value As Point2d)
                _centerPoint = value
            End Set
        End Property

        Friend Function Copy() As ViewTableRecord
            Return DirectCast(Snapshot(), ViewTableRecord)
        End Function
    End Class

End Namespace
