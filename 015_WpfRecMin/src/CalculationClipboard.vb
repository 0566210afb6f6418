' Builds a plain-text report of a calculation, copies text to the system clipboard, and produces a
' localized message about the copy. The three shared methods chain naturally: Report's string can
' go to TryCopy, and TryCopy's Boolean to Feedback.
Imports RMFreeCore.Localization
Imports System.Windows.Forms

Public NotInheritable Class CalculationClipboard
#Region "Public Shared Methods"
    Public Shared Function Report(title As String, context As IEnumerable(Of String),
                                  result As String, details As String) As String
        ' The title always comes first, even if blank; blank context lines are dropped. Context
        ' {"w=2", "", "h=3"} with result "6" and no details gives Area, w=2, h=3, an empty line,
        ' then 6.
        Dim lines As New List(Of String) From {title}
        lines.AddRange(context.Where(Function(line) Not String.IsNullOrWhiteSpace(line)))
        lines.Add("")
        lines.Add(result)
        If Not String.IsNullOrWhiteSpace(details) Then lines.Add(details)
        Return String.Join(Environment.NewLine, lines)
    End Function

    Public Shared Function TryCopy(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Try
            ' Copy set to True keeps the text after the application exits; a busy clipboard is
            ' retried 5 times, 50 ms apart.
            Clipboard.SetDataObject(text, True, 5, 50)
            Return True
        Catch ex As Exception When TypeOf ex Is Runtime.InteropServices.ExternalException OrElse
                               TypeOf ex Is Threading.ThreadStateException OrElse
                               TypeOf ex Is Security.SecurityException
            ' Only these three exception kinds become False; any other exception propagates.
            Return False
        End Try
    End Function

    Public Shared Function Feedback(copied As Boolean) As String
        Return LocalizationService.T("CalculationClipboard", If(copied, "Copied", "Unavailable"))
    End Function
#End Region
End Class
