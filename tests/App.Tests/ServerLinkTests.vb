Imports System.Net
Imports System.Net.Sockets
Imports CALVOVEL.Common.Contracts.Interaction

Public Class ServerLinkTests
    <Fact>
    Public Sub ExchangeDataSurvivesXorJsonRoundTrip()
        Dim request As New ExchangeData(Of String)() With {.Data = "dwg", .Cmd = 2, .Success = True, .Message = "m", .Version = New Version(1, 2, 3, 4)}
        Dim bytes As Byte() = XorJsonSerializer.ToXorJsonBytes(request)
        ' The first byte must be '{' XORed with &H41, so the JSON begins at byte 0 and is masked
        ' from there.
        Assert.Equal(AscW("{"c) Xor &H41, CInt(bytes(0)))
        Dim reply As ExchangeData(Of String) = XorJsonSerializer.FromXorJsonBytes(Of ExchangeData(Of String))(bytes)
        Assert.Equal("dwg", reply.Data)
        Assert.Equal(2, reply.Cmd)
        Assert.True(reply.Success)
        Assert.Equal("m", reply.Message)
        Assert.Equal(New Version(1, 2, 3, 4), reply.Version)
    End Sub

    <Fact>
    Public Sub HttpResponseIsDecodedByItsLowerCaseUtf8Charset()
        ' Binding to port 0 lets the system choose a free port, which is released at once so
        ' HttpListener can take it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url As String = "http://localhost:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            Dim serve = Task.Run(Sub()
                                     Dim context = listener.GetContext()
                                     context.Response.ContentType = "text/plain; charset=utf-8"
                                     ' é and à take two bytes each in UTF-8, so decoding with any
                                     ' single-byte charset in place of the header's charset would
                                     ' give different text.
                                     Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes("d" & ChrW(&HE9) & "j" & ChrW(&HE0))
                                     context.Response.OutputStream.Write(body, 0, body.Length)
                                     context.Response.Close()
                                 End Sub)
            Assert.Equal("d" & ChrW(&HE9) & "j" & ChrW(&HE0), New HttpRequestSender().Execute(New HttpParameter(url)).GetContent())
            ' Waiting after the assertion makes an exception on the serving thread fail the test.
            serve.Wait()
        End Using
    End Sub

    ''' <summary>
    ''' The port comes from the plug-in's configuration file; no server there means not connected,
    ''' and the stand-in server's refusal reaches the caller as its message.
    ''' </summary>
    <Fact>
    Public Sub ServerRefusalSurfacesAsFileMissingException()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        ' AppSettings takes the host and port from this file beside the test assembly; nothing
        ' listens on that port yet, so it must report not connected.
        File.WriteAllText(Path.Combine(folder, "App.dll.config"),
            "<configuration><appSettings><add key=""ServerHost"" value=""localhost"" /><add key=""ServerPort"" value=""" & port & """ /></appSettings></configuration>")
        Assert.False(New AppSettings().IsConnected())

        Dim serverPath As String = Path.Combine(folder, "PlotServer.exe")
        ' Under Mono the server is started through the mono runner, with its path as the first
        ' argument and the port after it.
        Dim onMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim server As Process = Process.Start(New ProcessStartInfo(If(onMono, "mono", serverPath), If(onMono, """" & serverPath & """ ", "") & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' Reading the server's first output line blocks until the server has started, so the
            ' connection check below cannot run ahead of its startup.
            server.StandardOutput.ReadLine()
            Dim settings As New AppSettings()
            Assert.True(settings.IsConnected())
            ' 5000 bounds the wait for a reply, and the exception's text must carry the word
            ' refuses.
            Dim ex = Assert.Throws(Of FileMissingException)(Function() settings.Send(Of String)("x", MessageKind.PlotStarting, 5000))
            Assert.Contains("refuses", ex.Message)
        Finally
            ' The server is killed in Finally, so a failed assertion does not leave it running on
            ' the port.
            server.Kill()
        End Try
    End Sub
End Class
