' CreateHandle builds one shared LogBuffer on first use and wraps it in a new IRemoteCaller on
' every call. Synchronized locking stops concurrent first calls from creating two buffers.
Imports System.Runtime.CompilerServices

Friend Module LogFactory
    ''' <summary>
    ''' 默认配置
    ''' </summary>
    Private _buffer As LogBuffer

    <ThreadStatic>
    Private _stream As System.IO.Stream

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function CreateHandle() As IRemoteCaller
        If (_buffer Is Nothing) Then _buffer = New LogBuffer()
        Return New IRemoteCaller(_buffer)
    End Function

    ''' <summary>
    ''' 读取ini空间名
    ''' </summary>
    Public Function GetDefaultName() As String
        Return StringTable.GetString(1600718491)
    End Function
End Module
