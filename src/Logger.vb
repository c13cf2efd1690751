' Writes leveled log entries to a dated text file through a background worker thread. Each Info,
' Debug, Warn, Error and Fatal overload builds a CacheItem and passes it to AddEntry. AddEntry
' rejects unregistered category ids, drops entries below the minimum level, queues the rest and
' signals the worker. The worker drains the queue in batches, formats each entry and appends the
' batch to the file. FatalNow skips the queue and writes on the caller's thread. The category list
' is shared with the worker under a lock on the list, and file appends are serialized by
' _fileLock.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading

Friend NotInheritable Class Logger
    ''' <summary>
    ''' AddEntry sets this to wake the worker before its 50 ms timeout. Because it resets
    ''' automatically, one wake-up covers every entry queued before the worker runs.
    ''' </summary>
    Private ReadOnly _signal As New AutoResetEvent(False)
    ''' <summary>
    ''' Registered categories. Id 0 "Default" is added in the constructor, and every args() overload
    ''' logs to it. AddCategory, AddEntry and FormatEntry all lock on this list itself.
    ''' </summary>
    Private ReadOnly _categories As New List(Of LogCategory)
    Private ReadOnly _fileLock As New Object()
    Private ReadOnly _queue As New ConcurrentQueue(Of CacheItem)
    Private ReadOnly _appName As String
    ''' <summary>
    ''' AddEntry drops entries whose level compares below this by enum value. It starts at DEBUG and
    ''' can be changed at any time with SetMinLevel.
    ''' </summary>
    Private _minLevel As CacheOwner
    Private _worker As Thread
    Private _mode As LayoutUnit

    ''' <summary>
    ''' Root folder for log output, under the application base directory by default. GetLogFile adds
    ''' a per-day subfolder beneath it.
    ''' </summary>
    Private _logFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZTLog\Logs")
    ''' <summary>
    ''' Set by the first accepted entry, so that a "== Start ==" marker is queued ahead of it.
    ''' </summary>
    Private _started As Boolean

    Public Sub New(ByVal appName As String)
        Me._appName = appName
        _minLevel = CacheOwner.DEBUG
        Dim category As New LogCategory()
        category.SetId(0)
        category.Name = "Default"
        _categories.Add(category)
        Me.SetMode(LayoutUnit.CLEAN)

        ' Runs ProcessQueue for the life of the process. Because it is a background thread, it
        ' does not keep the process alive once foreground threads end.
        _worker = New Thread(AddressOf ProcessQueue) With {.IsBackground = True}
        _worker.Start()
    End Sub


    Public Function GetAppName() As String
        Return _appName
    End Function

    Public Sub SetMode(ByVal value As LayoutUnit)
        _mode = value
    End Sub

    Public Function GetMode() As LayoutUnit
        Return _mode
    End Function


    ''' <summary>
    ''' Rebuilt on every call with the current local date, so output moves to a new folder when the
    ''' day changes. A non-empty app name gains a trailing backslash and becomes a folder. For app
    ''' name Svc the path ends in \&lt;yyyyMMdd&gt;\Svc\.txt, and with an empty name it ends in
    ''' \&lt;yyyyMMdd&gt;\.txt.
    ''' </summary>
    Public Function GetLogFile() As String
        Dim appName As String = GetAppName()
        If Not String.IsNullOrEmpty(appName) Then
            appName &= "\"
        End If
        Return String.Format("{0}\{1:yyyyMMdd}\{2}.txt", GetLogFilePath(), DateTime.Now, appName)
    End Function
    Public Function GetLogFilePath() As String
        Return _logFilePath
    End Function
    Public Sub SetLogFilePath(ByVal value As String)
        _logFilePath = value
    End Sub


    ''' <summary>
    ''' Throws if either the id or the name is already registered. The check and the add run under
    ''' the same lock, so two concurrent callers cannot both register the same id.
    ''' </summary>
    Public Sub AddCategory(ByVal name As String, ByVal categoryId As Integer)
        SyncLock _categories
            If _categories.Any(Function(i) i.GetId() = categoryId OrElse i.Name = name) Then
                Throw New Exception("Queue Name or Id is existed")
            Else
                Dim category As New LogCategory() With {.Name = name}
                category.SetId(categoryId)
                _categories.Add(category)
            End If
        End SyncLock
    End Sub

    Public Sub Info(ByVal msg As String, ByVal categoryId As Integer)
        AddEntry(New CacheItem(msg, CacheOwner.INFO, categoryId))
    End Sub

    ''' <summary>
    ''' The args() overloads fill in the message with String.Format and always log to category 0. A
    ''' bad format string throws here, on the caller's thread.
    ''' </summary>
    Public Sub Info(ByVal msg As String, ByVal args() As Object)
        Info(String.Format(msg, args), 0)
    End Sub

    Public Sub Info(ByVal categoryId As Integer, ByVal msg As String, ByVal args() As Object)
        Info(String.Format(msg, args), categoryId)
    End Sub
    Public Sub Debug(ByVal msg As String, ByVal categoryId As Integer)
        AddEntry(New CacheItem(msg, CacheOwner.DEBUG, categoryId))
    End Sub

    Public Sub Debug(ByVal msg As String, ByVal args() As Object)
        Debug(String.Format(msg, args), 0)
    End Sub

    Public Sub Debug(ByVal categoryId As Integer, ByVal msg As String, ByVal args() As Object)
        Debug(String.Format(msg, args), categoryId)
    End Sub

    Public Sub Warn(ByVal msg As String, ByVal categoryId As Integer)
        AddEntry(New CacheItem(msg, CacheOwner.WARM, categoryId))
    End Sub

    Public Sub Warn(ByVal msg As String, ByVal args() As Object)
        Warn(String.Format(msg, args), 0)
    End Sub

    Public Sub Warn(ByVal categoryId As Integer, ByVal msg As String, ByVal args() As Object)
        Warn(String.Format(msg, args), categoryId)
    End Sub

    Public Sub [Error](ByVal msg As String, ByVal categoryId As Integer)
        AddEntry(New CacheItem(msg, CacheOwner.[ERROR], categoryId))
    End Sub

    Public Sub [Error](ByVal msg As String, ByVal args() As Object)
        [Error](String.Format(msg, args), 0)
    End Sub

    Public Sub [Error](ByVal categoryId As Integer, ByVal msg As String, ByVal args() As Object)
        [Error](String.Format(msg, args), categoryId)
    End Sub
    Public Sub [Error](ByVal ex As Exception, ByVal categoryId As Integer)
        AddEntry(New CacheItem(ex, CacheOwner.[ERROR], categoryId))
    End Sub

    ''' <summary>
    ''' The exception is formatted at call time and stored as plain text. In FULLLOG mode it
    ''' therefore appears after a colon on the header line, not on a new line as an exception entry
    ''' would.
    ''' </summary>
    Public Sub [Error](ByVal msg As String, ByVal ex As Exception, ByVal categoryId As Integer)
        Dim text As String = msg & vbCrLf & FormatException(ex)
        AddEntry(New CacheItem(text, CacheOwner.[ERROR], categoryId))
    End Sub

    Public Sub Fatal(ByVal msg As String, ByVal categoryId As Integer)
        AddEntry(New CacheItem(msg, CacheOwner.FATAL, categoryId))
    End Sub

    Public Sub Fatal(ByVal msg As String, ByVal args() As Object)
        Fatal(String.Format(msg, args), 0)
    End Sub

    Public Sub Fatal(ByVal categoryId As Integer, ByVal msg As String, ByVal args() As Object)
        Fatal(String.Format(msg, args), categoryId)
    End Sub
    Public Sub Fatal(ByVal ex As Exception, ByVal categoryId As Integer)
        AddEntry(New CacheItem(ex, CacheOwner.FATAL, categoryId))
    End Sub

    ''' <summary>
    ''' Writes at once on the caller's thread, bypassing the minimum level, the start marker and the
    ''' queue. It can therefore reach the file before entries still waiting in the queue. An
    ''' unregistered id fails in FormatEntry's First call, not with AddEntry's message.
    ''' </summary>
    Public Sub FatalNow(ByVal ex As Exception, ByVal categoryId As Integer)
        Dim entry As New CacheItem(ex, CacheOwner.FATAL, categoryId)
        WriteToFile(FormatEntry(entry))
    End Sub

    Public Sub FatalNow(ByVal msg As String, ByVal categoryId As Integer)
        Dim entry As New CacheItem(msg, CacheOwner.FATAL, categoryId)
        WriteToFile(FormatEntry(entry))
    End Sub

    Public Sub FatalNow(ByVal msg As String, ByVal args() As Object)
        FatalNow(String.Format(msg, args), 0)
    End Sub

    Public Sub FatalNow(ByVal categoryId As Integer, ByVal msg As String, ByVal args() As Object)
        FatalNow(String.Format(msg, args), categoryId)
    End Sub
    ''' <summary>
    ''' The category check runs before the level filter. An unregistered id therefore throws even
    ''' for an entry that would have been dropped.
    ''' </summary>
    Private Sub AddEntry(ByVal entry As CacheItem)
        SyncLock _categories
            If _categories.All(Function(x) x.GetId() <> entry.GetCategoryId()) Then
                Throw New Exception("Empty logger [" & entry.GetCategoryId().ToString() & "] , initial it first")
            End If
        End SyncLock

        If entry.GetLevel() < _minLevel Then
            Return
        End If

        ' The marker uses category 0 and is queued directly, so the level filter never removes it.
        If Not _started Then
            _queue.Enqueue(New CacheItem("== Start ==", CacheOwner.INFO, 0))
            _started = True
        End If

        _queue.Enqueue(entry)
        ' Signalled after the enqueue, so the woken worker is sure to find the new entry.
        _signal.[Set]()
    End Sub

    Public Sub SetMinLevel(ByVal level As CacheOwner)
        _minLevel = level
    End Sub

    Private Sub ProcessQueue()
        Do
            ' Returns when signalled or after 50 ms. If Set was called while the worker was
            ' draining, the event stays set and this returns at once.
            _signal.WaitOne(50)
            If _queue.Count = 0 Then
                Continue Do
            End If

            ' Everything queued so far is joined into one string, so a whole batch costs a single
            ' file append. AppendLine ends each entry with a line break.
            Dim text As New StringBuilder(255)
            Dim entry As CacheItem = Nothing
            Do While _queue.TryDequeue(entry)
                If entry Is Nothing Then
                    Exit Do
                End If

                text.AppendLine(FormatEntry(entry))
            Loop
            WriteToFile(text.ToString())
        Loop
    End Sub

    ''' <summary>
    ''' The header is "Category::Level:Timestamp ", with the level text taken from
    ''' EnumExtensions.GetDescription. CLEAN adds a line break and then the message or the formatted
    ''' exception. FULLLOG puts a string message after a colon on the same line, and an exception on
    ''' the lines below. Any other mode writes only the header. For example, category Default in
    ''' CLEAN mode with message "ok" gives the header, a line break, then "ok".
    ''' </summary>
    Private Function FormatEntry(ByVal entry As CacheItem) As String
        Dim text As New StringBuilder()
        Dim category As LogCategory
        SyncLock _categories
            ' First throws if the id is not registered. AddEntry guards against that for queued
            ' entries, but FatalNow does not.
            category = _categories.First(Function(x) x.GetId() = entry.GetCategoryId())
        End SyncLock
        text.Append((String.Format("{0}::{1}:{2} ", category.Name, EnumExtensions.GetDescription(entry.GetLevel()), entry.GetTimestamp())))
        If GetMode() = LayoutUnit.CLEAN Then
            text.Append(vbCrLf)
            Dim message As String = TryCast(entry.GetValue(), String)
            If message IsNot Nothing Then
                text.Append(message)
            Else
                Dim msgEx As Exception = TryCast(entry.GetValue(), Exception)
                If msgEx IsNot Nothing Then
                    text.Append(FormatException(msgEx))
                End If
            End If
        ElseIf GetMode() = LayoutUnit.FULLLOG Then
            Dim message As String = TryCast(entry.GetValue(), String)
            If message IsNot Nothing Then
                text.Append(":" & message)
            Else
                Dim msgEx As Exception = TryCast(entry.GetValue(), Exception)
                If msgEx IsNot Nothing Then
                    text.Append(vbCrLf)
                    text.Append(FormatException(msgEx))
                End If
            End If
        End If
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Produces four labelled lines: the type name without namespace, the message, the stack trace
    ''' and the target site. Inner exceptions are not included.
    ''' </summary>
    Friend Shared Function FormatException(ByVal ex As Exception) As String
        Dim text As New StringBuilder()
        text.AppendLine("   Type: " & ex.[GetType]().Name)
        text.AppendLine("    Msg: " & ex.Message)
        text.AppendLine("  Trace: " & ex.StackTrace)
        text.AppendLine("   Site: " & FormatMethod(ex.TargetSite))
        Return text.ToString()
    End Function

    Private Sub WriteToFile(ByVal msg As String)
        Dim filePath As String = GetLogFile()
        ' The directory is made only when the file is missing; AppendAllText creates the file
        ' itself. The worker and FatalNow's caller append one at a time.
        SyncLock _fileLock
            If Not File.Exists(filePath) Then
                Dim dir As String = Path.GetDirectoryName(filePath)
                If Not Directory.Exists(dir) Then
                    Directory.CreateDirectory(dir)
                End If
            End If
            File.AppendAllText(filePath, msg, Encoding.UTF8)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing. Otherwise it builds
    ''' Namespace.Type.Method[GenericArgs](Type:name, ...). For example, generic Find(Of T) on
    ''' nested type Outer+Inner, called with T as String and taking key As Integer, gives
    ''' "Ns.Outer.Inner.Find[String](Int32:key)".
    ''' </summary>
    Private Shared Function FormatMethod(ByVal method As MethodBase) As String
        If method Is Nothing Then
            Return String.Empty
        End If
        Dim text As New StringBuilder(255)
        Dim ownerType As Type = method.DeclaringType
        If ownerType IsNot Nothing Then
            ' Nested types are written with "+" by reflection. This turns them into dot notation
            ' so the name reads like source code.
            text.Append(ownerType.FullName.Replace("+"c, "."c))
            text.Append("."c)
        End If
        text.Append(method.Name)
        If method.IsGenericMethod Then
            Dim types As Type() = method.GetGenericArguments()
            text.Append("["c)
            Dim i As Integer = 0
            Do While i < types.Length
                If i > 0 Then
                    text.Append(","c)
                End If
                text.Append(types(i).Name)
                i += 1
            Loop
            text.Append("]"c)
        End If
        text.Append("("c)
        Dim parameters As ParameterInfo() = method.GetParameters()
        Dim j As Integer = 0
        Do While j < parameters.Length
            If j > 0 Then
                text.Append(", ")
            End If
            ' Falls back to "?" when a parameter's type cannot be read.
            Dim typeName As String = "?"
            If parameters(j).ParameterType IsNot Nothing Then
                typeName = parameters(j).ParameterType.Name
            End If
            text.Append(typeName & ":" & parameters(j).Name)
            j += 1
        Loop
        text.Append(")"c)
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Lists one formatted method per frame, skipping frames that report no method.
    ''' </summary>
    Private Function FormatStackTrace(ByVal trace As StackTrace) As String
        Dim text As New StringBuilder(255)
        For Each frame As StackFrame In trace.GetFrames()
            Dim method As MethodBase = frame.GetMethod()
            If method Is Nothing Then
                Continue For
            End If

            text.AppendLine(FormatMethod(method))
        Next
        Return text.ToString()
    End Function
End Class
