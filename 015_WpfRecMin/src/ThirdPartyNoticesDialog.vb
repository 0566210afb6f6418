' Shows a two-pane window with a searchable table of catalogue components on the left and, on the
' right, details and notice texts for the selected one. The constructor loads a
' ThirdPartyNoticesCatalog, wires search typing to Filter and row selection to ShowNotice, then
' calls Filter once. Filter replaces the table rows and selects the first, which fires ShowNotice.
' If the catalogue fails to load with one of the caught exceptions, _catalog stays Nothing, the
' table stays empty and the right pane shows the unavailable text.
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
    ''' Opens the catalogue under root, by default the Licencias folder beside the program.
    ''' </summary>
    Public Sub New(darkTheme As Boolean, Optional root As String = Nothing)
        Title = T("Title")
        Width = 900
        Height = 620
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' These window-level resource entries supply the background and foreground brushes for
        ' this dialog, with the colours chosen by darkTheme.
        Resources("AppBackgroundBrush") = New Media.SolidColorBrush(If(darkTheme, Media.Color.FromRgb(32, 34, 37), Media.Color.FromRgb(250, 251, 252)))
        Resources("AppForegroundBrush") = New Media.SolidColorBrush(If(darkTheme, Media.Color.FromRgb(236, 239, 242), Media.Color.FromRgb(30, 43, 55)))
        _root = If(root, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Licencias"))
        _search = New TextBox With {.Margin = New Thickness(0, 0, 0, 8)}
        _grid = New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .HeadersVisibility = DataGridHeadersVisibility.Column}
        For Each column In {"Name", "Version", "DisplayLicense"}
            ' Columns bind to Component properties by name, so DisplayLicense shows the localised
            ' placeholder instead of the raw declared value.
            _grid.Columns.Add(New DataGridTextColumn With {.Header = T(column), .Binding = New Data.Binding(column)})
        Next
        _text = New TextBox With {.IsReadOnly = True, .TextWrapping = TextWrapping.Wrap, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .Margin = New Thickness(12, 0, 0, 0)}
        Try
            _catalog = New ThirdPartyNoticesCatalog(_root)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is KeyNotFoundException
            _text.Text = T("Unavailable")
        End Try
        AddHandler _search.TextChanged, Sub() Filter()
        AddHandler _grid.SelectionChanged, Sub() ShowNotice()

        Dim list As New DockPanel
        DockPanel.SetDock(_search, Dock.Top)
        list.Children.Add(_search)
        list.Children.Add(_grid)
        Dim body As New Grid With {.Margin = New Thickness(16)}
        ' The two star columns split the width 2:3 between list and text, and the auto-height row
        ' below holds the Close button across both columns.
        body.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(2, GridUnitType.Star)})
        body.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(3, GridUnitType.Star)})
        body.RowDefinitions.Add(New RowDefinition)
        body.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        body.Children.Add(list)
        Grid.SetColumn(_text, 1)
        body.Children.Add(_text)
        Dim closeButton As New Button With {.Content = T("Close"), .IsCancel = True, .MinWidth = 100, .Margin = New Thickness(0, 12, 0, 0), .HorizontalAlignment = HorizontalAlignment.Right}
        ' IsCancel also lets Escape close the window.
        AddHandler closeButton.Click, Sub() Close()
        Grid.SetRow(closeButton, 1)
        Grid.SetColumnSpan(closeButton, 2)
        body.Children.Add(closeButton)
        Content = body
        Filter()
    End Sub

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
            ' Matches against the name plus the declared licence, not DisplayLicense, ignoring
            ' case. An empty search matches every component because IndexOf of an empty string
            ' returns 0. ToList builds a fresh list on each call.
            _grid.ItemsSource = _catalog.Components.Where(Function(c) (c.Name & " " & c.DeclaredLicense).IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList
            ' Selecting the first row triggers ShowNotice; with no matches the index becomes -1
            ' and ShowNotice clears the text.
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

        ' The header holds the name and version, the licence and the authors, and the empty entry
        ' adds a blank line before the review and notice blocks.
        Dim lines As New List(Of String) From {item.Name & " " & item.Version, item.DisplayLicense, item.Authors, ""}

        If item.Review.Count > 0 Then
            lines.Add(T("Review") & Environment.NewLine & String.Join(Environment.NewLine, item.Review) & Environment.NewLine)
        End If

        ' .nuspec entries are skipped. Each remaining notice gets a file-name banner, and a read
        ' failure puts the unavailable text in place of that notice alone, so the others still
        ' show.
        For Each notice In item.Notices.Where(Function(n) Not n.EndsWith(".nuspec", StringComparison.OrdinalIgnoreCase))
            lines.Add("----- " & Path.GetFileName(notice) & " -----")
            Try
                lines.Add(_catalog.ReadNotice(notice))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                lines.Add(T("Unavailable"))
            End Try
            lines.Add("")
        Next

        _text.Text = String.Join(Environment.NewLine, lines)
        ' Scrolls back to the top so each newly selected component starts at its header.
        _text.ScrollToHome()
    End Sub

End Class
