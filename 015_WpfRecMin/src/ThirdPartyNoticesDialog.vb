Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Displays the third-party component catalogue and bundled notices.
''' </summary>
Public Class ThirdPartyNoticesDialog
    Inherits ParameterWindow

    Private ReadOnly _catalog As ThirdPartyNoticesCatalog
    Private ReadOnly _root As String
    Private ReadOnly _grid As DataGrid
    Private ReadOnly _search As TextBox
    Private ReadOnly _text As TextBox

    ''' <summary>
    ''' Gets localized dialog text by key.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("ThirdPartyNotices", key, args)
    End Function

    ''' <summary>
    ''' Applies the search text to the package table.
    ''' </summary>
    Private Sub Filter()
        If _catalog IsNot Nothing Then
            Dim text = _search.Text.Trim
            ' Matches against the name and declared license joined with a space; empty search text
            ' matches every component.
            _grid.ItemsSource = _catalog.Components.Where(Function(c) (c.Name & " " & c.DeclaredLicense).IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList
            ' Selects the first match so the notice pane follows the filter; -1 when nothing
            ' matches.
            _grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
        End If
    End Sub

    ''' <summary>
    ''' Renders the selected package version together with its available notices.
    ''' </summary>
    Private Sub ShowNotice()
        Dim item = TryCast(_grid.SelectedItem, ThirdPartyNoticesCatalog.Component)

        If item Is Nothing Then
            _text.Clear()
            Return
        End If

        Dim lines As New List(Of String) From {item.Name & " " & item.Version, item.DisplayLicense, item.Authors, ""}

        If item.Review.Count > 0 Then
            lines.Add(T("Review") & Environment.NewLine & String.Join(Environment.NewLine, item.Review) & Environment.NewLine)
        End If

        ' .nuspec entries are package metadata, not notice text, so they are left out.
        For Each notice In item.Notices.Where(Function(n) Not n.EndsWith(".nuspec", StringComparison.OrdinalIgnoreCase))
            lines.Add("----- " & Path.GetFileName(notice) & " -----")
            Try
                lines.Add(_catalog.ReadNotice(notice))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                lines.Add(T("Unavailable"))
            End Try
            lines.Add("")
        Next

        _text.Text = String.Join(Environment.NewLine, lines)
        ' Each new selection starts reading at the top.
        _text.ScrollToHome()
    End Sub

End Class
