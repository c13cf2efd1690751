' Stand-in for the companion plot server (account, licence, frame recognition and output files).
' It is started as `PlotServer.exe [port [mutex name]]`, listens on this machine's loopback
' interface (port 47811 unless given, the plug-in's default ServerPort) and answers every request
' with a refusal: Success = False and a message. A mutex name, when given, is held while it runs.
' Each message is an Int32 length and its bytes: the JSON of an exchange record (keys a Message,
' b Cmd, c Success, d Version, a1 Data), each byte XOR &H41.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq

Module PlotServer
    Private Const RefusalMessage As String = "The plot server refuses the request: no licence is available here."
    Private _serverMutex As Mutex

    Function Main(args As String()) As Integer
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 47811)
        If args.Length > 1 Then
            _serverMutex = New Mutex(True, args(1))
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    ''' <summary>
    ''' Answers each request on the connection until the caller closes it; a connection closed at
    ''' once (a check that the server is up) ends here too.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New BinaryReader(stream)
                Dim writer As New BinaryWriter(stream)
                Do
                    Dim request As JObject = JObject.Parse(Text.Encoding.UTF8.GetString(XorBytes(reader.ReadBytes(reader.ReadInt32()))))
                    Dim reply As New JObject()
                    reply("a") = RefusalMessage
                    reply("b") = request("b")
                    reply("c") = False
                    Dim bytes As Byte() = XorBytes(Text.Encoding.UTF8.GetBytes(reply.ToString(Newtonsoft.Json.Formatting.None)))
                    writer.Write(bytes.Length)
                    writer.Write(bytes)
                    writer.Flush()
                Loop
            End Using
        Catch ex As Exception
            ' A closed connection or an unreadable request ends this connection only.
        End Try
    End Sub

    Private Function XorBytes(data As Byte()) As Byte()
        For index As Integer = 0 To data.Length - 1
            data(index) = CByte(data(index) Xor &H41)
        Next
        Return data
    End Function
End Module
