''' <summary>
''' Looks up a localized text for the exception's message under the "ReportBLK" context and returns
''' it, or returns the message itself when the lookup gives back the same text.
''' </summary>
Friend NotInheritable Class ReportError

    Public Shared Function Message(ex As Exception) As String
        Dim key = RMFreeCore.Localization.LocalizationService.T("ReportBLK", ex.Message)
        Return If(key <> ex.Message, key, ex.Message)
    End Function

End Class
