''' <summary>
''' Looks up localized strings in the PitOptimization section, passing format arguments through
''' unchanged.
''' </summary>
Friend NotInheritable Class PitText
    Private Sub New()
    End Sub
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("PitOptimization", key, args)
    End Function
End Class
