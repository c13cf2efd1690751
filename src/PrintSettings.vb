' Holds the plug-in's print settings and persists them as JSON through JsonSettingsBase, under
' single-letter property keys. The constructor sets the encryption key, shared-data directory and
' file name, creates every nested settings object and applies defaults. Two frame-filter
' properties raise PropertyChanged when set, so bound views can follow them.
' CloseLayerPrintSetting disables layer printing and saves, swallowing any failure.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports CALVOVEL.CAD.Persistence
Imports CALVOVEL.Common.Contracts.CAD

#Region " Save Settings"

Friend NotInheritable Class PrintSettings
    Inherits JsonSettingsBase
    Implements INotifyPropertyChanged

    Private _filterLevel As Integer
    Private _filterPer As Single

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        OutputDirectionSet = New TableLayout With {.RowBeforeColumn = True}
        ' The key, directory and file name are set here, before any Save, so the settings file has
        ' its location from the start.
        SetEncryptionKey(StringTable.GetString(1600721288))
        SetDirectory(ZTUtils.GetSharedDataPath())
        SetFileName(StringTable.GetString(1600721311))
        ' Each nested object is created here, so a fresh instance never yet loaded has no Nothing
        ' members; CloseLayerPrintSetting dereferences LayerPrintSet.
        DwgInfos = New ObservableCollection(Of DwgInfo)
        AutoScalePrintSet = New AutoScalePrintSet
        FixedPrintSet = New ScaleOptions
        EnlargePrintSet = New Margins
        FontSet = New FontSettings
        SaveSet = New SaveSettings
        LayerPrintSet = New LayerPrintSet
        ConfirmFrameResult = True
        CloseOpenedFile = True
        ContinuousMode = True
        ' Goes through the property setter, so it raises PropertyChanged; no handler can be
        ' attached yet, so nothing receives it.
        FrameFilterAreaPercentage = 2.0F
    End Sub

    ''' <summary>
    ''' The JSON key, not the property name, is what ties a saved file to the property; changing a
    ''' letter means older files no longer fill that property.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("a")>
    Public Property OutputDirectionSet As TableLayout
    <Newtonsoft.Json.JsonProperty("b")>
    Public Property ScanSpace As PlotPresentation.ScanArea
    <Newtonsoft.Json.JsonProperty("c")>
    Public Property ConfirmFrameResult As Boolean
    <Newtonsoft.Json.JsonProperty("d")>
    Public Property ContinuousMode As Boolean
    <Newtonsoft.Json.JsonProperty("e")>
    Public Property CloseOpenedFile As Boolean
    <Newtonsoft.Json.JsonProperty("f")>
    Public Property CurrentLayoutSpacePrintAllLayout As Boolean
    <Newtonsoft.Json.JsonProperty("g")>
    Public Property PlotStyle As String
    <Newtonsoft.Json.JsonProperty("h")>
    Public Property DwgInfos As ObservableCollection(Of DwgInfo)
    <Newtonsoft.Json.JsonProperty("i")>
    Public Property LastSelectedDir As String
    <Newtonsoft.Json.JsonProperty("j")>
    Public Property AutoScalePrintSet As AutoScalePrintSet
    <Newtonsoft.Json.JsonProperty("k")>
    Public Property FixedPrintSet As ScaleOptions
    <Newtonsoft.Json.JsonProperty("l")>
    Public Property EnlargePrintSet As Margins
    <Newtonsoft.Json.JsonProperty("m")>
    Public Property FontSet As FontSettings
    <Newtonsoft.Json.JsonProperty("n")>
    Public Property FrameFilterLevel As Integer
        Get
            Return _filterLevel
        End Get
        Set(value As Integer)
            _filterLevel = value
            ' Listeners match this name against the property they bind to, so the table entry has
            ' to stay in step with this property.
            OnPropertyChanged(StringTable.GetString(1600721338))
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty("o")>
    Public Property FrameFilterAreaPercentage As Single
        Get
            Return _filterPer
        End Get
        Set(value As Single)
            _filterPer = value
            OnPropertyChanged(StringTable.GetString(1600724561))
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty("p")>
    Public Property SaveSet As SaveSettings
    <Newtonsoft.Json.JsonProperty("q")>
    Public Property LayerPrintSet As LayerPrintSet

    ''' <summary>
    ''' Turns the layer print options off and saves that; called first when the plug-in unloads,
    ''' so nothing here may stop the unloading.
    ''' </summary>
    Public Sub CloseLayerPrintSetting()
        ' If Save throws, the in-memory flag is already False but the file may still hold the old
        ' value.
        Try
            LayerPrintSet.Enable = False
            Save()
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub OnPropertyChanged(propertyName As String)
        ' With no subscribers, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
#End Region
