' Shows live memory readings from a ProcessMemorySession in a WPF window: a summary block, buttons
' to set a baseline, add a manual mark and export, and a read-only grid of recorded operations. A
' one-second DispatcherTimer calls RefreshReadings, which rewrites the summary on every tick but
' rebuilds the grid rows only when the session's Revision differs from the cached _revision. A
' language change resets that cache, so the rows are rebuilt with the new translations.
' SaveHistory writes the same records, with extra columns and three-decimal MiB values, to a
' semicolon-separated UTF-8 CSV file.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports RMFreeCore.Diagnostics
Imports RMFreeCore.Localization

Public Class MemoryMonitorWindow
    Inherits ParameterWindow

    Private ReadOnly _session As ProcessMemorySession
    ''' <summary>
    ''' Created stopped; the constructor starts it after the first refresh and stops it when the
    ''' window closes.
    ''' </summary>
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
    Private ReadOnly _summary As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12), .LineHeight = 23}
    Private ReadOnly _reference As New Button With {.Padding = New Thickness(10, 5, 10, 5), .Margin = New Thickness(0, 0, 8, 0)}
    Private ReadOnly _table As New DataGrid With {
        .IsReadOnly = True,
        .AutoGenerateColumns = False,
        .CanUserAddRows = False,
        .CanUserDeleteRows = False,
        .EnableRowVirtualization = True,
        .EnableColumnVirtualization = True,
        .HeadersVisibility = DataGridHeadersVisibility.Column,
        .SelectionMode = DataGridSelectionMode.Extended,
        .RowHeaderWidth = 0,
        .CanUserSortColumns = False
    }
    ''' <summary>
    ''' Cached session revision behind the current grid rows; setting it to -1 makes the next
    ''' refresh compare unequal and rebuild the rows.
    ''' </summary>
    Private _revision As Long = -1L

    Public Shared Function T(ByVal key As String, ByVal ParamArray args() As Object) As String
        Return LocalizationService.T("MemoryMonitor", key, args)
    End Function

    ''' <summary>
    ''' Divides by 2^20, so 1572864 bytes gives "1.5". In signed mode the section format puts "+" on
    ''' positive values and "-" on negative ones, so -524288 gives "-0.5". Plain values use N1,
    ''' which adds culture group separators.
    ''' </summary>
    Public Shared Function MiB(ByVal bytes As Long, Optional ByVal signed As Boolean = False) As String
        Dim value = bytes / 1048576.0R
        Return value.ToString(If(signed, "+0.0;-0.0;0.0", "N1"), CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture))
    End Function

    ''' <summary>
    ''' Divides by 2^30 and keeps two decimals, so 4294967296 bytes gives "4.00" under the current
    ''' culture.
    ''' </summary>
    Public Shared Function GiB(ByVal bytes As Long) As String
        Return (bytes / 1073741824.0R).ToString("N2", CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture))
    End Function

    ''' <summary>
    ''' Falls back to the unavailable text when either system value is missing or the total is not
    ''' positive. The latter case also prevents a division by zero. For example, 4 GiB available of
    ''' 16 GiB gives a percent of 25.0.
    ''' </summary>
    Public Shared Function AvailableText(ByVal sample As ProcessMemorySample) As String
        If Not sample.SystemAvailablePhysicalBytes.HasValue OrElse
            Not sample.SystemTotalPhysicalBytes.HasValue OrElse
            sample.SystemTotalPhysicalBytes.Value <= 0 Then Return T("SystemUnavailable")

        Dim percent = (100.0R * sample.SystemAvailablePhysicalBytes.Value / sample.SystemTotalPhysicalBytes.Value).
            ToString("N1", CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture))
        Return T("SystemSummary", GiB(sample.SystemAvailablePhysicalBytes.Value), GiB(sample.SystemTotalPhysicalBytes.Value), percent)
    End Function

    Public Sub New(ByVal session As ProcessMemorySession)
        _session = session
        Localize(Me, TitleProperty, "MemoryMonitor", "Title")
        Width = 1200
        Height = 640
        MinWidth = 880
        MinHeight = 420
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        Dim root As New DockPanel With {.Margin = New Thickness(16)}
        root.SetResourceReference(Panel.BackgroundProperty, "AppBackgroundBrush")
        Dim header As New StackPanel
        header.Children.Add(_summary)
        Dim actions As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 12)}
        Localize(_reference, ContentProperty, "MemoryMonitor", "ReferenceButton")
        actions.Children.Add(_reference)
        ' The handler checks ActiveCount again, even though the button is disabled while
        ' operations are active, because that count can change between timer ticks.
        AddHandler _reference.Click, Sub()
                                         If _session.ActiveCount <= 0 Then
                                             _session.SetReference()
                                             RefreshReadings()
                                         End If
                                     End Sub
        Dim mark As New Button With {.Content = T("MarkButton"), .Padding = New Thickness(10, 5, 10, 5), .Margin = New Thickness(0, 0, 8, 0)}
        Localize(mark, ContentProperty, "MemoryMonitor", "MarkButton")
        ' A manual mark has an empty source, so its grid row shows only the operation label
        ' without a file-name suffix.
        AddHandler mark.Click, Sub()
                                   _session.Mark(T("Manual"), "")
                                   RefreshReadings()
                               End Sub
        actions.Children.Add(mark)
        Dim export As New Button With {.Content = T("Export"), .Padding = New Thickness(10, 5, 10, 5)}
        Localize(export, ContentProperty, "MemoryMonitor", "Export")
        AddHandler export.Click, AddressOf ExportHistory
        actions.Children.Add(export)
        header.Children.Add(actions)
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)
        Dim note As New TextBlock With {.Text = T("Note"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 0)}
        Localize(note, TextBlock.TextProperty, "MemoryMonitor", "Note")
        DockPanel.SetDock(note, Dock.Bottom)
        root.Children.Add(note)

        ' Each tuple holds the localization key for the header, the binding path, which must match
        ' a property name of the anonymous row objects built in RefreshReadings, and the column
        ' width in pixels.
        For Each column In {
            ("Time", "Time", 80.0R), ("Operation", "Operation", 220.0R), ("Phase", "Phase", 155.0R),
            ("Before", "Before", 100.0R), ("After", "After", 100.0R), ("Increment", "Increment", 100.0R),
            ("Total", "Total", 110.0R), ("Peak", "Peak", 110.0R), ("Private", "Private", 110.0R),
            ("Managed", "Managed", 100.0R), ("Available", "Available", 125.0R)
        }
            ' MaxWidth is 16 pixels below the column width, so long headers wrap inside the column
            ' instead of widening it.
            Dim header_text As New TextBlock With {.Text = T(column.Item1), .TextWrapping = TextWrapping.Wrap, .MaxWidth = column.Item3 - 16}
            Localize(header_text, TextBlock.TextProperty, "MemoryMonitor", column.Item1)
            ' Only the Increment column gets a tooltip on its header.
            If column.Item1 = "Increment" Then
                Localize(header_text, ToolTipProperty, "MemoryMonitor", "IncrementHint")
            End If
            _table.Columns.Add(New DataGridTextColumn With {.Header = header_text, .Binding = New Binding(column.Item2), .Width = New DataGridLength(column.Item3)})
        Next
        _table.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
        _table.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _table.SetResourceReference(DataGrid.RowBackgroundProperty, "ParameterInputBrush")
        _table.SetResourceReference(Control.BorderBrushProperty, "ParameterBorderBrush")
        Dim headerStyle As New Style(GetType(Primitives.DataGridColumnHeader))
        headerStyle.Setters.Add(New Setter(Control.BackgroundProperty, New DynamicResourceExtension("ParameterButtonBrush")))
        headerStyle.Setters.Add(New Setter(Control.ForegroundProperty, New DynamicResourceExtension("AppForegroundBrush")))
        headerStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(6)))
        _table.ColumnHeaderStyle = headerStyle
        ' Every cell's tooltip binds to the row's Source property. Hovering any cell therefore
        ' shows the full source path, while the Operation column shows only the file name.
        Dim cellStyle As New Style(GetType(DataGridCell))
        cellStyle.Setters.Add(New Setter(FrameworkElement.ToolTipProperty, New Binding("Source")))
        _table.CellStyle = cellStyle
        root.Children.Add(_table)

        ' The content and theme are set first. One refresh runs before the timer starts, so the
        ' window does not stay blank for the first second.
        Content = root
        ApplyParameterTheme()
        RefreshReadings()
        AddHandler _timer.Tick, Sub() RefreshReadings()
        AddHandler Closed, Sub() _timer.Stop()
        _timer.Start()
    End Sub

    ''' <summary>
    ''' The grid rows hold already-translated text and are normally rebuilt only when the session
    ''' changes, so the revision cache is cleared to force new rows in the new language.
    ''' </summary>
    Protected Overrides Sub RefreshLocalizedContent()
        _revision = -1L
        RefreshReadings()
    End Sub

    Public Sub RefreshReadings()
        Dim current = _session.Current
        Dim reference = _session.Reference
        ' The first line shows the current and baseline working sets and their signed difference.
        ' The second shows private, managed and peak values. The third shows system memory.
        _summary.Text = T("Summary", MiB(current.WorkingSet), MiB(reference.WorkingSet),
            MiB(current.WorkingSet - reference.WorkingSet, True)) & Environment.NewLine &
            T("Details", MiB(current.PrivateBytes), MiB(current.ManagedBytes), MiB(_session.PeakWorkingSet)) & Environment.NewLine &
            AvailableText(current)
        ' Setting a new baseline is allowed only while no operation is active.
        _reference.IsEnabled = _session.ActiveCount = 0
        ' Compares revisions so that ItemsSource is not replaced every second when no record has
        ' changed.
        If _revision <> _session.Revision Then
            _revision = _session.Revision
            ' Each record becomes an anonymous object whose property names match the column
            ' binding paths. A Reference row shows the baseline label. Other rows show the
            ' operation plus ": " and the file name when a source exists, so operation "Open" with
            ' source "dir\song.txt" shows "Open: song.txt". Available shows a dash when unknown.
            _table.ItemsSource = _session.Records().Select(Function(row) New With {
                .Time = row.After.Time.LocalDateTime.ToString("HH:mm:ss"),
                .Operation = If(row.Phase = MemoryRecordPhase.Reference, T("Baseline"), row.Operation &
                   If(row.Source.Length = 0, "", ": " & IO.Path.GetFileName(row.Source))),
                .Source = row.Source,
                .Phase = T("Phase." & row.Phase.ToString()),
                .Before = MiB(row.Before.WorkingSet), .After = MiB(row.After.WorkingSet), .Increment = MiB(row.Increment, True), .Total = MiB(row.TotalIncrement, True),
                .Peak = MiB(row.PeakWorkingSet), .[Private] = MiB(row.After.PrivateBytes), .Managed = MiB(row.After.ManagedBytes),
                .Available = If(row.After.SystemAvailablePhysicalBytes.HasValue, MiB(row.After.SystemAvailablePhysicalBytes.Value), "—")}).
                ToArray()
        End If
    End Sub

    ''' <summary>
    ''' Suggests a timestamped file name and returns when the dialog is cancelled.
    ''' </summary>
    Private Sub ExportHistory(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dialog As New SaveFileDialog With {
            .Title = T("Export"),
            .Filter = "CSV (*.csv)|*.csv",
            .DefaultExt = ".csv",
            .FileName = "RecMin_RAM_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"
        }
        If Not dialog.ShowDialog(Me) Then Return
        Try
            SaveHistory(dialog.FileName)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, T("ExportFailed") & Environment.NewLine & ex.Message,
                Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Values are in MiB with three decimals, and the decimal separator follows the current
    ''' culture. Every field is quoted by Csv, so a comma separator cannot split a field. A missing
    ''' optional value becomes an empty field. The file is overwritten and starts with a UTF-8 byte
    ''' order mark.
    ''' </summary>
    Public Sub SaveHistory(ByVal path As String)
        Dim culture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)
        Dim bytes As Func(Of Long, String) = Function(value As Long) (value / 1048576.0R).ToString("F3", culture)
        Dim optionalBytes As Func(Of Long?, String) = Function(value As Long?) If(value.HasValue, bytes(value.Value), "")
        Using writer As New StreamWriter(path, False, New UTF8Encoding(True))
            ' The header row uses the same localization keys as the grid, plus extra columns that
            ' exist only in the export.
            writer.WriteLine(String.Join(";", {
                "Time", "Operation", "Source", "Phase", "Before", "After", "Increment", "Total", "Peak",
                "Private", "PrivatePeak", "Managed", "ReferenceValue", "ReferenceTime", "AvailableBefore",
                "Available", "PhysicalTotal"}.Select(Function(key) Csv(T(key)))))
            ' Times use the round-trip "O" format with offset, unlike the grid's HH:mm:ss. Source
            ' is the full path rather than the file name, and the baseline's own value and time
            ' are repeated on every row.
            For Each row In _session.Records()
                writer.WriteLine(String.Join(";", {
                    row.After.Time.ToString("O"),
                    If(row.Phase = MemoryRecordPhase.Reference, T("Baseline"), row.Operation),
                    row.Source,
                    T("Phase." & row.Phase.ToString()),
                    bytes(row.Before.WorkingSet), bytes(row.After.WorkingSet), bytes(row.Increment),
                    bytes(row.TotalIncrement), bytes(row.PeakWorkingSet), bytes(row.After.PrivateBytes),
                    bytes(row.PeakPrivateBytes), bytes(row.After.ManagedBytes),
                    bytes(row.Reference.WorkingSet), row.Reference.Time.ToString("O"),
                    optionalBytes(row.Before.SystemAvailablePhysicalBytes),
                    optionalBytes(row.After.SystemAvailablePhysicalBytes),
                    optionalBytes(row.After.SystemTotalPhysicalBytes)}.Select(Function(value) Csv(value))))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' After leading whitespace is trimmed, a value starting with "=" or "@" gets an apostrophe
    ''' prefix, so spreadsheets treat it as text rather than a formula: "=1+1" becomes "'=1+1".
    ''' Embedded quotes are doubled and the whole value is quoted, so a"b becomes "a""b".
    ''' </summary>
    Private Shared Function Csv(ByVal value As String) As String
        If value.TrimStart().StartsWith("=") OrElse value.TrimStart().StartsWith("@") Then value = "'" & value
        Return """" & value.Replace("""", """""") & """"
    End Function
End Class
