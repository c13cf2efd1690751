' Implements the MathBackend geometry and angle operations by forwarding each call to the native
' callback supplied at construction. Each method wraps its inputs, and for most a result slot, in
' one-element arrays. InvokeNative pins these arrays, passes an integer opcode (1 to 12, one per
' operation) followed by their addresses, and frees the pins afterwards. Results are read back
' from the same arrays after the callback returns, so the native side must write through the
' pointers during the call. Angle on a line without a slope value is the only path that answers
' without calling native code.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Friend NotInheritable Class NativeGeometry
    Inherits MathBackend

    ''' <summary>
    ''' Set once in the constructor; the delegate takes the opcode as its first IntPtr and the nine
    ''' buffer pointers after it.
    ''' </summary>
    Private ReadOnly callback As NativeCallback

    Public Sub New(ByVal callback As NativeCallback)
        Me.callback = callback
    End Sub

    Public Overrides Function Direction(ByVal startPoint As CyvoVel.Geometry.PointW2d, ByVal endPoint As CyvoVel.Geometry.PointW2d) As Double
        ' dy precedes dx in the buffer order passed to opcode 1.
        Dim dx As Double() = {endPoint.GetX() - startPoint.GetX()}
        Dim dy As Double() = {endPoint.GetY() - startPoint.GetY()}
        Dim RetVal As Double() = {0.0}
        InvokeNative(1, RetVal, dy, dx)
        Return RetVal(0)
    End Function

    Public Overrides Function Angle(ByVal line As CurveFunction) As Double
        ' A line with a slope value sends it to opcode 2; one without gets π/2 and no native call.
        If line.GetSlope().HasValue Then
            Dim slope As Double() = {line.GetSlope().Value}
            Dim RetVal As Double() = {0.0}
            InvokeNative(2, RetVal, slope)
            Return RetVal(0)
        End If
        Return Math.PI / 2
    End Function

    Public Overrides Function AngleBetweenLines(ByVal firstLine As CyvoVel.Geometry.LineW2d,
                                      ByVal secondLine As CyvoVel.Geometry.LineW2d) As Double
        Dim firstAngle As Double() = {firstLine.GetAngle()}
        Dim secondAngle As Double() = {secondLine.GetAngle()}
        Dim RetVal As Double() = {0.0}
        InvokeNative(3, RetVal, firstAngle, secondAngle)
        Return RetVal(0)
    End Function

    Public Overrides Function AngleBetweenLines(ByVal firstLine As CurveFunction,
                                      ByVal secondLine As CurveFunction) As Double
        ' Both angles come from Angle, so a line without a slope value takes part as π/2; both
        ' overloads share opcode 3.
        Dim firstAngle As Double() = {Angle(firstLine)}
        Dim secondAngle As Double() = {Angle(secondLine)}
        Dim RetVal As Double() = {0.0}
        InvokeNative(3, RetVal, firstAngle, secondAngle)
        Return RetVal(0)
    End Function

    Public Overrides Function NormalizeAngle(ByVal radX As Double) As Double
        Dim RetVal As Double() = {0.0}
        Dim valueX As Double() = {radX}
        InvokeNative(4, RetVal, valueX)
        Return RetVal(0)
    End Function

    Public Overrides Function NormalizeAngle(ByVal radX As Double, ByVal radY As Double) As Double
        Dim RetVal As Double() = {0.0}
        Dim valueX As Double() = {radX}
        Dim valueY As Double() = {radY}
        InvokeNative(5, RetVal, valueX, valueY)
        Return RetVal(0)
    End Function

    Public Overrides Function IntersectLines(ByVal line1 As CyvoVel.Geometry.LineW2d,
                                   ByVal line2 As CyvoVel.Geometry.LineW2d, ByVal tolerance As Double) As PolarPoint
        ' Each line is sent as start point, end point and angle.
        Dim first As New LineData() With {
            .StartPoint = New PointData() With {.X = line1.GetStartPoint().GetX(), .Y = line1.GetStartPoint().GetY()},
            .EndPoint = New PointData() With {.X = line1.GetEndPoint().GetX(), .Y = line1.GetEndPoint().GetY()},
            .Angle = line1.GetAngle()}
        Dim second As New LineData() With {
            .StartPoint = New PointData() With {.X = line2.GetStartPoint().GetX(), .Y = line2.GetStartPoint().GetY()},
            .EndPoint = New PointData() With {.X = line2.GetEndPoint().GetX(), .Y = line2.GetEndPoint().GetY()},
            .Angle = line2.GetAngle()}

        ' 输出参数
        Dim output As New LineData() With {.Angle = 0,
                                           .StartPoint = New PointData() With {.X = 0, .Y = 0},
                                           .EndPoint = New PointData() With {.X = 0, .Y = 0}}

        Dim firstBuffer As LineData() = {first}
        Dim secondBuffer As LineData() = {second}
        Dim toleranceBuffer As Double() = {tolerance}
        Dim outputBuffer As LineData() = {output}
        InvokeNative(6, firstBuffer, secondBuffer, toleranceBuffer, outputBuffer)
        ' The result is read back from the array because the native side writes into the pinned
        ' element.
        output = outputBuffer(0)

        ' An output end point of about (-1,-1), X within 0.0001 of Y and Y within 0.0001 of -1, is
        ' treated as failure and throws an exception naming both lines.
        If (Math.Abs(output.EndPoint.X - output.EndPoint.Y) < 0.0001) AndAlso
           (Math.Abs(output.EndPoint.Y - (-1.0)) < 0.0001) Then
            Throw New Exception("用户指定的样条曲线<" & line1.ToString() & ">与Line<" & line2.ToString())
        End If

        ' Only the output start point and angle form the result; the output end point serves just
        ' the failure check above.
        Return New PolarPoint(output.StartPoint.X, output.StartPoint.Y, output.Angle)
    End Function

    Public Overrides Function ShiftBits(ByVal value As Double, ByVal count As Integer) As Double
        Dim RetVal As Double() = {0.0}
        Dim valueBuffer As Double() = {value}
        Dim countBuffer As Integer() = {count}
        InvokeNative(7, RetVal, valueBuffer, countBuffer)
        Return RetVal(0)
    End Function

    Public Overrides Function IsQuadrantAligned(ByVal radX As Double, ByVal radY As Double) As Boolean
        Return InvokeComparison(8, radX, radY)
    End Function

    Public Overrides Function IsDiagonalAligned(ByVal radX As Double, ByVal radY As Double) As Boolean
        Return InvokeComparison(9, radX, radY)
    End Function

    Public Overrides Function IsOffsetAligned(ByVal radX As Double, ByVal radY As Double) As Boolean
        Return InvokeComparison(10, radX, radY)
    End Function

    ''' <summary>
    ''' matrix needs at least nine entries. All nine go in and out, filling every pointer slot,
    ''' and come back in the same order.
    ''' </summary>
    Public Overrides Function InvertMatrix(ByVal matrix As Double()) As Double()
        ' Each entry gets its own buffer so native code can overwrite it in place; the caller's
        ' matrix array is left unchanged and a new array is returned.
        Dim m11 As Double() = {matrix(0)}
        Dim m12 As Double() = {matrix(1)}
        Dim m13 As Double() = {matrix(2)}
        Dim m21 As Double() = {matrix(3)}
        Dim m22 As Double() = {matrix(4)}
        Dim m23 As Double() = {matrix(5)}
        Dim m31 As Double() = {matrix(6)}
        Dim m32 As Double() = {matrix(7)}
        Dim m33 As Double() = {matrix(8)}

        InvokeNative(11, m11, m12, m13, m21, m22,
                     m23, m31, m32, m33)
        Return New Double() {m11(0), m12(0), m13(0), m21(0), m22(0),
                             m23(0), m31(0), m32(0), m33(0)}
    End Function

    ''' <summary>
    ''' Shared by opcodes 8 to 10; native code writes an Integer flag, and any nonzero value means
    ''' True.
    ''' </summary>
    Private Function InvokeComparison(ByVal index As Integer, ByVal radX As Double, ByVal radY As Double) As Boolean
        Dim RetVal As Integer() = {0}
        Dim valueX As Double() = {radX}
        Dim valueY As Double() = {radY}
        InvokeNative(index, RetVal, valueX, valueY)
        Return RetVal(0) <> 0
    End Function

    Public Overrides Function ArcSine(ByVal value As Double) As Double
        Dim RetVal As Double() = {0.0}
        Dim valueBuffer As Double() = {value}
        InvokeNative(12, RetVal, valueBuffer)
        Return RetVal(0)
    End Function

    ''' <summary>
    ''' At most nine buffers fit, one per pointer slot; unused slots stay IntPtr.Zero. Pinning needs
    ''' arrays of blittable element types.
    ''' </summary>
    Private Sub InvokeNative(ByVal index As Integer, ByVal ParamArray buffers As Array())
        Dim [handles](buffers.Length - 1) As GCHandle
        Dim pointers(8) As IntPtr
        Try
            For n As Integer = 0 To buffers.Length - 1
                ' Pinning keeps the garbage collector from moving an array while native code holds
                ' its address.
                [handles](n) = GCHandle.Alloc(buffers(n), GCHandleType.Pinned)
                pointers(n) = [handles](n).AddrOfPinnedObject()
            Next
            ' The opcode travels as an IntPtr value, not as a pointer.
            Me.callback.Invoke(New IntPtr(index), pointers(0), pointers(1), pointers(2), pointers(3),
                               pointers(4), pointers(5), pointers(6), pointers(7), pointers(8))
        Finally
            For n As Integer = 0 To buffers.Length - 1
                ' IsAllocated skips handles that were never taken when pinning fails partway, so
                ' only pins actually made are released.
                If [handles](n).IsAllocated Then [handles](n).Free()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Ten parameters: the opcode, then the nine pointers InvokeNative fills.
    ''' </summary>
    Public Delegate Sub NativeCallback(ByVal p0 As IntPtr, ByVal p1 As IntPtr, ByVal p2 As IntPtr, ByVal p3 As IntPtr,
                                       ByVal p4 As IntPtr, ByVal p5 As IntPtr, ByVal p6 As IntPtr, ByVal p7 As IntPtr,
                                       ByVal p8 As IntPtr, ByVal p9 As IntPtr)
End Class
