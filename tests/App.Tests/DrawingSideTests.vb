Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

Public Class DrawingSideTests

    Private Shared Function LayerState(doc As Document, name As String) As Boolean()
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim layers = CType(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
            Dim layer = CType(tr.GetObject(layers(name), OpenMode.ForRead), LayerTableRecord)
            Return {layer.IsOff, layer.IsFrozen, layer.IsPlottable}
        End Using
    End Function

    <Theory>
    <InlineData(LayerOptions.ShowHidden)>
    <InlineData(LayerOptions.ThawFrozen)>
    <InlineData(LayerOptions.EnablePlot)>
    Public Sub ApplyLayerStatesChangesOnlyTheFlaggedState(options As LayerOptions)
        Dim doc As Document = Core.Application.DocumentManager.Open("layers-" & CInt(options) & ".dwg", False)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim layers = CType(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable)
            For Each layer In {New LayerTableRecord() With {.Name = "off", .IsOff = True},
                               New LayerTableRecord() With {.Name = "frozen", .IsFrozen = True},
                               New LayerTableRecord() With {.Name = "noplot", .IsPlottable = False}}
                layers.Add(layer)
                tr.AddNewlyCreatedDBObject(layer, True)
            Next
            tr.Commit()
        End Using

        Using access As New DocumentAccess(doc)
            LayerStateApplier.ApplyLayerStates(access, options)
        End Using

        Assert.Equal({options <> LayerOptions.TurnOn, False, True}, LayerState(doc, "off"))
        Assert.Equal({False, options <> LayerOptions.Thaw, True}, LayerState(doc, "frozen"))
        Assert.Equal({False, False, options = LayerOptions.Plottable}, LayerState(doc, "noplot"))
    End Sub

    <Fact>
    Public Sub PlotterFileIsReadAndWrittenBack()
        Dim header As String = "PIAFILEVERSION_2.0,PC3VER1,compress" & vbCrLf & "pmzlibcodec"
        Dim body As Byte() = System.Text.Encoding.Default.GetBytes("meta_version=1" & vbLf & "description=""A3 pdf" & vbLf & "media{" & vbLf & "size=A3" & vbLf & "}" & vbLf)
        Dim source As String = Path.Combine(Path.GetTempPath(), "plotter" & Guid.NewGuid().ToString("N") & ".pc3")
        Using file As New FileStream(source, FileMode.Create)
            file.Write(System.Text.Encoding.Default.GetBytes(header), 0, 48)
            file.Write(New Byte(11) {}, 0, 12)
            Using deflater As New DeflaterOutputStream(file)
                deflater.Write(body, 0, body.Length)
            End Using
        End Using

        Dim store As New ConfigStore(source)
        Assert.Equal(header, store.Header.GetText())
        Assert.Equal("1", store.GetAttributes()("meta_version"))
        Assert.Equal("A3 pdf", store.GetAttributes()("description.string"))
        Assert.Equal("A3", store("media").GetAttributes()("size"))

        Dim copy As String = source & ".copy.pc3"
        store.SaveToFile(copy, False)
        Assert.Equal(header, New ConfigStore(copy).Header.GetText())
    End Sub
End Class
