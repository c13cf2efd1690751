Imports System.Net.Sockets

''' <summary>
''' Carries request bytes to the companion server and its reply back: one connection per exchange,
''' each message written as an Int32 length followed by its bytes.
''' </summary>
Friend NotInheritable Class NativeLibraryLoader
    Private ReadOnly _host As String
    Private ReadOnly _port As Integer

    Public Sub New(host As String, port As Integer)
        _host = host
        _port = port
    End Sub

    ''' <summary>
    ''' True only when the connect finishes within timeoutMs and the socket reports connected; any
    ''' exception, such as a refused connection, gives False instead of propagating.
    ''' </summary>
    Public Function IsReachable(timeoutMs As Integer) As Boolean
        Try
            Using client As New TcpClient()
                Return client.ConnectAsync(_host, _port).Wait(timeoutMs) AndAlso client.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ProcessBytes(data As Byte(), timeoutMs As Integer) As Byte()
        Using client As New TcpClient()
            ' Only a timeout becomes TimeoutException; a connect that fails in time surfaces from
            ' Wait as an AggregateException.
            If Not client.ConnectAsync(_host, _port).Wait(timeoutMs) Then
                Throw New TimeoutException()
            End If
            client.SendTimeout = timeoutMs
            client.ReceiveTimeout = timeoutMs
            Dim stream As NetworkStream = client.GetStream()
            Dim writer As New IO.BinaryWriter(stream)
            ' BinaryWriter writes the length as a little-endian Int32, so the server must read the
            ' same four-byte prefix.
            writer.Write(data.Length)
            writer.Write(data)
            writer.Flush()
            Dim reader As New IO.BinaryReader(stream)
            Dim length As Integer = reader.ReadInt32()
            Dim reply As Byte() = reader.ReadBytes(length)
            ' ReadBytes returns fewer bytes when the stream ends early: a prefix of 100 with only
            ' 60 bytes arriving throws here.
            If reply.Length < length Then
                Throw New IO.EndOfStreamException()
            End If
            Return reply
        End Using
    End Function
End Class
