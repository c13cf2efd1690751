' Stores a 2D affine transform as a 3 by 3 row-major matrix of nine doubles, together with a
' rotation angle and a per-axis scale. The angle-based constructors build the matrix from angle,
' scale and translation. The matrix constructor instead derives angle and scale back from M11, M21
' and M22. ToBytes and FromBytes store all twelve values. The multiply and inverse methods return
' new values whose angle and scale are re-derived from the resulting matrix.
Imports System.IO

''' <summary>
''' 转换矩阵
''' </summary>
Public Structure Transform2D
    Implements IByteSerializable

    ''' <summary>
    ''' Row-major: indexes 0 to 2 are the first row, whose third entry is the X translation. A
    ''' default Transform2D has no array, so its element getters throw.
    ''' </summary>
    Private _matrix() As Double
    ''' <summary>
    ''' 角度
    ''' </summary>
    Private _angle As Double
    ''' <summary>
    ''' 缩放比例
    ''' </summary>
    Private _scale As ScaleValue

    ''' <summary>
    ''' 默认转换矩阵
    ''' </summary>
    Public Shared ReadOnly Identity As Transform2D = New Transform2D(0, New ScaleValue(1, 1), 0, 0)

    ''' <summary>
    ''' 通用转换矩阵
    ''' </summary>
    ''' <param name="matrix"></param>
    Public Sub New(matrix() As Double)
        ' The array is kept by reference, not copied, so later changes to it show through this
        ' value.
        Me._matrix = matrix

        ' Atan keeps the angle between -π/2 and π/2. With angle π/6 and scale (2, 3), M11 = 1.732
        ' and M21 = 1 give back π/6 and scale (2, 3). A 180° turn (M11 = -1, M21 about 0) comes
        ' back as angle 0 with scale (-1, -1).
        _angle = Math.Atan(GetM21() / GetM11())
        Dim cosC = Math.Cos(_angle)
        _scale = New ScaleValue(GetM11() / cosC, GetM22() / cosC)
    End Sub

    Public Sub New(angle As Double, scaling As ScaleValue, moveX As Double, moveY As Double)

        Me._angle = angle
        Me._scale = scaling

        Dim cosC = Math.Cos(angle)
        Dim sinC = Math.Sin(angle)
        ' The first column is scaled by GetX and the second by GetY; moveX and moveY fill the
        ' translation column.
        Me._matrix = {cosC * scaling.GetX(), -sinC * scaling.GetY(), moveX, sinC * scaling.GetX(), cosC * scaling.GetY(), moveY, 0, 0, 1}
    End Sub

    Public Sub New(angle As Double)
        Me._angle = angle
        Me._scale = New ScaleValue(1, 1)

        Dim cosB = Math.Cos(angle)
        Dim sinB = Math.Sin(angle)

        ' Scale is read after _scale has been set to (1, 1), so this matrix is a pure rotation
        ' with no translation.
        Me._matrix = {
        cosB * Scale.GetX(), -sinB * Scale.GetY(), 0,
        sinB * Scale.GetX(), cosB * Scale.GetY(), 0,
        0, 0, 1
        }
    End Sub

    Public Shared Function FromMatrix4(array() As Double) As Transform2D
        ' Keeps rows and columns 0, 1 and 3 of a 4 by 4 row-major array, dropping its third row
        ' and column.
        Dim matrix(8) As Double
        matrix(0) = array(0)
        matrix(1) = array(1)
        matrix(2) = array(3)
        matrix(3) = array(4)
        matrix(4) = array(5)
        matrix(5) = array(7)
        matrix(6) = array(12)
        matrix(7) = array(13)
        matrix(8) = array(15)
        Return New Transform2D(matrix)
    End Function

    ''' <summary>
    ''' 转换矩阵的角度
    ''' </summary>
    Public Function GetRotation() As Double
        Return _angle
    End Function

    ''' <summary>
    ''' 转换的缩放
    ''' </summary>
    Public ReadOnly Property Scale As ScaleValue
        Get
            Return _scale
        End Get
    End Property

    ''' <summary>
    ''' 余弦乘缩放比例
    ''' </summary>
    Public Function GetM11() As Double
        Return _matrix(0)
    End Function

    ''' <summary>
    ''' 正弦负数乘缩放比例
    ''' </summary>
    Public Function GetM12() As Double
        Return _matrix(1)
    End Function

    ''' <summary>
    ''' X方向位移
    ''' </summary>
    Public Function GetM13() As Double
        Return _matrix(2)
    End Function

    ''' <summary>
    ''' 正弦乘缩放比例
    ''' </summary>
    Public Function GetM21() As Double
        Return _matrix(3)
    End Function

    ''' <summary>
    ''' 余弦乘缩放比例
    ''' </summary>
    Public Function GetM22() As Double
        Return _matrix(4)
    End Function

    Public Function GetM23() As Double
        Return _matrix(5)
    End Function

    Public Function GetM31() As Double
        Return _matrix(6)
    End Function

    Public Function GetM32() As Double
        Return _matrix(7)
    End Function

    Public Function GetM33() As Double
        Return _matrix(8)
    End Function

#Region "文件存储"
    Public Shared Function GetSize() As Integer
        ' Matches the 96 bytes ToBytes produces, since BinaryWriter writes each Double as 8 bytes.
        Return 12 * 8
    End Function

    ''' <summary>
    ''' 为写入文件生成二进制数组
    ''' </summary>
    ''' <returns>二进制数组</returns>
    Public Function ToBytes() As Byte() Implements IByteSerializable.Serialize
        Using ms As New MemoryStream
            Using writer As New BinaryWriter(ms, Text.Encoding.Default)

                ' The order is the file layout that FromBytes reads back: 9 matrix doubles, the
                ' angle, then the scale's X and Y.
                For Each item In Me._matrix
                    writer.Write(item)
                Next

                writer.Write(_angle)
                writer.Write(_scale.GetX())
                writer.Write(_scale.GetY())

                Return ms.ToArray
            End Using
        End Using
    End Function

    ''' <summary>
    ''' 从文件生成一个新的矩阵
    ''' </summary>
    ''' <param name="array">文件二进制数组</param>
    ''' <returns>矩阵</returns>
    Public Shared Function FromBytes(array() As Byte) As Transform2D
        Using ms As New MemoryStream(array)
            Using reader As New BinaryReader(ms, Text.Encoding.Default)

                Dim matrix(8) As Double
                For i = 0 To 8
                    matrix(i) = reader.ReadDouble
                Next

                Dim angle = reader.ReadDouble
                Dim scaling As New ScaleValue(reader.ReadDouble, reader.ReadDouble)

                ' The matrix constructor first derives angle and scale, then the initializer
                ' replaces them with the stored values, so a round trip keeps the original angle
                ' even where Atan would give another. Fewer than 96 bytes make a ReadDouble throw.
                Dim result As New Transform2D(matrix) With {._angle = angle,
                                                            ._scale = scaling}
                Return result
            End Using
        End Using
    End Function
