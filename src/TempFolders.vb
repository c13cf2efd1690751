' Provides a hidden folder under the application's startup directory for temporary files, random
' file paths inside it, and deletion of its files. Every method goes through GetHiddenFolder,
' which creates the folder and marks it hidden the first time it is missing.
Imports System.IO

Friend NotInheritable Class TempFolders
    ''' <summary>
    ''' 获取一个临时文件路径
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateUniquePath() As String
        ' Only builds a path; no file is created. The "N" format gives 32 hex digits without
        ' hyphens.
        Return System.IO.Path.Combine(GetHiddenFolder(), Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' 获取存放临时文件的隐藏文件夹，不存在时创建
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetHiddenFolder() As String
        Dim folder = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "###-303B72AD4D09")
        If Not Directory.Exists(folder) Then
            FileUtilities.EnsureDirectoryExists(folder, True)

            Dim info As New IO.DirectoryInfo(folder)
            ' The Hidden attribute is set only when the folder was just created. A folder that
            ' already exists keeps its current attributes.
            info.Attributes = info.Attributes Or FileAttributes.Hidden
        End If
        Return folder
    End Function

    ''' <summary>
    ''' 删除临时文件夹中的所有文件
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub DeleteTempFiles()
        ' Covers only files directly in the folder; subfolders and their contents are left alone.
        ' Any file whose deletion throws is skipped silently.
        For Each file In Directory.GetFiles(GetHiddenFolder())
            Try
                System.IO.File.Delete(file)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class
