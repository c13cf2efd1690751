''' <summary>
''' Turns an object into UTF-8 JSON bytes XORed with 0x41, and back again; because XORing twice with
''' the same key restores each byte, FromXorJsonBytes can read the output of ToXorJsonBytes and
''' deserialize it to T.
''' </summary>
Friend Module XorJsonSerializer
    Private Function Mask(buffer As Byte()) As Byte()
        Return XorBytes(buffer)
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Public Function ToXorJsonBytes(data As Object) As Byte()
        Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(data)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(json)
        Dim key As Integer = &H41

        For index As Integer = 0 To bytes.Length - 1
            ' For example, '{' (0x7B) becomes 0x3A; GetBytes returns a new array, so no caller
            ' data changes here.
            bytes(index) = CByte(bytes(index) Xor key)
        Next

        Return bytes
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Public Function XorBytes(data As Byte()) As Byte()
        Dim key As Integer = &H41

        ' Each byte is changed in place and the same array is returned, so FromXorJsonBytes also
        ' alters the caller's buffer.
        For index As Integer = 0 To data.Length - 1
            Dim c As Integer = data(index)
            data(index) = CByte(c Xor key)
        Next

        Return data
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Public Function FromXorJsonBytes(Of T)(buffer As Byte()) As T
        ' The buffer goes through Mask, and its result is read as UTF-8 JSON.
        Dim content = Mask(buffer)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(System.Text.Encoding.UTF8.GetString(content))
    End Function

End Module
