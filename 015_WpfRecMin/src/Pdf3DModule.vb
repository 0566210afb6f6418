Imports System.IO
Imports RMFreeCore.Localization

''' <summary>
''' Small facade that reports whether the RecMin.Pdf3D backend and its converter files are present
''' next to the host executable. It also exposes the localizer used by the related UI.
''' </summary>
Public NotInheritable Class Pdf3DModule

    ''' <summary>
    ''' Whether the PDF 3D backend is present. The check runs against <paramref name="directory" />,
    ''' which defaults to the host executable directory. The RECMIN_PDF3D environment variable set to
    ''' "0", or a Pdf3D\disabled.flag file, turns the feature off. The check only looks at the file
    ''' system, so it is safe to call on the UI thread at startup.
    ''' </summary>
    Public Shared Function Available(Optional directory As String = Nothing) As Boolean
        Dim root = If(directory, AppContext.BaseDirectory)
        If Environment.GetEnvironmentVariable("RECMIN_PDF3D") = "0" Then Return False
        If File.Exists(Path.Combine(root, "Pdf3D", "disabled.flag")) Then Return False
        If Not File.Exists(Path.Combine(root, "RecMin.Pdf3D.dll")) Then Return False
        Return { "IDTFConverter.exe", "IFXCore.dll", "Plugins/IFXExporting.dll", "Plugins/IFXScheduling.dll" }.
            All(Function(name) File.Exists(Path.Combine(root, "Pdf3D", name)))
    End Function

    Public Shared Function T(key As String) As String
        Return LocalizationService.T("Pdf3D", key)
    End Function
End Class
