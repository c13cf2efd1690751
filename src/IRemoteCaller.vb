''' <summary>
''' The obfuscator's interpreter, whose method bodies are hidden: the handle CreateHandle returns,
''' on the shared buffer. No interpreter is written.
''' </summary>
Friend NotInheritable Class IRemoteCaller
    Private ReadOnly _buffer As LogBuffer

    Public Sub New(ByVal buffer As LogBuffer)
        _buffer = buffer
    End Sub
End Class

''' <summary>
''' State the interpreter shares between handles; empty, since no interpreter is written.
''' </summary>
Friend NotInheritable Class LogBuffer
End Class
