' Lets the user pick numeric assay fields from a drillhole group, build composites from them and,
' unless running in composites-only mode, estimate block values with the IDW options and write
' them into a block group. Control flows from the Generate button (ReadMappings and
' ReadComposites, then a captured snapshot and AssayComposites.Generate on a worker task) to the
' sample grid, then from Calculate (BlockIdwInterpolation.Calculate on a worker task) to the
' result grid and summary, and finally to Apply or CreateNode. The shared fields _snapshot,
' _result and _cancellation gate every step. Editing any input calls InvalidateComposites or
' InvalidateResult, which throws away the downstream state so that stale results cannot be
' committed.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports MelviLor.BlockInterpolationOperations
Imports GalvaRo.Blocks
Imports GarmeRen

Public Class BlockInterpolationDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Turns a bound assay value into a frozen brush taken from the field's legend.
    ''' ApplyAssayCellLegend creates two instances per column, one for the cell background and one
    ''' (foreground = True) for the text. Both resolve the same value, so the text colour is always
    ''' worked out from the background that the same cell shows.
    ''' </summary>
    Private NotInheritable Class AssayCellBrushConverter
        Implements IValueConverter

        Private ReadOnly _legend As LegendDefinition
        Private ReadOnly _foreground As Boolean

        Public Sub New(legend As LegendDefinition, foreground As Boolean)
            _legend = legend
            _foreground = foreground
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
            ' Returning UnsetValue makes the binding fall back to the cell's normal brush, so
            ' empty cells keep the grid colours instead of a legend colour.
            If value Is Nothing OrElse value Is DBNull.Value OrElse value Is DependencyProperty.UnsetValue Then Return DependencyProperty.UnsetValue
            ' A value the legend does not resolve gets White as its default ARGB. The result is
            ' then passed through OpaqueBackground against white before use.
            Dim resolved = MelviLor.SondeoSampleLegendResolver.OpaqueBackground(
                System.Drawing.Color.FromArgb(MelviLor.SondeoAssayColorResolver.ResolveColor(value, _legend, System.Drawing.Color.White.ToArgb())),
                System.Drawing.Color.White)
            ' The foreground converter replaces the background colour with the text colour that
            ' TextColor derives from it, so the text follows whatever background the legend
            ' produced.
            If _foreground Then resolved = MelviLor.SondeoSampleLegendResolver.TextColor(resolved)
            ' Only R, G and B are copied, so the WPF brush is always fully opaque. Freezing makes
            ' the brush immutable, which lets WPF share it without change tracking.
            Dim brush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(resolved.R, resolved.G, resolved.B))
            brush.Freeze()
            Return brush
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
            ' Legend brushes are display-only, so nothing is ever written back to the sample.
            Return Binding.DoNothing
        End Function

    End Class

    ''' <summary>
    ''' Holds one numeric assay field offered on the Sources page. Index is the field's position in
    ''' the hole group's AssayFields, not its position in _fields, and it becomes
    ''' FieldMapping.SourceIndex. Target, Multiply and Add are only shown outside composites-only
    ''' mode.
    ''' </summary>
    Private Class MappingRow
        Public Index As Integer
        Public Name As String
        Public Include As CheckBox
        Public Target As TextBox
        Public Multiply As TextBox
        Public Add As TextBox
    End Class

    ''' <summary>
    ''' Holds the controls of one of the four category cards. They are paired by position with
    ''' BlockIdwOptions.Categories in ReadIdw and RestoreParameters.
    ''' </summary>
    Private Class CategoryRow
        Public Enabled As CheckBox
        Public Distance As TextBox
        Public Minimum As TextBox
        Public Condition As ComboBox
    End Class

    ''' <summary>
    ''' Grid adapter around one AssayComposite. Most properties are read-only views, but Radius and
    ''' Power write straight into the wrapped sample, so a grid edit changes the object held in
    ''' _samples. Values is indexed in the order of the checked fields, matching the "Values[i]"
    ''' column paths.
    ''' </summary>
    Public Class SampleRow
        Public Property Sample As AssayComposite
        Public ReadOnly Property Hole As String
            Get
                Return Sample.HoleName
            End Get
        End Property
        Public ReadOnly Property From As Double
            Get
                Return Sample.From
            End Get
        End Property
        Public ReadOnly Property [To] As Double
            Get
                Return Sample.To
            End Get
        End Property
        Public ReadOnly Property East As Double
            Get
                Return Sample.Point.X
            End Get
        End Property
        Public ReadOnly Property North As Double
            Get
                Return Sample.Point.Y
            End Get
        End Property
        Public ReadOnly Property Elevation As Double
            Get
                Return Sample.Point.Z
            End Get
        End Property
        Public ReadOnly Property Domain As String
            Get
                Return Sample.Domain
            End Get
        End Property
        ''' <summary>
        ''' An empty cell maps to Nothing, which stores no per-sample radius on the composite.
        ''' </summary>
        Public Property Radius As Double?
            Get
                Return Sample.Radius
            End Get
            Set(value As Double?)
                Sample.Radius = value
            End Set
        End Property
        Public Property Power As Double?
            Get
                Return Sample.Power
            End Get
            Set(value As Double?)
                Sample.Power = value
            End Set
        End Property
        Public ReadOnly Property Values As Double?()
            Get
                Return Sample.Values
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One preview row of the result grid. Values already has each mapping's multiplier and offset
    ''' applied.
    ''' </summary>
    Public Class ResultRow
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Z As Integer
        Public Property Category As Integer
        Public Property Samples As Integer
        Public Property Distance As Double?
        Public Property Values As Double?()
    End Class

    Private ReadOnly _domainMode As New ComboBox()
    Private ReadOnly _domainChoices As New ListBox() With {.Height = 155, .Margin = New Thickness(3)}
    Private ReadOnly _domainPanel As New StackPanel()
    Private ReadOnly _domainSearch As New TextBox() With {.Margin = New Thickness(3)}
    ''' <summary>
    ''' Ticked domain names for each filter mode index (1 or 2). Switching modes and coming back
    ''' restores the earlier ticks, and RestoreDomainFilter seeds it from the stored preferences.
    ''' </summary>
    Private ReadOnly _domainSelections As New Dictionary(Of Integer, String())()
    ''' <summary>
    ''' Filter mode whose names currently fill _domainChoices. LoadDomainChoices reads it to save
    ''' the ticks of the mode being left.
    ''' </summary>
    Private _shownDomainMode As Integer
    ''' <summary>
    ''' True while the names for a filter mode are still being loaded. UpdateButtons keeps Generate
    ''' disabled until then, so a half-filled list cannot become IncludedDomains.
    ''' </summary>
    Private _filterLoading As Boolean
    ''' <summary>
    ''' Incremented by every LoadDomainChoices call. A background load whose number no longer
    ''' matches is stale, and its result, error and cleanup are ignored.
    ''' </summary>
    Private _filterRequest As Integer
    Private ReadOnly _project As MelviLor.ProyectoGeom
    Private ReadOnly _holeIndex As Integer
    Private ReadOnly _blockIndex As Integer
    Private ReadOnly _refresh As Action
    Private ReadOnly _compositesOnly As Boolean
    Private ReadOnly _preferences As BlockInterpolationPreferences
    Private ReadOnly _preferenceDeposit As RMFreeCore.Models.RecMinDepositReference
    Private ReadOnly _tabs As New TabControl()
    Private ReadOnly _numbers As New Dictionary(Of String, TextBox)()
    Private ReadOnly _checks As New Dictionary(Of String, CheckBox)()
    Private ReadOnly _fields As New List(Of MappingRow)()
    Private ReadOnly _categoryRows As New List(Of CategoryRow)()
    Private ReadOnly _tail As New ComboBox()
    Private ReadOnly _categoryReference As New ComboBox()
    Private ReadOnly _sampleGrid As New DataGrid()
    Private ReadOnly _resultGrid As New DataGrid()
    Private ReadOnly _samples As New ObservableCollection(Of SampleRow)()
    Private ReadOnly _generate As New Button()
    Private ReadOnly _calculate As New Button()
    Private ReadOnly _apply As New Button()
    Private ReadOnly _createNode As New Button()
    Private ReadOnly _close As New Button()
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(8)}
    Private ReadOnly _summary As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4)}
    Private ReadOnly _progress As New ProgressBar() With {.Height = 10, .Margin = New Thickness(8, 2, 8, 2)}
    ''' <summary>
    ''' Source captured by the last successful Generate. Nothing means there are no composites,
    ''' which disables Calculate and Apply. Committing and InvalidateComposites both reset it.
    ''' </summary>
    Private _snapshot As Snapshot
    Private _result As BlockIdwResult
    ''' <summary>
    ''' _compositeOptions, _idwOptions and _mappings keep the settings read at Generate or Calculate
    ''' time. CommitResult serializes these values, not the live controls.
    ''' </summary>
    Private _compositeOptions As CompositeOptions
    Private _idwOptions As BlockIdwOptions
    Private _mappings As FieldMapping()
    ''' <summary>
    ''' Non-null exactly while a Generate or Calculate task runs. Invalidation, commits and a second
    ''' start all return early while it is set, and the Close button cancels it.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Stays True while the constructor builds and fills the controls, so the change handlers that
    ''' fire during RestoreParameters do not invalidate anything.
    ''' </summary>
    Private _initializing As Boolean = True
    ''' <summary>
    ''' Records that the window was asked to close during work. EndWork then closes it once the task
    ''' has finished.
    ''' </summary>
    Private _closing As Boolean
    Private Const WorkspaceSection As String = "InterpolationWorkspace"
    Private ReadOnly _previous As New Button() With {.Content = "◀", .MinWidth = 36}
    Private ReadOnly _next As New Button() With {.Content = "▶", .MinWidth = 36}

    ''' <summary>
    ''' Composites-only commit. It pushes pending grid edits, hands clones of the edited samples to
    ''' CreateCompositeNode and reports the new group by the index it returns. Clearing _snapshot
    ''' afterwards disables Apply, so the same composites cannot be written twice without generating
    ''' again.
    ''' </summary>
    Private Sub CommitComposites()
        If _snapshot Is Nothing OrElse _samples.Count = 0 OrElse _cancellation IsNot Nothing Then Return
        Try
            ' CommitEdit returns False when a cell fails validation, for example text that is not
            ' a number in a Radius cell. The key InvalidComposite is then shown through Failure.
            If Not _sampleGrid.CommitEdit(DataGridEditingUnit.Cell, True) OrElse
               Not _sampleGrid.CommitEdit(DataGridEditingUnit.Row, True) Then Throw New ArgumentException("InvalidComposite")
            Dim samples = _samples.Select(Function(row) row.Sample.Clone()).ToArray()
            Dim index = CreateCompositeNode(_project, _snapshot, samples, T("CompositeCommand"))
            RememberParameters()
            _snapshot = Nothing : UpdateButtons() : _refresh() : _status.Text = T("CreatedComposites", _project.Puntos.Groups(index).Name, samples.Length)
        Catch ex As Exception
            Failure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the filter UI. The three mode entries are cast by position to CompositeFilter in
    ''' ReadComposites, so their order must follow that enum. The search box, the All/Clear buttons
    ''' and the checkbox list stay collapsed until a mode other than 0 is chosen.
    ''' </summary>
    Private Sub BuildDomainFilter(panel As Panel)
        Label(panel, "FilterMode")
        _domainMode.ItemsSource = New String() {T("FilterNone"), T("FilterLithology"), T("FilterZones")}
        _domainMode.SelectedIndex = 0
        _domainMode.Margin = New Thickness(3)
        panel.Children.Add(_domainMode)
        panel.Children.Add(_domainPanel)
        Label(_domainPanel, "FilterSearch")
        _domainPanel.Children.Add(_domainSearch)
        AddHandler _domainSearch.TextChanged, Sub() FilterDomainChoices()
        Dim buttons As New WrapPanel()
        ' Makes two buttons, "All" (True) and "Clear" (False). Each click handler captures its own
        ' loop value, and it only changes checkboxes the search has left visible, so the user can
        ' tick just the matching names.
        For Each all In {True, False}
            Dim button As Button = New Button With {.Content = T(If(all, "FilterAll", "FilterClear")), .Margin = New Thickness(3), .Padding = New Thickness(5)}
            AddHandler button.Click, Sub()
                                         For Each item As CheckBox In _domainChoices.Items
                                             If item.Visibility = Visibility.Visible Then item.IsChecked = all
                                         Next
                                         InvalidateComposites()
                                     End Sub
            buttons.Children.Add(button)
        Next
        _domainPanel.Children.Add(buttons)
        _domainPanel.Children.Add(_domainChoices)
        Label(_domainPanel, "FilterHint") : _domainPanel.Visibility = Visibility.Collapsed
        ' Each mode change reloads the choices asynchronously. The handler is an Async Sub, so
        ' LoadDomainChoices reports its own errors through Failure.
        AddHandler _domainMode.SelectionChanged, Async Sub() Await LoadDomainChoices()
    End Sub

    ''' <summary>
    ''' Maps stored options to a filter mode. An explicit Filter other than All wins. Otherwise
    ''' RespectDomains = True selects mode 1 and False selects mode 0. Setting SelectedIndex raises
    ''' LoadDomainChoices only when the index actually changes, and that call reads the seeded
    ''' _domainSelections entry.
    ''' </summary>
    Private Sub RestoreDomainFilter(options As CompositeOptions)
        Dim selected = If(options.Filter <> CompositeFilter.All, CInt(options.Filter),
                          If(options.RespectDomains, 1, 0))
        ' An empty stored list is not saved, so every name of that mode starts ticked.
        If options.IncludedDomains.Length > 0 Then _domainSelections(selected) = options.IncludedDomains
        _domainMode.SelectedIndex = selected
    End Sub

    ''' <summary>
    ''' Case-insensitive substring match on the trimmed search text. An empty search matches every
    ''' item, because IndexOf with an empty string returns 0.
    ''' </summary>
    Private Sub FilterDomainChoices()
        For Each item As CheckBox In _domainChoices.Items
            item.Visibility = If(CStr(item.Content).IndexOf(_domainSearch.Text.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0,
                                 Visibility.Visible, Visibility.Collapsed)
        Next
    End Sub

    Private Function Label(panel As Panel, key As String, ParamArray args() As Object) As TextBlock
        Dim block = New TextBlock() With {.Text = T(key, args), .TextWrapping = TextWrapping.Wrap,
                                          .Margin = New Thickness(0, 6, 0, 8)}
        panel.Children.Add(block)
        Return block
    End Function

    ''' <summary>
    ''' Every keystroke calls changed. A value typed into any input therefore clears the composites
    ''' or the result at once.
    ''' </summary>
    Private Function TextInput(value As String, changed As Action) As TextBox
        Dim text As New TextBox() With {.Text = value, .Margin = New Thickness(0), .MinHeight = 34, .MinWidth = 60}
        text.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        text.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
        AddHandler text.TextChanged, Sub() changed()
        Return text
    End Function

    ''' <summary>
    ''' Registers the box under key in _numbers, which ReadComposites, ReadIdw and RestoreParameters
    ''' look up by name. A duplicate key throws from Dictionary.Add. The composite flag picks which
    ''' stage an edit invalidates.
    ''' </summary>
    Private Sub Input(panel As Panel, key As String, value As String, Optional composite As Boolean = False)
        Dim text = TextInput(value, If(composite, New Action(AddressOf InvalidateComposites), New Action(AddressOf InvalidateResult)))
        _numbers.Add(key, text)
        panel.Children.Add(WorkspaceField("BlockInterpolation", key, text))
    End Sub

    ''' <summary>
    ''' Same registration for checkboxes in _checks. A click clears composites when composite is
    ''' True and only the result otherwise.
    ''' </summary>
    Private Sub Check(panel As Panel, key As String, value As Boolean, Optional composite As Boolean = False)
        Dim box As New CheckBox() With {.Content = New TextBlock() With {.Text = T(key), .TextWrapping = TextWrapping.Wrap},
                                        .IsChecked = value, .Margin = New Thickness(3, 8, 3, 6)}
        box.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        AddHandler box.Click, Sub() If composite Then InvalidateComposites() Else InvalidateResult()
        _checks.Add(key, box)
        panel.Children.Add(box)
    End Sub

    ''' <summary>
    ''' Columns are added by hand through Column. Row and column virtualization keep large sample
    ''' and block sets responsive.
    ''' </summary>
    Private Sub ConfigureGrid(grid As DataGrid, isReadOnly As Boolean)
        grid.AutoGenerateColumns = False : grid.CanUserAddRows = False : grid.CanUserDeleteRows = False : grid.IsReadOnly = isReadOnly
        grid.EnableRowVirtualization = True : grid.EnableColumnVirtualization = True : grid.MinHeight = 100
        grid.HeadersVisibility = DataGridHeadersVisibility.Column : grid.Margin = New Thickness(0)
        grid.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        grid.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
    End Sub

    ''' <summary>
    ''' Editable columns bind TwoWay and update on LostFocus. ValidatesOnExceptions marks an
    ''' unparsable entry as an error, which makes the CommitEdit calls in Calculate and
    ''' CommitComposites fail. Numeric columns show at most six decimals, so 2.5000001 displays as
    ''' 2.5.
    ''' </summary>
    Private Sub Column(grid As DataGrid, header As String, path As String, Optional isReadOnly As Boolean = True, Optional numeric As Boolean = False)
        Dim binding As New Binding(path) With {.Mode = If(isReadOnly, BindingMode.OneWay, BindingMode.TwoWay),
                                               .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus,
                                               .ValidatesOnExceptions = True, .ValidatesOnDataErrors = True,
                                               .ConverterCulture = CultureInfo.CurrentCulture}
        If numeric Then binding.StringFormat = "0.######"
        grid.Columns.Add(New DataGridTextColumn With {.Header = header, .Binding = binding, .IsReadOnly = isReadOnly,
                                                     .MinWidth = 78})
    End Sub

    ''' <summary>
    ''' Colours a value column from the legend linked to the assay field at fieldIndex in the hole
    ''' group. When there is no legend name, or the definition cannot be loaded, the column keeps
    ''' the plain grid style.
    ''' </summary>
    Private Sub ApplyAssayCellLegend(column As DataGridColumn, path As String, fieldIndex As Integer)
        Dim hole = _project.Sondeos.Groups(_holeIndex)
        Dim legendName = MelviLor.SondeoSampleLegendResolver.GetLegendName(hole, hole.AssayFields(fieldIndex))
        If String.IsNullOrWhiteSpace(legendName) Then Return
        Dim legend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, legendName)
        If legend Is Nothing Then Return
        Dim style As New Style(GetType(DataGridCell))
        For Each foreground As Boolean In {False, True}
            Dim binding As New Binding(path) With {.Converter = New AssayCellBrushConverter(legend, foreground)}
            style.Setters.Add(New Setter(If(foreground, Control.ForegroundProperty, Control.BackgroundProperty), binding))
        Next
        column.CellStyle = style
    End Sub

    ''' <summary>
    ''' Builds the sample columns for the fields that are ticked now. Include clicks clear the
    ''' composites, so the ticks match those used by the last Generate. Values[index] counts only
    ''' ticked fields, while the legend uses the original assay index: with ticked fields at assay
    ''' indexes 2 and 5, column Values[0] takes field 2's legend.
    ''' </summary>
    Private Sub SampleColumns()
        _sampleGrid.Columns.Clear() : Column(_sampleGrid, T("Hole"), "Hole") : Column(_sampleGrid, T("From"), "From", True, True) : Column(_sampleGrid, T("To"), "To", True, True)
        Dim values = _fields.Where(Function(f) f.Include.IsChecked.Value).ToArray()
        For index = 0 To values.Length - 1
            Column(_sampleGrid, values(index).Name, $"Values[{index}]", False, True)
            ApplyAssayCellLegend(_sampleGrid.Columns.Last(), $"Values[{index}]", values(index).Index)
        Next
        For Each field In New String() {"East", "North", "Elevation", "Domain"}
            Column(_sampleGrid, T(field), field, True, field <> "Domain")
        Next
        ' Per-sample Radius and Power only matter to interpolation, so composites-only mode leaves
        ' them out.
        If Not _compositesOnly Then
            Column(_sampleGrid, T("SampleRadius"), "Radius", False, True)
            Column(_sampleGrid, T("SamplePower"), "Power", False, True)
        End If
        _sampleGrid.ItemsSource = _samples
    End Sub

    ''' <summary>
    ''' Result columns follow _mappings. ElementAt(index) pairs mapping i with the i-th ticked field
    ''' to find its legend, which holds because ReadMappings builds _mappings from the same ticks in
    ''' the same order.
    ''' </summary>
    Private Sub ResultColumns()
        _resultGrid.Columns.Clear()
        For Each field In New String() {"X", "Y", "Z", "Category", "Samples", "Distance"}
            Column(_resultGrid, If(New String() {"X", "Y", "Z"}.Contains(field), field, T(field)), field, True, True)
        Next
        For index = 0 To _mappings.Length - 1
            Column(_resultGrid, _mappings(index).Target, $"Values[{index}]", True, True)
            ApplyAssayCellLegend(_resultGrid.Columns.Last(), $"Values[{index}]",
                                 _fields.Where(Function(row) row.Include.IsChecked.Value).ElementAt(index).Index)
        Next
    End Sub

    ''' <summary>
    ''' Fills the controls from the preferences stored for the resolved deposit. Numbers use the "R"
    ''' round-trip format in the current culture. Keys absent from _numbers or _checks are skipped,
    ''' because composites-only mode has no search page. This runs while _initializing is True, so
    ''' none of the change handlers clear anything.
    ''' </summary>
    Private Sub RestoreParameters()
        Dim stored = _preferences.Read(_preferenceDeposit)
        Dim composite = stored.Composites, idw = stored.Interpolation
        Dim values As New Dictionary(Of String, Double) From {
            {"Length", composite.Length},
            {"Tolerance", composite.TolerancePercent},
            {"Completion", composite.MaximumCompletionPercent},
            {"Power", idw.Power},
            {"Radius", idw.Radius},
            {"Minimum", idw.MinimumSamples},
            {"Maximum", idw.MaximumSamples},
            {"PerHole", idw.MaximumPerHole},
            {"Azimuth", idw.Azimuth},
            {"Dip", idw.Dip},
            {"Roll", idw.Roll},
            {"FactorA", idw.FactorA},
            {"FactorB", idw.FactorB},
            {"FactorC", idw.FactorC}}
        For Each pair In values
            If _numbers.ContainsKey(pair.Key) Then _numbers(pair.Key).Text = pair.Value.ToString("R", CultureInfo.CurrentCulture)
        Next
        _numbers("Diluted").Text = If(composite.MinimumDilutedGrade Is Nothing, "",
                                      composite.MinimumDilutedGrade.Value.ToString("R", CultureInfo.CurrentCulture))
        RestoreDomainFilter(composite)
        If Not _compositesOnly Then
            _numbers("CategoryTarget").Text = stored.CategoryTarget
            _numbers("CountTarget").Text = stored.CountTarget
            _numbers("DistanceTarget").Text = stored.DistanceTarget
        End If
        Dim flags As New Dictionary(Of String, Boolean) From {
            {"OnlyActive", stored.OnlyActive},
            {"Diagnostics", stored.Diagnostics},
            {"KeepUnknown", stored.KeepUnknown},
            {"Reverse", composite.Reverse},
            {"MissingZero", composite.MissingAsZero},
            {"AnisotropicDistance", idw.AnisotropicDistance},
            {"ZeroQuadrants", idw.MissingQuadrantsAsZero},
            {"AllCategoryCandidates", idw.CategoriesUseAllCandidates}}
        For Each pair In flags
            If _checks.ContainsKey(pair.Key) Then _checks(pair.Key).IsChecked = pair.Value
        Next
        _tail.SelectedIndex = CInt(composite.Tail)
        ' Category rules are paired by position with the four category cards.
        For index = 0 To _categoryRows.Count - 1
            Dim row = _categoryRows(index), rule = idw.Categories(index)
            row.Enabled.IsChecked = rule.Enabled : row.Distance.Text = rule.Distance.ToString("R", CultureInfo.CurrentCulture)
            row.Minimum.Text = rule.MinimumSamples.ToString(CultureInfo.CurrentCulture) : row.Condition.SelectedIndex = CInt(rule.Condition)
        Next
        ' Stored field names replace the default ticks only when at least one of them matches a
        ' current field. Otherwise every usable field stays ticked.
        Dim legacy = stored.SourceFields.ToHashSet(StringComparer.OrdinalIgnoreCase)
        If _fields.Any(Function(field) legacy.Contains(field.Name)) Then
            For Each field In _fields
                field.Include.IsChecked = legacy.Contains(field.Name)
            Next
        End If
        UpdateCategoryReference(stored.CategoryReference)
    End Sub

    ''' <summary>
    ''' Refills the category reference list with the ticked field names and keeps the previous
    ''' choice by name, ignoring case. For example, "Au" selected and fields {"Cu","AU"} gives index
    ''' 1. An unmatched name falls back to the first field, or to -1 when no field is ticked.
    ''' Composites-only mode has no such list.
    ''' </summary>
    Private Sub UpdateCategoryReference(Optional preferred As String = Nothing)
        If _compositesOnly Then Return
        Dim selected = If(preferred, TryCast(_categoryReference.SelectedItem, String))
        Dim fields = _fields.Where(Function(field) field.Include.IsChecked.Value).Select(Function(field) field.Name).ToArray()
        _categoryReference.ItemsSource = fields
        Dim index = Array.FindIndex(fields, Function(name) String.Equals(name, selected, StringComparison.OrdinalIgnoreCase))
        _categoryReference.SelectedIndex = If(index >= 0, index, If(fields.Length > 0, 0, -1))
    End Sub

    ''' <summary>
    ''' Saves the current inputs as preferences. It skips a disposed project or a block index
    ''' outside the current block groups. ReadMappings and ReadComposites validate first, and an
    ''' ArgumentException from them means nothing is saved. Composites-only mode rewrites just the
    ''' composite part of the stored record. File and access errors are swallowed so that closing
    ''' the window never fails.
    ''' </summary>
    Private Sub RememberParameters()
        If _project.IsDisposed OrElse Not (_compositesOnly OrElse (_blockIndex >= 0 AndAlso _blockIndex < _project.Bloques.Groups.Count)) Then Return
        Try
            Dim mappings = ReadMappings()
            If _compositesOnly Then
                Dim stored = _preferences.Read(_preferenceDeposit)
                stored.Composites = ReadComposites() : stored.SourceFields = _fields.Where(Function(field) field.Include.IsChecked.Value).Select(Function(field) field.Name).ToArray()
                stored.OnlyActive = _checks("OnlyActive").IsChecked.Value : _preferences.Save(stored, _preferenceDeposit) : Return
            End If
            Dim parameters As New BlockInterpolationParameters() With {
                .Composites = ReadComposites(), .Interpolation = ReadIdw(mappings.Length)}
            parameters.CategoryReference = If(TryCast(_categoryReference.SelectedItem, String), "")
            parameters.SourceFields = _fields.Where(Function(field) field.Include.IsChecked.Value).Select(Function(field) field.Name).ToArray()
            parameters.OnlyActive = _checks("OnlyActive").IsChecked.Value
            parameters.Diagnostics = _checks("Diagnostics").IsChecked.Value
            parameters.KeepUnknown = _checks("KeepUnknown").IsChecked.Value
            parameters.CategoryTarget = _numbers("CategoryTarget").Text.Trim()
            parameters.CountTarget = _numbers("CountTarget").Text.Trim()
            parameters.DistanceTarget = _numbers("DistanceTarget").Text.Trim()
            _preferences.Save(parameters, _preferenceDeposit)
        Catch ex As ArgumentException
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Looks up localized text in the BlockInterpolation section. Every status, label and error key
    ''' in the dialog goes through it.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("BlockInterpolation", key, args)
    End Function

    ''' <summary>
    ''' Rejects an unusable hole or block source with InvalidSource before any UI exists.
    ''' </summary>
    Public Sub New(project As MelviLor.ProyectoGeom, holeIndex As Integer, blockIndex As Integer,
                   refresh As Action, Optional preferences As BlockInterpolationPreferences = Nothing,
                   Optional ellipsoid As EllipsoidDefinition = Nothing,
                   Optional compositesOnly As Boolean = False)
        If Not If(compositesOnly, MelviLor.BlockInterpolationOperations.CompositesAvailable(project, holeIndex),
                  MelviLor.BlockInterpolationOperations.Available(project, holeIndex, blockIndex)) Then
            Throw New ArgumentException("InvalidSource")
        End If
        _compositesOnly = compositesOnly : _project = project : _holeIndex = holeIndex : _blockIndex = blockIndex : _refresh = refresh
        _preferences = If(preferences, New BlockInterpolationPreferences(Nothing)) : _preferenceDeposit = BlockInterpolationPreferences.ResolveDeposit(project, holeIndex, blockIndex, Nothing)

        Title = T(If(_compositesOnly, "CompositeTitle", "Title")) : Width = 1150 : Height = 820 : MinWidth = 900 : MinHeight = 620
        WindowStartupLocation = WindowStartupLocation.CenterOwner : ShowInTaskbar = False
        Resources("AppBackgroundBrush") = Brushes.White : Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush") : SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        ' Controls must exist before RestoreParameters can fill them. The ellipsoid is applied
        ' afterwards, so its radius, factors and angles override the stored search values.
        ' Clearing _initializing last keeps the setup from triggering invalidation.
        BuildInterface() : RestoreParameters()
        If Not _compositesOnly AndAlso ellipsoid IsNot Nothing Then ApplyEllipsoid(ellipsoid)
        _initializing = False : UpdateButtons()
    End Sub

    ''' <summary>
    ''' Converts an ellipsoid into search settings. Radius is the longest axis, and each factor is
    ''' that radius divided by its own axis. For axes 100, 50 and 25 this gives a radius of 100 and
    ''' factors 1, 2 and 4. Anisotropic distance is switched on so that the factors are used.
    ''' </summary>
    Private Sub ApplyEllipsoid(definition As EllipsoidDefinition)
        If Not definition.IsValid Then Throw New ArgumentException(EllipsoidDialog.T("Invalid"))
        Dim radius = Math.Max(definition.RadiusA, Math.Max(definition.RadiusB, definition.RadiusC))
        For Each pair In New Dictionary(Of String, Double) From {{"Radius", radius}, {"FactorA", radius / definition.RadiusA},
                                                                  {"FactorB", radius / definition.RadiusB}, {"FactorC", radius / definition.RadiusC},
                                                                  {"Azimuth", definition.Azimuth}, {"Dip", definition.Dip},
                                                                  {"Roll", definition.Roll}}
            _numbers(pair.Key).Text = pair.Value.ToString("R", CultureInfo.CurrentCulture)
        Next
        _checks("AnisotropicDistance").IsChecked = True : _status.Text = EllipsoidDialog.T("InterpolationHint")
    End Sub

    ''' <summary>
    ''' Drops the calculated result and its preview. It does nothing during construction or while a
    ''' task runs, because the running task owns that state.
    ''' </summary>
    Private Sub InvalidateResult()
        If _initializing OrElse _cancellation IsNot Nothing Then Return
        _result = Nothing : _resultGrid.ItemsSource = Nothing : _summary.Text = ""
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Any change to composite inputs discards the samples, their columns and the snapshot. That
    ''' disables Calculate until Generate runs again, and the result is dropped too.
    ''' </summary>
    Private Sub InvalidateComposites()
        If _initializing OrElse _cancellation IsNot Nothing Then Return
        UpdateCategoryReference()
        _snapshot = Nothing
        _samples.Clear() : _sampleGrid.Columns.Clear() : InvalidateResult()
    End Sub

    ''' <summary>
    ''' Derives each button from the shared state. Calculate needs composites. Apply and CreateNode
    ''' need a result on the same snapshot, or in composites-only mode just samples. While busy the
    ''' tabs are disabled and Close turns into Cancel.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim busy = _cancellation IsNot Nothing : _tabs.IsEnabled = Not busy
        _generate.IsEnabled = Not busy AndAlso Not _filterLoading : _calculate.IsEnabled = Not busy AndAlso _snapshot IsNot Nothing AndAlso _samples.Count > 0
        _apply.IsEnabled = Not busy AndAlso _result IsNot Nothing AndAlso _snapshot IsNot Nothing
        If _compositesOnly Then _apply.IsEnabled = Not busy AndAlso _snapshot IsNot Nothing AndAlso _samples.Count > 0
        _createNode.IsEnabled = _apply.IsEnabled : _close.Content = T(If(busy, "Cancel", "Close"))
        UpdateWorkflowActions()
    End Sub

    ''' <summary>
    ''' Tries the current culture first, then the invariant culture, and rejects NaN and infinity.
    ''' Under a comma-decimal culture "2,5" parses directly, while "2.5" fails there and is read as
    ''' 2.5 invariantly. The "InvalidNumber: text" message lets Failure show the localized key
    ''' followed by the offending text.
    ''' </summary>
    Private Function Number(text As String) As Double
        Dim value As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) _
            AndAlso Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) _
            OrElse Not IsFinite(value) Then Throw New ArgumentException("InvalidNumber: " & text)
        Return value
    End Function

    Private Function N(key As String) As Double
        Return Number(_numbers(key).Text)
    End Function

    ''' <summary>
    ''' Accepts only whole, non-negative values within Integer range: "3.0" gives 3, while "2.5" or
    ''' "-1" throw InvalidNumber.
    ''' </summary>
    Private Function IntegerNumber(text As String) As Integer
        Dim value = Number(text)
        If value <> Math.Truncate(value) OrElse value < 0 OrElse value > Integer.MaxValue Then Throw New ArgumentException("InvalidNumber: " & text)
        Return CInt(value)
    End Function

    ''' <summary>
    ''' Builds one mapping per ticked field, in _fields order. In composites-only mode the target is
    ''' the field name itself, with multiplier 1 and offset 0. Otherwise the category target is
    ''' required, and the count and distance targets are required only when Diagnostics is ticked.
    ''' All names are then checked against the block group by ValidateTargets, with empty names
    ''' passed for disabled diagnostics.
    ''' </summary>
    Private Function ReadMappings() As FieldMapping()
        Dim mappings = _fields.Where(Function(f) f.Include.IsChecked.Value).Select(Function(f) New FieldMapping() With {
                                                                         .SourceIndex = f.Index,
                                                                         .Target = If(_compositesOnly, f.Name, f.Target.Text.Trim()),
                                                                         .Multiplier = If(_compositesOnly, 1, Number(f.Multiply.Text)),
                                                                         .Offset = If(_compositesOnly, 0, Number(f.Add.Text))}).ToArray()
        If mappings.Length = 0 Then Throw New ArgumentException("NoFields")
        If _compositesOnly Then Return mappings
        If String.IsNullOrWhiteSpace(_numbers("CategoryTarget").Text) OrElse
           _checks("Diagnostics").IsChecked.GetValueOrDefault() AndAlso
           (String.IsNullOrWhiteSpace(_numbers("CountTarget").Text) OrElse
            String.IsNullOrWhiteSpace(_numbers("DistanceTarget").Text)) Then
            Throw New ArgumentException("InvalidFieldName")
        End If
        ValidateTargets(_project.Bloques.Groups(_blockIndex), mappings, _numbers("CategoryTarget").Text.Trim(),
                        If(_checks("Diagnostics").IsChecked.GetValueOrDefault(), _numbers("CountTarget").Text.Trim(), ""),
                        If(_checks("Diagnostics").IsChecked.GetValueOrDefault(), _numbers("DistanceTarget").Text.Trim(), ""))
        Return mappings
    End Function

    ''' <summary>
    ''' Reads composite settings from the controls. The filter mode index, clamped to 0 or more, and
    ''' the tail index are cast to their enums by position. IncludedDomains lists the names ticked
    ''' in the current list, and it is only set when a filter is active. Validate rejects
    ''' inconsistent combinations before any work starts.
    ''' </summary>
    Private Function ReadComposites() As CompositeOptions
        Dim options As New CompositeOptions() With {.Length = N("Length"), .TolerancePercent = N("Tolerance"),
                                                   .Reverse = _checks("Reverse").IsChecked.Value,
                                                   .MissingAsZero = _checks("MissingZero").IsChecked.Value,
                                                   .Filter = CType(Math.Max(0, _domainMode.SelectedIndex), CompositeFilter)}
        options.Tail = CType(_tail.SelectedIndex, CompositeTail) : options.MaximumCompletionPercent = N("Completion")
        options.MinimumDilutedGrade = If(String.IsNullOrWhiteSpace(_numbers("Diluted").Text), CType(Nothing, Double?), Number(_numbers("Diluted").Text))
        If options.Filter <> CompositeFilter.All Then options.IncludedDomains =
            _domainChoices.Items.Cast(Of CheckBox)().Where(Function(c) c.IsChecked.Value).Select(Function(c) CStr(c.Content)).ToArray()
        options.Validate()
        Return options
    End Function

    ''' <summary>
    ''' fields lets RememberParameters validate against a fresh mapping count before _mappings has
    ''' ever been set. Calculate passes nothing because it assigns _mappings first. A missing
    ''' category reference selection falls back to field 0.
    ''' </summary>
    Private Function ReadIdw(Optional fields As Integer = 0) As BlockIdwOptions
        Dim options As New BlockIdwOptions() With {.Power = N("Power"), .Radius = N("Radius"),
                                                   .FactorA = N("FactorA"), .FactorB = N("FactorB"),
                                                   .FactorC = N("FactorC"), .Azimuth = N("Azimuth"),
                                                   .Dip = N("Dip"), .Roll = N("Roll"),
                                                   .AnisotropicDistance = _checks("AnisotropicDistance").IsChecked.Value}
        options.MinimumSamples = IntegerNumber(_numbers("Minimum").Text)
        options.MaximumSamples = IntegerNumber(_numbers("Maximum").Text)
        options.MaximumPerHole = IntegerNumber(_numbers("PerHole").Text)
        options.MissingQuadrantsAsZero = _checks("ZeroQuadrants").IsChecked.Value
        options.CategoriesUseAllCandidates = _checks("AllCategoryCandidates").IsChecked.Value
        options.CategoryField = Math.Max(0, _categoryReference.SelectedIndex)
        options.Categories = _categoryRows.Select(Function(r) New BlockCategoryRule() With {
                                                      .Enabled = r.Enabled.IsChecked.Value, .Distance = Number(r.Distance.Text),
                                                      .MinimumSamples = IntegerNumber(r.Minimum.Text),
                                                      .Condition = CType(r.Condition.SelectedIndex, BlockCategoryCondition)}).ToArray()
        options.Validate(If(fields > 0, fields, _mappings.Length))
        Return options
    End Function

    ''' <summary>
    ''' _cancellation is set before UpdateButtons so the whole UI locks. The bar stays indeterminate
    ''' until the first progress report arrives.
    ''' </summary>
    Private Function BeginWork() As CancellationTokenSource
        Dim cancel As New CancellationTokenSource()
        _cancellation = cancel : _progress.Value = 0 : _progress.IsIndeterminate = True : UpdateButtons()
        Return cancel
    End Function

    ''' <summary>
    ''' The Progress(Of Integer) created here posts reports back to the UI thread. A report is
    ''' applied only while this run is still current and not cancelled, so late reports from a
    ''' finished or cancelled run never move the bar.
    ''' </summary>
    Private Function Progress() As IProgress(Of Integer)
        Dim cancel = _cancellation
        Return New Progress(Of Integer)(Sub(value)
                                            If cancel IsNot Nothing AndAlso _cancellation Is cancel AndAlso Not cancel.IsCancellationRequested Then
                                                _progress.IsIndeterminate = False : _progress.Value = value
                                            End If
                                        End Sub)
    End Function

    ''' <summary>
    ''' Clears the busy state and unlocks the UI. A close requested during the run happens now, when
    ''' OnClosing no longer finds work in progress.
    ''' </summary>
    Private Sub EndWork(cancel As CancellationTokenSource)
        _cancellation = Nothing : cancel.Dispose() : _progress.IsIndeterminate = False : UpdateButtons()
        If _closing Then Close()
    End Sub

    ''' <summary>
    ''' Uses the text before the first colon as the localization key when it is a known key. In
    ''' composites-only mode the three source keys get a "Composite" prefix. Text after the colon is
    ''' appended after " · ". "InvalidNumber: abc" therefore shows the localized InvalidNumber text
    ''' with " abc". Unknown messages are shown as they are.
    ''' </summary>
    Private Sub Failure(ex As Exception)
        Dim key = ex.Message.Split(":"c)(0)
        Dim keys = New String() {"NoSelectedDomains", "ZoneReadFailed", "InvalidSource", "ChangedSource", "NoFields", "EmptySource",
                                 "NoComposites", "InvalidTrajectory", "InvalidIntervals", "InvalidDomains", "InvalidCompositeOptions",
                                 "TooManyComposites", "InvalidCategories", "InvalidIdwOptions", "InvalidComposite",
                                 "DuplicateHoles", "DuplicateTargets", "InvalidFieldName", "NonNumericTarget",
                                 "InvalidOperation", "InvalidNumber"}
        Dim compositeKey = If(_compositesOnly AndAlso New String() {"InvalidSource", "ChangedSource", "EmptySource"}.Contains(key),
                              "Composite" & key, key)
        _status.Text = T("Failed", If(keys.Contains(key), T(compositeKey) & If(ex.Message.Contains(":"),
            " · " & ex.Message.Substring(ex.Message.IndexOf(":"c) + 1), ""), ex.Message))
    End Sub

    Private Sub ApplyResult(sender As Object, e As RoutedEventArgs)
        If _compositesOnly Then CommitComposites() : Return
        CommitResult(False)
    End Sub

    Private Sub CreateResultNode(sender As Object, e As RoutedEventArgs)
        CommitResult(True)
    End Sub

    ''' <summary>
    ''' Writes the calculated result into the existing block group, or into a new group when
    ''' createNode is True. The options JSON comes from the values captured at Generate and
    ''' Calculate time. The target names are read from the text boxes, which cannot drift, because
    ''' editing them clears _result. Clearing _result and _snapshot on success forces a new Generate
    ''' before another commit.
    ''' </summary>
    Private Sub CommitResult(createNode As Boolean)
        If _result Is Nothing OrElse _snapshot Is Nothing OrElse _cancellation IsNot Nothing Then Return
        Try
            Dim serializedOptions = JsonSerializer.Serialize(New With {.Composites = _compositeOptions,
                                                                .IDW = _idwOptions, .Fields = _mappings})
            Dim categoryTarget = _numbers("CategoryTarget").Text.Trim(), countTarget = If(_checks("Diagnostics").IsChecked.GetValueOrDefault(), _numbers("CountTarget").Text.Trim(), ""), distanceTarget = If(_checks("Diagnostics").IsChecked.GetValueOrDefault(), _numbers("DistanceTarget").Text.Trim(), "")
            Dim snapshots = _samples.Select(Function(s) s.Sample.Clone()).ToArray(), nodeName As String = Nothing
            If createNode Then
                Dim index = ApplyToNewNode(_project, _snapshot, _result, _mappings, categoryTarget, countTarget,
                                           distanceTarget, _checks("KeepUnknown").IsChecked.Value, serializedOptions,
                                           T("CloneCommand"), T("InterpolatedNode", _snapshot.BlockGroup.Name), snapshots, _idwOptions)
                nodeName = _project.Bloques.Groups(index).Name
            Else
                Apply(_project, _snapshot, _result, _mappings, categoryTarget, countTarget,
                      distanceTarget, _checks("KeepUnknown").IsChecked.Value, serializedOptions, T("Command"), snapshots, _idwOptions)
            End If
            _refresh() : _status.Text = If(createNode, T("CreatedNode", nodeName), T("Applied")) : _result = Nothing : _snapshot = Nothing : UpdateButtons()
        Catch ex As Exception
            Failure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' While work runs, closing is refused: the close is recorded and cancellation requested, and
    ''' EndWork closes the window later. Preferences are saved only when the close really goes
    ''' ahead.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        If _cancellation IsNot Nothing Then e.Cancel = True : _closing = True : _cancellation.Cancel()
        MyBase.OnClosing(e) : If Not e.Cancel Then RememberParameters()
    End Sub

    Private Function InterpolationCard(key As String, content As UIElement) As Border
        Return WorkspaceCard(key, content, WorkspaceSection)
    End Function

    ''' <summary>
    ''' Tabs are numbered in the order they are added: Sources 0, Composites 1, Parameters 2,
    ''' Categories 3, Results 4. GenerateComposites and Calculate jump to indexes 1 and 4.
    ''' </summary>
    Private Sub AddPage(key As String, content As FrameworkElement)
        content.Margin = New Thickness(0, 14, 0, 0)
        Dim item As TabItem = New TabItem With {.Content = content, .Padding = New Thickness(16, 10, 16, 10)}
        ParameterWindow.Localize(item, HeaderedContentControl.HeaderProperty, "BlockInterpolation", key)
        _tabs.Items.Add(item)
    End Sub

    ''' <summary>
    ''' Two star-sized columns that share the width in proportion. Columns(0.64, 0.36) gives the
    ''' first about 64 percent.
    ''' </summary>
    Private Shared Function Columns(first As Double, second As Double) As Grid
        Dim grid As New Grid()
        grid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(first, GridUnitType.Star)})
        grid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(second, GridUnitType.Star)})
        Return grid
    End Function

    ''' <summary>
    ''' Sizes the window to fit the work area with 36 pixels to spare, overriding the sizes set in
    ''' the constructor. Composites-only mode gets only the Sources and Composites pages.
    ''' </summary>
    Private Sub BuildInterface()
        UseRecMinDialogStyle() : FontSize = 13
        Width = Math.Min(1280, SystemParameters.WorkArea.Width - 36) : Height = Math.Min(880, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(960, SystemParameters.WorkArea.Width - 36) : MinHeight = Math.Min(700, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36 : ResizeMode = ResizeMode.CanResize
        _tabs.SetResourceReference(Control.BackgroundProperty, "DialogCanvasBrush")
        Dim root As New DockPanel()
        Dim summary As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.SemiBold}
        summary.Text = If(_compositesOnly, T("CompositeSourceSummary", _project.Sondeos.Groups(_holeIndex).Name,
                                             Enumerable.Count(_project.Sondeos.Sondeos, Function(h) h.GroupIndex = _holeIndex)),
                                             T("SourceSummary", _project.Sondeos.Groups(_holeIndex).Name,
                                             Enumerable.Count(_project.Sondeos.Sondeos, Function(h) h.GroupIndex = _holeIndex),
                                             If(_compositesOnly, "", _project.Bloques.Groups(_blockIndex).Name), If(_compositesOnly, 0,
                                             _project.Bloques.GetBlocksOfGroup(_blockIndex).Count())))
        Dim card = DialogCard(summary, 12) : card.Margin = New Thickness(0, 0, 0, 12) : DockPanel.SetDock(card, Dock.Top)
        root.Children.Add(card) : root.Children.Add(_tabs)
        Content = WorkspaceShell(If(_compositesOnly, "CompositesIntro", "Intro"), root, BuildWorkflowFooter(),
                                 WorkspaceSection)
        BuildSourcesPage() : BuildCompositesPage()
        If Not _compositesOnly Then BuildSearchPage() : BuildCategoriesPage() : BuildResultsPage()
        _tabs.SelectedIndex = 0
        ' SelectionChanged bubbles up from the combo boxes, list boxes and grids inside the tabs.
        ' Checking OriginalSource reacts only to real tab switches.
        AddHandler _tabs.SelectionChanged, Sub(sender, e) If ReferenceEquals(e.OriginalSource, _tabs) Then UpdateWorkflowActions()
    End Sub

    Private Function BuildWorkflowFooter() As FrameworkElement
        Dim footer As New StackPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
        _status.Margin = New Thickness(0, 0, 0, 8)
        Dim statusScroller = ParameterWindow.WorkspaceScroll(_status) : statusScroller.MaxHeight = 65
        footer.Children.Add(statusScroller)
        _progress.Height = 6 : _progress.Margin = New Thickness(0, 0, 0, 12) : footer.Children.Add(_progress)
        Dim footerGrid As New DockPanel()
        Dim navigation As New StackPanel() With {.Orientation = Orientation.Horizontal,
                                                 .VerticalAlignment = VerticalAlignment.Top,
                                                 .Margin = New Thickness(0, 0, 14, 0)}
        ' The arrow buttons have glyph content, so they get localized tooltips and automation
        ' names instead of localized text.
        For Each item In New (Button, String)() {(_previous, "Previous"), (_next, "Next")}
            item.Item1.Margin = New Thickness(0, 0, 6, 0) : item.Item1.Padding = New Thickness(8)
            ParameterWindow.Localize(item.Item1, FrameworkElement.ToolTipProperty, "BlockInterpolation", item.Item2)
            ParameterWindow.Localize(item.Item1, AutomationProperties.NameProperty, "BlockInterpolation", item.Item2)
            navigation.Children.Add(item.Item1)
        Next
        DockPanel.SetDock(navigation, Dock.Left) : footerGrid.Children.Add(navigation)
        AddHandler _previous.Click, Sub() _tabs.SelectedIndex = Math.Max(0, _tabs.SelectedIndex - 1)
        AddHandler _next.Click, Sub() _tabs.SelectedIndex = Math.Min(_tabs.Items.Count - 1, _tabs.SelectedIndex + 1)
        Dim actions As New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right}
        For Each item In New (Button, String)() {(_generate, "Generate"), (_calculate, "Calculate"),
                                                 (_apply, If(_compositesOnly, "CreateCompositeNode", "Apply")),
                                                 (_createNode, "CreateNode"), (_close, "Close")}
            ParameterWindow.Localize(item.Item1, ContentControl.ContentProperty, "BlockInterpolation", item.Item2) : item.Item1.Margin = New Thickness(6, 0, 0, 6) : item.Item1.Padding = New Thickness(14, 8, 14, 8) : actions.Children.Add(item.Item1)
        Next
        ' Composites-only mode has no interpolation, so the Calculate and CreateNode buttons are
        ' hidden.
        If _compositesOnly Then _calculate.Visibility = Visibility.Collapsed : _createNode.Visibility = Visibility.Collapsed
        footerGrid.Children.Add(actions) : footer.Children.Add(footerGrid)
        AddHandler _generate.Click, AddressOf GenerateComposites : AddHandler _calculate.Click, AddressOf Calculate
        AddHandler _apply.Click, AddressOf ApplyResult : AddHandler _createNode.Click, AddressOf CreateResultNode
        ' One button both cancels running work and closes the window when idle. Its label is
        ' switched in UpdateButtons.
        AddHandler _close.Click, Sub() If _cancellation IsNot Nothing Then _cancellation.Cancel() Else Close()
        Return footer
    End Function

    ''' <summary>
    ''' Enables the arrows at the ends of the tab range. It highlights the next useful action: Apply
    ''' when enabled, else Calculate (never in composites-only mode), else Generate. The other
    ''' buttons lose the primary style.
    ''' </summary>
    Private Sub UpdateWorkflowActions()
        Dim busy = _cancellation IsNot Nothing
        _previous.IsEnabled = Not busy AndAlso _tabs.SelectedIndex > 0
        _next.IsEnabled = Not busy AndAlso _tabs.SelectedIndex < _tabs.Items.Count - 1
        Dim primary = If(_apply.IsEnabled, _apply, If(_calculate.IsEnabled AndAlso Not _compositesOnly, _calculate, _generate))
        For Each button In New Button() {_generate, _calculate, _apply}
            If button Is primary Then SetPrimaryAction(button) Else button.ClearValue(StyleProperty)
        Next
    End Sub

    ''' <summary>
    ''' Lists the numeric assay fields marked for calculations, ordered by their Order value, so
    ''' every include box starts ticked. Outside composites-only mode the existing-field list offers
    ''' block fields of type Double, Boolean or Unknown as targets.
    ''' </summary>
    Private Sub BuildSourcesPage()
        Dim page = Columns(0.64, 0.36), text As New StackPanel()
        If _compositesOnly Then page.ColumnDefinitions.RemoveAt(1)
        Check(text, "OnlyActive", True, True)
        If _compositesOnly Then CType(_checks("OnlyActive").Content, TextBlock).Text = T("OnlyActiveHoles")
        Label(text, If(_compositesOnly, "CompositeFieldsHint", "MappingHint"))
        Dim names = If(_compositesOnly, Array.Empty(Of String)(),
                       _project.Bloques.Groups(_blockIndex).Fields.Where(
                           Function(f) New BlockFieldType() {BlockFieldType.Double, BlockFieldType.[Boolean], BlockFieldType.Unknown}.Contains(f.DataType)).Select(Function(f) f.Name).ToArray())
        Dim assayFields = _project.Sondeos.Groups(_holeIndex).AssayFields
        For Each index In Enumerable.Range(0, assayFields.Count).OrderBy(Function(i) assayFields(i).Order)
            If Not assayFields(index).IsNumeric OrElse
               Not assayFields(index).UseInCalculations Then Continue For
            Dim field = assayFields(index)
            Dim include As New CheckBox() With {.Content = New TextBlock() With {.Text = field.Name, .TextWrapping = TextWrapping.Wrap}, .ToolTip = field.Name, .IsChecked = field.UseInCalculations, .Margin = New Thickness(0, 0, 0, 10)}
            ' The default target is the first 59 characters of the field name plus "_IDW", so it
            ' is at most 63 characters long. For example, "Au_ppm" becomes "Au_ppm_IDW".
            Dim target = TextInput(field.Name.Substring(0, Math.Min(59, field.Name.Length)) & "_IDW", AddressOf InvalidateResult)
            Dim existing As New ComboBox() With {.ItemsSource = New String() {T("ExistingField")}.Concat(names).ToArray(), .SelectedIndex = 0, .MinWidth = 110}
            ' Item 0 is a placeholder. Picking a real field copies its name into the target box,
            ' and that text change clears the result.
            AddHandler existing.SelectionChanged, Sub() If existing.SelectedIndex > 0 Then target.Text = CStr(existing.SelectedItem)
            Dim row As New MappingRow() With {.Index = index, .Name = field.Name, .Include = include, .Target = target,
                                              .Multiply = TextInput("1", AddressOf InvalidateResult), .Add = TextInput("0", AddressOf InvalidateResult)}
            ' Ticking or unticking a field changes the value arrays of the composites, so
            ' composites must be generated again.
            AddHandler include.Click, AddressOf InvalidateComposites
            Dim group As New StackPanel()
            group.Children.Add(include)
            If Not _compositesOnly Then
                Dim targetRow = Columns(1, 1)
                Dim targetColumn = WorkspaceField(WorkspaceSection, "Target", target)
                targetColumn.Margin = New Thickness(0, 0, 12, 12)
                targetRow.Children.Add(targetColumn)
                Dim existingColumn = WorkspaceField(WorkspaceSection, "Existing", existing)
                Grid.SetColumn(existingColumn, 1)
                targetRow.Children.Add(existingColumn)
                group.Children.Add(targetRow)
                Dim scaleRow = Columns(1, 1)
                Dim multiplierColumn = WorkspaceField(WorkspaceSection, "Multiplier", row.Multiply)
                multiplierColumn.Margin = New Thickness(0, 0, 12, 0)
                scaleRow.Children.Add(multiplierColumn)
                Dim offsetColumn = WorkspaceField(WorkspaceSection, "Offset", row.Add)
                offsetColumn.Margin = New Thickness(0)
                Grid.SetColumn(offsetColumn, 1)
                scaleRow.Children.Add(offsetColumn)
                group.Children.Add(scaleRow)
            End If
            Dim mappingCard = DialogCard(group, 14)
            mappingCard.Margin = New Thickness(0, 8, 0, 4)
            text.Children.Add(mappingCard)
            _fields.Add(row)
        Next
        Dim fields = InterpolationCard("Fields", ParameterWindow.WorkspaceScroll(text))
        fields.Margin = New Thickness(0, 0, If(_compositesOnly, 0, 12), 0) : page.Children.Add(fields)
        If Not _compositesOnly Then
            Dim output As New StackPanel()
            ' Default output field names for category, sample count and nearest distance. The
            ' count and distance fields are only required while Diagnostics is ticked.
            Label(output, "MemoryHint") : Input(output, "CategoryTarget", "CAT_IDW") : Check(output, "Diagnostics", True)
            Input(output, "CountTarget", "NMUE_IDW") : Input(output, "DistanceTarget", "DIST_IDW") : Check(output, "KeepUnknown", True)
            Dim storage = InterpolationCard("Output", ParameterWindow.WorkspaceScroll(output)) : Grid.SetColumn(storage, 1)
            page.Children.Add(storage)
        End If
        AddPage("Sources", page)
    End Sub

    ''' <summary>
    ''' Composite settings on the left, editable samples on the right. Every input here clears the
    ''' composites, while grid edits clear only the result, because they change the samples that IDW
    ''' reads.
    ''' </summary>
    Private Sub BuildCompositesPage()
        Dim page = Columns(0.32, 0.68) : page.ColumnDefinitions(0).MinWidth = 280
        Dim controls As New StackPanel()
        Input(controls, "Length", "5", True)
        Input(controls, "Tolerance", "10", True)
        Check(controls, "Reverse", False, True)
        Check(controls, "MissingZero", False, True)
        BuildDomainFilter(controls)
        Label(controls, "Tail")
        ' The order of the tail entries must follow CompositeTail, because ReadComposites casts
        ' the selected index. LoadDomainChoices rebuilds this list with the same order.
        _tail.ItemsSource = New String() {T("TailKeep"), T("TailDiscard"), T("TailZero"), T("TailLast")}
        _tail.SelectedIndex = 0 : _tail.Margin = New Thickness(0, 0, 0, 12) : controls.Children.Add(_tail)
        AddHandler _tail.SelectionChanged, Sub() InvalidateComposites()
        Input(controls, "Completion", "25", True)
        Input(controls, "Diluted", "", True)
        Label(controls, If(_compositesOnly, "StandaloneCompositeHint", "CompositeHint"))
        Dim parameters = InterpolationCard("CompositeSettings", ParameterWindow.WorkspaceScroll(controls)) : parameters.Margin = New Thickness(0, 0, 12, 0) : page.Children.Add(parameters)
        ConfigureGrid(_sampleGrid, False) : Dim samples = InterpolationCard("Samples", _sampleGrid) : Grid.SetColumn(samples, 1) : page.Children.Add(samples)
        AddHandler _sampleGrid.BeginningEdit, Sub() InvalidateResult()
        AddHandler _sampleGrid.CellEditEnding, Sub() InvalidateResult()
        AddPage("Composites", page)
    End Sub

    ''' <summary>
    ''' Search and anisotropy defaults, each registered in _numbers or _checks under the key that
    ''' ReadIdw and RestoreParameters use.
    ''' </summary>
    Private Sub BuildSearchPage()
        Dim page = Columns(1, 1), left As New StackPanel(), right As New StackPanel()
        Label(left, "IdwMethod") : Input(left, "Power", "2") : Input(left, "Radius", "100")
        Input(left, "Minimum", "1") : Input(left, "Maximum", "12") : Input(left, "PerHole", "0")
        Check(left, "AnisotropicDistance", True) : Check(left, "ZeroQuadrants", False)
        Input(right, "Azimuth", "0") : Input(right, "Dip", "0") : Input(right, "Roll", "0")
        Input(right, "FactorA", "1") : Input(right, "FactorB", "1") : Input(right, "FactorC", "1") : Label(right, "IdwHint")
        Dim search = InterpolationCard("Search", ParameterWindow.WorkspaceScroll(left)) : search.Margin = New Thickness(0, 0, 12, 0) : page.Children.Add(search)
        Dim anisotropy = InterpolationCard("Anisotropy", ParameterWindow.WorkspaceScroll(right)) : Grid.SetColumn(anisotropy, 1) : page.Children.Add(anisotropy)
        AddPage("Parameters", page)
    End Sub

    Private Sub BuildCategoriesPage()
        Dim outer As New StackPanel() : Label(outer, "CategoryHint")
        outer.Children.Add(WorkspaceField("BlockInterpolation", "CategoryReference", _categoryReference))
        AddHandler _categoryReference.SelectionChanged, Sub() InvalidateResult()
        Check(outer, "AllCategoryCandidates", False)
        Dim page = Columns(1, 1) : page.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) : page.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' Seven condition labels, Condition0 to Condition6, whose index is cast to
        ' BlockCategoryCondition in ReadIdw.
        Dim conditions = Enumerable.Range(0, 7).Select(Function(i) T("Condition" & i)).ToArray()
        ' Four category cards with default distances of 25, 50, 75 and 100, laid out two per row.
        ' Index 2, for example, gets 75, column 0 and row 1.
        For index = 0 To 3
            Dim column As New StackPanel(), row As New CategoryRow() With {.Enabled = New CheckBox() With {.Content = T("Enabled"), .IsChecked = True, .Margin = New Thickness(0, 0, 0, 10)},
                                                                           .Distance = TextInput(CStr((index + 1) * 25), AddressOf InvalidateResult),
                                                                           .Minimum = TextInput("1", AddressOf InvalidateResult),
                                                                           .Condition = New ComboBox() With {.ItemsSource = conditions, .SelectedIndex = 0, .MinWidth = 100}}
            column.Children.Add(New TextBlock() With {.Text = T("CategoryNumber", index + 1), .FontSize = 16, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 12)})
            column.Children.Add(row.Enabled)
            Dim fields = Columns(1, 1)
            Dim distanceColumn = WorkspaceField("BlockInterpolation", "Distance", row.Distance)
            distanceColumn.Margin = New Thickness(0, 0, 12, 12)
            fields.Children.Add(distanceColumn)
            Dim minimumColumn = WorkspaceField("BlockInterpolation", "MinimumSamples", row.Minimum)
            Grid.SetColumn(minimumColumn, 1)
            fields.Children.Add(minimumColumn)
            column.Children.Add(fields)
            column.Children.Add(WorkspaceField(WorkspaceSection, "Condition", row.Condition))
            AddHandler row.Enabled.Click, Sub() InvalidateResult()
            AddHandler row.Condition.SelectionChanged, Sub() InvalidateResult()
            Dim categoryCard = DialogCard(column, 16)
            categoryCard.Margin = New Thickness(0, 10, If(index Mod 2 = 0, 12, 0), 0)
            Grid.SetColumn(categoryCard, index Mod 2) : Grid.SetRow(categoryCard, index \ 2) : page.Children.Add(categoryCard)
            _categoryRows.Add(row)
        Next
        outer.Children.Add(page) : AddPage("Categories", ParameterWindow.WorkspaceScroll(outer))
    End Sub

    ''' <summary>
    ''' Summary above the result grid. ConfigureGrid with True makes the preview read-only.
    ''' </summary>
    Private Sub BuildResultsPage()
        Dim page As New DockPanel()
        _summary.Margin = New Thickness(0, 0, 0, 12) : DockPanel.SetDock(_summary, Dock.Top) : page.Children.Add(_summary)
        ConfigureGrid(_resultGrid, True) : page.Children.Add(_resultGrid) : AddPage("Results", InterpolationCard("Results", page))
    End Sub

    ''' <summary>
    ''' Saves the ticks of the mode being left, but only if its list had finished loading. It then
    ''' updates the tail labels for filtered modes while keeping the selected index, and loads the
    ''' new mode's names on a worker task. Only the latest request may fill the list, report errors
    ''' or clear _filterLoading.
    ''' </summary>
    Private Async Function LoadDomainChoices() As Task
        If _shownDomainMode > 0 AndAlso Not _filterLoading Then _domainSelections(_shownDomainMode) =
            _domainChoices.Items.Cast(Of CheckBox)().Where(Function(c) c.IsChecked.Value).Select(Function(c) CStr(c.Content)).ToArray()
        _filterRequest += 1
        Dim request = _filterRequest, mode = Math.Max(0, _domainMode.SelectedIndex)
        _shownDomainMode = mode
        _domainChoices.Items.Clear() : _domainSearch.Text = "" : Dim tail = _tail.SelectedIndex
        _tail.ItemsSource = New String() {T("TailKeep"), T("TailDiscard"), T(If(mode = 0, "TailZero", "TailZeroFiltered")), T(If(mode = 0, "TailLast", "TailLastFiltered"))}
        _tail.SelectedIndex = Math.Max(0, tail) : _domainPanel.Visibility = If(mode = 0, Visibility.Collapsed, Visibility.Visible) : _filterLoading = mode > 0
        InvalidateComposites() : UpdateButtons()
        If mode = 0 Then Return
        Try
            Dim choices = Await Task.Run(Function() FilterNames(_project, _holeIndex, CType(mode, CompositeFilter)))
            If request <> _filterRequest Then Return
            Dim selected As String() = Nothing : _domainSelections.TryGetValue(mode, selected)
            For Each item In choices
                ' A new name starts ticked unless a saved selection for this mode exists and
                ' leaves it out, compared ignoring case.
                Dim choice As New CheckBox() With {.Content = item, .IsChecked = selected Is Nothing OrElse selected.Contains(item, StringComparer.OrdinalIgnoreCase), .Margin = New Thickness(2)}
                AddHandler choice.Click, Sub() InvalidateComposites()
                _domainChoices.Items.Add(choice)
            Next
            If choices.Length = 0 Then _status.Text = T("FilterEmpty")
        Catch ex As Exception
            If request = _filterRequest Then Failure(ex)
        Finally
            If request = _filterRequest Then
                _filterLoading = False : UpdateButtons()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Validates and captures all inputs on the UI thread before going busy, so input errors never
    ''' start a task. InvalidateComposites must run before BeginWork, because it does nothing while
    ''' busy.
    ''' </summary>
    Private Async Sub GenerateComposites(sender As Object, e As RoutedEventArgs)
        If _cancellation IsNot Nothing Then Return
        _progress.Value = 0 : _progress.IsIndeterminate = False
        Try
            _mappings = ReadMappings() : _compositeOptions = ReadComposites() : InvalidateComposites()
            Dim indices = _mappings.Select(Function(m) m.SourceIndex).ToArray()
            Dim snapshot = If(_compositesOnly,
                              MelviLor.BlockInterpolationOperations.CaptureComposites(_project, _holeIndex, indices, _checks("OnlyActive").IsChecked.Value, _compositeOptions.Filter),
                              MelviLor.BlockInterpolationOperations.Capture(_project, _holeIndex, _blockIndex, indices,
                                  _checks("OnlyActive").IsChecked.Value, _compositeOptions.Filter))
            Dim cancel = BeginWork() : _status.Text = T("Generating")
            Try
                Dim reporter = Progress()
                Dim result = Await Task.Run(Function() AssayComposites.Generate(snapshot.Holes, _mappings.Length, _compositeOptions,
                                                                               cancel.Token, reporter), cancel.Token)
                cancel.Token.ThrowIfCancellationRequested()
                ' If the project changed geometry or was disposed during the run, the composites
                ' no longer match the snapshot and are discarded with ChangedSource.
                If _project.IsDisposed OrElse _project.GeometryRevision <> snapshot.Revision Then Throw New ArgumentException("ChangedSource")
                _snapshot = snapshot : _samples.Clear()
                For Each sample In result.Samples
                    _samples.Add(New SampleRow() With {.Sample = sample})
                Next
                SampleColumns() : UpdateCategoryReference() : _status.Text = T("Generated", result.InputIntervals, result.Samples.Count, result.DiscardedTails) : _tabs.SelectedIndex = 1
            Finally
                ' EndWork sits in Finally, so failure or cancellation still clears _cancellation
                ' and unlocks the UI before the outer handlers report.
                EndWork(cancel)
            End Try
        Catch ex As OperationCanceledException
            _progress.Value = 0 : _progress.IsIndeterminate = False : _status.Text = T("Canceled")
        Catch ex As Exception
            _progress.Value = 0 : _progress.IsIndeterminate = False : Failure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pending grid edits are committed first so the clones include them. Local copies of the
    ''' samples and snapshot keep the worker task independent of later UI changes. InvalidateResult
    ''' runs before BeginWork, because it does nothing while busy.
    ''' </summary>
    Private Async Sub Calculate(sender As Object, e As RoutedEventArgs)
        If _cancellation IsNot Nothing OrElse _snapshot Is Nothing Then Return
        _progress.Value = 0 : _progress.IsIndeterminate = False
        Try
            If Not _sampleGrid.CommitEdit(DataGridEditingUnit.Cell, True) OrElse
               Not _sampleGrid.CommitEdit(DataGridEditingUnit.Row, True) Then Throw New ArgumentException("InvalidComposite")
            _mappings = ReadMappings() : _idwOptions = ReadIdw() : Dim snapshots = _samples.Select(Function(s) s.Sample.Clone()).ToArray()
            Dim snapshot = _snapshot
            InvalidateResult() : Dim cancel = BeginWork() : _status.Text = T("Calculating")
            Try
                Dim reporter = Progress()
                Dim result = Await Task.Run(Function() BlockIdwInterpolation.Calculate(snapshots, snapshot.Centres, _mappings.Length, _idwOptions, cancel.Token, reporter), cancel.Token)
                cancel.Token.ThrowIfCancellationRequested()
                If _project.IsDisposed OrElse _project.GeometryRevision <> snapshot.Revision Then Throw New ArgumentException("ChangedSource")
                ' Rejects the result if any scaled value overflows. For example, a value of 1e300
                ' with a multiplier of 1e10 becomes infinite and raises InvalidOperation.
                For Each row In result.Values
                    For target = 0 To _mappings.Length - 1
                        Dim value = row(target)
                        If value.HasValue AndAlso Not IsFinite(value.Value * _mappings(target).Multiplier + _mappings(target).Offset) Then Throw New ArgumentException("InvalidOperation")
                    Next
                Next
                _result = result : ResultColumns()
                ' Only the first 5000 blocks are previewed. Each row takes its block coordinates
                ' from the snapshot's pre-interpolation block at the matching index, and its
                ' values with the mapping scale applied.
                _resultGrid.ItemsSource = Enumerable.Range(0, Math.Min(5000, result.Values.Length)).Select(Function(i)
                                                                   Dim block = snapshot.Before(snapshot.Indices(i))
                                                                   Return New ResultRow() With {.X = block.Idx, .Y = block.Idy, .Z = block.Idz,
                                                                                                  .Category = result.Categories(i), .Samples = result.Counts(i), .Distance = result.Nearest(i),
                                                                                                  .Values = result.Values(i).Select(Function(v, f) If(v Is Nothing, CType(Nothing, Double?), v.Value * _mappings(f).Multiplier + _mappings(f).Offset)).ToArray()}
                                                               End Function).ToArray()
                ' Summary counts cover every block, not just the previewed ones. Categories 1 to 4
                ' are listed first, then category 0.
                _summary.Text = T("Finished", result.Estimated, result.Values.Length - result.Estimated, result.Values.Length) & Environment.NewLine &
                                T("CategoryCounts", result.Categories.Count(Function(c) c = 1), result.Categories.Count(Function(c) c = 2), result.Categories.Count(Function(c) c = 3), result.Categories.Count(Function(c) c = 4), result.Categories.Count(Function(c) c = 0)) & Environment.NewLine & T("PreviewLimit")
                For index = 0 To _mappings.Length - 1
                    Dim values = result.Values.Where(Function(row) row(index).HasValue).Select(Function(row) row(index).Value * _mappings(index).Multiplier + _mappings(index).Offset).ToArray()
                    ' Per-field minimum and maximum of the scaled values. A field with no
                    ' estimated blocks shows 0 for both.
                    _summary.Text &= Environment.NewLine & T("FieldStats", _mappings(index).Target, values.Length, If(values.Length = 0, 0.0#, values.Min()), If(values.Length = 0, 0.0#, values.Max()))
                Next
                _status.Text = T("Review") : _tabs.SelectedIndex = 4 : RememberParameters()
            Finally
                EndWork(cancel)
            End Try
        Catch ex As OperationCanceledException
            _progress.Value = 0 : _progress.IsIndeterminate = False : _status.Text = T("Canceled")
        Catch ex As Exception
            _progress.Value = 0 : _progress.IsIndeterminate = False : Failure(ex)
        End Try
    End Sub

End Class
