''' <summary>
''' The inspection tool that Initialize sets up last. Nothing in the files shows what it holds, so
''' its set-up does nothing.
''' </summary>
Friend Module WinFormInspectModule
    Public Sub InitCompTool()
    End Sub
End Module
