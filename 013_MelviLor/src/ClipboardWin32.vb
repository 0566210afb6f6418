' Declares the user32 clipboard and kernel32 global-memory functions that Win32 expects to be used
' together: OpenClipboard first, then EmptyClipboard with SetClipboardData, or GetClipboardData,
' and CloseClipboard last. Clipboard data travels in movable global memory that GlobalAlloc
' creates and GlobalLock and GlobalUnlock expose. Each import sets SetLastError, so
' Marshal.GetLastWin32Error can report why a call failed.
Imports System.Runtime.InteropServices

Module ClipboardWin32

    ''' <summary>
    ''' Movable memory comes back as a handle, not an address, so GlobalLock must turn it into a
    ''' pointer before bytes are copied.
    ''' </summary>
    Public Const GMEM_MOVEABLE As Integer = 2

    <DllImport("user32.dll", EntryPoint:="EmptyClipboard", SetLastError:=True)>
    Public Function EmptyClipboard() As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="IsClipboardFormatAvailable", SetLastError:=True)>
    Public Function IsClipboardFormatAvailable(format As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Once this succeeds the system owns hMem, and the caller must no longer free or write it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetClipboardData", SetLastError:=True)>
    Public Function SetClipboardData(uFormat As Integer, hMem As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalAlloc", SetLastError:=True)>
    Public Function GlobalAlloc(uFlags As Integer, dwBytes As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="OpenClipboard", SetLastError:=True)>
    Public Function OpenClipboard(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="CloseClipboard", SetLastError:=True)>
    Public Function CloseClipboard() As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetClipboardData", SetLastError:=True)>
    Public Function GetClipboardData(uFormat As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalLock", SetLastError:=True)>
    Public Function GlobalLock(hMem As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock", SetLastError:=True)>
    Public Function GlobalUnlock(hMem As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalSize", SetLastError:=True)>
    Public Function GlobalSize(hMem As IntPtr) As UIntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalFree", SetLastError:=True)>
    Public Function GlobalFree(hMem As IntPtr) As IntPtr
    End Function

End Module
