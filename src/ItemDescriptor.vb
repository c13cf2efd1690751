''' <summary>
''' Holds a name, a folder path and a flag, all fixed at construction; GetPath and IsEnabled return
''' them.
''' </summary>
Friend NotInheritable Class ItemDescriptor
    Public Sub New(ByVal itemName As String, ByVal path As String, ByVal enabled As Boolean)
        Me.Name = itemName
        Me._path = path
        Me._enabled = enabled
    End Sub

    ReadOnly Property Name As String

    Private _path As String

    Function GetPath() As String
        Return _path
    End Function


    Private _enabled As Boolean
    Function IsEnabled() As Boolean
        Return _enabled
    End Function
End Class
