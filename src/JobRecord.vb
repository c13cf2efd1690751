''' <summary>
''' Holds one job's key, title, timing, attempt count, status and progress as plain fields with
''' get/set pairs, and applies no checks or updates of its own.
''' </summary>
Friend NotInheritable Class JobRecord
    Private _key As String
    Private _title As String
    ''' <summary>
    ''' Nullable, so an unset start time stays Nothing rather than Date.MinValue; _completedAt works
    ''' the same way.
    ''' </summary>
    Private _startedAt As Date?
    Private _attempts As Integer
    Private _completedAt As Date?
    ''' <summary>
    ''' No range or meaning is enforced for status or progress; any Integer is stored as given, and
    ''' both read 0 until set.
    ''' </summary>
    Private _status As Integer
    Private _progress As Integer

    Public Function GetKey() As String
        Return Me._key
    End Function
    Public Sub SetKey(ByVal value As String)
        Me._key = value
    End Sub

    Public Function GetTitle() As String
        Return Me._title
    End Function
    Public Sub SetTitle(ByVal value As String)
        Me._title = value
    End Sub

    Public Function GetStartedAt() As Date?
        Return Me._startedAt
    End Function
    Public Sub SetStartedAt(ByVal value As Date?)
        Me._startedAt = value
    End Sub

    Public Function GetAttempts() As Integer
        Return Me._attempts
    End Function
    Public Sub SetAttempts(ByVal value As Integer)
        Me._attempts = value
    End Sub

    Public Function GetCompletedAt() As Date?
        Return Me._completedAt
    End Function
    Public Sub SetCompletedAt(ByVal value As Date?)
        Me._completedAt = value
    End Sub

    Public Function GetStatus() As Integer
        Return Me._status
    End Function
    Public Sub SetStatus(ByVal value As Integer)
        Me._status = value
    End Sub

    Public Function GetProgress() As Integer
        Return Me._progress
    End Function
    Public Sub SetProgress(ByVal value As Integer)
        Me._progress = value
    End Sub
End Class
