''' <summary>
''' Holds shared numeric settings and angle, shift and matrix helpers for 2D geometry. Each math
''' method forwards to the MathBackend installed through SetBackend when one is set, passing
''' Tolerance where a comparison needs it, and otherwise computes an inline fallback with
''' System.Math. LoadPayload reads a binary block that replaces both tolerances and fills
''' _storedValues and _storedIndex, so it has to run before tolerance-dependent calls if its values
''' are to be used. The logger and geometry backend sit in shared slots that are set and read
''' through paired accessors, and LogError drops messages while no logger is set. Because all state
''' is Shared, every caller in the process sees the same backend, logger and tolerances.
''' </summary>
Friend NotInheritable Class GeometryMath

    ''' <summary>
    ''' In this class only LoadPayload assigns this, copying the id it reads.
    ''' </summary>
    Public Shared _storedIndex As Integer

    ''' <summary>
    ''' Nothing until LoadPayload has run; after that it holds exactly the doubles counted in the
    ''' payload.
    ''' </summary>
    Public Shared _storedValues As List(Of Double)

    ''' <summary>
    ''' Reached only through GetLogger and SetLogger; while it is Nothing, LogError silently does
    ''' nothing.
    ''' </summary>
    Private Shared _logger As ILogger

    ''' <summary>
    ''' Each math method tests this on every call, so installing or clearing a backend switches
    ''' between backend and fallback immediately.
    ''' </summary>
    Private Shared _backend As MathBackend

    ''' <summary>
    ''' No method in this class calls into this backend; it is only stored and returned.
    ''' </summary>
    Private Shared _geometryBackend As GeometryBackend

    ''' <summary>
    ''' This is the starting value; LoadPayload overwrites it, and the fallbacks and backend calls
    ''' read whatever is current.
    ''' </summary>
    Public Shared Tolerance As Double = 4.65661287307316E-10

    ''' <summary>
    ''' Of all the calls in this class, only ComputeCircle passes this value to the backend.
    ''' </summary>
    Public Shared FineTolerance As Double = 3.229356669678961E-06

    ''' <summary>
    ''' Read once, when the type is first initialised; RandomString draws every character from it.
    ''' </summary>
    Public Shared ReadOnly RandomAlphabet As String = StringTable.GetString(1600719596)


    Public Shared Function GetLogger() As ILogger
        Return _logger
    End Function

    Public Shared Sub SetLogger(ByVal logger As ILogger)
        _logger = logger
    End Sub


    ''' <summary>
    ''' Logging is skipped, without any exception, when no logger has been set.
    ''' </summary>
    Public Shared Sub LogError(ByVal message As String, ByVal ex As Exception, ByVal context As Object, ByVal level As Integer)
        If GetLogger() IsNot Nothing Then
            GetLogger().Log(message, ex, context, level)
        End If
    End Sub


    Public Shared Function GetBackend() As MathBackend
        Return _backend
    End Function

    Public Shared Sub SetBackend(ByVal backend As MathBackend)
        _backend = backend
    End Sub


    Public Shared Function GetGeometryBackend() As GeometryBackend
        Return _geometryBackend
    End Function

    Public Shared Sub SetGeometryBackend(ByVal backend As GeometryBackend)
        _geometryBackend = backend
    End Sub


    ''' <summary>
    ''' The layout is read in order: two doubles, an Int32 id, an Int32 byte count with that many
    ''' bytes, then an Int32 count followed by that many doubles. BinaryReader reads the numbers
    ''' little-endian.
    ''' </summary>
    Public Shared Function LoadPayload(ByVal data As Byte(), ByRef id As Integer) As Byte()
        Using stream As New IO.MemoryStream(data)
            Using reader As New IO.BinaryReader(stream, System.Text.Encoding.Default)

                ' The tolerances are assigned as soon as they are read, so a read that throws
                ' later leaves them changed while _storedValues and _storedIndex keep their old
                ' values.
                Tolerance = reader.ReadDouble()

                FineTolerance = reader.ReadDouble()

                id = reader.ReadInt32()

                Dim byteCount As Integer = reader.ReadInt32()
                ' ReadBytes returns fewer bytes than asked when the stream ends early, and throws
                ' on a negative count.
                Dim bytes() As Byte = reader.ReadBytes(byteCount)

                ' A count of zero or less leaves values empty; a count larger than the data left
                ' throws EndOfStreamException from ReadDouble.
                Dim count As Integer = reader.ReadInt32()
                Dim values As New List(Of Double)()
                For i As Integer = 0 To count - 1
                    values.Add(reader.ReadDouble())
                Next
                _storedValues = values

                _storedIndex = id
                Return bytes
            End Using
        End Using
    End Function

    ''' <summary>
    ''' 获得指定长度的随机字符串
    ''' </summary>
    ''' <param name="int_Number">字符串长度</param>
    ''' <returns>返回随机字符串</returns>
    Public Shared Function RandomString(ByVal int_Number As Integer) As String
        Dim number As Integer
        Dim check As Integer
        Dim rd As New Random(CInt(Now.ToOADate() Mod 1 * 2 ^ 31))
        Dim str_out As String = String.Empty
        check = RandomAlphabet.Length
        ' An int_Number of zero or less returns an empty string; Next's upper bound is exclusive,
        ' so every index stays inside the alphabet.
        For number = 1 To int_Number
            ' 每次加入一位到str_out;
            str_out = str_out + RandomAlphabet.Substring(rd.Next(0, check), 1)
        Next number

        RandomString = str_out
    End Function

    ''' <summary>
    ''' 判断角度是否为π/2的整数倍
    ''' </summary>
    ''' <param name="d">角度弧度值</param>
    ''' <returns>返回布尔值</returns>
    Public Shared Function IsQuadrantAligned(ByVal d As Double) As Boolean
        ' Mod keeps the sign of d and Abs removes it. For d = π the result is π Mod (π/2) = 0, so
        ' the call returns True.
        If GetBackend() Is Nothing Then
            Return Math.Abs(d Mod Math.PI / 2) < Tolerance
        Else
            Return GetBackend().IsQuadrantAligned(d, Tolerance)
        End If
    End Function

    ''' <summary>
    ''' 判断角度是否为π/2的奇数倍(两线垂直)
    ''' </summary>
    ''' <param name="d">角度弧度值</param>
    ''' <returns>返回布尔值</returns>
    Public Shared Function IsDiagonalAligned(ByVal d As Double) As Boolean
        ' For d = 0 the remainder of π/2 by π is π/2, far above Tolerance, so 0 counts as not
        ' diagonal.
        If GetBackend() Is Nothing Then
            ' IEEERemainder folds into [-π/2, π/2] whatever the sign of d; d = -π/2 gives 0.
            Return Math.Abs(Math.IEEERemainder(d + Math.PI / 2, Math.PI)) < Tolerance
        Else
            Return GetBackend().IsDiagonalAligned(d, Tolerance)
        End If
    End Function

    ''' <summary>
    ''' 判断角度是否为π/2的整数倍(正交)
    ''' </summary>
    ''' <param name="d">角度弧度值</param>
    ''' <returns>返回布尔值</returns>
    Public Shared Function IsOffsetAligned(ByVal d As Double) As Boolean
        If GetBackend() Is Nothing Then
            ' IEEERemainder folds into [-π/4, π/4] whatever the sign of d; 0, π/2 and -π give 0.
            Return Math.Abs(Math.IEEERemainder(d, Math.PI / 2)) < Tolerance
        Else
            Return GetBackend().IsOffsetAligned(d, Tolerance)
        End If
    End Function

    ''' <summary>
    ''' 反正弦函数
    ''' </summary>
    ''' <param name="d">正弦值</param>
    ''' <returns>返回弧度值</returns>
    Public Shared Function ArcSine(ByVal d As Double) As Double

        If GetBackend() Is Nothing Then
            Return Math.Asin(d Mod Math.PI)
        Else
            Return GetBackend().ArcSine(d)
        End If

    End Function

    ''' <summary>
    ''' 反正弦函数
    ''' </summary>
    ''' <param name="point1">二维坐标下点</param>
    ''' <param name="point2">二维坐标下的第二个点</param>
    ''' <returns>返回弧度值</returns>
    Public Shared Function ArcSine(ByVal point1 As CyvoVel.Geometry.PointW2d, ByVal point2 As CyvoVel.Geometry.PointW2d) As Double
        If GetBackend() Is Nothing Then
            ' The direction from point1 to point2 against +X, in (-π, π].
            Return Math.Atan2(point2.GetY() - point1.GetY(), point2.GetX() - point1.GetX())
        Else
            Return GetBackend().Direction(point1, point2)
        End If
    End Function

    ''' <summary>
    ''' 反正弦函数
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns>返回弧度值</returns>
    Public Shared Function ArcSine(ByVal line As CurveFunction) As Double
        If GetBackend() Is Nothing Then
            Dim slope = line.GetSlope()

            ' In this fallback a curve whose slope has no value gives 0.0.
            If Not slope.HasValue Then
                Return 0.0
            Else
                Return Math.Asin(1.0 / (line.GetValueAt(0) - line.GetValueAt(1)))
            End If
        Else
            Return GetBackend().Angle(line)
        End If
    End Function

    ''' <summary>
    ''' 反正弦函数
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns>返回弧度值</returns>
    Public Shared Function ArcSine(ByVal line As CyvoVel.Geometry.LineW2d) As Double
        ' Follows the dispatch of the point overload; in the fallback a zero-length line gives
        ' Atan2(0, 0) = 0.
        Return ArcSine(line.GetStartPoint(), line.GetEndPoint())
    End Function

    ''' <summary>
    ''' 求解两个向量的夹角【不进行向量余弦值小于等于1的校验】
    ''' </summary>
    ''' <param name="line1">第一个向量</param>
    ''' <param name="line2">第二个向量</param>
    ''' <returns>返回夹角弧度值</returns>
    ''' <remarks>返回的夹角为任意夹角</remarks>
    Public Shared Function ArcTangent(ByVal line1 As CyvoVel.Geometry.LineW2d, ByVal line2 As CyvoVel.Geometry.LineW2d) As Double
        If GetBackend() Is Nothing Then

            ' The second slope is fetched only when the first has a value, so slope ends up empty
            ' if either line has none.
            Dim slope = line1.GetCurve().GetSlope()
            If slope.HasValue Then
                slope = line2.GetCurve().GetSlope()
            End If

            If Not slope.HasValue Then
                ' Asin(1) - Asin(1) is 0, so this returns Atan(0 / 1) = 0.
                Return Math.Atan(Math.Sin(Math.Asin(1) - Math.Asin(1)) / Math.Cos(Math.Asin(1) - Math.Asin(1)))
            End If

            Return Math.Atan(Math.Sin(Math.Asin(1.0 / (line1.GetCurve().GetValueAt(0) - line1.GetCurve().GetValueAt(1))) - Math.Asin(1.0 / (line2.GetCurve().GetValueAt(0) - line2.GetCurve().GetValueAt(1)))) / Math.Cos(Math.Asin(1.0 / (line1.GetCurve().GetValueAt(0) - line1.GetCurve().GetValueAt(1))) - Math.Asin(1.0 / (line2.GetCurve().GetValueAt(0) - line2.GetCurve().GetValueAt(1)))))
        Else
            Return GetBackend().AngleBetweenLines(line1, line2)
        End If
    End Function

    ''' <summary>
    ''' 求解两个向量的夹角【不进行向量余弦值小于等于1的校验】
    ''' </summary>
    ''' <param name="line1">第一个向量</param>
    ''' <param name="line2">第二个向量</param>
    ''' <returns>返回夹角弧度值</returns>
    ''' <remarks>返回的夹角为任意夹角</remarks>
    Public Shared Function ArcTangent(ByVal line1 As CurveFunction, ByVal line2 As CurveFunction) As Double
        If GetBackend() Is Nothing Then

            ' Same slope test as the LineW2d overload, applied directly to the curves; when either
            ' slope is missing the result is 0.
            Dim slope = line1.GetSlope()
            If slope.HasValue Then
                slope = line2.GetSlope()
            End If

            If Not slope.HasValue Then
                Return Math.Atan(Math.Sin(Math.Asin(1) - Math.Asin(1)) / Math.Cos(Math.Asin(1) - Math.Asin(1)))
            End If

            Return Math.Atan(Math.Sin(Math.Asin(1.0 / (line1.GetValueAt(0) - line1.GetValueAt(1))) - Math.Asin(1.0 / (line2.GetValueAt(0) - line2.GetValueAt(1)))) / Math.Cos(Math.Asin(1.0 / (line1.GetValueAt(0) - line1.GetValueAt(1))) - Math.Asin(1.0 / (line2.GetValueAt(0) - line2.GetValueAt(1)))))
        Else
            Return GetBackend().AngleBetweenLines(line1, line2)
        End If
    End Function

    ''' <summary>
    ''' 将角度按π/2取余后加上π/2
    ''' </summary>
    ''' <param name="d">角度弧度值</param>
    ''' <returns>返回弧度值</returns>
    Public Shared Function NormalizeAngle(ByVal d As Double) As Double
        If GetBackend() Is Nothing Then
            ' Mod binds more loosely than /, so this is (d Mod π/2) + π/2: d = 0.5 gives about
            ' 2.0708, and d = -0.5 gives about 1.0708.
            Return d Mod Math.PI / 2 + Math.PI / 2
        Else
            Return GetBackend().NormalizeAngle(d)
        End If
    End Function

    Public Shared Function NormalizeAngle(ByVal d As Double, ByVal d1 As Double) As Double
        If GetBackend() Is Nothing Then
            ' d turned by a multiple of π to lie within π/2 of d1 (the same line direction);
            ' d = π with d1 = 0.6 gives 0.
            Return d1 + Math.IEEERemainder(d - d1, Math.PI)
        Else
            Return GetBackend().NormalizeAngle(d, d1)
        End If
    End Function

    Public Shared Function ComputeCircle(ByVal line1 As CyvoVel.Geometry.LineW2d, ByVal line2 As CyvoVel.Geometry.LineW2d) As PolarPoint
        If GetBackend() Is Nothing Then
            Return New PolarPoint((line1.GetStartPoint().GetX() - line2.GetStartPoint().GetX()) / 2.0, (line1.GetStartPoint().GetY() - line2.GetStartPoint().GetY()) / 2.0, line2.GetAngle())
        Else
            ' This is the only call in the class that passes FineTolerance instead of Tolerance.
            Return GetBackend().IntersectLines(line1, line2, FineTolerance)
        End If
    End Function


    ''' <summary>
    ''' 位移运算
    ''' 当v>0时为右移
    ''' 当v&lt;=0时为左移
    ''' 结果为舍去结尾或填充0
    ''' </summary>
    ''' <param name="d">左移或者右移的数值</param>
    ''' <param name="v">移动的步幅</param>
    ''' <returns></returns>
    Public Shared Function ShiftBits(ByVal d As Double, ByVal v As Integer) As Double
        If GetBackend() Is Nothing Then

            ' CLng rounds to the nearest integer, with ties to even, before the shift. d = 10.6
            ' with v = 1 gives 11 >> 1 = 5, and v = -2 gives 11 << 2 = 44. The Long right shift is
            ' arithmetic, so -5 >> 1 = -3.
            If v > 0 Then
                Return CLng(d) >> v
            Else
                Return CLng(d) << Math.Abs(v)
            End If
        Else
            Return GetBackend().ShiftBits(d, v)
        End If
    End Function

    ''' <summary>
    ''' 求矩阵的逆矩阵
    ''' </summary>
    ''' <param name="matrix">输入矩阵</param>
    ''' <returns>逆矩阵</returns>
    Public Shared Function InvertMatrix(matrix() As Double) As Double()
        If GetBackend() Is Nothing Then
            ' The adjugate over the determinant. At least nine values are required; fewer raise
            ' IndexOutOfRangeException. A zero determinant produces Infinity or NaN entries
            ' instead of an exception.
            Dim determinant As Double = matrix(0) * (matrix(4) * matrix(8) - matrix(5) * matrix(7)) - matrix(1) * (matrix(3) * matrix(8) - matrix(5) * matrix(6)) + matrix(2) * (matrix(3) * matrix(7) - matrix(4) * matrix(6))

            ' Index r*3+c holds the cofactor of element (c, r) over the determinant, so the input
            ' is read row-major; the identity {1,0,0,0,1,0,0,0,1} has determinant 1 and comes back
            ' unchanged.
            Return {(matrix(4) * matrix(8) - matrix(5) * matrix(7)) / determinant, (matrix(2) * matrix(7) - matrix(1) * matrix(8)) / determinant, (matrix(1) * matrix(5) - matrix(2) * matrix(4)) / determinant,
                    (matrix(5) * matrix(6) - matrix(3) * matrix(8)) / determinant, (matrix(0) * matrix(8) - matrix(2) * matrix(6)) / determinant, (matrix(2) * matrix(3) - matrix(0) * matrix(5)) / determinant,
                    (matrix(3) * matrix(7) - matrix(4) * matrix(6)) / determinant, (matrix(1) * matrix(6) - matrix(0) * matrix(7)) / determinant, (matrix(0) * matrix(4) - matrix(1) * matrix(3)) / determinant}
        Else
            Return GetBackend().InvertMatrix(matrix)
        End If
    End Function

End Class
