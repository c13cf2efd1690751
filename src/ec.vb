' Gathers small runtime helpers. ValueBox and ValueTypeBox are ValueNode variants that carry node
' state alongside an object or a boxed value type. SecureByteString keeps bytes as shifted
' characters inside a SecureString. FrameReader pulls one length-prefixed frame from a ByteSource,
' decodes it whole and returns just its payload. StringParsing falls back to a caller's default
' whenever parsing fails.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security

Friend NotInheritable Class ValueBox
	Inherits ValueNode
	Private m_value As Object

	Public Function GetValue() As Object
		Return m_value
	End Function

	Public Sub SetValue(value As Object)
		m_value = value
	End Sub

	Public Overrides Function ReadValue() As Object
		Return GetValue()
	End Function

	Public Overrides Sub WriteValue(value As Object)
		SetValue(value)
	End Sub

	''' <summary>
	''' Takes the state from the source as well as its value, so the two nodes match after the
	''' call.
	''' </summary>
	Public Overrides Function CopyFrom(source As ValueNode) As ValueNode
		SetState(source.GetState())
		SetValue(source.ReadValue())
		Return Me
	End Function

	Public Overrides Function Clone() As ValueNode
		Dim copy As ValueBox = New ValueBox()
		copy.SetValue(m_value)
		copy.SetState(GetState())
		Return copy
	End Function
End Class

Friend NotInheritable Class EmptyArray(Of T0)
	''' <summary>
	''' An upper bound of -1 gives a zero-length array, with one shared instance per type argument
	''' for callers to reuse instead of allocating.
	''' </summary>
	Public Shared ReadOnly Empty As T0() = New T0(-1) {}
End Class

