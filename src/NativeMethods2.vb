Imports System.Runtime.InteropServices

''' <summary>
''' Declares Win32 entry points from kernel32, user32 and GDI32 as shared functions, plus two
''' numeric values, with no instance state. Callers pair each acquiring call with its release
''' themselves: GetDC with ReleaseDC, mutex handles with CloseHandle, and bitmaps or brushes with
''' DeleteObject.
''' </summary>
Friend NotInheritable Class NativeMethods2
	''' <summary>
	''' Without a CharSet, name strings are marshalled as ANSI.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="OpenMutex")>
	Public Shared Function OpenMutex(desiredAccess As UInteger, inheritHandle As Boolean, name As String) As IntPtr
	End Function
	<DllImport("kernel32.dll", EntryPoint:="CreateMutex")>
	Public Shared Function CreateMutex(attributes As IntPtr, initialOwner As Boolean, name As String) As IntPtr
	End Function
	''' <summary>
	''' Only this import sets SetLastError, so Marshal.GetLastWin32Error is meaningful only after
	''' CloseHandle.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
	Public Shared Function CloseHandle(handle As IntPtr) As Boolean
	End Function
	''' <summary>
	''' ReleaseMutex succeeds only for the thread that owns the mutex, for example after CreateMutex
	''' with initialOwner True.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="ReleaseMutex")>
	Public Shared Function ReleaseMutex(handle As IntPtr) As Boolean
	End Function
	''' <summary>
	''' Each DC from GetDC must be returned through ReleaseDC with the same hWnd, such as the
	''' GetDesktopWindow handle.
	''' </summary>
	<DllImport("user32.dll", EntryPoint:="GetDC")>
	Public Shared Function GetDC(hWnd As IntPtr) As IntPtr
	End Function
	<DllImport("user32.dll", EntryPoint:="ReleaseDC")>
	Public Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
	End Function
	<DllImport("user32.dll", EntryPoint:="GetDesktopWindow")>
	Public Shared Function GetDesktopWindow() As IntPtr
	End Function
	''' <summary>
	''' Copies a width-by-height block from hdcSrc at (xSrc, ySrc) to hdcDest at (xDest, yDest); rop
	''' picks the raster operation.
	''' </summary>
	<DllImport("GDI32.dll", EntryPoint:="BitBlt")>
	Public Shared Function BitBlt(hdcDest As IntPtr, xDest As Integer, yDest As Integer, width As Integer, height As Integer, hdcSrc As IntPtr, xSrc As Integer, ySrc As Integer, rop As UInteger) As Boolean
	End Function
	<DllImport("GDI32.dll", EntryPoint:="CreateCompatibleDC")>
	Public Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
	End Function
	<DllImport("GDI32.dll", EntryPoint:="CreateCompatibleBitmap")>
	Public Shared Function CreateCompatibleBitmap(hdc As IntPtr, width As Integer, height As Integer) As IntPtr
	End Function
	<DllImport("GDI32.dll", EntryPoint:="DeleteObject")>
	Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
	End Function
	''' <summary>
	''' Returns the previously selected object, which is selected back before the new one is passed
	''' to DeleteObject.
	''' </summary>
	<DllImport("GDI32.dll", EntryPoint:="SelectObject")>
	Public Shared Function SelectObject(hdc As IntPtr, hObject As IntPtr) As IntPtr
	End Function
	''' <summary>
	''' color is a COLORREF packed as 0x00BBGGRR, so pure red is 255 and pure blue is 16711680.
	''' </summary>
	<DllImport("GDI32.dll", EntryPoint:="CreateSolidBrush")>
	Public Shared Function CreateSolidBrush(color As Integer) As IntPtr
	End Function
	<DllImport("GDI32.dll", EntryPoint:="CreatePatternBrush")>
	Public Shared Function CreatePatternBrush(hBitmap As IntPtr) As IntPtr
	End Function
	''' <summary>
	''' The result reports whether the window was visible before the call, not whether the call
	''' succeeded.
	''' </summary>
	<DllImport("user32.dll", EntryPoint:="ShowWindow")>
	Public Shared Function ShowWindow(hWnd As IntPtr, cmdShow As Integer) As Boolean
	End Function
	''' <summary>
	''' These are shared fields, not constants; MutexAllAccess has the same UInteger type as
	''' OpenMutex's desiredAccess.
	''' </summary>
	Public Shared MutexAllAccess As UInteger = &H1F0001UI
	Public Shared ErrorAlreadyExists As UInteger = &HB7UI
End Class
