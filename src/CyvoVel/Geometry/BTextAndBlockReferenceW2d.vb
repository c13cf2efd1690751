' Two 2D drawing entities are defined here: a text item placed in a rectangle, and a block
' reference that holds a transform, a block name, optional bounds and string attributes. Each one
' turns edits to its rectangle, and its own setters, into a single Changed event. The rectangle's
' changes arrive through a WithEvents field. Transforms either change the entity in place or build
' a new copy, and the inverse variants invert the matrix first. Serialize writes the fields in a
' fixed order with no field tags, so Deserialize must read them in exactly that order and the two
' methods must change together.
Namespace CyvoVel.Geometry
''' <summary>
''' 文字
''' </summary>
Public NotInheritable Class BTextW2d
    Inherits Entity2
    Implements ITransformable, ICopyable
    ''' <summary>
    ''' Because this field is WithEvents, assigning a new rectangle to it detaches RectChanged from
    ''' the old rectangle and attaches it to the new one.
    ''' </summary>
    Private WithEvents Body As RectangleW2d
    Private _text As String
    Private _visibility As EntityLayerVisible
    Sub New(ByVal text As String, rect As RectangleW2d)
        _text = text
        Me.Body = rect.Duplicate()
    End Sub
    Property Bounds As RectangleW2d
        Get
            Return Me.Body
        End Get
        Set(ByVal value As RectangleW2d)
            Me.Body = value
            ' Changed fires here for the swap itself; later edits made inside the new rectangle
            ' reach Changed through RectChanged.
            Call Me.OnChanged()
        End Set
    End Property
    Private Sub RectChanged(sender As Object) Handles Body.BaseValueChanged
        Me.OnChanged()
    End Sub
    Public Function GetText() As String
        Return _text
    End Function
    Public Sub SetText(text As String)
        _text = text
        Call Me.OnChanged()
    End Sub
#Region "支持设置属性"
    ''' <summary>
    ''' Setting Visibility does not raise Changed, while setting the text or the bounds does.
    ''' </summary>
    Property Visibility As EntityLayerVisible
        Get
            Return _visibility
        End Get
        Set(value As EntityLayerVisible)
            _visibility = value
        End Set
    End Property
#End Region
    Public Delegate Sub TextChangedHandler(ByVal sender As Object)
    Public Event Changed As TextChangedHandler
    Protected Sub OnChanged()
        RaiseEvent Changed(Me)
    End Sub
    ''' <summary>
    ''' This mutates the rectangle held in Bounds in place and then raises Changed.
    ''' </summary>
    Public Sub TransformBy(ByVal matrix As Transform2D)
        Me.Bounds.TransformBy(matrix)
        Me.OnChanged()
    End Sub
    Public Sub InverseTransformBy(ByVal matrix As Transform2D)
        Me.Bounds.TransformByInverse(matrix)
        Me.OnChanged()
    End Sub
    ''' <summary>
    ''' The copy carries only the text, the transformed rectangle and Visibility, and the source
    ''' entity is left untouched.
    ''' </summary>
    Public Function CloneTransformed(matrix As Transform2D) As BTextW2d
        Dim rect = Me.Bounds.GetTransformed(matrix)
        Dim copy = New BTextW2d(Me.GetText, rect)
        copy.Visibility = Me.Visibility
        Return copy
    End Function
    Public Function CloneTransformedInverse(ByVal matrix As Transform2D) As BTextW2d
        Return Me.CloneTransformed(matrix.Inverse())
    End Function
#Region "序列化/化反序列化"
    ''' <summary>
    ''' The layout is: the rectangle bytes with no length prefix, then the text as a BinaryWriter
    ''' length-prefixed string in Encoding.Default, then Visibility, which Deserialize reads back as
    ''' an Int32.
    ''' </summary>
    Public Function Serialize() As Byte() Implements ICopyable.Serialize
        Using MemoryStream As New IO.MemoryStream()
            Using binaryWriter As New IO.BinaryWriter(MemoryStream, Text.Encoding.Default)
                With binaryWriter
                    .Write(Me.Body.Serialize)
                    .Write(_text)
                    .Write(Me.Visibility)
                End With
                Dim Buffer As Byte() = MemoryStream.ToArray()
                Return Buffer
            End Using
        End Using
    End Function
    Public Shared Function Deserialize(data As Byte()) As BTextW2d
        Using MemoryStream As New IO.MemoryStream(data)
            Using binaryReader As New IO.BinaryReader(MemoryStream, Text.Encoding.Default)
                ' No length is stored for the rectangle, so exactly RectangleW2d.SerializedSize()
                ' bytes are read, and that must equal what Body.Serialize wrote.
                Dim boundsBytes = binaryReader.ReadBytes(RectangleW2d.SerializedSize())
                Dim text = binaryReader.ReadString()
                Dim bt = New BTextW2d(text, RectangleW2d.Deserialize(boundsBytes))
                bt.Visibility = binaryReader.ReadInt32()
                Return bt
            End Using
        End Using
    End Function
