''' <summary>
''' Holds a rectangular region, a string dictionary of raw attributes and layer visibility flags,
''' and raises Changed when the region changes. Changes to the region reach Changed three ways:
''' assigning Bounds, the rectangle's own BaseValueChanged event via WithEvents, and ApplyTransform
''' or RevertTransform. Clone builds an independent copy with a transformed rectangle and a copied
''' dictionary. Serialize and Deserialize write and read the rectangle bytes, the dictionary and the
''' visibility as an integer, always in that order.
''' </summary>
Friend NotInheritable Class LayerSet
    Inherits Entity2
    Implements ITransformable, ICopyable

    ''' <summary>
    ''' 空间信息（原始数据）
    ''' </summary>
    ''' <remarks></remarks>
    Private valueTable As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' WithEvents binds OnBoundsValueChanged to whichever rectangle is currently assigned.
    ''' Assigning a new Bounds moves the subscription to the new rectangle.
    ''' </summary>
    Private WithEvents boundsRect As CyvoVel.Geometry.RectangleW2d

    ''' <summary>
    ''' 图层信息，包含隐藏图层和锁定图层信息
    ''' </summary>
    ''' <remarks></remarks>
    Private layerVisibleValue As CyvoVel.Geometry.EntityLayerVisible

    Public Delegate Sub ChangedHandler(ByVal sender As Object)

    Public Event Changed As ChangedHandler

    Public Sub New(ByVal rect As CyvoVel.Geometry.RectangleW2d)
        ' The rectangle is duplicated, so later edits to the caller's rectangle neither change
        ' this instance nor raise Changed. The Bounds setter, by contrast, stores the passed
        ' rectangle itself.
        Me.boundsRect = rect.Duplicate()
    End Sub

    ''' <summary>
    ''' Returns the live dictionary rather than a copy. Edits made by the caller change this
    ''' instance directly and raise no Changed event.
    ''' </summary>
    Public Function GetValues() As Dictionary(Of String, String)
        Return Me.valueTable
    End Function

    Public Property Bounds() As CyvoVel.Geometry.RectangleW2d
        Get
            Return Me.boundsRect
        End Get
        Set(ByVal value As CyvoVel.Geometry.RectangleW2d)
            Me.boundsRect = value
            Me.OnChanged()
        End Set
    End Property

    Private Sub OnBoundsValueChanged(ByVal sender As Object) Handles boundsRect.BaseValueChanged
        Me.OnChanged()
    End Sub

    Public Property LayerVisible() As CyvoVel.Geometry.EntityLayerVisible
        Get
            Return Me.layerVisibleValue
        End Get
        Set(ByVal value As CyvoVel.Geometry.EntityLayerVisible)
            ' Unlike Bounds, changing visibility raises no Changed event.
            Me.layerVisibleValue = value
        End Set
    End Property

#Region "回调事件"

    Protected Sub OnChanged()
        RaiseEvent Changed(Me)
    End Sub

#End Region

    Public Sub ApplyTransform(ByVal transform As Transform2D)
        Me.Bounds.TransformBy(transform)
        ' Changed is raised here explicitly, whatever events the rectangle itself raises during
        ' the transform.
        Me.OnChanged()
    End Sub

    Public Sub RevertTransform(ByVal transform As Transform2D)
        Me.Bounds.TransformByInverse(transform)
        Me.OnChanged()
    End Sub

    Public Function Clone(ByVal transform As Transform2D) As LayerSet
        ' Entries are copied one by one into a new dictionary. Editing the copy's values later
        ' leaves this instance's table untouched.
        Dim rect = Me.Bounds.GetTransformed(transform)

        Dim newDic As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        For Each kv In Me.valueTable
            newDic.Add(kv.Key, kv.Value)
        Next

        ' The new instance starts with no Changed subscribers; handlers attached to this instance
        ' are not carried over.
        Dim copy = New LayerSet(rect)
        copy.LayerVisible = Me.LayerVisible
        copy.valueTable = newDic
        Return copy
    End Function

    Public Function CloneTransformed(ByVal transform As Transform2D) As LayerSet
        ' Passes the inverse, so CloneTransformed(t) produces the same result as
        ' Clone(t.Inverse()).
        Return Me.Clone(transform.Inverse())
    End Function

    Public Function Serialize() As Byte() Implements ICopyable.Serialize
        Using fileStream As New System.IO.MemoryStream()
            Using binaryWriter As New System.IO.BinaryWriter(fileStream, System.Text.Encoding.Default)
                ' A Byte() is written raw, with no length prefix. Deserialize relies on
                ' RectangleW2d.SerializedSize() to know how many bytes to read back.
                binaryWriter.Write(Me.boundsRect.Serialize())
                ' After the rectangle the layout is an Int32 count, then that many key/value pairs
                ' as length-prefixed strings, then the visibility as an Int32.
                binaryWriter.Write(Me.valueTable.Count)
                For Each kv In Me.valueTable
                    binaryWriter.Write(kv.Key)
                    binaryWriter.Write(kv.Value)
                Next
                binaryWriter.Write(CInt(Me.LayerVisible))
                Return fileStream.ToArray()
            End Using
        End Using
    End Function

    Public Shared Function Deserialize(ByVal data As Byte()) As LayerSet
        Using fileStream As New System.IO.MemoryStream(data)
            Using binaryReader As New System.IO.BinaryReader(fileStream, System.Text.Encoding.Default)
                ' If the rectangle's serialized length ever differs from SerializedSize(), every
                ' later field is read from the wrong offset.
                Dim rectBytes = binaryReader.ReadBytes(CyvoVel.Geometry.RectangleW2d.SerializedSize())

                Dim newDic As New Dictionary(Of String, String)
                Dim len = binaryReader.ReadInt32
                For i = 0 To len - 1
                    Dim k = binaryReader.ReadString()
                    Dim v = binaryReader.ReadString()
                    ' Add throws on a duplicate key. Data written by Serialize has unique keys
                    ' because it comes from a dictionary.
                    newDic.Add(k, v)
                Next
                Dim result = New LayerSet(CyvoVel.Geometry.RectangleW2d.Deserialize(rectBytes))
                ' Visibility is read after the dictionary, matching the order Serialize writes it.
                result.LayerVisible = CType(binaryReader.ReadInt32(), CyvoVel.Geometry.EntityLayerVisible)
                result.valueTable = newDic
                Return result
            End Using
        End Using
    End Function

End Class
