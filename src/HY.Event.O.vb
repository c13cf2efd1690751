''' <summary>
''' 外部程序事件参数
''' </summary>
Friend NotInheritable Class CacheItem
    Private _owner As CacheOwner

    ''' <summary>
    ''' Owner, value and priority are stored as given. The timestamp is local DateTime.Now at
    ''' construction. All fields stay writable afterwards.
    ''' </summary>
    Public Sub New(newDaid As Object, newOptFrom As CacheOwner, newOptFromCode As Integer)
        Me.SetOwner(newOptFrom)
        Me.SetValue(newDaid)
        Me.SetPriority(newOptFromCode)
        ' Local time, so compare against DateTime.Now rather than UtcNow.
        Me.SetTimestamp(DateTime.Now)
    End Sub

    Public Sub SetOwner(newValue As CacheOwner)
        Me._owner = newValue
    End Sub
    Public Function GetOwner() As CacheOwner
        Return Me._owner
    End Function
    Private _timestamp As DateTime
    Public Sub SetTimestamp(newValue As DateTime)
        Me._timestamp = newValue
    End Sub
    Public Function GetTimestamp() As DateTime
        Return Me._timestamp
    End Function
    Private _value As Object
    Public Sub SetValue(newValue As Object)
        Me._value = newValue
    End Sub
    Public Function GetValue() As Object
        Return Me._value
    End Function
    Private _priority As Integer
    Public Sub SetPriority(newValue As Integer)
        Me._priority = newValue
    End Sub
    Public Function GetPriority() As Integer
        Return Me._priority
    End Function

End Class
