' Tracks weighted progress over a fixed set of tasks and notifies listeners when it changes. Each
' task index has parallel entries in the sample count, hit count, latency, weight and timestamp
' lists. The indexed accessors assume these lists stay aligned. Setting a sample or hit count
' calls Refresh, which raises the changed event with the weighted sum no more than once per
' interval unless forced. ToBytes and Deserialize round-trip the whole state in one fixed field
' order.
Imports System.IO
Imports System.Text
Imports System.Threading

Public NotInheritable Class WeightedSeries : Inherits Entity2

#Region "==== Fields ===="

#Region "==== [General] ===="

    ' Push msg interval
    Private _interval As Integer
    ' Started time
    Private _startTime As Date

    ''' <summary>
    ''' Milliseconds from the start time to the last RecordElapsed call.
    ''' </summary>
    Private _elapsedMs As Double
#End Region

    ' Tasks
    Private _sampleCounts As List(Of Integer)
    ' Task progress
    Private _hitCounts As List(Of Integer)

    ''' <summary>
    ''' Per-task milliseconds, written by RecordLatency from that task's timestamp. It does not
    ''' affect the weighted sum.
    ''' </summary>
    Private _latencies As List(Of Double)
    ''' <summary>
    ''' One weight per task, and its count fixes the number of tasks. The constructor keeps the
    ''' caller's list object, so later changes the caller makes to it are seen here.
    ''' </summary>
    Private _weights As List(Of Double)

    ' Tasks last active time
    Private _timestamps As List(Of Date)

    ''' <summary>
    ''' Multicast delegate changed without a lock by AddChangedHandler and RemoveChangedHandler.
    ''' </summary>
    Private _changed As ValueChangedHandler
#End Region


#Region "==== Methods ===="

    ''' <summary>
    ''' The interval defaults to 200 ms. Every task starts with sample count 1 and hit count 0, so
    ''' it adds nothing to the sum. A task with sample count 0 would count as fully done. The empty
    ''' weight list made just before is replaced by the argument.
    ''' </summary>
    Public Sub New(ByVal weights As List(Of Double))
        Me.SetInterval(200)
        Me._sampleCounts = New List(Of Integer)
        Me._hitCounts = New List(Of Integer)
        Me._latencies = New List(Of Double)
        Me._weights = New List(Of Double)
        Me._timestamps = New List(Of Date)
        Me._weights = weights
        For i As Integer = 1 To Me._weights.Count
            Me._sampleCounts.Add(1)
            Me._hitCounts.Add(0)
            Me._latencies.Add(0F)
            Me._timestamps.Add(Now)
        Next
    End Sub

#Region "==== General ===="

#Region "---- Progress max change interval ----"
    Public Function GetInterval() As Integer
        Return Me._interval
    End Function
    Public Sub SetInterval(val As Integer)
        Me._interval = val
    End Sub

#End Region

#Region "---- Start time ----"
    Public Function GetStartTime() As Date
        Return Me._startTime
    End Function
    Public Sub SetStartTime(val As Date)
        Me._startTime = val
    End Sub
#End Region

#Region "---- Elapsed time ----"
    Public Function GetElapsedMs() As Double
        Return Me._elapsedMs
    End Function
    Public Sub SetElapsedMs(val As Double)
        Me._elapsedMs = val
    End Sub
#End Region

#End Region


#Region "---- Task ----"

    Public Function GetSampleCount(index As Integer) As Integer
        Return Me._sampleCounts(index)
    End Function

    ''' <summary>
    ''' An index outside the task range throws from List. Refresh(False) is throttled, so rapid
    ''' updates may raise no event.
    ''' </summary>
    Public Sub SetSampleCount(ByVal index As Integer, ByVal val As Integer)
        Me._sampleCounts(index) = val
        Me.Refresh(False)
    End Sub

    Public Function GetHitCount(ByVal index As Integer) As Integer
        Return Me._hitCounts(index)
    End Function

    Public Sub SetHitCount(ByVal index As Integer, ByVal val As Integer)
        Me._hitCounts(index) = val
        Me.Refresh(False)
    End Sub
#End Region

    ''' <summary>
    ''' Calculate progress percent
    ''' </summary>
    Public Function ComputeWeightedSum() As Double
        ' Each task adds hits/samples times its share of the total weight, so the result is 1 when
        ' every task is complete. For example, weights {1,3}, hits {1,0} and samples {2,4} give
        ' 0.5*0.25 + 0*0.75 = 0.125. If the weights sum to zero, the Double division yields NaN.
        Dim sum As Double = Me._weights.Sum()
        Dim res As Double = 0

        ' The loop is bounded by the hit count list, so the other lists must be at least that
        ' long.
        For i As Integer = 0 To Me._hitCounts.Count - 1
            If Me._sampleCounts(i) = 0 Then
                res += Me._weights(i) / sum
            Else
                ' In VB, "/" on two Integers returns a Double, so 1/2 gives 0.5, not 0.
                res += (Me._hitCounts(i) / Me._sampleCounts(i)) * (Me._weights(i) / sum)
            End If
        Next
        Return res
    End Function

    Public Function GetLatency(ByVal index As Integer) As Double
        Return Me._latencies(index)
    End Function

    ''' <summary>
    ''' Unlike the count setters, this does not call Refresh.
    ''' </summary>
    Public Sub SetLatency(ByVal index As Integer, ByVal val As Double)
        Me._latencies(index) = val
    End Sub


    Public Function GetTimestamp(ByVal index As Integer) As Date
        Return Me._timestamps(index)
    End Function
    Public Sub SetTimestamp(ByVal index As Integer, ByVal val As Date)
        Me._timestamps(index) = val
    End Sub

#Region "==== Tools ===="

    Public Sub ResetStartTime()
        Me.SetStartTime(Now)
    End Sub
    ''' <summary>
    ''' Call this when a task becomes active so that RecordLatency measures from that moment.
    ''' </summary>
    Public Sub ResetTimestamp(ByVal index As Integer)
        Me._timestamps(index) = Now
    End Sub
    ''' <summary>
    ''' Until ResetStartTime or SetStartTime has run, the start time is Date's default value and the
    ''' elapsed figure is very large.
    ''' </summary>
    Public Sub RecordElapsed()
        Me.SetElapsedMs((Now - Me.GetStartTime()).TotalMilliseconds)
    End Sub

    Public Sub RecordLatency(ByVal index As Integer)
        Me._latencies(index) = (Now - Me._timestamps(index)).TotalMilliseconds
    End Sub
