''' <summary>
''' Event data that carries an exception and a cancelled flag through plain get/set pairs; nothing
''' is validated, and until set the error is Nothing and the flag is False.
''' </summary>
Friend NotInheritable Class FailureEventArgs
    Inherits EventArgs
    Private _Error As Exception
    Private _Canceled As Boolean
    Public Sub SetError(ByVal value As Exception)
        Me._Error = value
    End Sub
    Public Function GetError() As Exception
        Return Me._Error
    End Function
    Public Sub SetCancelled(ByVal value As Boolean)
        Me._Canceled = value
    End Sub
    Public Function IsCancelled() As Boolean
        Return Me._Canceled
    End Function
End Class
