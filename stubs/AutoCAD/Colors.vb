' Stand-in for AutoCAD's Autodesk.AutoCAD.Colors namespace (colour by ACI index; the plug-in
' sets colours and reads none back, so the stand-in keeps none).
Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByAci = 0
    End Enum

    Public NotInheritable Class Color
        Private Sub New()
        End Sub

        Public Shared Function FromColorIndex(ByVal method As ColorMethod, ByVal index As Short) As Color
            Return New Color()
        End Function
    End Class

End Namespace
