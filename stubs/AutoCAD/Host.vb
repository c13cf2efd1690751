Module Host
    Sub Main()
    End Sub
End Module
