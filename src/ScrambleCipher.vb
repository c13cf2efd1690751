Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' 加密/解密
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ScrambleCipher
    ''' <summary>
    ''' Chunk size for ScrambleChunked; each 2048-byte chunk is scrambled with a fresh keystream.
    ''' </summary>
    Private ReadOnly bufferLength As Integer = 2048  '分段处理时，处理2k

#Region "--修改原始字符组"
    ''' <summary>
    ''' XORs pData in place with a keystream derived only from bKey and the byte position, so
    ''' calling it again with the same key restores the data. bKey must hold at least one byte; an
    ''' empty key throws IndexOutOfRangeException at bKey(0).
    ''' </summary>
    Public Sub Scramble(ByRef pData As Byte(), ByVal bKey As Byte())
        '--初始化变量
        Dim S(255) As Byte

        Dim i As Byte
        Dim j As Integer
        Dim k As Integer
        Dim t As Byte
        For k = 0 To 255
            S(k) = k
        Next
        j = 0 '--初始化Ｓ和T结束
        i = 0 '--再循环中+1
        For k = 0 To 255 '--依次填满Ｓ
            ' Mod 256 widens the Byte sum to Integer, so adding three values up to 255 cannot
            ' overflow Byte before the final reduction; j cycles through the key.
            i = ((bKey(j) Mod 256 + S(k) + i) Mod 256)
            S(k) = (S(k) Xor S(i))
            S(i) = (S(k) Xor S(i))
            S(k) = (S(k) Xor S(i))
            j = (j + 1) Mod bKey.Length
        Next
        j = 0
        Dim m As Integer = 0 '--下标变量
        ' The keystream restarts here on every call, which is why chunked and whole-array results
        ' differ.
        For k = pData.GetLowerBound(0) To pData.GetUpperBound(0)
            m = ((m + 1) Mod 256)
            j = ((S(m) Mod 256 + j) Mod 256)
            S(m) = (S(m) Xor S(j))
            S(j) = (S(m) Xor S(j))
            S(m) = (S(m) Xor S(j))
            t = ((S(m) Mod 256 + S(j)) Mod 256)
            pData(k) = (pData(k) Xor S(t)) '对得到的Ｋ逐个异或数据
        Next
    End Sub

#End Region

#Region "对传入的字节数组按照每页2048个字节来分页加密"
    ''' <summary>
    ''' 分页加密字节数组
    ''' </summary>
    ''' <param name="pData">待加密的字节数组</param>
    ''' <param name="bKey">密钥，字节数组</param>
    ''' <remarks></remarks>
    Public Sub ScrambleChunked(ByRef pData As Byte(), ByVal bKey As Byte())
        Dim intPage As Integer
        ' Index of the last chunk. For 5000 bytes, 4999 \ 2048 = 2, giving chunks 0-2047,
        ' 2048-4095 and 4096-4999 (904 bytes). An empty array gives 0 and one empty chunk.
        intPage = (pData.Length - 1) \ bufferLength
        Dim i As Integer
        For i = 0 To intPage
            Dim startIndex As Integer = i * bufferLength
            Dim endIndex As Integer = startIndex + bufferLength
            If endIndex > pData.Length Then endIndex = pData.Length
            Dim count As Integer = endIndex - startIndex
            Dim chunk(count - 1) As Byte
            Array.Copy(pData, startIndex, chunk, 0, count)
            ' Each chunk starts a new keystream, so data must be restored with ScrambleChunked and
            ' the same key, not with Scramble.
            Scramble(chunk, bKey)
            Array.Copy(chunk, 0, pData, startIndex, count)
        Next
    End Sub
    ''' <summary>
    ''' 分页加密字节数组
    ''' </summary>
    ''' <param name="pData">待加密的字节数组</param>
    ''' <param name="strKey">密钥字符串</param>
    ''' <remarks></remarks>
    Public Sub ScrambleChunked(ByRef pData As Byte(), ByVal strKey As String)
        ' The key text becomes UTF-8 bytes, so the same string must be used to reverse the
        ' operation.
        Dim bKey() As Byte = Encoding.UTF8.GetBytes(strKey)
        ScrambleChunked(pData, bKey)
    End Sub

#End Region

#Region "解密字节数组"
    ''' <summary>
    ''' Works on a copy, so the caller's array is left unchanged; because the operation is its own
    ''' inverse, it also decrypts.
    ''' </summary>
    Public Function ScrambleCopy(ByVal pData As Byte(), ByVal bKey As Byte()) As Byte()
        Dim eData(pData.Length - 1) As Byte
        Buffer.BlockCopy(pData, 0, eData, 0, pData.Length)
        Scramble(eData, bKey)
        Return eData
    End Function
    Public Function ScrambleCopyChecked(ByVal pData As Byte(), ByVal bKey As Byte()) As Byte()
        Return ScrambleCopy(pData, bKey)
    End Function

#End Region

End Class
