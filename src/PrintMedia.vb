Imports System.IO
Imports System.Text

''' <summary>
''' A paper size: Width is the long side and Height the short one, in millimetres. The catalogue
''' holds the ISO sizes A0 to A4 (as AppState lists them); a frame whose paper is wider than a
''' catalogue size gets a paper of its own (RuntimeFrameW2d.AddStyleVariants).
''' </summary>
Public NotInheritable Class PrintMedia
    Private Shared ReadOnly _catalogue As New List(Of PrintMedia) From {
        New PrintMedia("A0", 1189, 841, {0.0, 0.0, 0.0, 0.0}, 14043, True, False),
        New PrintMedia("A1", 841, 594, {0.0, 0.0, 0.0, 0.0}, 9933, True, False),
        New PrintMedia("A2", 594, 420, {0.0, 0.0, 0.0, 0.0}, 7016, True, False),
        New PrintMedia("A3", 420, 297, {0.0, 0.0, 0.0, 0.0}, 4961, True, False),
        New PrintMedia("A4", 297, 210, {0.0, 0.0, 0.0, 0.0}, 3508, True, False)
    }

    Private ReadOnly _margins As List(Of Double)
    Private ReadOnly _resolution As Double
    Private ReadOnly _isDefault As Boolean
    Private ReadOnly _isExtended As Boolean

    ''' <summary>
    ''' margins are left, right, top, bottom; resolution is the dots along the long side.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal width As Double, ByVal height As Double, ByVal margins As Double(), ByVal resolution As Double, ByVal isDefault As Boolean, ByVal isExtended As Boolean)
        Me.Name = name
        Me.Width = width
        Me.Height = height
        _margins = margins.ToList()
        _resolution = resolution
        _isDefault = isDefault
        _isExtended = isExtended
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Width As Double
    Public ReadOnly Property Height As Double

    ''' <summary>
    ''' The catalogue of standard sizes.
    ''' </summary>
    Public Shared Function GetStandardSizes() As List(Of PrintMedia)
        Return _catalogue
    End Function

    ''' <summary>
    ''' The catalogue size of that name, or Nothing.
    ''' </summary>
    Public Shared Function FindStandardSize(ByVal name As String) As PrintMedia
        Return _catalogue.FirstOrDefault(Function(item) String.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetIsDefault() As Boolean
        Return _isDefault
    End Function

    Public Function GetResolution() As Double
        Return _resolution
    End Function

    Public Function GetMargins() As List(Of Double)
        Return _margins
    End Function

    ''' <summary>
    ''' Layout (a plain choice, read back by Deserialize): name, width, height, margin count and
    ''' margins, resolution, the two flags.
    ''' </summary>
    Public Function Serialize() As Byte()
        Using stream As New MemoryStream()
            Using writer As New BinaryWriter(stream, Encoding.Default)
                writer.Write(Name)
                writer.Write(Width)
                writer.Write(Height)
                writer.Write(_margins.Count)
                For Each margin In _margins
                    writer.Write(margin)
                Next
                writer.Write(_resolution)
                writer.Write(_isDefault)
                writer.Write(_isExtended)
                Return stream.ToArray()
            End Using
        End Using
    End Function

    Public Shared Function Deserialize(ByVal data As Byte()) As PrintMedia
        Using stream As New MemoryStream(data)
            Using reader As New BinaryReader(stream, Encoding.Default)
                Dim name = reader.ReadString()
                Dim width = reader.ReadDouble()
                Dim height = reader.ReadDouble()
                Dim margins(reader.ReadInt32() - 1) As Double
                For i = 0 To margins.Length - 1
                    margins(i) = reader.ReadDouble()
                Next
                Return New PrintMedia(name, width, height, margins, reader.ReadDouble(), reader.ReadBoolean(), reader.ReadBoolean())
            End Using
        End Using
    End Function
End Class
