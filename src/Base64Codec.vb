''' <summary>
''' Converts between Base64 and bytes or text through Convert, with the caller choosing the text
''' encoding. DecodeText throws FormatException on input that is not valid Base64.
''' </summary>
Friend NotInheritable Class Base64Codec

#Region "Static Methods (3)"

	Public Shared Function DecodeText(text As String, encoding As System.Text.Encoding) As String
		Dim bytes As Byte() = Convert.FromBase64String(text)
		Return encoding.GetString(bytes)
	End Function

	Public Shared Function EncodeBytes(bytes As Byte()) As String
		Return Convert.ToBase64String(bytes)
	End Function

	Public Shared Function EncodeText(text As String, encoding As System.Text.Encoding) As String
		Return Convert.ToBase64String(encoding.GetBytes(text))
	End Function

#End Region

End Class
