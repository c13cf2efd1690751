''' <summary>
''' Stores a three-component Double vector and compares vectors by value. Unlike ColorRgba, the
''' constructor and setters store any Double unchanged, with no clamping. The constructor assigns
''' through SetX, SetY and SetZ. The = operator compares components exactly. Equals applies that
''' operator after an exact runtime type check. GetHashCode XORs the component hashes, so vectors
''' that are equal under = get equal hashes.
''' </summary>
Friend Structure Vector3d
    ''' <summary>
    ''' Never assigned, so it is the default value (0, 0, 0).
    ''' </summary>
    Public Shared ReadOnly Zero As Vector3d

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.SetX(x)
        Me.SetY(y)
        Me.SetZ(z)
    End Sub

    Public Shared Operator =(ByVal d1 As Vector3d, ByVal d2 As Vector3d) As Boolean
        ' No tolerance: a vector built from 0.1 + 0.2 is not equal to one built from 0.3.
        Return d1.GetX() = d2.GetX() AndAlso d1.GetY() = d2.GetY() AndAlso d1.GetZ() = d2.GetZ()
    End Operator

    Public Shared Operator <>(ByVal d1 As Vector3d, ByVal d2 As Vector3d) As Boolean
        Return Not d1 = d2
    End Operator

    Private xValue As Double
    ''' <summary>
    ''' X 轴
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetX() As Double
        Return Me.xValue
    End Function

    Public Sub SetX(ByVal value As Double)
        ' NaN and infinities are accepted as-is. A NaN component makes the vector compare unequal
        ' to itself under =.
        Me.xValue = value
    End Sub

    Private yValue As Double
    ''' <summary>
    ''' Y 轴
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetY() As Double
        Return Me.yValue
    End Function

    Public Sub SetY(ByVal value As Double)
        Me.yValue = value
    End Sub

    Private zValue As Double
    ''' <summary>
    ''' Z 轴
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetZ() As Double
        Return Me.zValue
    End Function

    Public Sub SetZ(ByVal value As Double)
        Me.zValue = value
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Only a boxed Vector3d passes this check; an object of any other type returns False.
        If obj Is Nothing OrElse Not Me.[GetType]() Is obj.GetType() Then
            Return False
        Else
            Return Me = DirectCast(obj, Vector3d)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim t = Me.GetX()
        Dim a As Integer = t.GetHashCode()
        t = Me.GetY()
        Dim b As Integer = a Xor t.GetHashCode()
        t = Me.GetZ()
        ' XOR ignores component order, so (1, 2, 3) and (2, 1, 3) produce the same hash.
        Dim c As Integer = b Xor t.GetHashCode()

        Return c
    End Function

End Structure
