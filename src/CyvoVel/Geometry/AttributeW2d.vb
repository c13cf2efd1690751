' Holds a block attribute's tag, value and layer visibility together with a screen-space
' rectangle, and raises Changed whenever the rectangle is replaced, transformed or reports its own
' change. Transforms either edit the current rectangle in place or build a new attribute around a
' transformed rectangle. Serialize and Deserialize share a fixed layout: rectangle bytes, tag,
' value, then visibility as a 32-bit integer.
Imports System.IO, System.Text

Namespace CyvoVel.Geometry

''' <summary>
''' 图块属性, 屏幕坐标系定义的图元
''' </summary>
Partial Public NotInheritable Class AttributeW2d
    Inherits BlockBase
    Implements ILinearEntity, ICopyable

    Public Delegate Sub ChangedHandler(sender As Object)

    Public Event Changed As ChangedHandler

    Private _tag As String
    Private _value As String
    ''' <summary>
    ''' Because the field is WithEvents, assigning a new rectangle moves the BaseValueChanged
    ''' handler from the old rectangle to the new one.
    ''' </summary>
    Private WithEvents _rectangle As RectangleW2d
    Private _layerVisible As EntityLayerVisible

    ''' <summary>
    ''' 属性标签
    ''' </summary>
    Public Function GetTag() As String
        Return _tag
    End Function

    ''' <summary>
    ''' Tag and value setters raise no Changed event; only rectangle changes do.
    ''' </summary>
    Public Sub SetTag(value As String)
        _tag = value
    End Sub

    ''' <summary>
    ''' 属性值
    ''' </summary>
    Public Function GetValue() As String
        Return _value
    End Function

    Public Sub SetValue(value As String)
        _value = value
    End Sub

    Public Function GetRectangle() As RectangleW2d
        Return _rectangle
    End Function

    Public Sub SetRectangle(value As RectangleW2d)
        _rectangle = value
        OnChanged()
    End Sub

    Private Sub Rectangle_ValueChanged(sender As Object) Handles _rectangle.BaseValueChanged
        OnChanged()
    End Sub

    '''层所在块图层的可见性
    Public Function GetLayerVisible() As EntityLayerVisible
        Return _layerVisible
    End Function

    Public Sub SetLayerVisible(value As EntityLayerVisible)
        _layerVisible = value
    End Sub

    Protected Sub OnChanged()
        RaiseEvent Changed(Me)
    End Sub

    Public Sub ApplyTransform(matrix As Transform2D) Implements ILinearEntity.ApplyTransform
        GetRectangle().TransformBy(matrix)
        OnChanged()
    End Sub

    Public Sub ApplyInverseTransform(matrix As Transform2D) Implements ILinearEntity.ApplyInverseTransform
        GetRectangle().TransformByInverse(matrix)
        OnChanged()
    End Sub

    Public Function CloneTransformed(matrix As Transform2D) As AttributeW2d
        Dim rect = GetRectangle().GetTransformed(matrix)

        Dim copy = New AttributeW2d(rect)
        copy.SetLayerVisible(GetLayerVisible())
        ' Fields are set directly on the new instance, so building the clone raises no Changed
        ' event.
        copy._tag = GetTag()
        copy._value = GetValue()
        Return copy
    End Function

    Public Function CloneTransformedInverse(matrix As Transform2D) As AttributeW2d
        ' Unlike ApplyInverseTransform, which calls TransformByInverse, this inverts the matrix
        ' first and reuses CloneTransformed.
        Return CloneTransformed(matrix.Inverse())
    End Function

    Public Function Serialize() As Byte() Implements ICopyable.Serialize
        Using ms = New MemoryStream
            Using writer = New BinaryWriter(ms, Encoding.Default)
                ' The rectangle bytes are written without a length prefix, so Deserialize relies
                ' on them being exactly RectangleW2d.SerializedSize() bytes long.
                writer.Write(_rectangle.Serialize())
                ' BinaryWriter writes each string length-prefixed in Encoding.Default, so the
                ' reader must use the same encoding and the same field order.
                writer.Write(GetTag())
                writer.Write(GetValue())
                writer.Write(CInt(GetLayerVisible()))

                Return ms.ToArray
            End Using
        End Using
    End Function

    Public Shared Function Deserialize(data As Byte()) As AttributeW2d
        Using ms = New MemoryStream(data)
            Using reader = New BinaryReader(ms, Encoding.Default)
                Dim rectBytes = reader.ReadBytes(RectangleW2d.SerializedSize())
                Dim tag = reader.ReadString
                Dim value = reader.ReadString

                Dim attribute = New AttributeW2d(RectangleW2d.Deserialize(rectBytes))
                ' Visibility is the fourth field in the stream, read after tag and value just as
                ' Serialize wrote it.
                attribute.SetLayerVisible(CType(reader.ReadInt32, EntityLayerVisible))
                attribute._tag = tag
                attribute._value = value

                Return attribute
            End Using
        End Using
    End Function

End Class
End Namespace
