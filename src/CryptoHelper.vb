''' <summary>
''' Wraps RSACryptoServiceProvider and HashAlgorithm for key generation, chunked RSA encryption and
''' decryption, hashing and PKCS#1 signing. Keys travel as XML strings from GenerateKeyPair. Each
''' call imports its key into a fresh provider, so no state is shared between calls. String
''' overloads convert text with UTF-8 or Base64, then either call or mirror the byte overloads. One
''' StringTable entry names the hash algorithm for HashData, SignData and VerifySignature alike, so
''' a hash made by HashData can go to SignData and be checked with VerifySignature.
''' </summary>
Friend Module CryptoHelper
#Region "生成新的RSA密钥"
    ''' <summary>
    ''' Returns both keys as XML through the ByRef parameters. The private string carries the full
    ''' key, including its private parameters, and is what RsaDecrypt and SignData import. The
    ''' public string is what RsaEncrypt and VerifySignature import.
    ''' </summary>
    Public Sub GenerateKeyPair(ByRef PrivateKeyString As String, ByRef PublicKeyString As String)
        ' A 2048-bit key gives 256-byte RSA blocks, so RsaEncrypt takes 245-byte plaintext chunks
        ' and RsaDecrypt takes 256-byte ciphertext chunks.
        Dim rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider(2048)
        PrivateKeyString = rsaProvider.ToXmlString(True)
        PublicKeyString = rsaProvider.ToXmlString(False)
    End Sub
#End Region
#Region "加密字符串 - 分段加密"
    ''' <summary>
    ''' Encrypts with PKCS#1 v1.5 padding (the False argument), splitting input too long for one RSA
    ''' operation into chunks and joining each chunk's ciphertext. Example with a 2048-bit key: 600
    ''' bytes become chunks of 245, 245 and 110 bytes, each producing 256 bytes, so 768 bytes come
    ''' back. Passing Nothing for datas throws NullReferenceException at the length check.
    ''' </summary>
    Public Function RsaEncrypt(ByVal publicKeyString As String, ByVal datas() As Byte) As Byte()
        Dim rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        rsaProvider.FromXmlString(publicKeyString)

        ' PKCS#1 v1.5 padding takes 11 bytes of each block, so this is the largest plaintext per
        ' call: 256 - 11 = 245 for a 2048-bit key. The value follows the imported key's size, not
        ' a fixed number.
        Dim bufferSize As Integer = (rsaProvider.KeySize \ 8) - 11
        '原始数据
        Dim buffer(bufferSize - 1) As Byte

        '如果不大于限定长度，加密一次即可。
        If datas.Length <= bufferSize Then
            ' The result is a single key-size block, which RsaDecrypt's single-call path expects.
            Return rsaProvider.Encrypt(datas, False)
        End If

        Dim MS As System.IO.MemoryStream = New System.IO.MemoryStream(datas)
        Using (MS)
            ' 加密后数据流
            Dim encryptedStream As New System.IO.MemoryStream
            Using (encryptedStream)
                While (True)
                    ' MemoryStream.Read fills the whole buffer until the last chunk, which may be
                    ' shorter, and returns 0 once the data is used up.
                    Dim length As Integer = MS.Read(buffer, 0, bufferSize)
                    If length <= 0 Then Exit While
                    ' An exactly sized copy matters for the last, short chunk: encrypting the
                    ' whole buffer would include bytes left over from the previous chunk.
                    Dim tempBuffer(length - 1) As Byte
                    Array.Copy(buffer, 0, tempBuffer, 0, length)
                    Dim encryptedData() As Byte = rsaProvider.Encrypt(tempBuffer, False)
                    encryptedStream.Write(encryptedData, 0, encryptedData.Length)
                End While
                ' The ciphertext is the chunks' blocks back to back, each KeySize/8 bytes, so its
                ' length is a multiple of the block size.
                Return encryptedStream.ToArray
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Text becomes UTF-8 bytes and the ciphertext becomes Base64 without line breaks; the string
    ''' RsaDecrypt undoes both steps.
    ''' </summary>
    Public Function RsaEncrypt(ByVal publicKeyString As String, ByVal datas As String) As String
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(datas)
        Return Convert.ToBase64String(RsaEncrypt(publicKeyString, bytes), Base64FormattingOptions.None)
    End Function
#End Region
#Region "解密 - 分段解密"
    ''' <summary>
    ''' Reverses RsaEncrypt by splitting the ciphertext into key-size blocks and decrypting each
    ''' with PKCS#1 v1.5 padding. The key must be the private half of the pair used to encrypt. The
    ''' input must be a whole number of blocks, as RsaEncrypt produces.
    ''' </summary>
    Public Function RsaDecrypt(ByVal privateKeyString As String, ByVal datas() As Byte) As Byte()
        Dim rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        rsaProvider.FromXmlString(privateKeyString)

        ' No padding is subtracted here: each ciphertext block is the full key size, for example
        ' 256 bytes for a 2048-bit key, matching what RsaEncrypt writes per chunk.
        Dim bufferSize As Integer = (rsaProvider.KeySize \ 8)
        Dim buffer(bufferSize - 1) As Byte
        '如果小于限定长度，解密一次即可。
        If datas.Length <= bufferSize Then
            ' This handles RsaEncrypt's single-call output; a 768-byte input instead goes through
            ' the loop as three 256-byte blocks.
            Return rsaProvider.Decrypt(datas, False)
        End If

        Dim MS As System.IO.MemoryStream = New System.IO.MemoryStream(datas)
        Using (MS)
            ' 解密后数据流
            Dim decryptedStream As New System.IO.MemoryStream
            Using (decryptedStream)
                Do While (True)
                    Dim length As Integer = MS.Read(buffer, 0, bufferSize)
                    If length <= 0 Then Exit Do
                    ' Sized to the bytes actually read, so each Decrypt call gets exactly one
                    ' block.
                    Dim tempBuffer(length - 1) As Byte
                    Array.Copy(buffer, 0, tempBuffer, 0, length)
                    Dim decryptedData() As Byte = rsaProvider.Decrypt(tempBuffer, False)
                    decryptedStream.Write(decryptedData, 0, decryptedData.Length)
                Loop
                Return decryptedStream.ToArray
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Expects the Base64 text from the string RsaEncrypt. Invalid Base64 throws FormatException
    ''' before any decryption, and the plaintext is read back as UTF-8.
    ''' </summary>
    Public Function RsaDecrypt(ByVal privateKeyString As String, ByVal datas As String) As String
        Dim bytes() As Byte = Convert.FromBase64String(datas)
        Dim resBytes() As Byte = RsaDecrypt(privateKeyString, bytes)
        Return System.Text.Encoding.UTF8.GetString(resBytes)
    End Function
