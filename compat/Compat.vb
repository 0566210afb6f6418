' Shared by every VB project: the few .NET helpers that net48 lacks (VB can't see C# extension members).
' A call site that used the newer API calls the helper of the same name here instead.
Friend Module RecMinCompat

    Friend Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ' 005 QuavaRex.BlockReports: Math.Clamp, Convert.ToHexString and SHA256.HashData.
    Friend Function Clamp(value As Integer, min As Integer, max As Integer) As Integer
        Return Math.Min(Math.Max(value, min), max)
    End Function

    Friend Function Clamp(value As Double, min As Double, max As Double) As Double
        Return Math.Min(Math.Max(value, min), max)
    End Function

    Friend Function ToHexString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    Friend Function Sha256HashData(source As Byte()) As Byte()
        Using sha = Security.Cryptography.SHA256.Create()
            Return sha.ComputeHash(source)
        End Using
    End Function

    ' 005 QuavaRex.BlockReports: Control.DeviceDpi, which Mono's WinForms lacks; there the DPI of the
    ' control's graphics. Late bound, so a VB project without WinForms still compiles this module.
    Friend Function DeviceDpiOf(control As Object) As Integer
        Try
            Return control.DeviceDpi
        Catch ex As MissingMemberException
            Dim graphics = control.CreateGraphics()
            Dim dpi = CInt(graphics.DpiX)
            graphics.Dispose()
            Return dpi
        End Try
    End Function

End Module
