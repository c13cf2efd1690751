''' <summary>
''' Event arguments carrying one exception, stored and read through SetException and GetException,
''' plus a free-form Tag.
''' </summary>
Friend NotInheritable Class ExceptionEventArgs
    Inherits EventArgs

    Private _exception As Exception

    Public Sub SetException(ex As Exception)
        _exception = ex
    End Sub

    Public Function GetException() As Exception
        Return _exception
    End Function

    Public Property Tag As Object
End Class
