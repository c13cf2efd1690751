''' <summary>
''' 公用事件参数
''' </summary>
Friend NotInheritable Class StateEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' The flag starts as False and the tag as Nothing until set; neither setter checks its value
    ''' or raises anything.
    ''' </summary>
    Private _flag As Boolean
    Public Sub SetFlag(newValue As Boolean)
        Me._flag = newValue
    End Sub
    Public Function GetFlag() As Boolean
        Return _flag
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
End Class
