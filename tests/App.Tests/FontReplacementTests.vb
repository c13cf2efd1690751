Imports Autodesk.AutoCAD.ApplicationServices

<Collection("Active drawing")>
Public Class FontReplacementTests
    <Fact>
    Public Sub LabelWithNoMissingFontAndNoReplacementGivesText()
        Assert.Equal(String.Empty, New DisplayLabel().ToString())
    End Sub

    ''' <summary>
    ''' A drawing made while none is active is handled in its own editor; with no font names set,
    ''' nothing is replaced.
    ''' </summary>
    <Fact>
    Public Sub NewDrawingIsHandledWhenNoDrawingIsActive()
        Dim app As New CALVOVEL.CAD.Environment.CADApp()
        Dim output As New StringWriter()
        app.Initialize()
        Try
            For Each doc As Document In Core.Application.DocumentManager
                doc.CloseAndDiscard()
            Next
            PlotPresentation.AppState.Analyzer.FontSet.Enable = True
            HostEnvironment.Output = output
            Core.Application.DocumentManager.Open("fonts-new.dwg", False)
        Finally
            PlotPresentation.AppState.Analyzer.FontSet.Enable = False
            HostEnvironment.Output = TextWriter.Null
            app.Terminate()
        End Try
        Assert.Contains("分层打印是否开启：否", output.ToString())
    End Sub
End Class
