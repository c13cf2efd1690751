Imports System.Runtime.InteropServices

' Blittable records that NativeGeometry pins and hands to the native callback; the field order is
' the callback's layout.

<StructLayout(LayoutKind.Sequential)>
Friend Structure PointData
    Public X As Double
    Public Y As Double
End Structure

<StructLayout(LayoutKind.Sequential)>
Friend Structure LineData
    Public StartPoint As PointData
    Public EndPoint As PointData
    Public Angle As Double
End Structure
