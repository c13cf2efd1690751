' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry namespace: points, vectors, 4x4 matrices and
' line segments, computed for real.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            _x = x
            _y = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1})", _x, _y)
        End Function
    End Structure

    Public Structure Vector3d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property

        Public Function GetNormal() As Vector3d
            Dim len As Double = Length
            If len = 0 Then Return Me
            Return New Vector3d(_x / len, _y / len, _z / len)
        End Function

        Public Function CrossProduct(ByVal v As Vector3d) As Vector3d
            Return New Vector3d(_y * v.Z - _z * v.Y, _z * v.X - _x * v.Z, _x * v.Y - _y * v.X)
        End Function
    End Structure

    Public Structure Point3d
        Private ReadOnly _x As Double
        Private ReadOnly _y As Double
        Private ReadOnly _z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public Function TransformBy(ByVal m As Matrix3d) As Point3d
            Dim a As Double() = m.ToArray()
            Dim w As Double = a(12) * _x + a(13) * _y + a(14) * _z + a(15)
            If w = 0 Then w = 1
            Return New Point3d((a(0) * _x + a(1) * _y + a(2) * _z + a(3)) / w,
                               (a(4) * _x + a(5) * _y + a(6) * _z + a(7)) / w,
                               (a(8) * _x + a(9) * _y + a(10) * _z + a(11)) / w)
        End Function

        Public Overloads Function Equals(ByVal other As Point3d) As Boolean
            Return _x = other.X AndAlso _y = other.Y AndAlso _z = other.Z
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Equals(DirectCast(obj, Point3d))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 1) Xor (_z.GetHashCode() << 2)
        End Function

        Public Shared Operator =(ByVal a As Point3d, ByVal b As Point3d) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(ByVal a As Point3d, ByVal b As Point3d) As Boolean
            Return Not a.Equals(b)
        End Operator

        Public Shared Operator -(ByVal a As Point3d, ByVal b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", _x, _y, _z)
        End Function
    End Structure

    ''' <summary>A 4x4 matrix, stored row-major (index 3, 7, 11 hold the translation).</summary>
    Public Structure Matrix3d
        Private ReadOnly _m As Double()

        Public Sub New(ByVal data As Double())
            If data Is Nothing OrElse data.Length <> 16 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "16 values expected")
            _m = CType(data.Clone(), Double())
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property

        Public Function ToArray() As Double()
            ' In this stub a default (unconstructed) Matrix3d has no array and behaves as the
            ' identity. In AutoCAD a default Matrix3d is all zeros.
            If _m Is Nothing Then Return Identity.ToArray()
            Return CType(_m.Clone(), Double())
        End Function

        Public Shared Function Displacement(ByVal v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function

        ''' <summary>Rotation by angle (radians) about an axis through center.</summary>
        Public Shared Function Rotation(ByVal angle As Double, ByVal axis As Vector3d, ByVal center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim r As New Matrix3d(New Double() {
                t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
                0, 0, 0, 1})
            Return Displacement(center - Point3d.Origin) * r * Displacement(Point3d.Origin - center)
        End Function

        ''' <summary>Plane (given by its normal, arbitrary-axis rule) to world coordinates.</summary>
        Public Shared Function PlaneToWorld(ByVal normal As Vector3d) As Matrix3d
            Dim n As Vector3d = normal.GetNormal()
            Dim ax As Vector3d
            If Math.Abs(n.X) < 1.0 / 64 AndAlso Math.Abs(n.Y) < 1.0 / 64 Then
                ax = New Vector3d(0, 1, 0).CrossProduct(n).GetNormal()
            Else
                ax = New Vector3d(0, 0, 1).CrossProduct(n).GetNormal()
            End If
            Dim ay As Vector3d = n.CrossProduct(ax).GetNormal()
            Return New Matrix3d(New Double() {ax.X, ay.X, n.X, 0, ax.Y, ay.Y, n.Y, 0, ax.Z, ay.Z, n.Z, 0, 0, 0, 0, 1})
        End Function

        Public Shared Operator *(ByVal a As Matrix3d, ByVal b As Matrix3d) As Matrix3d
            Dim x As Double() = a.ToArray(), y As Double() = b.ToArray()
            Dim r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim sum As Double = 0
                    For k As Integer = 0 To 3
                        sum += x(i * 4 + k) * y(k * 4 + j)
                    Next
                    r(i * 4 + j) = sum
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        Public Function Inverse() As Matrix3d
            Dim a As Double() = ToArray()
            Dim inv As Double() = Identity.ToArray()
            For col As Integer = 0 To 3
                Dim pivot As Integer = col
                For row As Integer = col + 1 To 3
                    If Math.Abs(a(row * 4 + col)) > Math.Abs(a(pivot * 4 + col)) Then pivot = row
                Next
                If Math.Abs(a(pivot * 4 + col)) < 1.0E-300 Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "singular matrix")
                If pivot <> col Then
                    For k As Integer = 0 To 3
                        Dim t As Double = a(col * 4 + k) : a(col * 4 + k) = a(pivot * 4 + k) : a(pivot * 4 + k) = t
                        t = inv(col * 4 + k) : inv(col * 4 + k) = inv(pivot * 4 + k) : inv(pivot * 4 + k) = t
                    Next
                End If
                Dim d As Double = a(col * 4 + col)
                For k As Integer = 0 To 3
                    a(col * 4 + k) /= d
                    inv(col * 4 + k) /= d
                Next
                For row As Integer = 0 To 3
                    If row <> col Then
                        Dim f As Double = a(row * 4 + col)
                        For k As Integer = 0 To 3
                            a(row * 4 + k) -= f * a(col * 4 + k)
                            inv(row * 4 + k) -= f * inv(col * 4 + k)
                        Next
                    End If
                Next
            Next
            Return New Matrix3d(inv)
        End Function
    End Structure

    Public NotInheritable Class LineSegment3d
        Private ReadOnly _start As Point3d
        Private ReadOnly _end As Point3d

        Public Sub New(ByVal startPoint As Point3d, ByVal endPoint As Point3d)
            _start = startPoint
            _end = endPoint
        End Sub

        Public ReadOnly Property HasStartPoint As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property HasEndPoint As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return _start
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return _end
            End Get
        End Property

        Public ReadOnly Property MidPoint As Point3d
            Get
                Return New Point3d((_start.X + _end.X) / 2, (_start.Y + _end.Y) / 2, (_start.Z + _end.Z) / 2)
            End Get
        End Property
    End Class

End Namespace
