''' <summary>
''' 串口类
''' </summary>
Friend MustInherit Class SerialReaderBase : Implements IDisposable

    '串口对象
    Protected _port As IO.Ports.SerialPort

    ''' <summary>
    ''' Reconnect thread, present only when Open was called with bListen; Dispose aborts it.
    ''' </summary>
    Private _listenThread As Threading.Thread

    ''' <summary>
    ''' Holds bytes received but not yet part of a complete frame. OnDataReceived appends to it, and
    ''' GroupData drops everything up to the end of the last frame found.
    ''' </summary>
    Private ReadOnly _buffer As New List(Of Byte)

    '数据头和尾
    Private _startMarker As Byte()
    Private _endMarker As Byte()

    '是否包含头，是否保留尾
    Private _includeStartMarker As Boolean
    Private _keepEndMarker As Boolean

    ''' <summary>
    ''' Frames cut from the buffer accumulate here for derived classes; nothing in this class
    ''' removes them, and Close leaves them in place.
    ''' </summary>
    Protected ReadOnly _frames As New List(Of List(Of Byte))

    ''' <summary>
    ''' Set whenever at least one new frame is added; this class never resets it.
    ''' </summary>
    Protected ReadOnly _frameReady As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' 构造函数
    ''' </summary>
    Protected Sub New()
        ' By default the start marker stays in each frame and the end marker is cut off.
        SetStartMarker(New Byte() {})
        ' An empty start marker makes CalcHead accept any position, so a new frame then begins
        ' right after the previous one ends.
        SetEndMarker(New Byte() {})
        SetIncludeStartMarker(True)
        SetKeepEndMarker(False)
    End Sub

    ''' <summary>
    ''' 设置头
    ''' </summary>
    ''' <param name="s"></param>
    Public Sub SetStartMarker(ByVal s As Byte())
        ' The array is stored by reference, so later changes to it affect framing immediately.
        _startMarker = s
    End Sub

    ''' <summary>
    ''' 获取头
    ''' </summary>
    ''' <returns></returns>
    Public Function GetStartMarker() As Byte()
        Return Me._startMarker
    End Function

    ''' <summary>
    ''' 设置尾
    ''' </summary>
    ''' <param name="s"></param>
    Public Sub SetEndMarker(ByVal s As Byte())
        _endMarker = s
    End Sub

    ''' <summary>
    ''' 获取尾
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEndMarker() As Byte()
        Return Me._endMarker
    End Function

    ''' <summary>
    ''' 设置是否是包含头
    ''' </summary>
    ''' <param name="flag"></param>
    Public Sub SetIncludeStartMarker(ByVal flag As Boolean)
        _includeStartMarker = flag
    End Sub

    ''' <summary>
    ''' 判断是否是包含头
    ''' </summary>
    ''' <returns></returns>
    Public Function GetIncludeStartMarker() As Boolean
        Return Me._includeStartMarker
    End Function

    ''' <summary>
    ''' 设置是否选择包含尾
    ''' </summary>
    ''' <param name="flag"></param>
    Public Sub SetKeepEndMarker(ByVal flag As Boolean)
        _keepEndMarker = flag
    End Sub

    ''' <summary>
    ''' 获取是否选择包含尾
    ''' </summary>
    ''' <returns></returns>
    Public Function GetKeepEndMarker() As Boolean
        Return Me._keepEndMarker
    End Function

    ''' <summary>
    ''' 打开串口
    ''' </summary>
    ''' <param name="sPort">串口名称</param>
    ''' <param name="bListen">是否监听数据</param>
    ''' <param name="iBaud">波特率</param>
    ''' <param name="iDataBit">数据位</param>
    ''' <param name="sStopBit">停止位</param>
    ''' <param name="sParity">奇偶校验</param>
    Public Sub Open(ByVal sPort As String, ByVal bListen As Boolean, ByVal iBaud As Integer, ByVal iDataBit As Integer, ByVal sStopBit As IO.Ports.StopBits, ByVal sParity As IO.Ports.Parity)

        ' Releases any previous port and listener first, so Open can be called repeatedly;
        ' buffered bytes and frames are kept.
        Close()

        _port = New IO.Ports.SerialPort With {
            .PortName = sPort, .BaudRate = iBaud, .Parity = sParity, .StopBits = sStopBit,
            .DataBits = iDataBit
        }

        ' The handler runs on a SerialPort worker thread, not the UI thread.
        AddHandler _port.DataReceived, AddressOf OnDataReceived

        If bListen Then
            ' Started before the port opens; RepairConnection waits 3 s before its first check,
            ' leaving time for the Open call below.
            _listenThread = New Threading.Thread(AddressOf RepairConnection) With {.IsBackground = True}
            _listenThread.Start()
        End If

        ' Throws if the port cannot be opened, while the listener thread, if started, keeps
        ' retrying.
        _port.Open()
    End Sub

    ''' <summary>
    ''' 关闭串口
    ''' </summary>
    Public Sub Close()
        Dispose()
    End Sub

    ''' <summary>
    ''' 判断串口是否打开
    ''' </summary>
    ''' <returns></returns>
    Public Function IsPortOpen() As Boolean
        If _port Is Nothing Then
            Return False
        End If
        Return _port.IsOpen
    End Function

    ''' <summary>
    ''' 关闭串口
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If ThreadExtensions.IsRunning(_listenThread) Then
            _listenThread.Abort()
        End If

        ' Clearing both references makes IsPortOpen report False and lets a later Open build new
        ' ones.
        _listenThread = Nothing
        If _port IsNot Nothing Then
            If _port.IsOpen Then
                _port.Close()
            End If
        End If
        _port = Nothing
    End Sub

    ''' <summary>
    ''' 持续监听
    ''' </summary>
    Private Sub RepairConnection()
        ' Polls every 3 s and reopens the port whenever it is found closed. Any open failure is
        ' swallowed and retried after another 3 s, and the loop runs until the thread is aborted.
        Const retryDelay As Integer = 3000
        '监听线程睡3秒
        Threading.Thread.Sleep(retryDelay)
        While True
            Try
                If Not _port.IsOpen Then
                    _port.Open()
                Else
                    Threading.Thread.Sleep(retryDelay)
                End If
            Catch
                Threading.Thread.Sleep(retryDelay)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' 处理接收到的数据
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnDataReceived(ByVal sender As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs)
        Try
            ' Sized to BytesToRead at this moment; Read may return fewer bytes, so only count
            ' bytes are appended.
            Dim received = New Byte(_port.BytesToRead - 1) {}
            Dim count As Integer = _port.Read(received, 0, received.Length)
            _buffer.AddRange(received.Take(count))
        Catch
            Return
        End Try

        Dim groupIndexes As Dictionary(Of Integer, Integer) = GetGroupIndexes()

        ' With no complete frame yet, the bytes stay buffered and the event is not set, waiting
        ' for more data.
        If groupIndexes.Count = 0 Then Return

        GroupData(groupIndexes)

        _frameReady.Set()
    End Sub

    ''' <summary>
    ''' 提取多组数据
    ''' </summary>
    ''' <param name="indexes"></param>
    ''' <remarks></remarks>
    Private Sub GroupData(ByVal indexes As Dictionary(Of Integer, Integer))
        ' Each (start, end) pair spans marker to marker inclusive, and the flags then trim it. For
        ' example, with start marker {&HAA}, end marker {&H55} and buffer 01 AA 10 20 55 07, the
        ' pair is (1, 4); with the defaults, start stays 1 and end drops to 3, giving the frame AA
        ' 10 20.
        For Each start In indexes.Keys
            Dim [end] = indexes(start)
            If Not GetIncludeStartMarker() Then
                If GetStartMarker() Is Nothing OrElse GetStartMarker().Length = 0 Then
                Else

                    start += GetStartMarker().Length
                End If
            End If
            If Not GetKeepEndMarker() Then
                If (GetEndMarker() Is Nothing OrElse GetEndMarker().Length = 0) Then
                Else
                    [End] -= GetEndMarker().Length
                End If
            End If

            Dim frame As List(Of Byte) = _buffer.GetRange(start, [End] - start + 1)
            _frames.Add(frame)
        Next
        ' Everything up to the end of the last pair is consumed, including bytes before a start
        ' marker. In the example the end is 4, so only 07 at index 5 stays for the next event.
        Dim nextGroupIndex As Integer = indexes.Last().Value
        ' Exact fit: nothing follows the last frame.
        If _buffer.Count = nextGroupIndex + 1 Then
            _buffer.Clear()
            Return
        End If
        Dim leftData As List(Of Byte) = _buffer.GetRange(nextGroupIndex + 1, _buffer.Count - nextGroupIndex - 1)
        _buffer.Clear()
        _buffer.AddRange(leftData)
    End Sub

    ''' <summary>
    ''' 获取缓冲区内一组组数据的端点
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetGroupIndexes() As Dictionary(Of Integer, Integer)
        ' Scans left to right for a start marker, then for the first end marker at or after it.
        ' Matches never overlap, because scanning resumes past each end found. If no end follows a
        ' start, the scan jumps past the buffer and stops, leaving those bytes for a later event.
        Dim groups = New Dictionary(Of Integer, Integer)()
        Dim i = 0
        While i < _buffer.Count
            If CalcHead(i) >= 0 Then
                Dim startIndex As Integer
                Dim endIndex As Integer
                Dim firstTailIndex As Integer
                startIndex = i
                endIndex = i
                firstTailIndex = startIndex
                While firstTailIndex < _buffer.Count
                    Dim tailIndex = CalcTail(firstTailIndex)
                    If tailIndex >= 0 Then
                        endIndex = tailIndex
                        Exit While
                    End If
                    firstTailIndex += 1
                End While
                ' A pair counts only when its end lies beyond its start; in the example, endIndex
                ' 4 is greater than startIndex 1, so the pair is accepted.
                If endIndex > startIndex Then
                    groups(startIndex) = endIndex
                    i = endIndex + 1
                Else
                    i = firstTailIndex + 1
                End If
            Else
                i += 1
            End If
        End While
        Return groups
    End Function

    ''' <summary>
    ''' 获取头
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcHead(ByVal i As Integer) As Integer
        ' With a missing or empty start marker, every index is a start.
        If GetStartMarker() Is Nothing OrElse GetStartMarker().Length = 0 Then Return i
        Dim cnt = _buffer.Count
        ' Too few bytes remain for the marker to fit, so there is no match yet.
        If i + GetStartMarker().Length > cnt Then
            Return -1
        End If
        For k = 0 To GetStartMarker().Length - 1
            If _buffer(i + k) <> GetStartMarker()(k) Then
                Return -1
            End If
        Next
        Return i
    End Function

    ''' <summary>
    ''' 获取尾
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CalcTail(ByVal i As Integer) As Integer
        Dim cnt = _buffer.Count
        ' An end marker that would run past the buffer end cannot match yet.
        If i + GetEndMarker().Length > cnt Then
            Return -1
        End If
        For k = 0 To GetEndMarker().Length - 1
            If _buffer(i + k) <> GetEndMarker()(k) Then
                Return -1
            End If
        Next
        ' Returns the index of the marker's last byte, not its first; for example, a two-byte end
        ' marker matched at 6 yields 7.
        Return i + GetEndMarker().Length - 1
    End Function

End Class