Friend NotInheritable Class SecureByteString
	Implements IByteBuffer, IDisposable

	Private m_data As SecureString = New SecureString()

	Public Function GetLength() As Integer Implements IByteBuffer.GetLength
		Return m_data.Length
	End Function

	Public Function Clone() As IByteBuffer Implements IByteBuffer.Clone
		Return New SecureByteString() With {.m_data = m_data.Copy()}
	End Function

	''' <summary>
	''' Each read copies the SecureString into unmanaged UTF-16 memory, where each char takes two
	''' bytes, so index 3 is read at offset 6. The Finally block passes the local char to
	''' MemoryUtil.Wipe and zero-frees the copy, even when decoding throws.
	''' </summary>
	Public Sub ReadByteAt(index As Integer, <Out()> ByRef value As Byte) Implements IByteBuffer.ReadByteAt
		If index < 0 OrElse index >= GetLength() Then Throw New ArgumentOutOfRangeException()
		Dim buffer As IntPtr = IntPtr.Zero
		Dim ch As Char = ChrW(0)

		Try
			buffer = Marshal.SecureStringToGlobalAllocUnicode(m_data)
			ch = ChrW(Marshal.ReadInt16(buffer, index * 2))
			value = DecodeChar(ch, index)
		Finally
			MemoryUtil.Wipe(ch)
			If buffer <> IntPtr.Zero Then Marshal.ZeroFreeGlobalAllocUnicode(buffer)
		End Try
	End Sub

	''' <summary>
	''' Writing past the end pads with encoded zeros. With length 1 and index 3, positions 1 and 2
	''' get EncodeByte(0) and position 3 gets the value, leaving length 4.
	''' </summary>
	Public Sub WriteByteAt(index As Integer, ByRef value As Byte) Implements IByteBuffer.WriteByteAt
		Dim length As Integer = m_data.Length

		Do
			If length > index Then
				m_data.SetAt(index, EncodeByte(value, index))
				Exit Do
			ElseIf length = index Then
				m_data.AppendChar(EncodeByte(value, length))
				Exit Do
			Else
				m_data.AppendChar(EncodeByte(0, length))
				length += 1
			End If
		Loop
	End Sub

	''' <summary>
	''' Maps byte b to character b + 1, so no stored character is U+0000. Byte 255 becomes character
	''' 256, and DecodeChar gives (256 - 1) And &amp;HFF = 255.
	''' </summary>
	Private Shared Function EncodeByte(value As Byte, index As Integer) As Char
		Return ChrW(value + 1)
	End Function

	Private Shared Function DecodeChar(ch As Char, index As Integer) As Byte
		Return CByte((AscW(ch) - 1) And &HFF)
	End Function

	Public Sub Clear() Implements IByteBuffer.Clear
		m_data.Clear()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_data.Dispose()
		m_data = Nothing
	End Sub
End Class

Friend NotInheritable Class FrameReader
	Inherits FrameCodecBase

	''' <summary>
	''' The header is decoded alone only to learn the payload length. The raw header is then placed
	''' back at the front so the whole frame decodes together, and the payload is taken from offset
	''' 4. If GetFrameLength gave 16 for a 10-byte payload, 12 more bytes are read and decoded bytes
	''' 4 to 13 are returned.
	''' </summary>
	Public Function ReadPacket(source As ByteSource, reader As IStreamReader) As Byte()
		Dim header As Byte() = New Byte(3) {}
		ReadFully(source, header, 0, header.Length)
		Dim payloadLength As Integer = FrameCodecBase.ReadInt32(Transcode(header, False), 0)
		Dim frameLength As Integer = FrameCodecBase.GetFrameLength(payloadLength)
		Dim remaining As Integer = frameLength - 4
		Dim frame As Byte() = New Byte(frameLength - 1) {}
		ReadFully(source, frame, 4, remaining)
		Buffer.BlockCopy(header, 0, frame, 0, 4)
		Dim decoded As Byte() = Transcode(frame, False)
		Dim payload As Byte() = New Byte(payloadLength - 1) {}
		Buffer.BlockCopy(decoded, 4, payload, 0, payloadLength)
		Return payload
	End Function

	''' <summary>
	''' A Nothing count means the rest of the buffer from offset onward. The loop stops only when
	''' Read returns zero or less, so a short source leaves the unread tail as allocated.
	''' </summary>
	Private Shared Sub ReadFully(source As ByteSource, buffer As Byte(), offset As Integer, count As Integer?)
		Dim remaining As Integer = If(count, buffer.Length - offset)
		Dim read As Integer

		Do
			read = source.Read(buffer, offset, remaining)
			If read <= 0 Then Exit Do
			offset += read
			remaining -= read
		Loop
	End Sub
End Class

Friend NotInheritable Class DebugTrace
	''' <summary>
	''' Conditional("DEBUG") makes the compiler drop calls to Log, including their argument
	''' evaluation, in builds without the DEBUG symbol.
	''' </summary>
	<Conditional("DEBUG")>
	Public Shared Sub Log(message As String)
	End Sub
End Class

Friend NotInheritable Class ValueTypeBox
	Inherits ValueNode

	Private m_value As Object

	Public Sub New(value As Object)
		MyBase.New(18)
		' Nothing is accepted here and in SetValue; any non-null reference type raises
		' ArgumentException.
		If value IsNot Nothing AndAlso Not TypeOf value Is ValueType Then Throw New ArgumentException()
		m_value = value
	End Sub

	Public Function GetValue() As Object
		Return m_value
	End Function

	Public Sub SetValue(value As Object)
		If value IsNot Nothing AndAlso Not TypeOf value Is ValueType Then Throw New ArgumentException()
		m_value = value
	End Sub

	Public Overrides Function ReadValue() As Object
		Return GetValue()
	End Function

	Public Overrides Sub WriteValue(value As Object)
		SetValue(value)
	End Sub

	Public Overrides Function CopyFrom(source As ValueNode) As ValueNode
		SetState(source.GetState())

		' Sources tagged 11 are cast to ValueBox and sources tagged 18 to ValueTypeBox, so a node
		' reporting either tag must be of that class or the cast throws.
		Select Case source.GetTag()
			Case 11
				SetValue(DirectCast(source, ValueBox).GetValue())
			Case 18
				If GetValue() IsNot Nothing Then
					Dim otherValue As Object = DirectCast(source, ValueTypeBox).GetValue(), targetType As Type = GetValue().GetType()

					' Field copying happens only when both values exist, the held type is neither
					' primitive nor enum, and the source value is assignable to it. An Integer or
					' an enum value is replaced outright.
					If otherValue IsNot Nothing AndAlso targetType.IsPrimitive = False AndAlso targetType.IsEnum = False AndAlso targetType.IsAssignableFrom(otherValue.GetType()) Then
						' Copies every instance field, public or not, from the source value into
						' the object that GetValue returns.
						For Each field As FieldInfo In targetType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy Or BindingFlags.GetField Or BindingFlags.SetField)
							field.SetValue(GetValue(), field.GetValue(otherValue))
						Next field
					Else
						SetValue(otherValue)
					End If
				Else
					' With no held value there is nothing to copy into, so the source's value,
					' possibly Nothing, is taken directly.
					SetValue(DirectCast(source, ValueTypeBox).GetValue())
				End If
			Case Else
				SetValue(source.ReadValue())
		End Select

		Return Me
	End Function

	Public Overrides Function Clone() As ValueNode
		Dim copy As ValueTypeBox = New ValueTypeBox(m_value)
		copy.SetState(GetState())
		Return copy
	End Function
End Class

Friend Module StringParsing
	<Extension()>
	Public Function ParseInt(value As String, defaultValue As Integer) As Integer
		Dim result As Integer
		Return If(Integer.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function ParseLong(value As String, defaultValue As Long) As Long
		Dim result As Long
		Return If(Long.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function ParseDouble(value As String, defaultValue As Double) As Double
		Dim result As Double
		Return If(Double.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function ParseDecimal(value As String, defaultValue As Decimal) As Decimal
		Dim result As Decimal
		Return If(Decimal.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function ParseFloat(value As String, defaultValue As Single) As Single
		Dim result As Single
		Return If(Single.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function ParseBool(value As String, defaultValue As Boolean) As Boolean
		Dim result As Boolean
		Return If(Boolean.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function ParseDateTime(value As String, defaultValue As DateTime) As DateTime
		If String.IsNullOrEmpty(value) = True Then Return defaultValue
		Dim result As DateTime
		Return If(DateTime.TryParse(value, result), result, defaultValue)
	End Function

	<Extension()>
	Public Function TrimIfNotEmpty(value As String) As String
		' Nothing and empty strings come back unchanged, so Trim is never called on Nothing.
		Return If(String.IsNullOrEmpty(value), value, value.Trim())
	End Function

	<Extension()>
	Public Function ParseEnum(Of T As Structure)(value As String, defaultValue As T) As T
		Dim result As T
		' Enum.TryParse is case-sensitive and also accepts numeric strings, so "7" succeeds even
		' when no member has that value.
		Return If(System.Enum.TryParse(Of T)(value, result), result, defaultValue)
	End Function
End Module
