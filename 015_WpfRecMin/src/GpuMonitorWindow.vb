' Shows a live GPU monitor window. A timer runs the sampler off the UI thread every two seconds
' and appends each snapshot to a bounded history. It then refreshes the adapter list and
' re-renders the summary, the gauges, the per-process table and a two-minute utilization chart for
' the selected adapter. The _busy, _closed and _paused flags gate RefreshAsync so that only one
' sample runs at a time. The sampler is disposed either by the Closed handler or, if a sample is
' still in flight, by that refresh when it finishes. The history can be exported as
' semicolon-separated CSV.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports RMFreeCore.Localization

Public Class GpuMonitorWindow
    Inherits ParameterWindow

    ''' <summary>
    ''' At the two-second timer interval, 450 samples cover 900 s, which is the same 15 minutes as
    ''' the age trim in RefreshAsync.
    ''' </summary>
    Private Const HistoryLimit As Integer = 450
    Private ReadOnly _sampler As New GpuMonitorSampler()
    ''' <summary>
    ''' Ticks call RefreshAsync; the timer is started only after the first refresh triggered by
    ''' Loaded.
    ''' </summary>
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(2)}
    ''' <summary>
    ''' Items are the GpuAdapterReading objects of the latest sample, replaced on every refresh, so
    ''' selection is tracked by Id rather than by reference.
    ''' </summary>
    Private ReadOnly _adapters As New ComboBox With {.MinWidth = 330, .MaxWidth = 780, .Margin = New Thickness(0, 0, 12, 0), .DisplayMemberPath = "DisplayName"}
    Private ReadOnly _summary As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .LineHeight = 24, .Margin = New Thickness(0, 10, 0, 6)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 6)}
    Private ReadOnly _chart As New Canvas With {.Height = 82, .ClipToBounds = True, .Margin = New Thickness(0, 4, 0, 10)}
    Private ReadOnly _usage As New ProgressBar With {.Height = 10, .Maximum = 100, .Margin = New Thickness(0, 0, 0, 8)}
    Private ReadOnly _memory As New ProgressBar With {.Height = 10, .Maximum = 100, .Margin = New Thickness(0, 0, 0, 8)}
    Private ReadOnly _table As New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False, .EnableRowVirtualization = True, .RowHeaderWidth = 0, .HeadersVisibility = DataGridHeadersVisibility.Column}
    Private ReadOnly _pause As New Button With {.Padding = New Thickness(12, 5, 12, 5), .Margin = New Thickness(0, 0, 8, 0)}
    ''' <summary>
    ''' Oldest sample first; RefreshAsync appends and trims it, DrawHistory reads the last two
    ''' minutes, SaveHistory writes all of it.
    ''' </summary>
    Private ReadOnly _history As New List(Of GpuMonitorSnapshot)()
    ''' <summary>
    ''' Latest successful sample; stays Nothing until the first one arrives, and Render does nothing
    ''' until then.
    ''' </summary>
    Private _snapshot As GpuMonitorSnapshot
    ''' <summary>
    ''' True while a sample is running, so overlapping ticks are skipped and Closed leaves disposal
    ''' to the running refresh.
    ''' </summary>
    Private _busy As Boolean
    Private _closed As Boolean
    ''' <summary>
    ''' Stops new samples only; Render still shows the frozen snapshot with a paused timestamp.
    ''' </summary>
    Private _paused As Boolean
    ''' <summary>
    ''' Message of the last failed refresh, cleared by the next successful one and appended to the
    ''' status line by Render.
    ''' </summary>
    Private _lastError As String
    ''' <summary>
    ''' Resolves keys from the "GpuMonitor" section, formatting any arguments into the text.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("GpuMonitor", key, args)
    End Function

    Public Sub New()
        Localize(Me, TitleProperty, "GpuMonitor", "Title")
        Width = 1120
        Height = 810
        MinWidth = 860
        MinHeight = 620
        ' MaxHeight is the work area height minus 50 so the window fits the screen, but never
        ' below 620; a 1040 px work area gives 990.
        Dim narrow As Double = 620, available = SystemParameters.WorkArea
        MaxHeight = Math.Max(narrow, available.Height - 50)
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim root As New DockPanel With {.Margin = New Thickness(16)}
        root.SetResourceReference(Panel.BackgroundProperty, "AppBackgroundBrush")
        Dim top As New StackPanel()
        Dim topActions As New WrapPanel()
        topActions.Children.Add(_adapters)
        ' A delegate is used instead of a fixed key because the label depends on the pause state
        ' when the language changes.
        Localize(Sub() _pause.Content = T(If(_paused, "Resume", "Pause")))
        ' Render reruns so the status switches between paused and updated wording; resuming takes
        ' no sample itself, the next tick does.
        AddHandler _pause.Click, Sub()
                                     _paused = Not _paused
                                     _pause.Content = T(If(_paused, "Resume", "Pause"))
                                     Render()
                                 End Sub
        topActions.Children.Add(_pause)
        Dim exportButton As New Button With {.Content = T("Export"), .Padding = New Thickness(12, 5, 12, 5)}
        Localize(exportButton, ContentControl.ContentProperty, "GpuMonitor", "Export")
        AddHandler exportButton.Click, AddressOf ExportHistory
        topActions.Children.Add(exportButton)
        top.Children.Add(topActions)
        Dim settingsButton As New Button With {.Content = T("WindowsGraphics"), .Padding = New Thickness(12, 5, 12, 5), .Margin = New Thickness(8, 0, 0, 0)}
        Localize(settingsButton, ContentControl.ContentProperty, "GpuMonitor", "WindowsGraphics")
        AddHandler settingsButton.Click, Sub()
                                             Try
                                                 ' Opens the Windows advanced graphics settings page
                                                 ' through the shell; launch failures are shown in a
                                                 ' message box instead of propagating.
                                                 Process.Start(New ProcessStartInfo("ms-settings:display-advancedgraphics") With {.UseShellExecute = True})
                                             Catch ex As Exception When TypeOf ex Is System.ComponentModel.Win32Exception OrElse TypeOf ex Is InvalidOperationException
                                                 MessageBox.Show(Me, ex.Message, Title)
                                             End Try
                                         End Sub
        topActions.Children.Add(settingsButton)
        top.Children.Add(_status)
        top.Children.Add(_summary)
        top.Children.Add(Caption("GpuLoad"))
        top.Children.Add(_usage)
        top.Children.Add(Caption("VramLoad"))
        top.Children.Add(_memory)
        top.Children.Add(Caption("History"))
        top.Children.Add(_chart)
        Dim processesLabel = Caption("Processes")
        processesLabel.FontWeight = FontWeights.SemiBold
        processesLabel.Margin = New Thickness(0, 0, 0, 6)
        top.Children.Add(processesLabel)
        DockPanel.SetDock(top, Dock.Top)
        root.Children.Add(top)
        ' The footer is docked to the bottom before the table is added, so the table, added last,
        ' fills the remaining space.
        Dim footer = New TextBlock With {.Text = T("RendererScope") & " " & T("Note"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 0)}
        Localize(Sub() footer.Text = T("RendererScope") & " " & T("Note"))
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)
        ' Each Path names a property of the anonymous row objects built in Render.
        For Each column In {(Label:="Process", Path:="Name", Width:=260.0R), (Label:="Pid", Path:="Pid", Width:=75.0R), (Label:="Load", Path:="Utilization", Width:=130.0R), (Label:="Dedicated", Path:="DedicatedMiB", Width:=170.0R), (Label:="Shared", Path:="SharedMiB", Width:=170.0R), (Label:="Current", Path:="Current", Width:=150.0R)}
            ' Nothing values such as an unknown process load appear as a dash.
            Dim binding = New Binding(column.Path) With {.TargetNullValue = "—"}
            ' Load and MiB columns are shown with one decimal.
            If column.Path = "Utilization" OrElse column.Path.EndsWith("MiB") Then binding.StringFormat = "{0:N1}"
            Dim textColumn = New DataGridTextColumn With {.Binding = binding, .Width = column.Width}
            Localize(textColumn, DataGridColumn.HeaderProperty, "GpuMonitor", column.Label)
            _table.Columns.Add(textColumn)
        Next
        _table.SetResourceReference(BackgroundProperty, "ParameterInputBrush")
        _table.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        _table.SetResourceReference(DataGrid.RowBackgroundProperty, "ParameterInputBrush")
        _table.SetResourceReference(BorderBrushProperty, "ParameterBorderBrush")
        ' DynamicResourceExtension setters let theme changes reach the column headers after
        ' creation.
        Dim headerStyle = New Style(GetType(Primitives.DataGridColumnHeader))
        headerStyle.Setters.Add(New Setter(BackgroundProperty, New DynamicResourceExtension("ParameterButtonBrush")))
        headerStyle.Setters.Add(New Setter(ForegroundProperty, New DynamicResourceExtension("AppForegroundBrush")))
        headerStyle.Setters.Add(New Setter(PaddingProperty, New Thickness(6)))
        _table.ColumnHeaderStyle = headerStyle
        root.Children.Add(_table)
        Content = root
        ApplyParameterTheme()
        AddHandler _adapters.SelectionChanged, Sub() Render()
        ' Chart x positions depend on ActualWidth, so the chart is redrawn whenever it is resized.
        AddHandler _chart.SizeChanged, Sub() DrawHistory()
        AddHandler _timer.Tick, Async Sub() Await RefreshAsync()
        ' The first sample is taken right after load; the timer starts only if the window was not
        ' closed while it ran.
        AddHandler Loaded, Async Sub()
                               Await RefreshAsync()
                               If Not _closed Then _timer.Start()
                           End Sub
        ' If a sample is running, disposing here is skipped and the Finally block of RefreshAsync
        ' disposes instead.
        AddHandler Closed, Sub()
                               _closed = True
                               _timer.Stop()
                               If Not _busy Then _sampler.Dispose()
                           End Sub
        _status.Text = T("Reading")
    End Sub

    Private Function Caption(key As String) As TextBlock
        Dim item As New TextBlock()
        Localize(item, TextBlock.TextProperty, "GpuMonitor", key)
        Return item
    End Function

    ''' <summary>
    ''' Before any snapshot only the reading message is re-localized; afterwards a full Render
    ''' rebuilds all localized text.
    ''' </summary>
    Protected Overrides Sub RefreshLocalizedContent()
        If _snapshot Is Nothing Then
            _status.Text = T("Reading")
        Else
            Render()
        End If
    End Sub

    ''' <summary>
    ''' Nothing becomes a dash; otherwise one decimal in the current UI culture with the unit
    ''' appended.
    ''' </summary>
    Private Shared Function Number(value As Double?, Optional unit As String = "") As String
        Return If(value Is Nothing, "—", value.Value.ToString("N1", CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)) & unit)
    End Function

    ''' <summary>
    ''' Converts bytes to GiB; 8589934592 bytes becomes 8.0 GiB.
    ''' </summary>
    Private Shared Function GiB(value As Double?) As String
        Return Number(If(value Is Nothing, CType(Nothing, Double?), value.Value / 1073741824.0), " GiB")
    End Function

    Private Sub Render()
        If _snapshot Is Nothing Then Return
        ' The status starts with the local sample time in HH:mm:ss, worded as paused or updated.
        _status.Text = T(If(_paused, "PausedAt", "UpdatedAt"), _snapshot.Time.LocalDateTime.ToString("HH:mm:ss"))
        If _lastError IsNot Nothing Then _status.Text &= " · " & T("Error") & " " & _lastError
        Dim adapter = TryCast(_adapters.SelectedItem, GpuAdapterReading)
        If adapter Is Nothing Then
            _summary.Text = T("NoAdapters")
            _table.ItemsSource = Nothing
            Return
        End If
        ' Free dedicated memory is total minus used, clamped at 0, and is computed only when usage
        ' is known and total is positive; 8 GiB total with 5.5 GiB used gives 2.5 GiB.
        Dim recMinAvailable As Double? = Nothing
        If adapter.DedicatedUsed IsNot Nothing AndAlso adapter.DedicatedTotal > 0 Then recMinAvailable = Math.Max(0, adapter.DedicatedTotal - adapter.DedicatedUsed.Value)
        ' The engine line lists the six busiest engines, naming each by the text after "engtype_"
        ' and capping its value at 100 %.
        _summary.Text = T("Hardware", adapter.Name, adapter.VendorId.ToString("X4"), adapter.DeviceId.ToString("X4"), If(adapter.Driver, "—")) & vbCrLf & GpuRenderingSelection.StatusText() & vbCrLf &
                        T("DedicatedSummary", GiB(adapter.DedicatedUsed), GiB(adapter.DedicatedTotal), GiB(recMinAvailable)) & vbCrLf &
                        T("SharedSummary", GiB(adapter.SharedUsed), GiB(adapter.SharedLimit)) & vbCrLf &
                        T("ProcessSummary", GiB(adapter.ProcessUsage), GiB(adapter.ProcessBudget)) & vbCrLf &
                        T("Sensors", Number(adapter.Utilization, " %"), Number(adapter.Temperature, " °C"), Number(adapter.Power, " W"), Number(adapter.PowerLimit, " W")) & vbCrLf &
                        T("Engines", String.Join(" · ", adapter.Engines.OrderByDescending(Function(e) e.Value).Take(6).Select(Function(e) e.Key.Substring(e.Key.IndexOf("engtype_", StringComparison.Ordinal) + 8) & ": " & Number(Math.Min(100, e.Value), " %"))))
        ' A gauge is disabled when its value is unknown and then shows 0.
        _usage.IsEnabled = adapter.Utilization IsNot Nothing
        _usage.Value = adapter.Utilization.GetValueOrDefault()
        _memory.IsEnabled = adapter.DedicatedUsed IsNot Nothing AndAlso adapter.DedicatedTotal > 0
        ' Memory percent is used / total × 100, clamped to 0–100; 6 GiB of 8 GiB gives 75.
        _memory.Value = If(_memory.IsEnabled, Clamp(adapter.DedicatedUsed.GetValueOrDefault() / Math.Max(1, adapter.DedicatedTotal) * 100, 0, 100), 0)
        ' Pressure is flagged at 90 % load, 90 % dedicated memory, or process usage at 90 % of its
        ' budget; with a 4 GiB budget, usage from 3.6 GiB counts.
        If (adapter.Utilization.GetValueOrDefault() >= 90 OrElse _memory.Value >= 90 OrElse (adapter.ProcessBudget.GetValueOrDefault() > 0 AndAlso adapter.ProcessUsage.GetValueOrDefault() >= adapter.ProcessBudget.Value * 0.9)) Then _status.Text &= " · " & T("Pressure")
        ' Flags the view when either the dedicated memory or the load reading is missing.
        If adapter.DedicatedUsed Is Nothing OrElse adapter.Utilization Is Nothing Then _status.Text &= " · " & T("Unavailable")
        _status.ToolTip = String.Join(vbCrLf, _snapshot.Diagnostics)
        ' Replacing ItemsSource drops the user's column sort, so it is saved here and reapplied
        ' after every refresh.
        Dim sorts = _table.Items.SortDescriptions.ToArray()
        ' Rows convert bytes to MiB (divided by 1048576) and mark the application's own process in
        ' the Current column.
        _table.ItemsSource = adapter.Processes.Select(Function(process) New With {.Name = process.Name, .Pid = process.Pid, .Utilization = process.Utilization, .DedicatedMiB = If(process.Dedicated Is Nothing, CType(Nothing, Double?), process.Dedicated.Value / 1048576), .SharedMiB = If(process.Shared Is Nothing, CType(Nothing, Double?), process.Shared.Value / 1048576), .Current = If(process.IsCurrent, "RecMin X", "")}).ToArray()
        _table.Items.SortDescriptions.Clear()
        For Each sort In sorts
            _table.Items.SortDescriptions.Add(sort)
        Next
        DrawHistory()
    End Sub

    Private Sub DrawHistory()
        _chart.Children.Clear()
        ' Before any sample there is no selection, so an early resize leaves the chart empty.
        Dim selectedId = TryCast(_adapters.SelectedItem, GpuAdapterReading)?.Id
        If selectedId Is Nothing Then Return
        ' Only samples within two minutes of the latest snapshot are drawn.
        Dim samples = _history.Where(Function(sample) _snapshot.Time - sample.Time <= TimeSpan.FromMinutes(2)).ToArray(), polyline As Polyline = Nothing
        For Each sample In samples
            Dim point = sample.Adapters.FirstOrDefault(Function(a) a.Id = selectedId)
            ' A sample without a load value for this adapter ends the current line, so the next
            ' value starts a new polyline and leaves a gap.
            If point?.Utilization Is Nothing Then
                polyline = Nothing
            Else
                If polyline Is Nothing Then
                    polyline = New Polyline() With {.Stroke = Brushes.DodgerBlue, .StrokeThickness = 2}
                    _chart.Children.Add(polyline)
                End If
                ' Age 0 maps to the right edge and 120 s to the left; a 30 s old sample on an 800
                ' px chart lands at 0.75 × 800 = 600. Load 0 % is the bottom, 100 % the top, and
                ' 50 % on the 82 px canvas is y = 41.
                Dim x = Math.Max(0, 1 - ((_snapshot.Time - sample.Time).TotalSeconds / 120)) * _chart.ActualWidth
                polyline.Points.Add(New Point(x, _chart.Height * (1 - point.Utilization.Value / 100)))
            End If
        Next
    End Sub

    Private Sub ExportHistory(sender As Object, e As RoutedEventArgs)
        ' The default file name carries the current local timestamp.
        Dim dialog = New Microsoft.Win32.SaveFileDialog With {.Title = T("Export"), .Filter = "CSV (*.csv)|*.csv", .FileName = "RecMin_GPU_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"}
        If Not dialog.ShowDialog(Me) Then Return
        Try
            SaveHistory(dialog.FileName)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, T("ExportFailed") & vbCrLf & ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Sub SaveHistory(path As String)
        ' Overwrites any existing file and writes UTF-8 with a byte order mark.
        Using writer As New StreamWriter(path, False, New UTF8Encoding(True))
            writer.WriteLine("Time;GPU;LUID;LoadPercent;DedicatedUsedBytes;DedicatedTotalBytes;SharedUsedBytes;SharedLimitBytes;RecMinUsageBytes;RecMinBudgetBytes;TemperatureC;PowerW;PowerLimitW;PID;Process;ProcessLoadPercent;ProcessDedicatedBytes;ProcessSharedBytes")
            For Each sample In _history
                For Each adapter In sample.Adapters
                    ' Thirteen adapter fields are repeated on every row of the sample, so each row
                    ' stands alone.
                    Dim adapterFields = New String() {sample.Time.ToString("O"), adapter.Name, adapter.Id, Raw(adapter.Utilization), Raw(adapter.DedicatedUsed), Raw(adapter.DedicatedTotal), Raw(adapter.SharedUsed), Raw(adapter.SharedLimit), Raw(adapter.ProcessUsage), Raw(adapter.ProcessBudget), Raw(adapter.Temperature), Raw(adapter.Power), Raw(adapter.PowerLimit)}
                    ' The adapter row is padded with five empty fields so it matches the 18 header
                    ' columns.
                    writer.WriteLine(String.Join(";", adapterFields.Concat(Enumerable.Repeat("", 5)).Select(AddressOf Csv)))
                    For Each process In adapter.Processes
                        ' One row per process, the adapter fields followed by the five process
                        ' fields.
                        writer.WriteLine(String.Join(";", adapterFields.Concat({process.Pid.ToString(), process.Name, Raw(process.Utilization), Raw(process.Dedicated), Raw(process.Shared)}).Select(AddressOf Csv)))
                    Next
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Round-trip format in the invariant culture keeps full precision and a '.' decimal separator
    ''' regardless of UI language; Nothing gives an empty field.
    ''' </summary>
    Private Shared Function Raw(value As Double?) As String
        Return If(value Is Nothing, "", value.Value.ToString("R", CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Csv(value As String) As String
        ' Values starting with =, +, - or @ after leading spaces get an apostrophe so spreadsheets
        ' read them as text, for example =A1 becomes '=A1; quotes are then doubled and the field
        ' is quoted, so ab"c becomes "ab""c".
        If value.TrimStart().StartsWith("=") OrElse value.TrimStart().StartsWith("+") OrElse value.TrimStart().StartsWith("-") OrElse value.TrimStart().StartsWith("@") Then value = "'" & value
        Return """" & value.Replace("""", """""") & """"
    End Function

    Private Async Function RefreshAsync() As Task
        ' This guard sits before the Try, so a skipped call never reaches the Finally that clears
        ' _busy or disposes.
        If _busy OrElse _closed OrElse _paused Then Return
        _busy = True
        Try
            ' The sampler runs on a pool thread; the rest continues on the UI thread, where the
            ' controls may be touched.
            Dim sample = Await Task.Run(Function() _sampler.Sample())
            ' A sample finishing after close is discarded; the Finally block still disposes the
            ' sampler.
            If _closed Then Return
            _snapshot = sample
            _lastError = Nothing
            _history.Add(sample)
            ' The count cap removes one oldest entry, then entries more than 15 minutes older than
            ' the new sample are dropped.
            If _history.Count > HistoryLimit Then _history.RemoveAt(0)
            _history.RemoveAll(Function(entry) sample.Time - entry.Time > TimeSpan.FromMinutes(15))
            ' The previous selection is remembered by Id because the adapter objects are new in
            ' every sample.
            Dim selectedId = TryCast(_adapters.SelectedItem, GpuAdapterReading)?.Id
            _adapters.ItemsSource = sample.Adapters
            _adapters.SelectedItem = sample.Adapters.FirstOrDefault(Function(a) a.Id = selectedId)
            ' If that adapter is gone, fall back to the one GpuRenderingSelection reports for
            ' rendering, then to the first adapter.
            If _adapters.SelectedItem Is Nothing Then _adapters.SelectedItem = sample.Adapters.FirstOrDefault(Function(a) a.Id = GpuRenderingSelection.MonitorId(GpuRenderingSelection.Current))
            If _adapters.SelectedItem Is Nothing AndAlso sample.Adapters.Count > 0 Then _adapters.SelectedIndex = 0
            Render()
        Catch ex As Exception
            If Not _closed Then
                _lastError = ex.Message
                _status.Text = T("Error") & " " & ex.Message
            End If
        Finally
            _busy = False
            If _closed Then _sampler.Dispose()
        End Try
    End Function

End Class
