Imports System.Configuration
Imports CALVOVEL.Common.Contracts.Interaction

''' <summary>
''' The link to the companion server on this machine. Its host and port are the appSettings
''' ServerHost and ServerPort of the plug-in's configuration file (App.dll.config).
''' </summary>
Friend NotInheritable Class AppSettings
    Private ReadOnly _loader As NativeLibraryLoader

    Public Sub New()
        Dim values As KeyValueConfigurationCollection = ConfigurationManager.OpenExeConfiguration(GetType(AppSettings).Assembly.Location).AppSettings.Settings
        _loader = New NativeLibraryLoader(If(values("ServerHost")?.Value, "localhost"), CInt(If(values("ServerPort")?.Value, "47811")))
    End Sub

    ''' <summary>
    ''' The same connection, for the geometry exchanges (ExchangeClient).
    ''' </summary>
    Public Function GetLoader() As NativeLibraryLoader
        Return _loader
    End Function

    Public Function IsConnected() As Boolean
        Return _loader.IsReachable(1000)
    End Function

    ''' <summary>
    ''' Sends the request as ExchangeData, written with XorJsonSerializer and stamped with the
    ''' plug-in's version, and returns the reply's data; a refusal throws its message.
    ''' </summary>
    Public Function Send(Of T)(request As T, kind As MessageKind, timeoutMs As Integer) As T
        Dim message As New ExchangeData(Of T)() With {.Data = request, .Cmd = CInt(kind), .Version = GetType(AppSettings).Assembly.GetName().Version}
        Dim reply As ExchangeData(Of T) = XorJsonSerializer.FromXorJsonBytes(Of ExchangeData(Of T))(_loader.ProcessBytes(XorJsonSerializer.ToXorJsonBytes(message), timeoutMs))
        If reply.Success Then
            Return reply.Data
        End If
        Throw New FileMissingException(reply.Message)
    End Function
End Class
