''' <summary>
''' 配置更新事件参数
''' </summary>
Friend NotInheritable Class ItemEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Name, tag, position and index are stored exactly as given and read back unchanged; nothing
    ''' validates them.
    ''' </summary>
    Private _name As String
    Public Sub SetName(value As String)
        Me._name = value
    End Sub
    Public Function GetName() As String
        Return _name
    End Function

    Private _tag As Object
    ''' <summary>
    ''' 获取或设置与此事件关联的用户定义信息。
    ''' </summary>
    ''' <value>
    ''' 有关与事件关联的状态的用户定义信息。默认值为 null。
    ''' </value>
    Public Property Tag() As Object
        Get
            Return Me._tag
        End Get
        Set(value As Object)
            Me._tag = value
        End Set
    End Property

    ''' <summary>
    ''' Position and Index are backed by separate fields, so setting one leaves the other at its own
    ''' value; both start at 0.
    ''' </summary>
    Private _position As Integer
    Public Sub SetPosition(newValue As Integer)
        Me._position = newValue
    End Sub
    Public Function GetPosition() As Integer
        Return _position
    End Function

    Private _index As Integer
    Public Property Index() As Integer
        Get
            Return Me._index
        End Get
        Set(value As Integer)
            Me._index = value
        End Set
    End Property
End Class
