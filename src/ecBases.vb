Imports System.IO

''' <summary>
''' Base of the boxes in ec.vb: a tag naming the kind of box (GetTag) and a state that CopyFrom and
''' Clone carry from one box to the other (GetState/SetState).
''' </summary>
Friend MustInherit Class ValueNode
	Private ReadOnly m_tag As Integer
	Private m_state As Object

	Protected Sub New()
	End Sub

	Protected Sub New(tag As Integer)
		m_tag = tag
	End Sub

	Public Function GetTag() As Integer
		Return m_tag
	End Function

	Public Function GetState() As Object
		Return m_state
	End Function

	Public Sub SetState(state As Object)
		m_state = state
	End Sub

	Public MustOverride Function ReadValue() As Object
	Public MustOverride Sub WriteValue(value As Object)
	Public MustOverride Function CopyFrom(source As ValueNode) As ValueNode
	Public MustOverride Function Clone() As ValueNode
End Class

Friend Interface IByteBuffer
	Function GetLength() As Integer
	Function Clone() As IByteBuffer
	Sub ReadByteAt(index As Integer, ByRef value As Byte)
	Sub WriteByteAt(index As Integer, ByRef value As Byte)
	Sub Clear()
End Interface

Friend NotInheritable Class MemoryUtil
	''' <summary>Wipes a character that held a secret byte.</summary>
	Public Shared Sub Wipe(ByRef ch As Char)
		ch = ChrW(0)
	End Sub
End Class

''' <summary>
''' Frame layout of FrameReader: a 4-byte little-endian payload length, then the payload. The
''' frame coding itself is not in the source, so Transcode passes the bytes through unchanged.
''' </summary>
Friend Class FrameCodecBase
	Public Shared Function ReadInt32(data As Byte(), offset As Integer) As Integer
		Return BitConverter.ToInt32(data, offset)
	End Function

	Public Shared Function GetFrameLength(payloadLength As Integer) As Integer
		Return payloadLength + 4
	End Function

	Public Shared Function Transcode(data As Byte(), encode As Boolean) As Byte()
		Return DirectCast(data.Clone(), Byte())
	End Function
End Class

''' <summary>The stream a frame is read from.</summary>
Friend Class ByteSource
	Private ReadOnly m_stream As Stream

	Public Sub New(stream As Stream)
		m_stream = stream
	End Sub

	Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
		Return m_stream.Read(buffer, offset, count)
	End Function
End Class

Friend Interface IStreamReader
End Interface
