Imports System.IO

''' <summary>
''' Base of the boxes in ec.vb: a tag naming the kind of box (biu) and a state that CopyFrom and
''' Clone carry from one box to the other (biv/biw).
''' </summary>
Friend MustInherit Class ValueNode
	Private ReadOnly m_tag As Integer
	Private m_state As Object

	Protected Sub New()
	End Sub

	Protected Sub New(tag As Integer)
		m_tag = tag
	End Sub

	Public Function biu() As Integer
		Return m_tag
	End Function

	Public Function biv() As Object
		Return m_state
	End Function

	Public Sub biw(state As Object)
		m_state = state
	End Sub

	Public MustOverride Function ReadValue() As Object
	Public MustOverride Sub __na807889ddcec6f3924965c63(value As Object)
	Public MustOverride Function CopyFrom(source As ValueNode) As ValueNode
	Public MustOverride Function Clone() As ValueNode
End Class

Friend Interface IByteBuffer
	Function GetLength() As Integer
	Function Clone() As IByteBuffer
	Sub ReadByteAt(index As Integer, ByRef value As Byte)
	Sub WriteByteAt(index As Integer, ByRef value As Byte)
	Sub __n11ec1bbeb8d5521c2645dffd()
End Interface

Friend NotInheritable Class MemoryUtil
	''' <summary>Wipes a character that held a secret byte.</summary>
	Public Shared Sub bdo(ByRef ch As Char)
		ch = ChrW(0)
	End Sub
End Class

''' <summary>
''' Frame layout of FrameReader: a 4-byte little-endian payload length, then the payload. The
''' frame coding itself is not in the source, so awm passes the bytes through unchanged.
''' </summary>
Friend Class FrameCodecBase
	Public Shared Function awk(data As Byte(), offset As Integer) As Integer
		Return BitConverter.ToInt32(data, offset)
	End Function

	Public Shared Function awh(payloadLength As Integer) As Integer
		Return payloadLength + 4
	End Function

	Public Shared Function awm(data As Byte(), encode As Boolean) As Byte()
		Return DirectCast(data.Clone(), Byte())
	End Function
End Class

''' <summary>The stream a frame is read from.</summary>
Friend Class ByteSource
	Private ReadOnly m_stream As Stream

	Public Sub New(stream As Stream)
		m_stream = stream
	End Sub

	Public Function __n5905ab4320183ee71bcd9252(buffer As Byte(), offset As Integer, count As Integer) As Integer
		Return m_stream.Read(buffer, offset, count)
	End Function
End Class

Friend Interface IStreamReader
End Interface
