Imports System.IO
Imports System.Text

' The byte layouts below are plain choices (the server's own cannot be recovered); each
' Deserialize reads exactly what its Serialize writes.

''' <summary>
''' The regions a shape collection is limited to, each with the indices of the frames found in it.
''' </summary>
Public NotInheritable Class EntityGroup
    Private ReadOnly _items As List(Of IndexedPayload)

    Public Sub New()
        _items = New List(Of IndexedPayload)()
    End Sub

    Public Sub New(ByVal regions As List(Of BoundedRegion))
        _items = regions.Select(Function(region) New IndexedPayload(region)).ToList()
    End Sub

    Public Function GetShapeItems() As List(Of IndexedPayload)
        Return _items
    End Function

    ''' <summary>
    ''' True when no region has bounds: then nothing is filtered out.
    ''' </summary>
    Public Function IsBlank() As Boolean
        Return Not _items.Any(Function(item) item.GetPayload().GetBounds() IsNot Nothing)
    End Function

    ''' <summary>
    ''' Layout: item count, then each item's bytes with their length before them.
    ''' </summary>
    Public Function Serialize() As Byte()
        Using stream As New MemoryStream()
            Using writer As New BinaryWriter(stream, Encoding.Default)
                writer.Write(_items.Count)
                For Each item In _items
                    Dim bytes = item.Serialize()
                    writer.Write(bytes.Length)
                    writer.Write(bytes)
                Next
                Return stream.ToArray()
            End Using
        End Using
    End Function

    Public Shared Function Deserialize(ByVal data As Byte()) As EntityGroup
        Using stream As New MemoryStream(data)
            Using reader As New BinaryReader(stream, Encoding.Default)
                Dim group As New EntityGroup()
                Dim count = reader.ReadInt32()
                For i = 1 To count
                    group._items.Add(IndexedPayload.Deserialize(reader.ReadBytes(reader.ReadInt32())))
                Next
                Return group
            End Using
        End Using
    End Function
End Class

''' <summary>
''' What a shape collection shares with the collections of the blocks it enters: the shapes of
''' each block definition, read once (GetBlockStore).
''' </summary>
Public NotInheritable Class DrawingData
    Private _blocks As New BlockStore()

    Public Function GetBlockStore() As BlockStore
        Return _blocks
    End Function

    ''' <summary>
    ''' The shapes held by all the blocks read so far.
    ''' </summary>
    Public Function GetBlockEntityCount() As Integer
        Return _blocks.GetBlocks().Values.Sum(Function(block) block.GetEntityCount())
    End Function

    ''' <summary>
    ''' Layout: the block store's bytes.
    ''' </summary>
    Public Function Serialize() As Byte()
        Return _blocks.Serialize()
    End Function

    Public Shared Function Deserialize(ByVal data As Byte()) As DrawingData
        Return New DrawingData With {._blocks = BlockStore.Deserialize(data)}
    End Function
End Class

''' <summary>
''' The layer of the entity being read: its name, how it shows, and whether the region filter
''' applies (only at the top level of a collection).
''' </summary>
Friend NotInheritable Class LayerState
    Private _layerName As String = String.Empty
    Private _visibility As CyvoVel.Geometry.EntityLayerVisible
    Private _enabled As Boolean

    Public Function GetLayerName() As String
        Return _layerName
    End Function

    Public Sub SetLayerName(ByVal value As String)
        _layerName = value
    End Sub

    Public Function GetVisibility() As CyvoVel.Geometry.EntityLayerVisible
        Return _visibility
    End Function

    Public Sub SetVisibility(ByVal value As CyvoVel.Geometry.EntityLayerVisible)
        _visibility = value
    End Sub

    Public Function IsEnabled() As Boolean
        Return _enabled
    End Function

    Public Sub SetEnabled(ByVal value As Boolean)
        _enabled = value
    End Sub
End Class
