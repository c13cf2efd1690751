Friend NotInheritable Class FailureEventArgs
    Inherits EventArgs
    Private _Error As Exception
    Private _Canceled As Boolean
    Public Sub SetError(ByVal Input As Exception)
        Me._Error = Input
    End Sub
    Public Function GetError() As Exception
        Return Me._Error
    End Function
    Public Sub SetCancelled(ByVal Input As Boolean)
        Me._Canceled = Input
    End Sub
    Public Function IsCancelled() As Boolean
        Return Me._Canceled
    End Function
End Class
