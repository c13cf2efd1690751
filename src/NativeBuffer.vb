Imports System.Runtime.InteropServices

''' <summary>
''' 吸管
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Friend NotInheritable Class NativeBuffer
    ''' <summary>
    ''' 记录从图形选择的颜色
    ''' </summary>
    Public Header As New NativeInfoHeader()
    ''' <summary>
    ''' 记录选择的文本(或最大可能的文本)
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)>
    Public Payload() As Byte

End Class