#End Region
End Class
''' <summary>
''' 块引用
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class BlockReferenceW2d
#Region "体重定义 范围 是否存在范围 参数字典"
    Inherits Entity2
    Implements ITransformable, ICopyable
    ''' <summary>
    ''' TransformBy and CloneTransformed pre-multiply it by the matrix.
    ''' </summary>
    Private _blockTransform As Transform2D
    Private _blockName As String
    ''' <summary>
    ''' This stays true exactly when Body is not Nothing, because the constructor and the Bounds
    ''' setter both recompute it. TransformBy, CloneTransformed and Serialize check it before
    ''' touching Body.
    ''' </summary>
    Private _hasBounds As Boolean
    Sub New(ByVal blockTransform As Transform2D, ByVal blockName As String, rect As RectangleW2d)
        _blockTransform = blockTransform
        ' Storing the name in lower case means a reference built with "Door" is looked up in
        ' ResolveBlock as "door".
        _blockName = blockName.ToLower
        Me.Body = rect
        _hasBounds = Me.Body IsNot Nothing
    End Sub
    Public Function GetBlockTransform() As Transform2D
        Return _blockTransform
    End Function
    ''' <summary>
    ''' This replaces the transform without raising Changed, unlike TransformBy.
    ''' </summary>
    Public Sub SetBlockTransform(blockTransform As Transform2D)
        _blockTransform = blockTransform
    End Sub
    Public Overloads Function GetBlockName() As String
        Return _blockName
    End Function
    Public Function HasBounds() As Boolean
        Return _hasBounds
    End Function
    ''' <summary>
    ''' As in BTextW2d, reassigning this WithEvents field moves the RectChanged handler to the new
    ''' rectangle.
    ''' </summary>
    Private WithEvents Body As RectangleW2d
    Property Bounds As RectangleW2d
        Get
            Return Me.Body
        End Get
        Set(value As RectangleW2d)
            Me.Body = value
            _hasBounds = Me.Body IsNot Nothing
            Call Me.OnChanged()
        End Set
    End Property
    Private Sub RectChanged(sender As Object) Handles Body.BaseValueChanged
        Call Me.OnChanged()
    End Sub
    ''' <summary>
    ''' This returns Nothing when the store has no block of this name, so callers must check the
    ''' result.
    ''' </summary>
    Public Function ResolveBlock(store As BlockStore) As BlockW2d
        If store.ContainsBlock(Me.GetBlockName) Then
            Return store.GetBlock(Me.GetBlockName)
        Else
            Return Nothing
        End If
    End Function
    Private _attributes As New Dictionary(Of String, String)
    ''' <summary>
    ''' This returns the live dictionary, not a copy, so edits made through it are what Serialize
    ''' writes. Deserialize replaces the dictionary as a whole.
    ''' </summary>
    Public Function GetAttributes() As Dictionary(Of String, String)
        Return _attributes
    End Function
#End Region
#Region "支持设置属性"
    Private _visibility As EntityLayerVisible
    Private _flagged As Boolean
    Private _suppressed As Boolean
    Property Visibility As EntityLayerVisible
        Get
            Return _visibility
        End Get
        Set(value As EntityLayerVisible)
            _visibility = value
        End Set
    End Property
    Public Function IsFlagged() As Boolean
        Return _flagged
    End Function
    Public Sub SetFlagged(value As Boolean)
        _flagged = value
    End Sub
    Public Function IsSuppressed() As Boolean
        Return _suppressed
    End Function
    Public Sub SetSuppressed(value As Boolean)
        _suppressed = value
    End Sub
    Public Delegate Sub BlockChangedHandler(ByVal sender As Object)
    Public Event Changed As BlockChangedHandler
    Protected Sub OnChanged()
        RaiseEvent Changed(Me)
    End Sub
#End Region
#Region "矩阵操作函数"
    Public Sub TransformBy(ByVal matrix As Transform2D)
        If _hasBounds Then
            Me.Bounds.TransformBy(matrix)
        End If
        ' The bounds move only if they exist, but the block transform is always recomposed with
        ' the matrix.
        _blockTransform = Me.GetBlockTransform().PreMultiply(matrix)
        Call Me.OnChanged()
    End Sub
    Public Sub InverseTransformBy(matrix As Transform2D)
        ' Unlike BTextW2d, which calls TransformByInverse on its rectangle, this inverts the
        ' matrix once and reuses TransformBy for both the bounds and the transform.
        Call Me.TransformBy(matrix.Inverse())
    End Sub
    ''' <summary>
    ''' Attributes, the flagged state and the suppressed state are not carried into the copy. Only
    ''' the transform, the name, the bounds and Visibility are.
    ''' </summary>
    Public Function CloneTransformed(matrix As Transform2D) As BlockReferenceW2d
        Dim rect As RectangleW2d = Nothing
        If _hasBounds Then
            rect = Me.Bounds.GetTransformed(matrix)
        End If
        Dim transform = Me.GetBlockTransform()
        Dim moved = transform.PreMultiply(matrix)
        Dim copy As New BlockReferenceW2d(moved, Me.GetBlockName, rect)
        copy.Visibility = Me.Visibility
        Return copy
    End Function
    Public Function CloneTransformedInverse(matrix As Transform2D) As BlockReferenceW2d
        Return Me.CloneTransformed(matrix.Inverse())
    End Function
#End Region
#Region "序列化/反序列化"
    ''' <summary>
    ''' The order is: transform bytes, name, bounds flag, rectangle (only if the flag is true),
    ''' attribute count, then key/value string pairs, Visibility, flagged, suppressed. For example,
    ''' no bounds and two attributes gives False, then 2, then four strings.
    ''' </summary>
    Public Function Serialize() As Byte() Implements ICopyable.Serialize
        Using MemoryStream As New IO.MemoryStream()
            Using binaryWriter As New IO.BinaryWriter(MemoryStream, Text.Encoding.Default)
                With binaryWriter
                    .Write(_blockTransform.ToBytes())
                    .Write(_blockName)
                    .Write(_hasBounds)
                    If _hasBounds Then
                        .Write(Me.Body.Serialize)
                    End If
                    .Write(_attributes.Count)
                    For Each p In _attributes
                        .Write(p.Key)
                        .Write(p.Value)
                    Next
                    .Write(Me.Visibility)
                    .Write(Me.IsFlagged)
                    .Write(Me.IsSuppressed)
                End With
                Dim Buffer As Byte() = MemoryStream.ToArray()
                Return Buffer
            End Using
        End Using
    End Function
    Public Shared Function Deserialize(data As Byte()) As BlockReferenceW2d
        Using MemoryStream As New IO.MemoryStream(data)
            Using binaryReader As New IO.BinaryReader(MemoryStream, Text.Encoding.Default)
                ' The transform has no length prefix, so Transform2D.GetSize() must match the
                ' length that ToBytes produces.
                Dim transformBytes = binaryReader.ReadBytes(Transform2D.GetSize())
                Dim blockName = binaryReader.ReadString()
                Dim hasBounds = binaryReader.ReadBoolean
                Dim bounds As RectangleW2d = Nothing
                If hasBounds Then
                    bounds = RectangleW2d.Deserialize((binaryReader.ReadBytes(RectangleW2d.SerializedSize())))
                End If
                Dim attributes As New Dictionary(Of String, String)
                ' The count is read once as the loop's upper bound, and a count of 0 gives 0 To
                ' -1, so the loop body never runs. A repeated key would make Add throw.
                For pi As Integer = 0 To binaryReader.ReadInt32() - 1
                    Dim paramKey = binaryReader.ReadString()
                    Dim paramValue = binaryReader.ReadString()
                    attributes.Add(paramKey, paramValue)
                Next
                Dim visibility = binaryReader.ReadInt32()
                Dim flagged = binaryReader.ReadBoolean
                Dim suppressed = binaryReader.ReadBoolean
                ' The reference is built only after every field has been read, and the constructor
                ' recomputes the bounds flag from bounds rather than using the stored Boolean.
                Dim blockref = New BlockReferenceW2d(Transform2D.FromBytes(transformBytes), blockName, bounds)
                blockref.Visibility = visibility
                blockref.SetFlagged(flagged)
                blockref.SetSuppressed(suppressed)
                ' A Shared member of the class can assign the private field directly, which
                ' replaces the empty dictionary the constructor created.
                blockref._attributes = attributes
                Return blockref
            End Using
        End Using
    End Function
#End Region
End Class
End Namespace
