' Computes a grade–tonnage curve for one block group of a project and shows it as a chart and a
' table, which can be copied to the clipboard or saved as CSV or PNG. When the window loads,
' InitializeAsync fills the field lists, resolves metadata on a worker thread and picks default
' fields. It then runs CalculateAsync, which captures a snapshot and prepares a curve only when
' the geometry revision or the chosen fields changed, and evaluates that curve over the typed
' range. The flags _busy and _initializing and one shared CancellationTokenSource decide which
' controls are enabled; a close request made during work cancels it, and the window closes when
' the work ends. Every export first checks that the group and the geometry revision still match
' those of the stored result.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class GradeTonnageDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Table row bound by UpdateColumns through these property names; values are already multiplied
    ''' by the display scale, unlike the raw points in _result, and a null MeanGrade is shown as
    ''' "—".
    ''' </summary>
    Public Class CurveRow
        Public Property Cutoff As Double
        Public Property Tonnes As Double
        Public Property MeanGrade As Double?
        Public Property Blocks As Long
    End Class

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _index As Integer
    ''' <summary>
    ''' Group object taken at construction; CheckSource compares it by reference with the group now
    ''' at _index to detect that the source was replaced.
    ''' </summary>
    Private ReadOnly _group As BlockGroup
    Private ReadOnly _grade As New ComboBox With {.DisplayMemberPath = "Name", .MinWidth = 190}
    Private ReadOnly _weight As New ComboBox With {.DisplayMemberPath = "Name", .MinWidth = 190}
    ''' <summary>
    ''' Initial range and interval texts; the first successful calculation overwrites the range from
    ''' the curve's own minimum and maximum.
    ''' </summary>
    Private ReadOnly _minimum As New TextBox With {.Text = "0", .MinWidth = 105}
    Private ReadOnly _maximum As New TextBox With {.Text = "1", .MinWidth = 105}
    Private ReadOnly _intervals As New TextBox With {.Text = "10", .MinWidth = 95}
    Private ReadOnly _calculate As New Button With {.MinWidth = 110, .Padding = New Thickness(12, 5, 12, 5),
        .VerticalAlignment = VerticalAlignment.Bottom, .Margin = New Thickness(0, 0, 0, 3)}
    Private ReadOnly _copyTable As New Button
    Private ReadOnly _copyChart As New Button
    Private ReadOnly _saveCsv As New Button
    Private ReadOnly _savePng As New Button
    Private ReadOnly _close As New Button
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 6)}
    Private ReadOnly _weightInfo As New TextBlock With {.Margin = New Thickness(0, 6, 0, 4)}
    Private ReadOnly _options As New Expander With {.Margin = New Thickness(0, 4, 0, 0)}
    Private ReadOnly _chartTitle As New TextBox With {.MinWidth = 230}
    Private ReadOnly _palette As New ComboBox With {.MinWidth = 180}
    Private ReadOnly _showValues As New CheckBox With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
    Private ReadOnly _showMarkers As New CheckBox With {.IsChecked = True, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
    Private ReadOnly _chart As New GradeTonnageChart
    Private ReadOnly _background As New ModelColorButton(New ModelColorPreferences("GradeTonnage", Nothing), "Background", System.Drawing.Color.White.ToArgb)
    Private ReadOnly _table As New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = False, .CanUserAddRows = False,
        .CanUserDeleteRows = False, .HeadersVisibility = DataGridHeadersVisibility.Column, .ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader,
        .EnableRowVirtualization = True, .MinHeight = 100}
    ''' <summary>
    ''' Cache reused between calculations while the snapshot revision and both field indexes still
    ''' match; it is dropped on any failure other than cancellation.
    ''' </summary>
    Private _snapshot As BlockReportOperations.SnapshotData
    Private _curve As GradeTonnageCurve
    Private _curveGrade As Integer
    Private _curveWeight As Integer
    ''' <summary>
    ''' Geometry revision of the snapshot that produced _result; ExportAction refuses to export once
    ''' the project revision differs.
    ''' </summary>
    Private _resultRevision As Long
    ''' <summary>
    ''' Last title generated automatically, kept so that a title the user typed is preserved while
    ''' one still equal to the default follows the grade field.
    ''' </summary>
    Private _defaultChartTitle As String = ""
    Private _busy As Boolean
    Private _initializing As Boolean
    Private _initialized As Boolean
    Private _closed As Boolean
    Private _closingRequested As Boolean
    ''' <summary>
    ''' Exists only while InitializeAsync or CalculateAsync runs; the Closing handler cancels it
    ''' through a null-conditional call.
    ''' </summary>
    Private _cancellation As System.Threading.CancellationTokenSource

    ''' <summary>
    ''' Runs a copy or save only if the source group is unchanged and _result comes from the current
    ''' revision; an ArgumentException is mapped through ErrorText, and any other exception, such as
    ''' a failed file write, shows ExportFailed.
    ''' </summary>
    Private Sub ExportAction(action As Action)
        Try
            CheckSource()
            If _result Is Nothing OrElse _resultRevision <> _project.GeometryRevision Then Throw New ArgumentException("SourceChanged")
            action.Invoke()
        Catch ex As Exception
            _status.Text = If(TypeOf ex Is ArgumentException, ErrorText(ex), T("ExportFailed"))
        End Try
    End Sub

    ''' <summary>
    ''' Header cells are quoted with inner quotes doubled; data cells use raw points scaled here, so
    ''' a cutoff of 0.025 on a percentage field is written as 2.500, and an empty mean grade gives
    ''' an empty cell.
    ''' </summary>
    Public Function TableText(separator As String) As String
        If _result Is Nothing Then Return ""
        Dim selected = DirectCast(_grade.SelectedItem, BlockFieldDef)
        Dim scale = If(selected.DisplayAsPercentage, 100.0, 1.0)
        Dim quote As Func(Of String, String) = Function(value As String) """" & value.Replace("""", """""") & """"
        Dim output As New System.Text.StringBuilder
        output.AppendLine(String.Join(separator, {
            T("Cutoff") & " — " & selected.Name & If(selected.DisplayAsPercentage, " (%)", ""),
            T("Tonnes"), T("MeanGrade") & If(selected.DisplayAsPercentage, " (%)", ""), T("Blocks")}.Select(quote)))
        For Each point In _result.Points
            output.AppendLine(String.Join(separator, {
                (point.Cutoff * scale).ToString("F3", Globalization.CultureInfo.CurrentCulture),
                point.Tonnes.ToString("F0", Globalization.CultureInfo.CurrentCulture),
                If(point.MeanGrade.HasValue, (point.MeanGrade.Value * scale).ToString("F3", Globalization.CultureInfo.CurrentCulture), ""),
                point.Blocks.ToString(Globalization.CultureInfo.CurrentCulture)}))
        Next
        Return output.ToString
    End Function

    ''' <summary>
    ''' Pixel size is the laid-out size in device-independent units times the DPI scale, rounded up,
    ''' at least 1; an 800×500 chart at 150% gives 1200×750 pixels.
    ''' </summary>
    Private Function ChartImage() As System.Windows.Media.Imaging.BitmapSource
        _chart.UpdateLayout()
        Dim dpi = System.Windows.Media.VisualTreeHelper.GetDpi(_chart)
        Dim bitmap As New System.Windows.Media.Imaging.RenderTargetBitmap(Math.Max(1, CInt(Math.Ceiling(_chart.ActualWidth * dpi.DpiScaleX))),
            Math.Max(1, CInt(Math.Ceiling(_chart.ActualHeight * dpi.DpiScaleY))), dpi.PixelsPerInchX, dpi.PixelsPerInchY, System.Windows.Media.PixelFormats.Pbgra32)
        bitmap.Render(_chart)
        ' Freezing makes the bitmap immutable before it goes to the clipboard or to the PNG
        ' encoder.
        bitmap.Freeze()
        Return bitmap
    End Function

    Private Sub SaveCsv()
        ExportAction(Sub()
                         Dim dialog As New Microsoft.Win32.SaveFileDialog With {.Filter = T("CsvFilter"), .DefaultExt = ".csv", .FileName = "tonnes-grade.csv"}
                         ' Cells are separated by the current culture's list separator, and
                         ' UTF8Encoding(True) writes a byte-order mark at the start of the file.
                         If dialog.ShowDialog(Me) = True Then IO.File.WriteAllText(dialog.FileName, TableText(Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator), New System.Text.UTF8Encoding(True))
                     End Sub)
    End Sub

    Private Sub SavePng()
        ExportAction(Sub()
                         Dim dialog As New Microsoft.Win32.SaveFileDialog With {.Filter = T("PngFilter"), .DefaultExt = ".png", .FileName = "tonnes-grade.png"}
                         If Not dialog.ShowDialog(Me) Then Exit Sub
                         Dim encoder As New System.Windows.Media.Imaging.PngBitmapEncoder
                         encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(ChartImage))
                         Using stream = IO.File.Create(dialog.FileName)
                             encoder.Save(stream)
                         End Using
                     End Sub)
    End Sub

    ' Último resultado calculado.
    Private _result As GradeTonnageResult
    Public ReadOnly Property LastResult As GradeTonnageResult
        Get
            Return _result
        End Get
    End Property

    ''' <summary>
    ''' Looks up every text of this dialog in the GradeTonnage localization section, passing args on
    ''' for formatting.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("GradeTonnage", key, args)
    End Function

    ''' <summary>
    ''' Throws EmptySource when the group at index is not available, then builds the whole layout in
    ''' code: parameters and options on top, buttons at the bottom, chart and table in between.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, index As Integer)
        If Not BlockReportOperations.Available(project, index) Then Throw New ArgumentException("EmptySource")
        _project = project
        _index = index
        _group = project.Bloques.Groups(index)
        Title = T("Title", _group.Name)
        Width = 1050
        Height = 820
        MinWidth = 850
        MinHeight = 680
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim root As New DockPanel With {.Margin = New Thickness(16)}
        Dim topPanel As New StackPanel
        DockPanel.SetDock(topPanel, Dock.Top)
        topPanel.Children.Add(New TextBlock With {.Text = T("Source", _group.Name), .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap})
        topPanel.Children.Add(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 8)})

        Dim parameters As New WrapPanel
        ' Each parameter gets a localized caption stacked above its input control.
        For Each item In {
            (Text:="Grade", Control:=CType(_grade, Control)),
            (Text:="Minimum", Control:=CType(_minimum, Control)),
            (Text:="Maximum", Control:=CType(_maximum, Control)),
            (Text:="Intervals", Control:=CType(_intervals, Control))}
            Dim stack As New StackPanel With {.Margin = New Thickness(0, 0, 12, 3)}
            stack.Children.Add(New TextBlock With {.Text = T(item.Text), .Margin = New Thickness(0, 0, 0, 3)})
            stack.Children.Add(item.Control)
            parameters.Children.Add(stack)
        Next
        _calculate.Content = T("Calculate")
        parameters.Children.Add(_calculate)
        topPanel.Children.Add(parameters)
        topPanel.Children.Add(_weightInfo)
        _options.Header = T("Options")
        Dim optionsPanel As New WrapPanel With {.Margin = New Thickness(0, 5, 0, 5)}
        optionsPanel.Children.Add(_weight)
        optionsPanel.Children.Add(New TextBlock With {.Text = T("WeightHint"), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 650, .Margin = New Thickness(10, 0, 0, 0)})
        _options.Content = optionsPanel
        topPanel.Children.Add(_options)
        Dim statusScroll = WorkspaceScroll(_status)
        statusScroll.MaxHeight = 60
        topPanel.Children.Add(statusScroll)
        ' The top area is capped at 260 units and scrolls, so the chart and table keep the
        ' remaining height.
        Dim topScroll = WorkspaceScroll(topPanel)
        topScroll.MaxHeight = 260
        DockPanel.SetDock(topScroll, Dock.Top)
        root.Children.Add(topScroll)

        Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        DockPanel.SetDock(buttons, Dock.Bottom)
        For Each item In {
            (Text:="CopyTable", Button:=_copyTable), (Text:="CopyChart", Button:=_copyChart), (Text:="SaveCsv", Button:=_saveCsv),
            (Text:="SavePng", Button:=_savePng), (Text:="Close", Button:=_close)}
            item.Button.Content = T(item.Text)
            item.Button.MinWidth = 100
            item.Button.Margin = New Thickness(4)
            item.Button.Padding = New Thickness(10, 6, 10, 6)
            buttons.Children.Add(item.Button)
        Next
        root.Children.Add(buttons)

        Dim appearance As New WrapPanel With {.Margin = New Thickness(0, 4, 0, 8)}
        For Each item In {
            (Text:="ChartTitle", Control:=CType(_chartTitle, Control)),
            (Text:="Palette", Control:=CType(_palette, Control))}
            Dim stack As New StackPanel With {.Margin = New Thickness(0, 0, 12, 0)}
            stack.Children.Add(New TextBlock With {.Text = T(item.Text), .Margin = New Thickness(0, 0, 0, 3)})
            stack.Children.Add(item.Control)
            appearance.Children.Add(stack)
        Next
        ' The order of these items fixes the palette index passed to the chart by
        ' UpdateChartAppearance.
        For Each item In {"PaletteClassic", "PaletteOcean", "PaletteForest", "PalettePlum"}
            _palette.Items.Add(T(item))
        Next
        _palette.SelectedIndex = 0
        _showValues.Content = T("ShowValues")
        _showMarkers.Content = T("ShowMarkers")
        Dim backgroundPanel As New StackPanel With {.Margin = New Thickness(0, 0, 12, 0)}
        backgroundPanel.Children.Add(New TextBlock With {.Text = T("ChartBackground"), .Margin = New Thickness(0, 0, 0, 3)})
        backgroundPanel.Children.Add(_background)
        appearance.Children.Add(backgroundPanel)
        AutomationProperties.SetName(_background, T("ChartBackground"))
        _background.ToolTip = T("ChartBackground")
        AddHandler _background.ColorChanged, Sub() UpdateChartAppearance()
        ' Applied once here so the chart starts with the stored background color before any result
        ' exists.
        UpdateChartAppearance()
        appearance.Children.Add(_showMarkers)
        appearance.Children.Add(_showValues)
        topPanel.Children.Add(appearance)
        AddHandler _chartTitle.TextChanged, Sub() UpdateChartAppearance()
        AddHandler _palette.SelectionChanged, Sub() UpdateChartAppearance()
        AddHandler _showValues.Click, Sub() UpdateChartAppearance()
        AddHandler _showMarkers.Click, Sub() UpdateChartAppearance()

        Dim body As New Grid
        ' Chart and table share the height 2:1, with a 6-unit splitter row between them.
        body.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(2, GridUnitType.Star)})
        body.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(6)})
        body.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        Dim preview = New Border With {.Child = _chart, .BorderBrush = System.Windows.Media.Brushes.Gray, .BorderThickness = New Thickness(1)}
        BindModelPreview(preview, Sub() _chart.InvalidateVisual())
        body.Children.Add(preview)
        Dim splitter As New GridSplitter With {.Height = 6, .HorizontalAlignment = HorizontalAlignment.Stretch, .VerticalAlignment = VerticalAlignment.Stretch}
        Grid.SetRow(splitter, 1)
        body.Children.Add(splitter)
        Grid.SetRow(_table, 2)
        body.Children.Add(_table)
        root.Children.Add(body)
        Content = root
        ' Creates the columns before any result so the empty table already has headers.
        UpdateColumns(False)
        AddHandler _table.SizeChanged, Sub() FitTableColumns()
        ' Initialization waits for Loaded; the _initialized flag makes any later Loaded event do
        ' nothing.
        AddHandler Loaded, Async Sub() Await InitializeAsync()

        AddHandler _calculate.Click, Async Sub() Await CalculateAsync(False)
        ' A field change recalculates with resetRange True so the range follows the new curve;
        ' changes are ignored while initializing, because InitializeAsync runs its own calculation
        ' after setting the defaults.
        AddHandler _grade.SelectionChanged, Async Sub() If Not (_initializing OrElse _busy) Then Await CalculateAsync(True)
        AddHandler _weight.SelectionChanged, Async Sub() If Not (_initializing OrElse _busy) Then Await CalculateAsync(True)
        ' Editing the range or interval count does not recalculate; ParametersChanged only clears
        ' the old result and asks for a new calculation.
        For Each item In {_minimum, _maximum, _intervals}
            AddHandler item.TextChanged, Sub() ParametersChanged()
        Next
        AddHandler _copyTable.Click, Sub() ExportAction(Sub() Clipboard.SetText(TableText(vbTab)))
        AddHandler _copyChart.Click, Sub() ExportAction(Sub() Clipboard.SetImage(ChartImage))
        AddHandler _saveCsv.Click, Sub() SaveCsv()
        AddHandler _savePng.Click, Sub() SavePng()
        AddHandler _close.Click, Sub() Close()
        ' While work runs the close is refused, remembered and the work cancelled; the finally
        ' blocks call Close again after SetBusy(False), and that second close is no longer
        ' refused.
        AddHandler Closing, Sub(sender, e)
                                If _busy Then e.Cancel = True : _closingRequested = True : _cancellation?.Cancel()
                            End Sub
        AddHandler Closed, Sub() _closed = True
        SetBusy(False)
    End Sub

    ''' <summary>
    ''' Inputs are enabled only when idle and not initializing; export buttons also need a result.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        _busy = value
        For Each item In New Object() {_grade, _weight, _minimum, _maximum, _intervals, _calculate}
            CType(item, Control).IsEnabled = Not value AndAlso Not _initializing
        Next
        For Each item In {_copyTable, _copyChart, _saveCsv, _savePng}
            item.IsEnabled = Not value AndAlso _result IsNot Nothing
        Next
    End Sub

    ''' <summary>
    ''' Clears the displayed result only; the cached snapshot and curve stay so a later calculation
    ''' can reuse them.
    ''' </summary>
    Private Sub ClearResult()
        _result = Nothing
        _table.ItemsSource = Nothing
        _chart.SetResult(Nothing, False, "")
        For Each item In {_copyTable, _copyChart, _saveCsv, _savePng}
            item.IsEnabled = False
        Next
    End Sub

    Private Sub ParametersChanged()
        ' CalculateAsync writes the range texts while _busy is set, so this guard stops that write
        ' from clearing the result being produced.
        If _busy OrElse _initializing Then Exit Sub
        ClearResult()
        _status.Text = T("Recalculate")
    End Sub

    Private Sub CheckSource()
        If Not BlockReportOperations.Available(_project, _index) OrElse _
           Not ReferenceEquals(_group, _project.Bloques.Groups(_index)) Then
            Throw New ArgumentException("SourceChanged")
        End If
    End Sub

    ''' <summary>
    ''' The alpha of the chosen color is dropped, and a palette index of -1 (no selection) becomes
    ''' 0.
    ''' </summary>
    Private Sub UpdateChartAppearance()
        Dim backgroundColor = System.Drawing.Color.FromArgb(_background.SelectedColorArgb)
        _chart.ChartBackground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(backgroundColor.R, backgroundColor.G, backgroundColor.B))
        _chart.SetAppearance(_chartTitle.Text, Math.Max(0, _palette.SelectedIndex), CBool(_showValues.IsChecked), CBool(_showMarkers.IsChecked))
    End Sub

    ''' <summary>
    ''' Tries the current culture first, then the invariant one, so "1.5" typed under a culture with
    ''' a decimal comma still reads as 1.5; the value must also pass IsFinite.
    ''' </summary>
    Private Shared Function ReadNumber(text As String, ByRef value As Double) As Boolean
        Return (Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) OrElse
                Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)) AndAlso
               IsFinite(value)
    End Function

    ''' <summary>
    ''' Exception messages are used as localization keys: value exceptions are formatted with field
    ''' name and X, Y, Z; listed keys come from this dialog's section or the report formatter's;
    ''' anything else shows Failed.
    ''' </summary>
    Private Shared Function ErrorText(ex As Exception) As String
        Dim valueException = TryCast(ex, BlockReportValueException)
        If valueException IsNot Nothing Then _
            Return BlockReportFormatter.T("FieldProblem", BlockReportFormatter.T(valueException.Message), valueException.Field,
                                          valueException.X, valueException.Y, valueException.Z)
        If {"NoWeight", "NoGrade", "NoGrades", "InvalidFields", "InvalidParameters",
            "SourceChanged", "InvalidTotals"}.Contains(ex.Message) Then Return T(ex.Message)
        If {"MetadataReadFailed", "DataReadFailed", "DuplicateDatabaseKey",
            "FieldChanged", "EmptySource"}.Contains(ex.Message) Then Return BlockReportFormatter.T(ex.Message)
        Return T("Failed")
    End Function

    ''' <summary>
    ''' Rebuilds the four columns; with a percentage grade the Cutoff and MeanGrade headers get "
    ''' (%)". Tonnes and Blocks use N0 here, with group separators, whereas TableText uses F0 and
    ''' plain integers.
    ''' </summary>
    Private Sub UpdateColumns(percentage As Boolean)
        _table.Columns.Clear()
        For Each item In {("Cutoff", "F3"), ("Tonnes", "N0"), ("MeanGrade", "F3"), ("Blocks", "N0")}
            _table.Columns.Add(New DataGridTextColumn With {
                .Header = T(item.Item1) & If(percentage AndAlso (item.Item1 = "Cutoff" OrElse item.Item1 = "MeanGrade"), " (%)", ""),
                .MinWidth = 140, .Width = New DataGridLength(1, DataGridLengthUnitType.Star),
                .Binding = New System.Windows.Data.Binding(item.Item1) With {.StringFormat = item.Item2, .TargetNullValue = "—",
                                                               .ConverterCulture = Globalization.CultureInfo.CurrentCulture}})
        Next
        FitTableColumns()
    End Sub

    ''' <summary>
    ''' Shares the table width minus 18 units equally, at least 140 per column; 800 units and 4
    ''' columns give 195.5 each. Columns already within half a unit are left alone so SizeChanged
    ''' does not reset them needlessly.
    ''' </summary>
    Private Sub FitTableColumns()
        If _table.ActualWidth <= 0 OrElse _table.Columns.Count = 0 Then Return
        Dim columnWidth = Math.Max(140, (_table.ActualWidth - 18) / _table.Columns.Count)
        For Each column In _table.Columns
            If column.Width.UnitType = DataGridLengthUnitType.Pixel AndAlso Math.Abs(column.Width.Value - columnWidth) <= 0.5 Then Continue For
            column.Width = New DataGridLength(columnWidth)
        Next
    End Sub

    ''' <summary>
    ''' Runs once; inputs stay disabled until it finishes, and any calculation it triggers starts
    ''' only after its finally block.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        If _initialized Then Return
        _initialized = True
        _initializing = True
        _cancellation = New System.Threading.CancellationTokenSource
        SetBusy(True)
        _status.Text = T("Reading")
        Dim calculate As Boolean
        Try
            ' Captured on the UI thread so both combo boxes can list the numeric fields before the
            ' slower metadata step.
            Dim snapshot = BlockReportOperations.Capture(_project, _index, False)
            Dim fields = BlockReportOperations.NumericFields(snapshot)
            _grade.ItemsSource = fields
            _weight.ItemsSource = fields
            _options.IsExpanded = True
            ' Metadata is resolved off the UI thread with the shared token, so closing the window
            ' cancels this wait.
            Await Task.Run(Function() BlockReportOperations.ResolveMetadata(snapshot, _cancellation.Token))
            ' The window closed during the wait; returning still runs the finally block.
            If _closed Then Return
            _grade.SelectedItem = GradeTonnageOperations.DefaultGrade(snapshot)
            _weight.SelectedItem = GradeTonnageOperations.DefaultWeight(snapshot)
            ' The options panel stays open only when no default weight field was found, so the
            ' user can pick one.
            _options.IsExpanded = _weight.SelectedItem Is Nothing
            calculate = True
        Catch cancelEx As OperationCanceledException
            _status.Text = T("Canceled")
        Catch initializeEx As Exception
            _status.Text = ErrorText(initializeEx)
        Finally
            ' _initializing is cleared before SetBusy so the inputs become enabled; the token is
            ' disposed, and a pending close is carried out.
            _initializing = False
            SetBusy(False)
            _cancellation.Dispose()
            _cancellation = Nothing
            If _closingRequested Then Close()
        End Try
        ' Calculates only after a successful initialization with no close pending; by now _busy is
        ' False, so CalculateAsync's guard lets it run.
        If Not calculate OrElse _closingRequested OrElse _closed Then Return
        Await CalculateAsync(True)
    End Function

    Public Async Function CalculateAsync(Optional resetRange As Boolean = False) As Task
        ' Returns at once while other work runs or the window is closing, so two calculations
        ' never share the token.
        If _busy OrElse _closed OrElse _closingRequested Then Return
        ' Clearing first means every exit below leaves no stale chart or table behind.
        ClearResult()
        Dim grade = TryCast(_grade.SelectedItem, BlockFieldDef)
        Dim weight = TryCast(_weight.SelectedItem, BlockFieldDef)
        If grade Is Nothing Then
            _status.Text = T("NoGrade")
            Return
        End If
        If weight Is Nothing Then
            ' Opening the options panel shows the weight combo box that needs a choice.
            _options.IsExpanded = True
            _status.Text = T("NoWeight")
            Return
        End If
        _weightInfo.Text = T("WeightUsed", weight.Name)
        ' Text boxes and the table use display units and the curve uses raw units: with a
        ' percentage grade, a minimum typed as 1.5 reaches Calculate as 0.015.
        Dim scale = If(grade.DisplayAsPercentage, 100.0, 1.0)
        _cancellation = New System.Threading.CancellationTokenSource
        SetBusy(True)
        _status.Text = T("Calculating")
        Try
            CheckSource()
            ' A new snapshot and curve are needed when none is cached, the geometry revision moved
            ' on, or the grade or weight field changed.
            If _curve Is Nothing OrElse _snapshot Is Nothing OrElse _snapshot.Revision <> _project.GeometryRevision OrElse
                _curveGrade <> grade.Index OrElse _curveWeight <> weight.Index Then
                Dim snapshot As BlockReportOperations.SnapshotData
                snapshot = Await Task.Run(Function() BlockReportOperations.Capture(_project, _index, True))
                Dim curve = Await Task.Run(Function() GradeTonnageOperations.Prepare(snapshot, grade, weight, _cancellation.Token, Nothing))
                ' After the awaits, cancellation and the source are checked again, and the new
                ' snapshot must still match the current revision before it is cached.
                _cancellation.Token.ThrowIfCancellationRequested()
                CheckSource()
                If snapshot.Revision <> _project.GeometryRevision Then Throw New ArgumentException("SourceChanged")
                _snapshot = snapshot
                _curve = curve
                _curveGrade = grade.Index
                _curveWeight = weight.Index
            End If
            If resetRange Then
                ' The curve's range is rounded outward to two decimals: a raw minimum of 0.01234
                ' on a percentage field gives 1.23, and a maximum of 0.045678 gives 4.57.
                If Not IsFinite(_curve.Minimum * scale) OrElse Not IsFinite(_curve.Maximum * scale) Then _
                    Throw New ArgumentException("InvalidParameters")
                _minimum.Text = (Math.Floor(_curve.Minimum * scale * 100) / 100).ToString("F2", Globalization.CultureInfo.CurrentCulture)
                _maximum.Text = (Math.Ceiling(_curve.Maximum * scale * 100) / 100).ToString("F2", Globalization.CultureInfo.CurrentCulture)
            End If
            Dim minimum, maximum As Double
            Dim intervals As Integer
            ' Minimum may equal maximum; intervals must be an integer from 1 to 10000, otherwise
            ' InvalidParameters is shown.
            If Not ReadNumber(_minimum.Text, minimum) OrElse Not ReadNumber(_maximum.Text, maximum) OrElse maximum < minimum OrElse
                Not Integer.TryParse(_intervals.Text, intervals) OrElse intervals < 1 OrElse intervals > 10000 Then _
                Throw New ArgumentException("InvalidParameters")
            Dim result = Await Task.Run(Function() _curve.Calculate(minimum / scale, maximum / scale, intervals, _cancellation.Token))
            _cancellation.Token.ThrowIfCancellationRequested()
            CheckSource()
            ' Checked again after the worker step so a result is never stored for geometry that
            ' changed meanwhile.
            If _snapshot.Revision <> _project.GeometryRevision Then Throw New ArgumentException("SourceChanged")
            _result = result
            ' Stored so ExportAction can reject exports once the geometry changes.
            _resultRevision = _snapshot.Revision
            UpdateColumns(grade.DisplayAsPercentage)
            ' Rows are built once into an array with values in display units, leaving MeanGrade
            ' null when the point has none.
            _table.ItemsSource = result.Points.Select(Function(p) New CurveRow With {
                .Cutoff = p.Cutoff * scale, .Tonnes = p.Tonnes,
                .MeanGrade = If(p.MeanGrade Is Nothing, Nothing, p.MeanGrade * scale), .Blocks = p.Blocks}).ToArray
            Dim defaultTitle = _group.Name & " — " & grade.Name
            ' The title is replaced only if empty or still the previous default; a title the user
            ' edited is kept.
            If String.IsNullOrWhiteSpace(_chartTitle.Text) OrElse _chartTitle.Text = _defaultChartTitle Then _chartTitle.Text = defaultTitle
            _defaultChartTitle = defaultTitle
            _chart.SetResult(result, grade.DisplayAsPercentage, _chartTitle.Text)
            UpdateChartAppearance()
            _status.Text = T("Ready", result.SourceBlocks, result.Points.Count, result.MissingGrades)
        Catch cancelEx As OperationCanceledException
            ' Cancellation keeps the cached curve, while other failures below also drop the
            ' snapshot and curve so the next run captures again.
            ClearResult()
            _status.Text = T("Canceled")
        Catch calculateEx As Exception
            _snapshot = Nothing
            _curve = Nothing
            ClearResult()
            _status.Text = ErrorText(calculateEx)
        Finally
            ' The token is disposed and nulled on every path, and a close refused during the work
            ' is done now.
            SetBusy(False)
            _cancellation.Dispose()
            _cancellation = Nothing
            If _closingRequested Then Close()
        End Try
    End Function
End Class
