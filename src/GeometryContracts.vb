''' <summary>
''' The shared bases and contracts of the geometry and shape classes. Entity2 and BlockBase are
''' empty bases; the interfaces name what the shapes have in common.
''' </summary>
Public MustInherit Class Entity2
End Class

Public MustInherit Class BlockBase
End Class

''' <summary>
''' A value that writes itself as bytes; each type reads them back with its Shared Deserialize.
''' </summary>
Public Interface IByteSerializable
    Function Serialize() As Byte()
End Interface

''' <summary>
''' A shape that carries the visibility of the layer it was read from.
''' </summary>
Public Interface ILayerVisible
    Function GetLayerVisible() As CyvoVel.Geometry.EntityLayerVisible
    Sub SetLayerVisible(ByVal value As CyvoVel.Geometry.EntityLayerVisible)
End Interface

Public Interface ICopyable
    Function Serialize() As Byte()
End Interface

Public Interface ICopyable(Of T)
    Property Value As T
End Interface

''' <summary>
''' Marks a shape that can be moved by a Transform2D.
''' </summary>
Public Interface ITransformable
End Interface

Public Interface ILinearEntity
    Sub ApplyTransform(ByVal matrix As Transform2D)
    Sub ApplyInverseTransform(ByVal matrix As Transform2D)
End Interface

''' <summary>
''' The operations GeometryMath hands to a registered backend instead of running its own formulas.
''' NativeGeometry is the only kind; nothing registers one, since its native library is not here.
''' </summary>
Friend MustInherit Class MathBackend
    Public MustOverride Function Direction(ByVal startPoint As CyvoVel.Geometry.PointW2d, ByVal endPoint As CyvoVel.Geometry.PointW2d) As Double
    Public MustOverride Function Angle(ByVal line As CurveFunction) As Double
    Public MustOverride Function AngleBetweenLines(ByVal firstLine As CyvoVel.Geometry.LineW2d, ByVal secondLine As CyvoVel.Geometry.LineW2d) As Double
    Public MustOverride Function AngleBetweenLines(ByVal firstLine As CurveFunction, ByVal secondLine As CurveFunction) As Double
    Public MustOverride Function NormalizeAngle(ByVal radX As Double) As Double
    Public MustOverride Function NormalizeAngle(ByVal radX As Double, ByVal radY As Double) As Double
    Public MustOverride Function IntersectLines(ByVal line1 As CyvoVel.Geometry.LineW2d, ByVal line2 As CyvoVel.Geometry.LineW2d, ByVal tolerance As Double) As PolarPoint
    Public MustOverride Function ShiftBits(ByVal value As Double, ByVal count As Integer) As Double
    Public MustOverride Function IsQuadrantAligned(ByVal radX As Double, ByVal radY As Double) As Boolean
    Public MustOverride Function IsDiagonalAligned(ByVal radX As Double, ByVal radY As Double) As Boolean
    Public MustOverride Function IsOffsetAligned(ByVal radX As Double, ByVal radY As Double) As Boolean
    Public MustOverride Function InvertMatrix(ByVal matrix As Double()) As Double()
    Public MustOverride Function ArcSine(ByVal value As Double) As Double
End Class

''' <summary>
''' The exchange through which ProfileConfigurator fetches the geometry payload; ExchangeClient
''' sends it to the plot server.
''' </summary>
Friend MustInherit Class GeometryBackend
    Public MustOverride Function Exchange(ByVal data As Byte()) As Byte()
End Class

''' <summary>
''' A scale along X (GetX) and along Y (GetY).
''' </summary>
Public NotInheritable Class ScaleValue
    Private ReadOnly _x As Double
    Private ReadOnly _y As Double

    Public Sub New(ByVal sx As Double, ByVal sy As Double)
        _x = sx
        _y = sy
    End Sub

    Public Function GetX() As Double
        Return _x
    End Function

    Public Function GetY() As Double
        Return _y
    End Function
End Class

''' <summary>
''' The line y = slope·x + constant through a segment. A vertical line has no slope and its
''' constant is its x.
''' </summary>
Public NotInheritable Class CurveFunction
    Private ReadOnly _slope As Double?
    Private ReadOnly _constant As Double

    Public Sub New(ByVal slope As Double?, ByVal constant As Double)
        _slope = slope
        _constant = constant
    End Sub

    Public Shared Function FromTwoPoints(ByVal line As CyvoVel.Geometry.LineW2d) As CurveFunction
        Dim p1 = line.GetStartPoint(), p2 = line.GetEndPoint()
        Dim dx = p2.GetX() - p1.GetX()
        If Math.Abs(dx) <= GeometryMath.FineTolerance Then Return New CurveFunction(Nothing, p1.GetX())
        Dim slope = (p2.GetY() - p1.GetY()) / dx
        Return New CurveFunction(slope, p1.GetY() - slope * p1.GetX())
    End Function

    Public Function GetSlope() As Double?
        Return _slope
    End Function

    Public Function GetConstant() As Double
        Return _constant
    End Function

    Public Function GetY(ByVal x As Double) As Double
        Return _slope.GetValueOrDefault() * x + _constant
    End Function

    ''' <summary>
    ''' The y at x = index; GeometryMath's fallback formulas read it at 0 and 1.
    ''' </summary>
    Public Function GetValueAt(ByVal index As Integer) As Double
        Return GetY(index)
    End Function

    ''' <summary>
    ''' Nothing for parallel lines (two vertical lines included).
    ''' </summary>
    Public Function IntersectWith(ByVal other As CurveFunction) As CyvoVel.Geometry.PointW2d?
        If Not _slope.HasValue AndAlso Not other._slope.HasValue Then Return Nothing
        If Not _slope.HasValue Then Return New CyvoVel.Geometry.PointW2d(_constant, other.GetY(_constant))
        If Not other._slope.HasValue Then Return New CyvoVel.Geometry.PointW2d(other._constant, GetY(other._constant))
        If Math.Abs(_slope.Value - other._slope.Value) <= GeometryMath.Tolerance Then Return Nothing
        Dim x = (other._constant - _constant) / (_slope.Value - other._slope.Value)
        Return New CyvoVel.Geometry.PointW2d(x, GetY(x))
    End Function
End Class
