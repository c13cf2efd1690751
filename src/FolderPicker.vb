' Lets the user pick a folder and keeps the chosen path for the caller to read afterwards. Callers
' set the root path, fallback path and prompt first, then call ShowPicker. ShowPicker uses the
' shell's COM folder dialog on Windows major version 6 and later, and otherwise a save-file dialog
' made to act as a folder picker. Only a confirmed choice updates the selected path, so a cancel
' leaves the previous value in place.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend NotInheritable Class FolderPicker
    Implements IDisposable

    ''' <summary>
    ''' Used as the COM dialog's default folder and as the legacy dialog's initial directory.
    ''' </summary>
    Private _rootPath As String
    ''' <summary>
    ''' Forced as the starting folder of the COM dialog; the legacy dialog ignores it.
    ''' </summary>
    Private _fallbackPath As String
    Private _selectedPath As String
    Private _prompt As String

    Public Function GetRootPath() As String
        Return _rootPath
    End Function

    Public Sub SetRootPath(rootPath As String)
        _rootPath = rootPath
    End Sub

    Public Function GetFallbackPath() As String
        Return _fallbackPath
    End Function

    Public Sub SetFallbackPath(fallbackPath As String)
        _fallbackPath = fallbackPath
    End Sub

    Public Function GetSelectedPath() As String
        Return _selectedPath
    End Function

    Private Sub SetSelectedPath(selectedPath As String)
        _selectedPath = selectedPath
    End Sub

    Public Sub SetPrompt(prompt As String)
        _prompt = prompt
    End Sub

    Public Function GetPrompt() As String
        Return _prompt
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

    Public Function ShowPicker(owner As IWin32Window) As DialogResult
        If Environment.OSVersion.Version.Major >= 6 Then
            Return ShowVistaDialog(owner)
        End If
        Return ShowLegacyDialog(owner)
    End Function

    Private Function ShowVistaDialog(owner As IWin32Window) As DialogResult
        Dim dialog As NativeMethods.IFileOpenDialog = CType(New NativeMethods.FileOpenDialog(), NativeMethods.IFileOpenDialog)

        ' The prompt becomes the title only in the COM dialog, while the legacy dialog always
        ' shows a fixed title.
        If Not String.IsNullOrEmpty(Me.GetPrompt()) Then
            dialog.SetTitle(Me.GetPrompt())
        End If

        Dim options As UInteger
        ' The existing options are read first and OR'd in, so the dialog's default flags are kept.
        dialog.GetOptions(options)

        ' FOS_PICKFOLDERS, FOS_FORCEFILESYSTEM, FOS_NOVALIDATE, FOS_NOTESTFILECREATE, FOS_DONTADDTORECENT
        options = options Or &H2010160UI

        dialog.SetOptions(options)

        Dim ppszName As IntPtr

        If Me.GetRootPath() IsNot Nothing Then
            Dim riid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
            Dim defaultItem As NativeMethods.IShellItem = Nothing

            ' A path that cannot be parsed into a shell item gives a non-zero result and is
            ' skipped without error, leaving the dialog's own default.
            If NativeMethods.SHCreateItemFromParsingName(Me.GetRootPath(), IntPtr.Zero, riid, defaultItem) = 0 Then
                dialog.SetDefaultFolder(defaultItem)
            End If
        End If

        If Me.GetFallbackPath() IsNot Nothing Then
            Dim riid = New Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE")
            Dim folderItem As NativeMethods.IShellItem = Nothing

            ' SetFolder overrides any folder the dialog would otherwise reopen, while
            ' SetDefaultFolder applies only when there is none, so the fallback wins when both
            ' paths parse.
            If NativeMethods.SHCreateItemFromParsingName(Me.GetFallbackPath(), IntPtr.Zero, riid, folderItem) = 0 Then
                dialog.SetFolder(folderItem)
            End If
        End If

        Dim resultItem As NativeMethods.IShellItem = Nothing

        ' SIGDN_DESKTOPABSOLUTEPARSING
        If dialog.Show(owner.Handle) = 0 AndAlso
           dialog.GetResult(resultItem) = 0 AndAlso
           resultItem.GetDisplayName(&H80058000UI, ppszName) = 0 AndAlso
           ppszName <> IntPtr.Zero Then
            ' Reached only when every call in the chain returned zero, since a cancel or any
            ' failure short-circuits to Cancel; the COM-allocated name is freed even if the
            ' conversion throws.
            Try
                Me.SetSelectedPath(Marshal.PtrToStringAuto(ppszName))
            Finally
                Marshal.FreeCoTaskMem(ppszName)
            End Try

            Return DialogResult.OK
        End If

        Return DialogResult.Cancel
    End Function

    Private Function ShowLegacyDialog(owner As IWin32Window) As DialogResult
        Using saveFileDialog As SaveFileDialog = New SaveFileDialog()
            saveFileDialog.CheckFileExists = False
            saveFileDialog.CheckPathExists = True
            saveFileDialog.CreatePrompt = False
            ' An extension that no real file has keeps ordinary files out of the list, so the user
            ' mostly sees folders.
            saveFileDialog.Filter = "|*." & Guid.Empty.ToString()
            ' The placeholder name lets the user confirm without typing, and only its directory is
            ' kept.
            saveFileDialog.FileName = "FolderSelection."
            If Me.GetRootPath() IsNot Nothing Then saveFileDialog.InitialDirectory = Me.GetRootPath()
            saveFileDialog.OverwritePrompt = False
            saveFileDialog.Title = "Select a folder"
            saveFileDialog.ValidateNames = False
            If saveFileDialog.ShowDialog(owner) = DialogResult.OK Then
                ' Example: confirming inside C:\Data yields C:\Data\FolderSelection., and
                ' GetDirectoryName returns C:\Data.
                Me.SetSelectedPath(Path.GetDirectoryName(saveFileDialog.FileName))
                Return DialogResult.OK
            End If
        End Using

        Return DialogResult.Cancel
    End Function

End Class
