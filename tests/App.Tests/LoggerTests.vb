Imports System.Threading

Public Class LoggerTests
    ''' <summary>
    ''' Polls for the file up to 100 times, 50 ms apart, which is about five seconds, and gives an
    ''' empty string if the file never appears.
    ''' </summary>
    Private Shared Function WaitForText(file As String) As String
        For i As Integer = 1 To 100
            ' Read without blocking the worker's next append.
            If IO.File.Exists(file) Then
                Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Return reader.ReadToEnd()
                End Using
            End If
            Thread.Sleep(50)
        Next
        Return String.Empty
    End Function

    <Fact>
    Public Sub WritesEntriesAtOrAboveTheMinimumLevel()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "logtest" & Guid.NewGuid().ToString("N"))
        Dim log As New Logger("app")
        log.SetLogFilePath(dir)
        ' Entries below the WARM level are dropped; the Error entry passes and also writes its
        ' exception's type.
        log.SetMinLevel(CacheOwner.WARM)
        log.Info("dropped entry", 0)
        log.Error("kept entry", New InvalidOperationException("inner"), 0)
        Dim text As String = WaitForText(log.GetLogFile())
        Assert.Contains("kept entry", text)
        Assert.Contains("InvalidOperationException", text)
        Assert.DoesNotContain("dropped entry", text)
        ' Category 7 was never added, so writing to it throws instead of writing a line.
        Assert.Throws(Of Exception)(Sub() log.Warn("no such category", 7))
    End Sub

    ''' <summary>Categories are added and entries written at once from the caller and the worker.</summary>
    <Fact>
    Public Sub CallerAndWorkerShareCategoriesAndFile()
        Dim log As New Logger("busy")
        log.SetLogFilePath(Path.Combine(Path.GetTempPath(), "logtest" & Guid.NewGuid().ToString("N")))
        ' Categories are added on this thread while the worker writes queued entries: 2000
        ' categories, 2000 queued entries and 200 immediate FatalNow lines.
        For i As Integer = 1 To 2000
            log.AddCategory("c" & i, i)
            log.Info("queued", i)
            If i Mod 10 = 0 Then log.FatalNow("now", i)
        Next
        ' A worker that died stops writing queued entries; FatalNow's lines still come.
        Dim written As String = String.Empty
        For k As Integer = 1 To 100
            written = WaitForText(log.GetLogFile())
            ' The queue counts as drained once the last category's line, written as c2000::INFO,
            ' is in the file; the loop gives up after 100 tries.
            If written.Contains("c2000::INFO") Then Exit For
            Thread.Sleep(50)
        Next
        ' Exactly 2000 matches means each queued entry was written once, with none lost and none
        ' repeated.
        Assert.Equal(2000, System.Text.RegularExpressions.Regex.Matches(written, "queued").Count)
    End Sub

    <Fact>
    Public Sub EmptinessRulesTreatDBNullAlike()
        ' DBNull counts as empty, while a single space counts as not empty.
        Assert.True(ValueChecks.IsEmpty(CObj(DBNull.Value)))
        Assert.False(ValueChecks.IsNotEmpty(CObj(DBNull.Value)))
        Assert.True(ValueChecks.IsNotEmpty(CObj(" ")))
    End Sub
End Class
