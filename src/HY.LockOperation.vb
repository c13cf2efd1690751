''' <summary>
''' 锁操作类
''' </summary>
Friend NotInheritable Class IntHolder
    ''' <summary>
    ''' Plain value holder. This class does no synchronization of its own.
    ''' </summary>
    Private _value As Integer
    ''' <summary>
    ''' 设置锁操作数
    ''' </summary>
    ''' <param name="newValue">新值</param>
    Public Sub SetValue(newValue As Integer)
        _value = newValue
    End Sub

    ''' <summary>
    ''' 获取锁操作数
    ''' </summary>
    Public Function GetValue() As Integer
        Return _value
    End Function

End Class