#End Region


    ''' <summary>
    ''' Combines the handler into a snapshot of the field. The swap succeeds only if the field still
    ''' holds that snapshot, and otherwise it retries with the newer value. This way concurrent adds
    ''' and removes are not lost.
    ''' </summary>
    Public Sub AddChangedHandler(ByVal value As ValueChangedHandler)
        Dim current As ValueChangedHandler = Me._changed
        Dim expected As ValueChangedHandler
        Do
            expected = current
            Dim updated As ValueChangedHandler = DirectCast([Delegate].Combine(expected, value), ValueChangedHandler)
            current = Interlocked.CompareExchange(Of ValueChangedHandler)(Me._changed, updated, expected)
        Loop While (current IsNot expected)
    End Sub

    ''' <summary>
    ''' Same retry loop as AddChangedHandler. Removing a handler that is not attached leaves the
    ''' delegate unchanged.
    ''' </summary>
    Public Sub RemoveChangedHandler(ByVal value As ValueChangedHandler)
        Dim current As ValueChangedHandler = Me._changed
        Dim expected As ValueChangedHandler
        Do
            expected = current
            Dim updated As ValueChangedHandler = DirectCast([Delegate].Remove(expected, value), ValueChangedHandler)
            current = Interlocked.CompareExchange(Of ValueChangedHandler)(Me._changed, updated, expected)
        Loop While (current IsNot expected)
    End Sub

    Protected Sub RaiseChanged(ByVal e As ScalarValue)
        ' Reads the field once, so a concurrent removal between the null check and the call cannot
        ' leave it Nothing.
        Dim handler As ValueChangedHandler = Me._changed
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Event trigger
    ''' </summary>
    Public Sub Refresh(ByVal force As Boolean)
        ' A VB Static local in an instance method is kept per instance and set on the first call.
        ' The first unforced call therefore sees 0 ms and raises nothing. With interval 200,
        ' unforced calls at 150 ms and 250 ms after that first call raise only at 250, which
        ' restarts the timer.
        Static stoppedTime As Date = Now
        If force OrElse (Now - stoppedTime).TotalMilliseconds >= GetInterval() Then
            stoppedTime = Now
            Me.RaiseChanged(New ScalarValue(Me.ComputeWeightedSum()))
        End If
    End Sub

