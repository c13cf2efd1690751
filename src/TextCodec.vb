''' <summary>
''' Converts between strings and bytes with a caller-chosen encoding, falling back to
''' Encoding.Default when Nothing is passed, so both directions share the same fallback.
''' </summary>
Friend NotInheritable Class TextCodec
  Friend Shared Function Decode(ByVal bytes As Byte(), ByVal encoding As Text.Encoding) As String
    If encoding Is Nothing Then
      encoding = Text.Encoding.Default
    End If
    Return encoding.GetString(bytes)
  End Function

  Friend Shared Function Encode(ByVal text As String, ByVal encoding As Text.Encoding) As Byte()
    If encoding Is Nothing Then
      encoding = System.Text.Encoding.Default
    End If
    Return encoding.GetBytes(text)
  End Function
End Class
