''' <summary>
''' 外部程序事件参数
''' </summary>
Friend NotInheritable Class CacheItem
    Private _level As CacheOwner

    ''' <summary>
    ''' Level, value and category id are stored as given. The timestamp is local DateTime.Now at
    ''' construction. All fields stay writable afterwards.
    ''' </summary>
    Public Sub New(value As Object, level As CacheOwner, categoryId As Integer)
        Me.SetLevel(level)
        Me.SetValue(value)
        Me.SetCategoryId(categoryId)
        ' Local time, so compare against DateTime.Now rather than UtcNow.
        Me.SetTimestamp(DateTime.Now)
    End Sub

    Public Sub SetLevel(newValue As CacheOwner)
        Me._level = newValue
    End Sub
    Public Function GetLevel() As CacheOwner
        Return Me._level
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
    Private _categoryId As Integer
    Public Sub SetCategoryId(newValue As Integer)
        Me._categoryId = newValue
    End Sub
    Public Function GetCategoryId() As Integer
        Return Me._categoryId
    End Function

End Class
