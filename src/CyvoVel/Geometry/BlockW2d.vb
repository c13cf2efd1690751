' Holds one block's flattened 2D content: lines, rectangles, nested block references, texts,
' attributes and runtime frames, plus a minimum-length tolerance and analysis flags. Callers fill
' it through the Friend setters or by adding to the lists the getters return, since those are the
' stored lists themselves. Serialize writes the content in a fixed order and Deserialize reads it
' back in that same order, so the two methods must change together. The analysis flags, the line
' dictionary and the tolerance samples are never serialized.
Imports CyvoVel.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace CyvoVel.Geometry
<Serializable>
Public NotInheritable Class BlockW2d
	Inherits BlockBase


	Private _Name As String = String.Empty

	Private _Lines As New List(Of LineW2d)
	Private _Rectangles As List(Of RectangleW2d) = New List(Of RectangleW2d)

	Private _BTexts As List(Of BTextW2d) = New List(Of BTextW2d)
	Private _Attributes As List(Of AttributeW2d) = New List(Of AttributeW2d)

	'主要基于RVT的考虑，用于分析接口、风道口、镜像的几何态
	Private _BlockReferences As New List(Of BlockReferenceW2d)

	Private _RuntimeFrames As List(Of RuntimeFrameW2d) = New List(Of RuntimeFrameW2d)


	''' <summary>
	''' Always the smallest value in _LimitMinLengths, recomputed by UpdateLimitMinLength.
	''' </summary>
	Private _LimitMinLength As Double

	''' <summary>
	''' Up to 20 samples, each one hundredth of a length passed to UpdateLimitMinLength.
	''' </summary>
	Private _LimitMinLengths As List(Of Double) = New List(Of Double)


	Public Property Name As String
		Get
			Return _Name
		End Get
		Friend Set(ByVal value As String)
			_Name = value
		End Set
	End Property

	Public Function GetLines() As List(Of LineW2d)
		Return _Lines
	End Function

	Friend Sub SetLines(ByVal value As List(Of LineW2d))
		_Lines = value
	End Sub


	Public Function GetRectangles() As List(Of RectangleW2d)
		Return _Rectangles
	End Function

	Friend Sub SetRectangles(ByVal value As List(Of RectangleW2d))
		_Rectangles = value
	End Sub

	 

	Public Function GetBTexts() As List(Of BTextW2d)
		Return _BTexts
	End Function

	Friend Sub SetBTexts(ByVal value As List(Of BTextW2d))
		_BTexts = value
	End Sub

	 

	Public Function GetAttributes() As List(Of AttributeW2d)
		Return _Attributes
	End Function

	Friend Sub SetAttributes(ByVal value As List(Of AttributeW2d))
		_Attributes = value
	End Sub



	Public Function GetBlockReferences() As List(Of BlockReferenceW2d)
		Return _BlockReferences
	End Function

	Public Function GetRuntimeFrames() As List(Of RuntimeFrameW2d)
		Return _RuntimeFrames
	End Function


	Public Function GetLimitMinLength() As Double
		Return _LimitMinLength
	End Function

	''' <summary>
	''' Until 20 samples exist every length is accepted; after that only one whose sample exceeds
	''' the current minimum is. Example: the minimum is 0.5 with 20 samples held and Length = 300
	''' gives m = 3, so 3 is added, one 0.5 is dropped and the minimum is recomputed.
	''' </summary>
	Public Sub UpdateLimitMinLength(ByVal Length As Double)
		Dim m As Double = Length / 100


		If m > _LimitMinLength Or _LimitMinLengths.Count < 20 Then
			_LimitMinLengths.Add(m)
			If _LimitMinLengths.Count > 20 Then
				' Remove drops only the first value equal to the old minimum, so if that value
				' occurs twice the minimum does not rise.
				_LimitMinLengths.Remove(_LimitMinLength)
			End If

			'精度越高
			_LimitMinLength = _LimitMinLengths.Min()
		End If
	End Sub



	Public Function GetEntityCount() As Integer
		' Counts only lines, rectangles and block references; texts, attributes and runtime frames
		' are left out.
		Return Me.GetLines.Count + Me.GetRectangles.Count + Me.GetBlockReferences().Count


	End Function


	Public Function GetTextCount() As Integer
		Return Me.GetBTexts().Count + Me.GetAttributes().Count


	End Function


	Private _IsLineAnalyzed As Boolean
	Public Function IsLineAnalyzed() As Boolean
		Return _IsLineAnalyzed
	End Function
	Public Sub SetLineAnalyzed(ByVal v As Boolean)
		_IsLineAnalyzed = v
	End Sub

	Private _IsTextAnalyzed As Boolean
	Public Function IsTextAnalyzed() As Boolean
		Return _IsTextAnalyzed
	End Function
	Public Sub SetTextAnalyzed(ByVal v As Boolean)
		_IsTextAnalyzed = v
	End Sub


	''' <summary>
	''' Declared without a type, so it is an Object holding whatever SetLineDictionary last
	''' received.
	''' </summary>
	Protected _LineDictionary
	''' <summary>
	''' 直线排序字典
	''' </summary>
	Public Function GetLineDictionary() As Object
		Return _LineDictionary
	End Function

	Public Sub SetLineDictionary(ByVal v As Object)
		_LineDictionary = v
	End Sub


	Public Function Serialize() As Byte()

		Using stream As New System.IO.MemoryStream()

			' Deserialize reads with the same encoding; the name only round-trips while both sides
			' match.
			Using writer As New System.IO.BinaryWriter(stream, System.Text.Encoding.Default)

				writer.Write(_Name)


				'直线
				writer.Write(_Lines.Count)
				For Each l In _Lines
					' The raw bytes go out with no length prefix, so Deserialize relies on
					' LineW2d.GetSerializedSize matching the output of LineW2d.Serialize.
					writer.Write(l.Serialize())
				Next


				'矩形
				writer.Write(_Rectangles.Count)
				For Each l In _Rectangles
					' Also unprefixed; its size must match RectangleW2d.SerializedSize.
					writer.Write(l.Serialize())
				Next

				writer.Write(_BlockReferences.Count)
				For Each l In _BlockReferences
					' Variable-size records are written as an Int32 length followed by the bytes.
					Dim b As Byte() = l.Serialize()
					writer.Write(b.Length)
					writer.Write(b)
				Next



				writer.Write(_BTexts.Count)
				For Each l In _BTexts
					Dim b As Byte() = l.Serialize()
					writer.Write(b.Length)
					writer.Write(b)
				Next

				writer.Write(_Attributes.Count)
				For Each l In _Attributes
					Dim b As Byte() = l.Serialize()
					writer.Write(b.Length)
					writer.Write(b)
				Next


				writer.Write(_RuntimeFrames.Count)
				For Each l In _RuntimeFrames
					Dim b As Byte() = l.Serialize()
					writer.Write(b.Length)
					writer.Write(b)
				Next



				' Only the minimum is saved, not the samples. After Deserialize the sample list is
				' empty, so the next UpdateLimitMinLength call replaces the restored minimum with
				' that call's value.
				writer.Write(_LimitMinLength)

				Return stream.ToArray
			End Using
		End Using
	End Function


	Public Shared Function Deserialize(ByVal data As Byte()) As BlockW2d
		Using stream As New IO.MemoryStream(data)
			Using reader As New System.IO.BinaryReader(stream, System.Text.Encoding.Default)

				Dim name As String = reader.ReadString
				Dim count As Integer = reader.ReadInt32()

				' The locals reuse the field names and hide the fields until the object is built.
				Dim _Lines As New List(Of LineW2d)

				For i = 0 To count - 1
					Dim bytes As Byte() = reader.ReadBytes(LineW2d.GetSerializedSize())
					_Lines.Add(LineW2d.Deserialize(bytes))
				Next


				count = reader.ReadInt32()
				Dim _Rectangles As New List(Of RectangleW2d)

				For i = 0 To count - 1
					Dim bytes As Byte() = reader.ReadBytes(RectangleW2d.SerializedSize())
					_Rectangles.Add(RectangleW2d.Deserialize(bytes))
				Next


				count = reader.ReadInt32()
				Dim _BlockReferences As New List(Of BlockReferenceW2d)

				For i = 0 To count - 1
					' Reads the Int32 length prefix, then that many bytes.
					Dim bytes As Byte() = reader.ReadBytes(reader.ReadInt32())
					_BlockReferences.Add(BlockReferenceW2d.Deserialize(bytes))
				Next

				count = reader.ReadInt32()
				Dim _BTexts As New List(Of BTextW2d)

				For i = 0 To count - 1
					Dim bytes As Byte() = reader.ReadBytes(reader.ReadInt32())
					_BTexts.Add(BTextW2d.Deserialize(bytes))
				Next


				count = reader.ReadInt32()
				Dim _Attributes As New List(Of AttributeW2d)

				For i = 0 To count - 1
					Dim bytes As Byte() = reader.ReadBytes(reader.ReadInt32())
					_Attributes.Add(AttributeW2d.Deserialize(bytes))
				Next

				count = reader.ReadInt32()
				Dim _RuntimeFrames As New List(Of RuntimeFrameW2d)

				For i = 0 To count - 1
					Dim bytes As Byte() = reader.ReadBytes(reader.ReadInt32())
					_RuntimeFrames.Add(RuntimeFrameW2d.Deserialize(bytes))
				Next

				Dim limitMinLength As Double = reader.ReadDouble

				' The initializer can set private fields because it runs inside the class. The
				' analysis flags start as False and the line dictionary as Nothing.
				Return New BlockW2d With {._Name = name, ._Lines = _Lines,
				._Rectangles = _Rectangles, ._BlockReferences = _BlockReferences,
				._BTexts = _BTexts, ._Attributes = _Attributes,
				._RuntimeFrames = _RuntimeFrames, ._LimitMinLength = limitMinLength}
			End Using
		End Using
	End Function

End Class

End Namespace
