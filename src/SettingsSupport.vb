Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports ICSharpCode.SharpZipLib.GZip
Imports Newtonsoft.Json

''' <summary>
''' Where the plot output goes: beside each drawing (IsLastSaveDir) or into LastSaveDir.
''' </summary>
Friend NotInheritable Class SaveSettings
    <JsonProperty("a")>
    Public Property IsLastSaveDir As Boolean = True
    <JsonProperty("b")>
    Public Property LastSaveDir As String = String.Empty
End Class

''' <summary>
''' Byte helpers of the settings file: a saved file is CompressBytes(DESEncrypt(JSON)).
''' </summary>
Friend Module HexConverter
    ''' <summary>
    ''' GZip (SharpZipLib); DecompressBytes throws on anything CompressBytes did not write.
    ''' </summary>
    Public Function CompressBytes(ByVal data As Byte()) As Byte()
        Using output As New MemoryStream()
            Using zip As New GZipOutputStream(output)
                zip.Write(data, 0, data.Length)
            End Using
            Return output.ToArray()
        End Using
    End Function

    Public Function DecompressBytes(ByVal data As Byte()) As Byte()
        Using input As New GZipInputStream(New MemoryStream(data)), output As New MemoryStream()
            input.CopyTo(output)
            Return output.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The bytes as hexadecimal pairs joined by "-".
    ''' </summary>
    Public Function ToHex(ByVal data As Byte()) As String
        Return BitConverter.ToString(data)
    End Function
End Module

''' <summary>
''' DES in CBC mode with PKCS7 padding; key and iv are the first 8 bytes of the UTF-8 text, padded
''' with zeros.
''' </summary>
Friend Module Encryptor
    Public Function DESEncrypt(ByVal data As Byte(), ByVal key As String, ByVal iv As String) As Byte()
        Using des As New DESCryptoServiceProvider(), transform = des.CreateEncryptor(ToKeyBytes(key), ToKeyBytes(iv))
            Return transform.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    Public Function DESDecrypt(ByVal data As Byte(), ByVal key As String, ByVal iv As String) As Byte()
        Using des As New DESCryptoServiceProvider(), transform = des.CreateDecryptor(ToKeyBytes(key), ToKeyBytes(iv))
            Return transform.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    Private Function ToKeyBytes(ByVal text As String) As Byte()
        Dim bytes(7) As Byte
        Dim source = Encoding.UTF8.GetBytes(text)
        Array.Copy(source, bytes, Math.Min(source.Length, bytes.Length))
        Return bytes
    End Function
End Module
