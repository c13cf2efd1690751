Imports System.Runtime.InteropServices

''' <summary>
''' The shell's folder dialog (Windows Vista and later) as FolderPicker declares against it. The
''' interface slots follow the COM vtable order; slots FolderPicker does not call keep their place
''' with an empty signature.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' PreserveSig hands back the HRESULT instead of throwing, so item is usable only when the
    ''' result is 0, and riid must be the interface id of IShellItem.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode, PreserveSig:=True)>
    Public Shared Function SHCreateItemFromParsingName(path As String, bindContext As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef item As IShellItem) As Integer
    End Function

    <ComImport(), Guid("DC1C5A9C-E88A-4dde-A5A1-60F82A20AEF7")>
    Public Class FileOpenDialog
    End Class

    ''' <summary>
    ''' The parameterless Subs only hold their vtable places; their real signatures differ, so they
    ''' must not be called.
    ''' </summary>
    <ComImport(), Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IShellItem
        Sub BindToHandler()
        Sub GetParent()
        ''' <summary>
        ''' The returned name is a COM-allocated string, which the caller frees with
        ''' Marshal.FreeCoTaskMem after reading it.
        ''' </summary>
        <PreserveSig()> Function GetDisplayName(sigdnName As UInteger, ByRef ppszName As IntPtr) As Integer
        Sub GetAttributes()
        Sub Compare()
    End Interface

    <ComImport(), Guid("d57c7288-d4ad-4768-be02-9d969532d960"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IFileOpenDialog
        ''' <summary>
        ''' COM interop interfaces do not inherit vtables, so Show, the inherited modal-window
        ''' method, is declared first; a cancelled dialog returns a nonzero HRESULT.
        ''' </summary>
        <PreserveSig()> Function Show(parent As IntPtr) As Integer
        Sub SetFileTypes()
        Sub SetFileTypeIndex()
        Sub GetFileTypeIndex()
        Sub Advise()
        Sub Unadvise()
        ''' <summary>
        ''' Calling GetOptions first lets a caller add flag bits without dropping the dialog's
        ''' default options.
        ''' </summary>
        <PreserveSig()> Function SetOptions(options As UInteger) As Integer
        <PreserveSig()> Function GetOptions(ByRef options As UInteger) As Integer
        <PreserveSig()> Function SetDefaultFolder(item As IShellItem) As Integer
        <PreserveSig()> Function SetFolder(item As IShellItem) As Integer
        Sub GetFolder()
        Sub GetCurrentSelection()
        Sub SetFileName()
        Sub GetFileName()
        <PreserveSig()> Function SetTitle(<MarshalAs(UnmanagedType.LPWStr)> title As String) As Integer
        Sub SetOkButtonLabel()
        Sub SetFileNameLabel()
        ''' <summary>
        ''' This holds the chosen item only after Show has returned 0.
        ''' </summary>
        <PreserveSig()> Function GetResult(ByRef item As IShellItem) As Integer
        Sub AddPlace()
        Sub SetDefaultExtension()
        Sub Close()
        Sub SetClientGuid()
        Sub ClearClientData()
        Sub SetFilter()
        Sub GetResults()
        Sub GetSelectedItems()
    End Interface
End Class
