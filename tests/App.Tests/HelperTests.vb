Imports System.Security.Cryptography

Public Class HelperTests
    <Fact>
    Public Sub GeneratedKeyPairIsAtLeast2048BitsAndRoundTrips()
        Dim privateKey As String = Nothing, publicKey As String = Nothing
        CryptoHelper.GenerateKeyPair(privateKey, publicKey)
        Dim rsa As New RSACryptoServiceProvider()
        ' The public key comes as XML; loading it gives the key size to check.
        rsa.FromXmlString(publicKey)
        Assert.True(rsa.KeySize >= 2048)
        ' Encrypting with the public half and decrypting with the private half must give back the
        ' text.
        Assert.Equal("plot", CryptoHelper.RsaDecrypt(privateKey, CryptoHelper.RsaEncrypt(publicKey, "plot")))
    End Sub

    <Fact>
    Public Sub SecureByteStringCloneKeepsTheBytes()
        Dim buffer As New SecureByteString()
        ' Writing at offsets 0 and 1 grows the buffer to two bytes, and the clone must report that
        ' length and byte 255.
        buffer.WriteByteAt(0, 7)
        buffer.WriteByteAt(1, 255)
        Dim copy As IByteBuffer = buffer.Clone()
        Dim value As Byte
        copy.ReadByteAt(1, value)
        Assert.Equal(2, copy.GetLength())
        Assert.Equal(255, CInt(value))
    End Sub
End Class
