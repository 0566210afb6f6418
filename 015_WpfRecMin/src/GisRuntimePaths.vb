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

    ''' <summary>
    ''' Points GDAL at the runtime shipped beside the executable: gdal\x64 (the native libraries) goes
    ''' first on PATH, gdal\share (proj.db and the GDAL data) becomes GDAL_DATA and the PROJ search path.
    ''' Calling it again replaces the paths.
    ''' </summary>
    Public Shared Sub Configure(baseDirectory As String)
        Dim gdalRoot = IO.Path.Combine(baseDirectory, "gdal")
        Dim nativeDirectory = IO.Path.Combine(gdalRoot, "x64")
        Dim dataDirectory = IO.Path.Combine(gdalRoot, "share")
        Dim path = If(Environment.GetEnvironmentVariable("PATH"), "")
        If Not path.Split(IO.Path.PathSeparator).Contains(nativeDirectory, StringComparer.OrdinalIgnoreCase) Then
            Environment.SetEnvironmentVariable("PATH", nativeDirectory & IO.Path.PathSeparator & path)
        End If
        Environment.SetEnvironmentVariable("GDAL_DATA", dataDirectory)
        Environment.SetEnvironmentVariable("PROJ_LIB", dataDirectory)
        SetNativeOption("GDAL_DATA", dataDirectory)
        ' PROJ reads a null-terminated array of UTF-8 strings; both stay allocated in NativeHandles.
        Dim paths = New IntPtr() {NativeUtf8("PROJ", dataDirectory), IntPtr.Zero}
        Dim array = Marshal.AllocHGlobal(IntPtr.Size * paths.Length)
        Marshal.Copy(paths, 0, array, paths.Length)
        Keep("PROJ[]", array)
        SetNativeProjectionPaths(array)
    End Sub

    Private Shared Function NativeUtf8(key As String, value As String) As IntPtr
        Dim bytes = Text.Encoding.UTF8.GetBytes(value & ChrW(0))
        Dim handle = Marshal.AllocHGlobal(bytes.Length)
        Marshal.Copy(bytes, 0, handle, bytes.Length)
        Keep(key, handle)
        Return handle
    End Function

    ''' <summary>Keeps a native allocation under its key, freeing the one it replaces.</summary>
    Private Shared Sub Keep(key As String, handle As IntPtr)
        SyncLock NativeHandles
            Dim previous As IntPtr
            If NativeHandles.TryGetValue(key, previous) Then Marshal.FreeHGlobal(previous)
            NativeHandles(key) = handle
        End SyncLock
    End Sub
End Class
