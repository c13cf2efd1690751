Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

''' <summary>Picks read typed input in the active drawing, so nothing else may run meanwhile.</summary>
<CollectionDefinition("Active drawing", DisableParallelization:=True)>
Public Class ActiveDrawingCollection
End Class

<Collection("Active drawing")>
Public Class DrawingSideTests

    ''' <summary>
    ''' Reads the layer in its own transaction and returns its off, frozen and plottable flags in
    ''' that order, which is the order of the expected arrays below.
    ''' </summary>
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
        ' Each option opens its own drawing, named from the option's integer value, so layers
        ' added for one case never meet another.
        Dim doc As Document = Core.Application.DocumentManager.Open("layers-" & CInt(options) & ".dwg", False)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim layers = CType(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable)
            ' Each layer starts with exactly one flag away from its default, so the option has one
            ' layer to act on and two it must leave alone.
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

        ' Each layer keeps its starting flag unless the option is the one that matches it, and no
        ' option touches the other two flags of any layer.
        Assert.Equal({options <> LayerOptions.TurnOn, False, True}, LayerState(doc, "off"))
        Assert.Equal({False, options <> LayerOptions.Thaw, True}, LayerState(doc, "frozen"))
        Assert.Equal({False, False, options = LayerOptions.Plottable}, LayerState(doc, "noplot"))
    End Sub

    <Fact>
    Public Sub PlotterFileIsReadAndWrittenBack()
        ' The header is exactly 48 characters (18 + 8 + 9, then 2 for the CRLF, then 11), filling
        ' the 48 bytes written below; 12 zero bytes then complete a 60-byte prefix before the
        ' deflated body.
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
        ' Plain key=value lines become attributes, a quoted value is kept under its key plus a
        ' .string suffix without the quote, and a name{ ... } block becomes a child reached by its
        ' name.
        Assert.Equal("1", store.GetAttributes()("meta_version"))
        Assert.Equal("A3 pdf", store.GetAttributes()("description.string"))
        Assert.Equal("A3", store("media").GetAttributes()("size"))

        Dim copy As String = source & ".copy.pc3"
        ' Saving to a new file and reopening it must give back the same header, so the prefix is
        ' written out as well as the body.
        store.SaveToFile(copy, False)
        Assert.Equal(header, New ConfigStore(copy).Header.GetText())
    End Sub

    <Fact>
    Public Sub SelectionIsEmptyWhenNothingIsPreselected()
        Using access As New DocumentAccess(Core.Application.DocumentManager.Open("no-selection.dwg", False))
            Assert.True(access.GetImpliedSelection().IsSelectionEmpty())
        End Using
    End Sub

    ''' <summary>
    ''' Builds a file with a blank 60-byte prefix, the same size as the header block above, followed
    ''' by the deflated body.
    ''' </summary>
    Private Shared Function ConfigFile(body As String) As String
        Dim name As String = Path.Combine(Path.GetTempPath(), "config" & Guid.NewGuid().ToString("N") & ".pc3")
        Using file As New FileStream(name, FileMode.Create)
            file.Write(New Byte(59) {}, 0, 60)
            Using deflater As New DeflaterOutputStream(file)
                Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(body)
                deflater.Write(bytes, 0, bytes.Length)
            End Using
        End Using
        Return name
    End Function

    <Fact>
    Public Sub ConfigStoreLoadsTheNamedFileAndKeepsAnEmptyValueAsText()
        Dim store As New ConfigStore(ConfigFile("meta_version=1" & vbLf))
        ' The nested block holds one line that binds the name blank and one line with nothing
        ' after its equals sign; the lookup must return that empty value as text.
        Dim entry As String = String.Join(vbLf, StringTable.GetString(1600725366) & "{", "a{", StringTable.GetString(1600726484) & "=blank", StringTable.GetString(1600725277) & "=", "}", "}", "")
        store.LoadFromFile(ConfigFile(entry))
        Assert.Equal("", store.GetValue("blank"))
    End Sub

    <Fact>
    Public Sub ReportGroupNamesANewItemAfterTheHighestAfterARemoval()
        Dim group As New ReportGroup()
        Dim extras As PropertyNode = group.AddChild(StringTable.GetString(1600725883), Nothing)
        For i As Integer = 1 To 3
            group.AddItem(New ReportEntry(New PropertyNode()))
        Next
        ' Removing the middle child, named 1, leaves 0 and 2; the next item takes 3, one past the
        ' highest remaining name, instead of refilling the gap or counting children.
        extras.GetChildren().Remove(extras.GetChildren().ElementAt(1))
        group.AddItem(New ReportEntry(New PropertyNode()))
        Assert.Equal({"0", "2", "3"}, extras.Select(Function(x) x.GetName()))
    End Sub

    Private Shared Sub Typed(answers As String)
        ' Prompts read the typed answers from this reader one line at a time, and running out of
        ' lines ends the prompt; prompt text is thrown away.
        HostEnvironment.Input = New StringReader(answers)
        HostEnvironment.Output = TextWriter.Null
    End Sub

    <Fact>
    Public Sub PickRectangleSortsTheTypedCornersAndGivesZerosOnCancel()
        Core.Application.DocumentManager.Open("pick-rectangle.dwg", False)
        Typed("5,1" & vbLf & "2,4" & vbLf)
        ' The corners typed as (5,1) and (2,4) are sorted axis by axis, giving min (2,1) and max
        ' (5,4) whatever order they come in.
        Dim box As Extents3d = CadHelpers.PickRectangle()
        Assert.Equal(New Point3d(2, 1, 0), box.MinPoint)
        Assert.Equal(New Point3d(5, 4, 0), box.MaxPoint)
        ' Only one corner is typed, so the second prompt meets the end of input and the result is
        ' a default Extents3d.
        Typed("7,7" & vbLf)
        Assert.True(CadHelpers.PickRectangle() = New Extents3d())
    End Sub

    <Fact>
    Public Sub PickEntityNameGivesTheBlockNameOrTheLineLayer()
        Dim doc As Document = Core.Application.DocumentManager.Open("pick-entity.dwg", False)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim layers = CType(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable)
            layers.Add(New LayerTableRecord() With {.Name = "walls"})
            Dim blocks = CType(tr.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
            Dim door As New BlockTableRecord() With {.Name = "DOOR"}
            Dim doorId As ObjectId = blocks.Add(door)
            door.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(10, 10, 0)))
            Dim model = CType(tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
            ' The door block's line runs from 0,0 to 10,10, so with the block inserted at 100,100
            ' the line passes through the first picked point, 105,105.
            model.AppendEntity(New BlockReference(New Point3d(100, 100, 0), doorId))
            model.AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(50, 0, 0)) With {.Layer = "walls"})
            tr.Commit()
        End Using

        Typed("105,105" & vbLf & "20,0" & vbLf)
        Dim onLayer As Boolean
        Dim picked As Point3d
        ' A pick on a block reference gives the block's name with onLayer False; a pick on a plain
        ' line gives its layer with onLayer True, and the picked point comes back in picked.
        Assert.Equal("DOOR", CadHelpers.PickEntityName(onLayer, picked))
        Assert.False(onLayer)
        Assert.Equal("walls", CadHelpers.PickEntityName(onLayer, picked))
        Assert.True(onLayer)
        Assert.Equal(New Point3d(20, 0, 0), picked)
    End Sub
End Class
