''' <summary>
''' Holds one control's name, width, height, caption and description, which are set only by the
''' constructor; the name is read through a property and the other four values only through getter
''' methods, with no way to change them afterwards.
''' </summary>
Friend NotInheritable Class ControlSpec
    Private _name As String
    Private _width As Integer
    Private _height As Integer
    Private _caption As String
    Private _description As String

    Public Sub New(controlName As String, width As Integer, height As Integer, caption As String, description As String)
        _name = controlName
        _width = width
        _height = height
        _caption = caption
        _description = description
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public Function GetWidth() As Integer
        Return _width
    End Function

    Public Function GetHeight() As Integer
        Return _height
    End Function

    Public Function GetCaption() As String
        Return _caption
    End Function

    Public Function GetDescription() As String
        Return _description
    End Function

End Class
