' Stand-in for AutoCAD's Autodesk.AutoCAD.Colors namespace (colour by ACI index).
Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
        None = 200
    End Enum

    Public NotInheritable Class Color
        Private ReadOnly _method As ColorMethod
        Private ReadOnly _index As Short

        Private Sub New(ByVal method As ColorMethod, ByVal index As Short)
            _method = method
            _index = index
        End Sub

        Public Shared Function FromColorIndex(ByVal method As ColorMethod, ByVal index As Short) As Color
            Return New Color(method, index)
        End Function

        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return _method
            End Get
        End Property

        Public ReadOnly Property ColorIndex As Short
            Get
                Return _index
            End Get
        End Property
    End Class

End Namespace
