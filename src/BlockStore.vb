''' <summary>
''' Keeps named 2D blocks in a dictionary and round-trips the whole set through a byte array.
''' Serialize writes a count, then for each entry its name, the length of the block's bytes and
''' those bytes; the shared Deserialize reads that layout in the same order into a new store. Names
''' use the default text encoding on both sides.
''' </summary>
Public NotInheritable Class BlockStore
    Inherits Entity2

    Dim blocks As New Dictionary(Of String, CyvoVel.Geometry.BlockW2d)
    
    Sub AddBlock(name As String, block As CyvoVel.Geometry.BlockW2d)
        ' Dictionary.Add throws on a duplicate name, so an existing block is never replaced.
        blocks.Add(name, block)
    End Sub

    Function GetBlock(name As String) As CyvoVel.Geometry.BlockW2d
        ' An unknown name throws KeyNotFoundException; ContainsBlock can check first.
        Return blocks(name)
    End Function

    Friend Function GetBlocks() As Dictionary(Of String, CyvoVel.Geometry.BlockW2d)
        Return blocks
    End Function
    Function ContainsBlock(name As String) As Boolean
        Return blocks.ContainsKey(name)

    End Function

    Function FindName(block As CyvoVel.Geometry.BlockW2d) As String
        ' Matches by reference, so if one block is stored under several names, the first in
        ' enumeration order wins.
        Dim match = blocks.FirstOrDefault(Function(pair) pair.Value Is block)
        ' With no match, FirstOrDefault returns a default pair whose Key is Nothing, and this
        ' method returns an empty string.
        If match.Key Is Nothing Then
            Return String.Empty
        Else
            Return match.Key
        End If


    End Function
    Function Serialize() As Byte()
        Using m As New System.IO.MemoryStream
            Using writer As IO.BinaryWriter = New IO.BinaryWriter(m, Text.Encoding.Default)

                writer.Write(blocks.Count)
                For Each entry In blocks
                    Dim bytes = entry.Value.Serialize()
                    writer.Write(entry.Key)
                    ' The length prefix lets Deserialize read exactly this block's bytes before
                    ' the next name.
                    writer.Write(bytes.Length)
                    writer.Write(bytes)
                Next

                Return m.ToArray

            End Using
        End Using

    End Function

    Shared Function Deserialize(data As Byte()) As BlockStore
        Using m As New System.IO.MemoryStream(data)
            Using reader As IO.BinaryReader = New IO.BinaryReader(m, Text.Encoding.Default)
                Dim count As Integer = reader.ReadInt32()
                Dim loaded As New Dictionary(Of String, CyvoVel.Geometry.BlockW2d)
                For i As Integer = 0 To count - 1
                    Dim name As String = reader.ReadString
                    Dim length As Integer = reader.ReadInt32
                    Dim blockBytes As Byte() = reader.ReadBytes(length)
                    loaded.Add(name, CyvoVel.Geometry.BlockW2d.Deserialize(blockBytes))
                Next

                Return New BlockStore With {.blocks = loaded}
            End Using
        End Using
    End Function

End Class
