' File-system helpers for a few jobs: creating directories, choosing a file or directory name that
' is not yet taken, deleting and copying whole directory trees, testing whether a file can be
' opened, and replacing characters that are not allowed in names. The methods share no state. The
' tree delete and tree copy call themselves once for each subdirectory.
Imports System.IO

Friend Module FileUtilities
    ''' <summary>
    ''' 新建目录
    ''' </summary>
    ''' <param name="pPath"></param>
    ''' <param name="pIsFull">如果是true，则表示整个路径创建成目录，如果是false，表示只创建到pPath的目录级别</param>
    '''<remarks></remarks>
    Public Sub EnsureDirectoryExists(ByVal pPath As String, ByVal pIsFull As Boolean)
        ' A null or empty path does nothing, so callers need not guard.
        If String.IsNullOrEmpty(pPath) Then Return
        Dim sPath As String = pPath
        If Not pIsFull Then
            ' With pIsFull False, pPath is treated as a file path and only its parent is created.
            ' For example, "C:\a\b\f.txt" creates "C:\a\b".
            sPath = Path.GetDirectoryName(pPath)
        End If
        If Not Directory.Exists(sPath) Then
            Directory.CreateDirectory(sPath)
        End If
    End Sub

    ''' <summary>
    ''' 获取文件命名
    ''' </summary>
    ''' <param name="basePath"></param>
    ''' <param name="suffix"></param>
    ''' <returns></returns>
    Public Function GetAvailableFileName(ByVal basePath As String, ByVal suffix As String) As String
        ' The suffix is stripped without regard to case. For example, "Report.PDF" with ".pdf"
        ' becomes "Report", and the suffix is then re-added in the casing the caller passed.
        If basePath.ToLower().EndsWith(suffix.ToLower()) Then
            basePath = basePath.Substring(0, basePath.Length() - suffix.Length)
        End If
        If Not File.Exists(basePath + suffix) Then Return basePath + suffix
        ' Tries counters 1 through 1024, joined to the base by a separator string, and returns the
        ' first name not on disk. For example, if "out.txt" exists, the next try is "out", the
        ' separator, "1", then ".txt".
        For i = 1 To 1024
            Dim candidate As String = String.Concat(basePath, StringTable.GetString(1600732372), i, suffix)
            If Not File.Exists(candidate) Then Return candidate
        Next
        ' After all 1024 counters are taken, a GUID formatted with a table format string is used,
        ' and this name is not checked against the disk.
        Return basePath + StringTable.GetString(1600732372) + Guid.NewGuid().ToString(StringTable.GetString(1600724881)) + suffix
    End Function

    Public Function GetAvailableDirectoryName(ByVal basePath As String) As String
        If Not Directory.Exists(basePath) Then Return basePath
        For i = 1 To 1024
            Dim candidate = basePath & StringTable.GetString(1600732372) & i
            If Not Directory.Exists(candidate) Then Return candidate
        Next
        Return basePath + StringTable.GetString(1600732372) + Guid.NewGuid().ToString(StringTable.GetString(1600724881))
    End Function

    ''' <summary>
    ''' 清空目录
    ''' </summary>
    ''' <param name="pSourcePath"></param>
    Public Sub DeleteDirectoryTree(ByVal pSourcePath As String)
        Dim entry As String = ""
        Dim attributesText As String
        ' GetFileSystemEntries lists both files and subdirectories. File.Exists is True only for
        ' files, so the Else branch recurses into directories.
        For Each entry In System.IO.Directory.GetFileSystemEntries(pSourcePath)
            If File.Exists(entry) Then
                Dim entryInfo As New FileInfo(entry)
                attributesText = entryInfo.Attributes.ToString

                ' The attribute flags are tested through their string form. When that text
                ' contains the table string, the attributes are reset to Normal before
                ' File.Delete.
                If attributesText.IndexOf(StringTable.GetString(1600732113)) <> -1 Then
                    entryInfo.Attributes = FileAttributes.Normal
                End If
                File.Delete(entry)
            Else
                DeleteDirectoryTree(entry)
            End If
        Next
        ' The directory is removed only after its contents, because the non-recursive
        ' Directory.Delete requires an empty directory.
        Directory.Delete(pSourcePath)
    End Sub

    ''' <summary>
    ''' 拷贝目录到指定的目录
    ''' </summary>
    ''' <param name="pSource">源目录</param>
    ''' <param name="pTarget">目标目录</param>
    Public Sub CopyDirectoryTree(ByVal pSource As String, ByVal pTarget As String)
        Dim sourceInfo As New DirectoryInfo(pSource)
        ' Subdirectories are created in the target before the recursion. Files go straight into
        ' pTarget, which must therefore already exist.
        For Each item As FileSystemInfo In sourceInfo.GetFileSystemInfos()
            If TypeOf item Is DirectoryInfo Then
                If Not Directory.Exists(pTarget & StringTable.GetString(1600731966) & item.Name) Then
                    Directory.CreateDirectory(pTarget & StringTable.GetString(1600731966) & item.Name)
                End If
                CopyDirectoryTree(item.FullName, pTarget & StringTable.GetString(1600731966) & item.Name)
            Else
                File.Copy(item.FullName, pTarget & StringTable.GetString(1600731966) & item.Name, True) '覆盖模式
            End If
        Next
    End Sub

    ''' <summary>
    ''' 如果占用则自动拷贝到缓存目录返回新文件的路径
    ''' </summary>
    ''' <param name="sourceFileName"></param>
    ''' <param name="pNewPathName"></param>
    ''' <returns></returns>
    Public Function TryCopyFile(ByVal sourceFileName As String, <System.Runtime.InteropServices.Out()> ByRef pNewPathName As String) As Boolean
        ' The probe opens the file with FileMode.Open. Any exception, whether the file is missing,
        ' locked or denied, leaves result True. pNewPathName is always set to a GUID name in the
        ' temp folder, even when no copy is made.
        Dim tempPath = System.IO.Path.GetTempPath
        pNewPathName = System.IO.Path.Combine(tempPath, Guid.NewGuid.ToString(StringTable.GetString(1600724881)))
        Dim result As Boolean = True
        Try
            Using stream = New FileStream(sourceFileName, FileMode.Open)
                result = False
            End Using
        Catch
        End Try
        ' The copy happens only when the probe failed. The temp name has no extension, and
        ' File.Copy throws if the source itself is missing.
        If result Then
            File.Copy(sourceFileName, pNewPathName)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Uses the same probe as TryCopyFile but without the copy. True means the open attempt threw.
    ''' </summary>
    Public Function CannotOpenFile(ByVal sourceFileName As String) As Boolean
        Dim result As Boolean = True
        Try
            Using stream = New FileStream(sourceFileName, FileMode.Open)
                result = False
            End Using
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' 名字的非法字符替换为特定字符
    ''' </summary>
    ''' <param name="pName"></param>
    ''' <param name="pReplaceChar">替换为的特定字符</param>
    '''<remarks></remarks>
    Public Function SanitizeFileName(ByVal pName As String, ByVal pReplaceChar As String) As String
        ' The invalid file-name and path characters are joined, so some characters appear twice;
        ' the second Replace finds nothing. pReplaceChar may be empty or longer than one
        ' character.
        Dim invalidChars As String = New String(Path.GetInvalidFileNameChars) & New String(Path.GetInvalidPathChars)
        For i As Int32 = 0 To invalidChars.Length - 1
            Dim c As Char = invalidChars(i)
            pName = pName.Replace(c.ToString(), pReplaceChar)
        Next
        Return pName
    End Function


End Module
