''' <summary>
''' Computes a 32-bit FNV-1a hash: starting from the offset basis, each UTF-16 code unit is XORed
''' in, then multiplied by the FNV prime keeping the low 32 bits. Nothing hashes to 0.
''' </summary>
Friend NotInheritable Class HashHelper
    ''' <summary>
    ''' 使用FNV哈希算法来计算字符串的哈希值
    ''' </summary>
    ''' <param name="str">要计算哈希值的字符串</param>
    ''' <returns>哈希值</returns>
    Friend Shared Function ComputeFnvHash(ByVal str As String) As UInteger
        Dim prime = 16777619UL
        Dim hash As UInteger

        If str IsNot Nothing Then
            hash = 2166136261UI ' offset
            For i = 0 To str.Length - 1

                ' 将每一个字符逐个累加进行哈希操作
                hash = CUInt((CULng(AscW(str.Chars(i)) Xor hash) * prime) And &HFFFFFFFFUL)
            Next
        End If


        Return hash
    End Function
End Class
