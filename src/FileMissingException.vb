''' <summary>
''' The error whose message is shown to the user as it is.
''' </summary>
Public Class FileMissingException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
