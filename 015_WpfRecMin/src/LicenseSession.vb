Imports System.Threading
Imports RMFreeCore.Licensing

Friend NotInheritable Class LicenseSession

    ''' <summary>
    ''' The process-wide license service.
    ''' </summary>
    Public Shared ReadOnly Service As New QuavaRexLicenseService(Nothing, Nothing, Nothing)

    ''' <summary>
    ''' One source for the whole process. After Stop cancels it, every later CheckAsync gets a token
    ''' that is already cancelled.
    ''' </summary>
    Private Shared ReadOnly Lifetime As New CancellationTokenSource

    Public Shared Function CheckAsync() As Task(Of LicenseInformation)
        Return Service.RefreshAsync(Lifetime.Token) ' Starts the license check but doesn't await it
    End Function

    Public Shared Sub [Stop]()
        Lifetime.Cancel()
    End Sub

End Class
