''' <summary>
''' 工具类代码
''' </summary>
Friend NotInheritable Class Logger2
    ''' <summary>
    ''' Key of the default logger. Every Error, Warn, Info, Debug and Trace call writes through this
    ''' entry, whatever module number is passed.
    ''' </summary>
    Private Shared ReadOnly _defaultKey As String = String.Empty
    Private Shared ReadOnly _loggers As New Dictionary(Of String, Logger)()

    Private Shared ReadOnly _instance As New Logger2()

    ''' <summary>
    ''' The shared constructor registers the default logger before any member runs, so the direct
    ''' _loggers(_defaultKey) lookups below always find it.
    ''' </summary>
    Shared Sub New()
        _loggers.Add(_defaultKey, New Logger(_defaultKey))
    End Sub

    Public Shared Function GetInstance() As Logger2
        Return _instance
    End Function
    ''' <summary>
    ''' 获取日志操作
    ''' </summary>
    Default Public ReadOnly Property Item(moduleName As String) As Logger
        Get
            ' The lock covers check-and-add together, so two threads asking for the same new
            ' module get one Logger rather than a duplicate-key exception.
            SyncLock Me
                ' Unknown modules are created on first request and kept for the process lifetime.
                ' A Nothing name throws ArgumentNullException from Add.
                If (Not _loggers.Keys.Contains(moduleName)) Then _loggers.Add(moduleName, New Logger(moduleName))
                Return _loggers(moduleName)
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' 获取当前日志文件
    ''' </summary>
    Public Function GetLogFile() As String
        ' These instance helpers go through the indexer, so they take the lock. The logging
        ' methods below index _loggers directly.
        Return GetInstance()(_defaultKey).GetLogFile()
    End Function
    ''' <summary>
    ''' 获取日志分类
    ''' </summary>
    Public Function GetMode() As LayoutUnit
        Return GetInstance()(_defaultKey).GetMode()
    End Function
    ''' <summary>
    ''' 更新日志分类
    ''' </summary>
    ''' <param name="mode">日志分类</param>
    Public Sub SetMode(mode As LayoutUnit)
        GetInstance()(_defaultKey).SetMode(mode)
    End Sub

    ''' <summary>
    ''' 报错
    ''' </summary>
    ''' <param name="ex">错误信息</param>
    ''' <param name="categoryId">错误信息代码</param>
    Public Sub [Error](ex As Exception, categoryId As Integer)
        ' Wrapper names differ from Logger levels: Error writes Fatal, Warn writes Info, Info
        ' writes Debug, Debug writes Warn and Trace writes Error. Keep this mapping when adding
        ' overloads.
        _loggers(_defaultKey).Fatal(Logger.FormatException(ex), categoryId)
    End Sub

    ''' <summary>
    ''' 报错
    ''' </summary>
    ''' <param name="exTip">错误提示信息</param>
    ''' <param name="categoryId">错误信息代码</param>
    Public Sub [Error](exTip As String, categoryId As Integer)
        _loggers(_defaultKey).Fatal(exTip, categoryId)
    End Sub

    ''' <summary>
    ''' 报错
    ''' </summary>
    ''' <param name="exTip">错误提示信息</param>
    ''' <param name="targs">错误提示信息参数</param>
    Public Sub [Error](exTip As String, targs As Object())
        _loggers(_defaultKey).Fatal(exTip, targs)
    End Sub

    ''' <summary>
    ''' 报错
    ''' </summary>
    ''' <param name="categoryId">指定日志模块</param>
    ''' <param name="exTip">错误提示信息</param>
    ''' <param name="targs">错误提示信息参数</param>
    Public Sub [Error](categoryId As Integer, exTip As String, targs As Object())
        ' The integer categoryId is handed to the level method as an argument. It does not select a
        ' logger from _loggers.
        _loggers(_defaultKey).Fatal(categoryId, exTip, targs)
    End Sub


    ''' <summary>
    ''' 警告
    ''' </summary>
    ''' <param name="tip">提示信息</param>
    ''' <param name="categoryId">提示信息代码</param>
    Public Shared Sub Warn(tip As String, categoryId As Integer)
        ' Written at Info level.
        _loggers(_defaultKey).Info(tip, categoryId)
    End Sub

    ''' <summary>
    ''' 警告
    ''' </summary>
    ''' <param name="tip">提示信息</param>
    ''' <param name="targs">警告参数</param>
    Public Shared Sub Warn(tip As String, targs As Object())
        _loggers(_defaultKey).Info(tip, targs)
    End Sub

    ''' <summary>
    ''' 警告
    ''' </summary>
    ''' <param name="categoryId">指定日志模块</param>
    ''' <param name="tip">提示信息</param>
    ''' <param name="targs">警告参数</param>
    Public Shared Sub Warn(categoryId As Integer, tip As String, targs As Object())
        _loggers(_defaultKey).Info(categoryId, tip, targs)
    End Sub

    ''' <summary>
    ''' 提示
    ''' </summary>
    ''' <param name="tip">提示信息</param>
    ''' <param name="categoryId">提示信息代码</param>
    Public Shared Sub Info(tip As String, categoryId As Integer)
        ' Written at Debug level.
        _loggers(_defaultKey).Debug(tip, categoryId)
    End Sub

    ''' <summary>
    ''' 提示
    ''' </summary>
    ''' <param name="tip">提示信息</param>
    ''' <param name="targs">提示参数</param>
    Public Shared Sub Info(tip As String, targs As Object())
        _loggers(_defaultKey).Debug(tip, targs)
    End Sub

    ''' <summary>
    ''' 提示
    ''' </summary>
    ''' <param name="categoryId">指定日志模块</param>
    ''' <param name="tip">提示信息</param>
    ''' <param name="targs">提示参数</param>
    Public Shared Sub Info(categoryId As Integer, tip As String, targs As Object())
        _loggers(_defaultKey).Debug(categoryId, tip, targs)
    End Sub

    ''' <summary>
    ''' 跟踪
    ''' </summary>
    ''' <param name="tip">提示信息</param>
    ''' <param name="categoryId">提示信息代码</param>
    Public Shared Sub Debug(tip As String, categoryId As Integer)
        ' Written at Warn level.
        _loggers(_defaultKey).Warn(tip, categoryId)
    End Sub

    ''' <summary>
    ''' 跟踪
    ''' </summary>
    ''' <param name="tip">提示信息</param>
    ''' <param name="targs">提示参数</param>
    Public Shared Sub Debug(tip As String, targs As Object())
        _loggers(_defaultKey).Warn(tip, targs)
    End Sub

    ''' <summary>
    ''' 跟踪
    ''' </summary>
    ''' <param name="categoryId">指定日志模块</param>
    ''' <param name="tip">提示信息</param>
    ''' <param name="targs">警告参数</param>
    Public Shared Sub Debug(categoryId As Integer, tip As String, targs As Object())
        _loggers(_defaultKey).Warn(categoryId, tip, targs)
    End Sub

    ''' <summary>
    ''' 调试
    ''' </summary>
    ''' <param name="ex">调试信息</param>
    ''' <param name="categoryId">调试信息代码</param>
    Public Shared Sub Trace(ex As Exception, categoryId As Integer)
        ' Written at Error level. The exception is first turned into text by
        ' Logger.FormatException.
        _loggers(_defaultKey).Error(Logger.FormatException(ex), categoryId)
    End Sub

    ''' <summary>
    ''' 调试
    ''' </summary>
    ''' <param name="tip">调试提示信息</param>
    ''' <param name="categoryId">调试提示信息代码</param>
    Public Shared Sub Trace(tip As String, categoryId As Integer)
        _loggers(_defaultKey).Error(tip, categoryId)
    End Sub

    ''' <summary>
    ''' 调试
    ''' </summary>
    ''' <param name="tip">调试提示信息</param>
    ''' <param name="targs">调试提示信息参数</param>
    Public Shared Sub Trace(tip As String, targs As Object())
        _loggers(_defaultKey).Error(tip, targs)
    End Sub

    ''' <summary>
    ''' 调试
    ''' </summary>
    ''' <param name="categoryId">指定日志模块</param>
    ''' <param name="tip">调试提示信息</param>
    ''' <param name="targs">调试提示信息</param>
    Public Shared Sub Trace(categoryId As Integer, tip As String, targs As Object())
        _loggers(_defaultKey).Error(categoryId, tip, targs)
    End Sub
End Class
