' Sends a byte payload to a native library through NativeLibraryLoader and returns the reply
' bytes. Both the request and the reply are ExchangeData objects passed through XorJsonSerializer,
' and each request carries the command last set with SetCommand.
Imports CALVOVEL.Common.Contracts.Interaction

Friend NotInheritable Class ExchangeClient
	Inherits GeometryBackend

	Private ReadOnly _loader As NativeLibraryLoader
	Private _command As MessageKind

	Public Sub New(loader As NativeLibraryLoader)
		_loader = loader
	End Sub

	Public Sub SetCommand(command As MessageKind)
		_command = command
	End Sub

	Public Function GetCommand() As MessageKind
		Return _command
	End Function

	Public Overrides Function Exchange(data As Byte()) As Byte()
		' Cmd is the integer value of the MessageKind from SetCommand, so SetCommand must come
		' before Exchange.
		Dim request As ExchangeData(Of Byte()) = New ExchangeData(Of Byte())() With {.Data = data, .Cmd = CInt(GetCommand()), .Version = GetType(ExchangeClient).Assembly.GetName().Version}
		Dim reply As ExchangeData(Of Byte()) = XorJsonSerializer.FromXorJsonBytes(Of ExchangeData(Of Byte()))(_loader.ProcessBytes(XorJsonSerializer.ToXorJsonBytes(request), 15000))
		If reply.Success Then
			Return reply.Data
		End If
		' A reply without Success becomes a FileMissingException carrying the reply's Message, and
		' no data is returned.
		Throw New FileMissingException(reply.Message)
	End Function

	Public Sub Receive(data As Byte())
	End Sub
End Class
