''' <summary>
''' Enabled on construction, this report group exposes the attributes of its child named "Extension"
''' as a dictionary. It returns Nothing when that child is absent and rejects AddItem.
''' </summary>
Friend NotInheritable Class ConfigDictionary
	Inherits ReportGroup
	Public Sub New()
		SetEnabled(True)
	End Sub

	Public Function GetDictionary() As IDictionary(Of String, String)
		Return ReadExtension()
	End Function

	Private Function ReadExtension() As IDictionary(Of String, String)
		If HasChildren() <> True Then Return Nothing
		Dim node As PropertyNode = Me("Extension")
		If node Is Nothing Then Return Nothing
		Return node.GetAttributes()
	End Function

	Public Overrides Sub AddItem(entry As ReportEntry)
		Throw New NotSupportedException()
	End Sub
End Class
