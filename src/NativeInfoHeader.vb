' Managed mirror of the Windows BITMAPINFOHEADER, kept in sequential layout for marshalling;
' _structSize starts at the class's own marshalled size, as native readers of the header expect.
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)>
Friend NotInheritable Class NativeInfoHeader
    Public _structSize As Integer = Marshal.SizeOf(GetType(NativeInfoHeader))
    Public _width As Integer
    Public _height As Integer
    Public _planes As Short
    Public _bitCount As Short
    Public _compression As Integer
    Public _imageSize As Integer
    Public _xPelsPerMeter As Integer
    Public _yPelsPerMeter As Integer
    Public _colorsUsed As Integer
    Public _colorsImportant As Integer
End Class
