Imports System.Text
Imports CALVOVEL.CAD.Persistence

<Collection("Settings file")>
Public Class SettingsTests
    <Fact>
    Public Sub PrintSettingsAreKeptEncryptedAndCompressedAcrossRuns()
        ' The test sets a plain value, members of nested sets and a replaced object, so each kind
        ' of member must survive encryption and compression.
        Dim saved As New PrintSettings()
        saved.PlotStyle = "monochrome.ctb"
        saved.FrameFilterLevel = 3
        saved.OutputDirectionSet = New TableLayout With {.ColumnBeforeRow = True, .RightToLeft = True}
        saved.EnlargePrintSet.Top = 5
        saved.SaveSet.IsLastSaveDir = False
        saved.SaveSet.LastSaveDir = "/tmp/plots"
        saved.LayerPrintSet.Enable = True
        ' AppState reads the file at the default place when it starts; the rest runs in a folder
        ' of its own.
        saved.Save()
        Dim folder = Path.Combine(Path.GetTempPath(), "settings" & Guid.NewGuid().ToString("N"))
        saved.SetDirectory(folder)
        ' Save writes to the folder set last, so the file read below is the one in the temporary
        ' folder.
        saved.Save()

        Dim raw = File.ReadAllBytes(saved.GetFullPath())
        ' The file starts with the gzip magic bytes 1F 8B.
        Assert.Equal({&H1FS, &H8BS}, raw.Take(2).Select(Function(b) CShort(b)).ToArray())
        Dim sealed_ = HexConverter.DecompressBytes(raw)
        Assert.DoesNotContain("monochrome", Encoding.UTF8.GetString(sealed_))
        ' Under the compression the content is DES-encrypted with the settings key used as both
        ' key and IV; the plot style only shows up after decrypting.
        Assert.Contains("monochrome", Encoding.UTF8.GetString(Encryptor.DESDecrypt(sealed_, saved.GetEncryptionKey(), saved.GetEncryptionKey())))

        Dim read As New PrintSettings()
        read.SetDirectory(folder)
        Assert.True(read.Load())
        Assert.Equal("monochrome.ctb", read.PlotStyle)
        Assert.Equal(3, read.FrameFilterLevel)
        Assert.True(read.OutputDirectionSet.ColumnBeforeRow AndAlso read.OutputDirectionSet.RightToLeft)
        ' A flag left unset before saving must come back False.
        Assert.False(read.OutputDirectionSet.BottomToTop)
        Assert.Equal(5, read.EnlargePrintSet.Top)
        Assert.Equal("/tmp/plots", read.SaveSet.LastSaveDir)
        Assert.False(read.SaveSet.IsLastSaveDir)

        ' Whatever level was saved, AppState starts the frame filter at level 0.
        Assert.Equal(0, PlotPresentation.AppState.Analyzer.FrameFilterLevel)

        ' Closing layer printing saves at once: a fresh load sees it off, while other settings
        ' such as the plot style stay as they were.
        read.CloseLayerPrintSetting()
        Dim closed As New PrintSettings()
        closed.SetDirectory(folder)
        closed.Load()
        Assert.False(closed.LayerPrintSet.Enable)
        Assert.Equal("monochrome.ctb", closed.PlotStyle)
    End Sub
End Class
