Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports WpfRecMin

' PortablePackageCheck.Run (--portable-check) cannot be compiled by Mono's JIT (it creates the WPF
' application's effects manager and a Viewport3DView), so the steps it runs that need no WPF are
' called one by one.
Public Class PortablePackageCheckTests
    Private Shared Sub RunStep(name As String, ParamArray args() As Object)
        Dim method = GetType(PitConfiguration).Assembly.GetType("WpfRecMin.PortablePackageCheck", True).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            method.Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    <Fact>
    Public Sub AdaptiveImplicitModelStepPasses()
        RunStep("VerifyAdaptiveImplicit")
    End Sub
End Class