#End Region
#Region "Hash"
    ''' <summary>
    ''' Hashes text after encoding it with the encoding named by a StringTable entry, not fixed
    ''' UTF-8, so equal hashes need the same encoding. Every HashData overload returns True whenever
    ''' it returns; failures surface as exceptions.
    ''' </summary>
    Public Function HashData(ByVal datas As String, ByRef hashBytes() As Byte) As Boolean
        ' A new algorithm instance is created on each call from the name in StringTable, the same
        ' entry SignData and VerifySignature use.
        Dim hashProvider As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.HashAlgorithm.Create(StringTable.GetString(1600731689))
        Dim dataToHash() As Byte = System.Text.Encoding.GetEncoding(StringTable.GetString(1600731699)).GetBytes(datas)
        hashBytes = hashProvider.ComputeHash(dataToHash)
        Return True
    End Function
    ''' <summary>
    ''' Same as the byte-output overload but returns the hash as Base64, the form the string
    ''' SignData overloads decode.
    ''' </summary>
    Public Function HashData(ByVal datas As String, ByRef hashString As String) As Boolean
        Dim hashProvider As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.HashAlgorithm.Create(StringTable.GetString(1600731689))
        Dim dataToHash() As Byte = System.Text.Encoding.GetEncoding(StringTable.GetString(1600731699)).GetBytes(datas)
        Dim hashBytes() As Byte = hashProvider.ComputeHash(dataToHash)
        hashString = Convert.ToBase64String(hashBytes)
        Return True
    End Function
    ''' <summary>
    ''' Hashes from the stream's current position to its end, then closes the stream, so the caller
    ''' can't read it afterward.
    ''' </summary>
    Public Function HashData(ByVal fileStream As System.IO.FileStream, ByRef hashBytes() As Byte) As Boolean
        Dim hashProvider As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.HashAlgorithm.Create(StringTable.GetString(1600731689))
        hashBytes = hashProvider.ComputeHash(fileStream)
        fileStream.Close()
        Return True
    End Function
    ''' <summary>
    ''' Base64 form of the stream hash; the stream is closed before the encoding step.
    ''' </summary>
    Public Function HashData(ByVal fileStream As System.IO.FileStream, ByRef hashString As String) As Boolean
        Dim hashProvider As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.HashAlgorithm.Create(StringTable.GetString(1600731689))
        Dim hashBytes() As Byte = hashProvider.ComputeHash(fileStream)
        fileStream.Close()
        hashString = Convert.ToBase64String(hashBytes)
        Return True
    End Function
    ''' <summary>
    ''' Hashes raw bytes directly, with no text-encoding step.
    ''' </summary>
    Public Function HashData(ByVal datas() As Byte, ByRef hashBytes() As Byte) As Boolean
        Dim hashProvider As System.Security.Cryptography.HashAlgorithm = System.Security.Cryptography.HashAlgorithm.Create(StringTable.GetString(1600731689))
        hashBytes = hashProvider.ComputeHash(datas)
        Return True
    End Function
#End Region
#Region "（非对称加密算法的数字签名）"
    ''' <summary>
    ''' CreateSignature signs a hash value, not raw data, so datas must already be a hash from the
    ''' algorithm set below, such as HashData's output. The signature is KeySize/8 bytes long.
    ''' </summary>
    Public Function SignData(ByVal privateKeyString As String, ByVal datas() As Byte, ByRef signedBytes() As Byte) As Boolean
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(privateKeyString)
        Dim rsaFormatter As New System.Security.Cryptography.RSAPKCS1SignatureFormatter(RSAProvider)
        ' Must name the algorithm that produced the hash; it is read from the StringTable entry
        ' HashData uses, which keeps the two in step.
        rsaFormatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        signedBytes = rsaFormatter.CreateSignature(datas)
        Return True
    End Function
    ''' <summary>
    ''' Returns the signature as Base64, for the VerifySignature overloads that take signedString.
    ''' </summary>
    Public Function SignData(ByVal privateKeyString As String, ByVal datas() As Byte, ByRef signedString As String) As Boolean
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(privateKeyString)
        Dim rsaFormatter As New System.Security.Cryptography.RSAPKCS1SignatureFormatter(RSAProvider)
        rsaFormatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        Dim signedBytes() As Byte = rsaFormatter.CreateSignature(datas)
        signedString = Convert.ToBase64String(signedBytes)
        Return True
    End Function
    ''' <summary>
    ''' Here datas is Base64 text of the hash, such as HashData's string output, and is decoded
    ''' before signing; non-Base64 input throws FormatException.
    ''' </summary>
    Public Function SignData(ByVal privateKeyString As String, ByVal datas As String, ByRef signedBytes() As Byte) As Boolean
        Dim dataBytes() As Byte = Convert.FromBase64String(datas)
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(privateKeyString)
        Dim rsaFormatter As New System.Security.Cryptography.RSAPKCS1SignatureFormatter(RSAProvider)
        rsaFormatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        signedBytes = rsaFormatter.CreateSignature(dataBytes)
        Return True
    End Function
    ''' <summary>
    ''' Base64 in and Base64 out: links HashData's string result to VerifySignature's all-string
    ''' overload.
    ''' </summary>
    Public Function SignData(ByVal privateKeyString As String, ByVal datas As String, ByRef signedString As String) As Boolean
        Dim dataBytes() As Byte = Convert.FromBase64String(datas)
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(privateKeyString)
        Dim formatter As New System.Security.Cryptography.RSAPKCS1SignatureFormatter(RSAProvider)
        formatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        Dim signBytes() As Byte = formatter.CreateSignature(dataBytes)
        signedString = Convert.ToBase64String(signBytes)
        Return True
    End Function
