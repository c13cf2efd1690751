Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Customization

<Collection("Settings file")>
Public Class PluginStartTests
    <Fact>
    Public Sub InitializeLoadsTheMenuAndTerminateRemovesIt()
        Dim acadCui As String = Path.Combine(CStr(Core.Application.GetSystemVariable("Acadcuiloadlocation")), "acad.cuix")
        ' The menu file is named from the host's major and minor version, so each version has its
        ' own copy in the shared data folder.
        Dim menu As String = Path.Combine(ZTUtils.GetSharedDataPath(), String.Format("ZTCADM{0}.{1}.cuix", Core.Application.Version.Major, Core.Application.Version.Minor))
        Dim app As New CALVOVEL.CAD.Environment.CADApp()

        app.Initialize()
        Assert.True(File.Exists(menu))
        ' Initialize must both write the menu file and register it as a partial menu of the main
        ' acad.cuix.
        Assert.True(New CustomizationSection(acadCui).PartialCuiFiles.Contains(menu))

        ' Layer printing is turned on just before Terminate; the settings written afterwards must
        ' still show it off.
        PlotPresentation.AppState.Analyzer.LayerPrintSet.Enable = True
        app.Terminate()
        Assert.False(File.Exists(menu))
        Assert.False(New CustomizationSection(acadCui).PartialCuiFiles.Contains(menu))
        Dim saved As New PrintSettings()
        Assert.True(saved.Load())
        Assert.False(saved.LayerPrintSet.Enable)
    End Sub
End Class