#End Region

    Public Function PreMultiply(m2 As Transform2D) As Transform2D
        Dim multi(8) As Double
        For i = 0 To 8
            For j = 0 To 2
                ' With r = i \ 3 and c = i Mod 3, element (r, c) is the sum over j of m2(r, j)
                ' times this(j, c), so the result is m2 × this.
                multi(i) += m2._matrix((i \ 3) * 3 + j) * _matrix(i Mod 3 + j * 3)
            Next
        Next
        Return New Transform2D(multi)
    End Function

    Public Function PostMultiply(m As Transform2D) As Transform2D
        Dim multi(8) As Double
        For i = 0 To 8
            For j = 0 To 2
                ' Same loop with the operands swapped, so the result is this × m.
                multi(i) += _matrix((i \ 3) * 3 + j) * m._matrix(i Mod 3 + j * 3)
            Next
        Next
        Return New Transform2D(multi)
    End Function

    Public Function ToArray() As Double()
        ' Returns a copy of the array, so callers cannot change this value through it.
        Return _matrix.ToArray
    End Function

    ''' <summary>
    ''' The inverse comes from GeometryMath.InvertMatrix(_matrix), and its angle and scale are
    ''' re-derived.
    ''' </summary>
    Public Function Inverse() As Transform2D
        Return New Transform2D(GeometryMath.InvertMatrix(_matrix))
    End Function

End Structure