#End Region
#Region "验证非对称加密算法（数字签名）"
    ''' <summary>
    ''' The deformatter takes the hash first and the signature second, so signedBytes fills the hash
    ''' slot and datas fills the signature slot; callers must order their arguments to match.
    ''' Returns False when the pair does not verify against the public key.
    ''' </summary>
    Public Function VerifySignature(ByVal publicKeyString As String, ByVal signedBytes() As Byte, ByVal datas() As Byte) As Boolean
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(publicKeyString)
        Dim rsaDeformatter As New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(RSAProvider)
        ' Must match the algorithm SignData used, so both read the same StringTable entry.
        rsaDeformatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        If rsaDeformatter.VerifySignature(signedBytes, datas) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Decodes signedString from Base64, then verifies exactly as the all-byte overload does, with
    ''' the same argument order.
    ''' </summary>
    Public Function VerifySignature(ByVal publicKeyString As String, ByVal signedString As String, ByVal datas() As Byte) As Boolean
        Dim signedBytes() As Byte = Convert.FromBase64String(signedString)
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(publicKeyString)
        Dim RSADeformatter As New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(RSAProvider)
        RSADeformatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        If RSADeformatter.VerifySignature(signedBytes, datas) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' datas is Base64 text, decoded after the key is imported; a FormatException from decoding
    ''' ends the call instead of returning False.
    ''' </summary>
    Public Function VerifySignature(ByVal publicKeyString As String, ByVal signedBytes() As Byte, ByVal datas As String) As Boolean
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(publicKeyString)
        Dim rsaDeformatter As New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(RSAProvider)
        rsaDeformatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        Dim dataBytes() As Byte = Convert.FromBase64String(datas)
        If rsaDeformatter.VerifySignature(signedBytes, dataBytes) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Both strings are Base64 and are decoded, then checked as in the byte overload.
    ''' </summary>
    Public Function VerifySignature(ByVal publicKeyString As String, ByVal signedString As String, ByVal datas As String) As Boolean
        Dim signedBytes() As Byte = Convert.FromBase64String(signedString)
        Dim RSAProvider As New System.Security.Cryptography.RSACryptoServiceProvider
        RSAProvider.FromXmlString(publicKeyString)
        Dim rsaDeformatter As New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(RSAProvider)
        rsaDeformatter.SetHashAlgorithm(StringTable.GetString(1600731689))
        Dim dataBytes() As Byte = Convert.FromBase64String(datas)
        If rsaDeformatter.VerifySignature(signedBytes, dataBytes) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Module
