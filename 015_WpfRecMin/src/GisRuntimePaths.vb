Imports System.Runtime.InteropServices

Friend NotInheritable Class GisRuntimePaths
    ''' <summary>
    ''' Strings are passed as UTF-8 with the cdecl convention, matching the native export's
    ''' signature.
    ''' </summary>
    <DllImport("gdal.dll", EntryPoint:="CPLSetConfigOption", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub SetNativeOption(<MarshalAs(UnmanagedType.LPUTF8Str)> name As String, <MarshalAs(UnmanagedType.LPUTF8Str)> value As String)
    End Sub

    <DllImport("gdal.dll", EntryPoint:="OSRSetPROJSearchPaths", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub SetNativeProjectionPaths(paths As IntPtr)
    End Sub

    ''' <summary>
    ''' Keys compare ignoring case, so names that differ only in case share one entry.
    ''' </summary>
    Private Shared ReadOnly NativeHandles As New Dictionary(Of String, IntPtr)(StringComparer.OrdinalIgnoreCase)
End Class
