' Declares the user32 RegisterClipboardFormat import, passing the format name as Unicode and
' returning its integer format id.
Imports System.Runtime.InteropServices

Module ClipboardNative

    <DllImport("user32.dll", EntryPoint:="RegisterClipboardFormat", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function RegisterClipboardFormat(lpszFormat As String) As Integer
    End Function

End Module
