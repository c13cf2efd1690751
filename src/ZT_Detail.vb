' Defines data shapes the program stores. StoredItem and Margins go to JSON through Json.NET under
' one-letter property names, while BoundedRegion writes itself to bytes. BoundedRegion's layout is
' a Boolean flag, then the rectangle's own bytes when one is present, then the mode as a 4-byte
' integer. Deserialize reads in that same order, so any change to one must be matched in the
' other.
Imports System.IO
Imports System.Text

NotInheritable Class StoredItem

    ''' <summary>
    ''' Saved JSON holds the letters a to g, not the property names. A property can be renamed
    ''' freely, but changing its letter stops older JSON from filling it.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(PropertyName:="a")>
    Public Property Code() As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="b")>
    Public Property Count() As Integer

    <Newtonsoft.Json.JsonProperty(PropertyName:="c")>
    Public Property Label() As String

    <Newtonsoft.Json.JsonProperty(PropertyName:="d")>
    Public Property IsActive() As Boolean

    <Newtonsoft.Json.JsonProperty(PropertyName:="e")>
    Public Property Timestamp() As DateTime


    <Newtonsoft.Json.JsonProperty("f")>
    Public Property Title() As String


    <Newtonsoft.Json.JsonProperty("g")>
    Public Property Note() As String


End Class

NotInheritable Class Margins

    ''' <summary>
    ''' No margins, not enabled; Json.NET builds saved margins through this.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets every value at once; nothing checks the margin values or whether Enable agrees with
    ''' them.
    ''' </summary>
    Public Sub New(ByVal isEnabled As Boolean, ByVal leftMargin As Double, ByVal rightMargin As Double, ByVal topMargin As Double, ByVal bottomMargin As Double)
        Enable = isEnabled
        Left = leftMargin
        Right = rightMargin
        Top = topMargin
        Bottom = bottomMargin
    End Sub

    ''' <summary>
    ''' Margins reuses the letters a to e for its own fields; the names only need to be unique
    ''' within one class.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("a")>
    Public Property Enable() As Boolean

    <Newtonsoft.Json.JsonProperty("b")>
    Public Property Left() As Double

    <Newtonsoft.Json.JsonProperty("c")>
    Public Property Right() As Double

    <Newtonsoft.Json.JsonProperty("d")>
    Public Property Top() As Double

    <Newtonsoft.Json.JsonProperty("e")>
    Public Property Bottom() As Double

End Class

Public NotInheritable Class BoundedRegion
    Implements IByteSerializable

    Private _mRect As CyvoVel.Geometry.RectangleW2d
    Private _mMode As EntityHandle

    Public Sub New(ByVal rect As CyvoVel.Geometry.RectangleW2d, ByVal mode As EntityHandle)
        _mRect = rect
        _mMode = mode
    End Sub

    Public Function GetBounds() As CyvoVel.Geometry.RectangleW2d
        Return _mRect
    End Function

    Public Function GetMode() As EntityHandle
        Return _mMode
    End Function

    ''' <summary>  
    ''' 二進制數據  
    ''' </summary>  
    ''' <returns>二進制數據</returns>  
    Public Function Serialize() As Byte() Implements IByteSerializable.Serialize
        Using mstream As New MemoryStream()
            Using writer As New BinaryWriter(mstream, Encoding.[Default])

                ' A missing rectangle is written as a single False byte, and Deserialize then
                ' returns Nothing for the bounds.
                If GetBounds() Is Nothing Then
                    writer.Write(False)
                Else
                    writer.Write(True)
                    writer.Write(GetBounds().Serialize())
                End If
                ' CInt writes the mode as a 4-byte integer, which Deserialize reads back with
                ' ReadInt32 and casts to EntityHandle.
                writer.Write(CInt(GetMode()))

                Return mstream.ToArray()
            End Using
        End Using
    End Function


    Public Shared Function Deserialize(ByVal buffer As Byte()) As BoundedRegion
        Using mstream As New MemoryStream(buffer)
            Using reader As New BinaryReader(mstream, Encoding.[Default])


                Dim hasRect = reader.ReadBoolean()
                Dim rect As CyvoVel.Geometry.RectangleW2d = Nothing
                ' Reads exactly RectangleW2d.SerializedSize() bytes. RectangleW2d.Serialize must
                ' produce that many, or the mode read that follows starts at the wrong offset.
                If hasRect Then rect = CyvoVel.Geometry.RectangleW2d.Deserialize(reader.ReadBytes(CyvoVel.Geometry.RectangleW2d.SerializedSize()))
                Dim mode As EntityHandle = CType(reader.ReadInt32(), EntityHandle)
                Return New BoundedRegion(rect, mode)
            End Using
        End Using
    End Function


End Class
