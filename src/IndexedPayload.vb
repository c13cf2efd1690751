' Pairs a BoundedRegion with a list of integers and turns both into one byte array and back. The
' layout is a 4-byte payload length, then the payload bytes, then a 4-byte index count, then one
' 4-byte integer per index. BinaryWriter writes all of these little-endian, and Deserialize reads
' them back in the same order.
Imports System.IO
Imports System.Text

Public NotInheritable Class IndexedPayload
	Inherits Entity2
	Private m_payload As BoundedRegion
	Private m_indices As List(Of Integer)

	Public Sub New(payload As BoundedRegion)
		m_indices = New List(Of Integer)()
		m_payload = payload
	End Sub

	Public Function GetPayload() As BoundedRegion
		Return m_payload
	End Function

	''' <summary>
	''' Returns the live list, so changes made through it appear in the next Serialize.
	''' </summary>
	Public Function GetIndices() As List(Of Integer)
		Return m_indices
	End Function

	Public Sub SetIndices(indices As List(Of Integer))
		m_indices = indices
	End Sub

	''' <summary>
	''' A 5-byte payload with indices 2 and 7 gives 4 + 5 + 4 + 8 = 21 bytes.
	''' </summary>
	Public Function Serialize() As Byte()
		Dim result As Byte()
		Using stream As MemoryStream = New MemoryStream()
			Using writer As BinaryWriter = New BinaryWriter(stream, Encoding.Default)
				Dim payload As Byte() = GetPayload().Serialize()
				writer.Write(payload.Length)
				writer.Write(payload)
				writer.Write(GetIndices().Count)
				For Each index As Integer In GetIndices()
					writer.Write(index)
				Next index
				result = stream.ToArray()
			End Using
		End Using
		Return result
	End Function

	Public Shared Function Deserialize(data As Byte()) As IndexedPayload
		Dim indices As List(Of Integer), result As IndexedPayload, payloadLength As Integer, payload As BoundedRegion, count As Integer
		Using stream As MemoryStream = New MemoryStream(data)
			Using reader As BinaryReader = New BinaryReader(stream, Encoding.Default)
				payloadLength = reader.ReadInt32()
				payload = BoundedRegion.Deserialize(reader.ReadBytes(payloadLength))
				count = reader.ReadInt32()
				indices = New List(Of Integer)()

				For i As Integer = 0 To count - 1
					Dim index As Integer = reader.ReadInt32()
					indices.Add(index)
				Next i

				result = New IndexedPayload(payload)
				result.m_indices = indices
				Return result
			End Using
		End Using
	End Function
End Class
