''' <summary>
''' The obfuscator's interpreter, whose method bodies are hidden. It is declared so that its
''' callers compile; no interpreter is written, so every call throws. aao and Invoke are
''' CallFunction, abq is CallMethod.
''' </summary>
Friend NotInheritable Class IRemoteCaller
    Private ReadOnly _buffer As LogBuffer

    Public Sub New(ByVal buffer As LogBuffer)
        _buffer = buffer
    End Sub

    Public Function CallFunction(ByVal payload As IO.Stream, ByVal key As String, ByVal args As Object()) As Object
        Throw New NotSupportedException("hidden method body")
    End Function

    Public Sub CallMethod(ByVal payload As IO.Stream, ByVal key As String, ByVal args As Object())
        CallFunction(payload, key, args)
    End Sub
End Class

''' <summary>
''' State the interpreter shares between handles; empty, since no interpreter is written.
''' </summary>
Friend NotInheritable Class LogBuffer
End Class
