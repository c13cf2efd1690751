' Computes MD5 digests as hex strings, either of a file's contents or of a string's UTF-8 bytes.
' If the file cannot be opened for shared reading, it is copied to a uniquely named temp file,
' hashed from there, and the copy is deleted. If even the copy fails, an empty string is returned.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' md5 散列工具
''' </summary>
Friend NotInheritable Class FileHasher

    Public Shared Function ComputeFileHash(fileName As String) As String
        Dim stream As FileStream
        Try
            stream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch
            ' 如果文件不能访问，假定它是空的并继续
            stream = Nothing
        End Try


        ' 重新创建文件的备份到临时目录
        Dim localTmpPath As String = Path.GetTempPath()
        ' 创建一个临时文件名而不使用顶级目录里Path.GetTempFileName()方法 
        ' 避免了任何潜在的访问被拒（Path.GetTempFileName()做的工作是实际上创建文件也）

        Dim tmpGuid = Guid.NewGuid()
        ' A fresh GUID gives a temp name that will not clash with other calls.
        Dim tmpFileName As String = Path.Combine(localTmpPath, tmpGuid.ToString(StringTable.GetString(1600724881)))
        Dim copiedTmpFile As Boolean = False

        If stream Is Nothing Then
            Try
                File.Copy(fileName, tmpFileName, True)
            Catch ex As Exception
                Return String.Empty
            End Try

            copiedTmpFile = True
            ' This open is outside any Try, so a failure here is thrown to the caller.
            stream = New FileStream(tmpFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        End If

        ' 计算文件的散列值及返回
        Dim md5Provider = New MD5CryptoServiceProvider()
        Dim result As Byte()
        Try
            result = md5Provider.ComputeHash(stream)
        Finally
            ' Runs even if hashing throws, so the stream is closed and the temp copy removed
            ' either way.
            stream.Close()

            ' 删除文件的本地副本，如果我们不再需要它了
            If copiedTmpFile Then
                File.Delete(tmpFileName)
            End If
        End Try

        Return HexConverter.ToHex(result).Replace(StringTable.GetString(1600719649), String.Empty)
    End Function

    Public Shared Function ComputeTextHash(text As String) As String
        Dim md As MD5 = MD5.Create()
        Return HexConverter.ToHex(md.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace(StringTable.GetString(1600719649), String.Empty)
    End Function
End Class