#End Region

#Region "==== Serialize and Deserialize ===="

    ''' <summary>
    ''' Serialize
    ''' </summary>
    Public Function ToBytes() As Byte()
        ' Layout: Int32 interval, Int64 start time, Double elapsed. Then each list as an Int32
        ' count followed by its items, in this order: sample counts, hit counts, latencies,
        ' weights, timestamps as Int64. No strings are written, so the encoding does not affect
        ' the bytes.
        Using memoryStream As MemoryStream = New MemoryStream()
            Using binaryWriter As BinaryWriter = New BinaryWriter(memoryStream, Encoding.[Default])
                binaryWriter.Write(Me.GetInterval())
                binaryWriter.Write(Me.GetStartTime().ToBinary())

                binaryWriter.Write(Me.GetElapsedMs())

                ' Tasks
                binaryWriter.Write(Me._sampleCounts.Count)
                For Each item As Integer In Me._sampleCounts
                    binaryWriter.Write(item)
                Next
                binaryWriter.Write(Me._hitCounts.Count)
                For Each item As Integer In Me._hitCounts
                    binaryWriter.Write(item)
                Next
                binaryWriter.Write(Me._latencies.Count)
                For Each item As Double In Me._latencies
                    binaryWriter.Write(item)
                Next
                binaryWriter.Write(Me._weights.Count)
                For Each item As Double In Me._weights
                    binaryWriter.Write(item)
                Next
                binaryWriter.Write(Me._timestamps.Count)
                For Each item As Date In Me._timestamps
                    binaryWriter.Write(item.ToBinary())
                Next


                Return memoryStream.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deserialize
    ''' </summary>
    Public Shared Function Deserialize(ByVal buff As Byte()) As WeightedSeries
        ' Reads fields in exactly the order ToBytes writes them. A short buffer throws
        ' EndOfStreamException.
        Using memoryStream As MemoryStream = New MemoryStream(buff)
            Using binaryReader As BinaryReader = New BinaryReader(memoryStream, Encoding.[Default])
                Dim pushMsgInterval As Integer = binaryReader.ReadInt32()
                Dim _lastPushTime As Date = DateTime.FromBinary(binaryReader.ReadInt64())
                Dim _process As Double = binaryReader.ReadDouble()

                ' Tasks
                Dim tasksStatus As New List(Of Integer)
                Dim cachedCount As Integer = binaryReader.ReadInt32()
                For i As Integer = 1 To cachedCount
                    tasksStatus.Add(binaryReader.ReadInt32())
                Next

                Dim tasksProgress As New List(Of Integer)
                cachedCount = binaryReader.ReadInt32()
                For i As Integer = 1 To cachedCount
                    tasksProgress.Add(binaryReader.ReadInt32())
                Next

                Dim tasksTime As New List(Of Double)
                cachedCount = binaryReader.ReadInt32()
                For i As Integer = 1 To cachedCount
                    tasksTime.Add(binaryReader.ReadDouble())
                Next

                Dim tasksWeight As New List(Of Double)
                cachedCount = binaryReader.ReadInt32()
                For i As Integer = 1 To cachedCount
                    tasksWeight.Add(binaryReader.ReadDouble())
                Next
                Dim tasksActiveTime As New List(Of Date)
                cachedCount = binaryReader.ReadInt32()
                For i As Integer = 1 To cachedCount
                    tasksActiveTime.Add(Date.FromBinary(binaryReader.ReadInt64()))
                Next

                ' The constructor first builds default lists sized to the weights. The lines below
                ' then replace them with the lists read from the buffer, so the task counts come
                ' from the data rather than from the weights.
                Dim baseData As New WeightedSeries(tasksWeight)
                baseData.SetInterval(pushMsgInterval)

                baseData.SetStartTime(_lastPushTime)
                baseData.SetElapsedMs(_process)

                ' The read lists are assigned as they stand, with no check that their lengths
                ' match the weight count.
                baseData._sampleCounts = tasksStatus
                baseData._hitCounts = tasksProgress
                baseData._latencies = tasksTime
                baseData._timestamps = tasksActiveTime
                Return baseData
            End Using
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Signature of the changed event. Refresh passes the series as sender and the weighted sum as
    ''' the value.
    ''' </summary>
    Public Delegate Sub ValueChangedHandler(ByVal sender As Object, ByVal value As ScalarValue)

End Class
