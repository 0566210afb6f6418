' Runs a three-tab wizard that reads a block table from a text or spreadsheet file plus optional
' metadata, lets the user map columns and grid geometry, previews the generated blocks and adds
' them to the project. Next on the first tab calls LoadSources, which fills _table, _metadata and
' _analysis and unlocks the second tab; Next there calls BuildPreview, which stores _result,
' _settings and _importColumns and unlocks the third; Import hands that result to
' BlockTableImportOperations.Add. Each background job is bracketed by BeginWork and EndWork, and a
' non-null _cancelSource locks the navigation buttons and tabs until the job ends. Edits to source
' controls clear the loaded table through InvalidateSource, and edits to mapping controls clear
' the built result through InvalidatePreview. _updating suppresses both while code fills controls.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore
Imports RMFreeCore.Data.Blocks
Imports GarmeRen
Imports Microsoft.Win32


Partial Public Class BlockTableImportDialog
    Inherits ParameterWindow
    ''' <summary>
    ''' When checked, weight comes from density. The Click handler enables the density combo instead
    ''' of the weight combo, and Settings then requires an included density column and sends an
    ''' empty WeightField.
    ''' </summary>
    Private ReadOnly _fromDensity As New CheckBox()

    ''' <summary>
    ''' Looks up localized text in the "BlockTableImport" section, with optional format arguments.
    ''' ErrorText treats a result equal to the key as meaning there is no translation.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("BlockTableImport", key, args)
    End Function

    ''' <summary>
    ''' One flat row per block for the preview grid. PreviewColumns binds field columns as
    ''' "Values[i]", so the order of Values must match result.Fields.
    ''' </summary>
    Public Class PreviewRow

        Public Property Idx As Integer
        Public Property Idy As Integer
        Public Property Idz As Integer
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property SizeX As Single
        Public Property SizeY As Single
        Public Property SizeZ As Single
        Public Property Values As Object()
    End Class

    ''' <summary>
    ''' Pairs an enum value with a localized label for the grid's combo columns, which use "Value"
    ''' as the selected value path and "Label" as the display path.
    ''' </summary>
    Public Class OptionItem
        Public Property Value As Object
        Public Property Label As String
    End Class

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Invoked once after a successful import, so the caller can redraw the project.
    ''' </summary>
    Private ReadOnly _refresh As Action
    Private ReadOnly _tabs As New TabControl()

    Private ReadOnly _dataPath As New TextBox()
    Private ReadOnly _metadataPath As New TextBox()

    Private ReadOnly _sheet As New ComboBox()
    Private ReadOnly _separator As New ComboBox()
    Private ReadOnly _header As New CheckBox()
    Private ReadOnly _sampleRows As New ComboBox()

    Private ReadOnly _weightField As New ComboBox()
    Private ReadOnly _lithologyField As New ComboBox()
    Private ReadOnly _densityField As New ComboBox()

    Private ReadOnly _name As New TextBox()
    Private ReadOnly _description As New TextBox()
    Private ReadOnly _position As New ComboBox()

    Private ReadOnly _positive As New CheckBox()
    Private ReadOnly _irregular As New CheckBox()
    Private ReadOnly _skip As New CheckBox()

    ''' <summary>
    ''' Three boxes each, for X, Y and Z in that order. BuildInterface fills them from label indexes
    ''' 0–2 and 3–5, and Settings parses them into Origin and Size arrays.
    ''' </summary>
    Private ReadOnly _origin(2) As TextBox
    Private ReadOnly _size(2) As TextBox

    Private ReadOnly _fields As New DataGrid()
    Private ReadOnly _preview As New DataGrid()
    Private ReadOnly _notes As New TextBlock()
    Private ReadOnly _summary As New TextBlock()
    Private ReadOnly _status As New TextBlock()

    Private ReadOnly _previous As New Button()
    Private ReadOnly _next As New Button()
    Private ReadOnly _import As New Button()
    Private ReadOnly _cancel As New Button()
    Private ReadOnly _progress As New ProgressBar()

    ''' <summary>
    ''' Cleared by InvalidateSource. While it is Nothing, Next on the first tab reloads the files
    ''' instead of only switching tabs.
    ''' </summary>
    Private _table As BlockImportTable
    Private _metadata As New BlockImportMetadata()
    Private _analysis As BlockImportAnalysis
    ''' <summary>
    ''' Non-null only after a successful BuildPreview and until the next invalidation or import.
    ''' UpdateButtons uses it to enable Import.
    ''' </summary>
    Private _result As BlockImportResult
    ''' <summary>
    ''' Snapshot of the settings used to build _result. It is set together with _result, so
    ''' ImportResult and UpdateButtons read the values that produced the preview.
    ''' </summary>
    Private _settings As BlockImportSettings
    Private _cancelSource As CancellationTokenSource
    ''' <summary>
    ''' Detached copies of the column definitions used for the preview, reused by the streaming
    ''' import so later grid edits cannot change them.
    ''' </summary>
    Private _importColumns As BlockImportColumn()
    ''' <summary>
    ''' Starts True so the change events raised while the constructor builds and initializes
    ''' controls do not invalidate anything. The constructor sets it to False afterwards.
    ''' </summary>
    Private _updating As Boolean = True
    ''' <summary>
    ''' Set by OnClosing when the user closes during a job. EndWork then closes the window once the
    ''' cancelled job has unwound.
    ''' </summary>
    Private _closeWhenDone As Boolean

    ''' <summary>
    ''' Adds a wrapped, localized label to the panel.
    ''' </summary>
    Private Sub Caption(panel As Panel, key As String)
        panel.Children.Add(New TextBlock() With {.Text = T(key), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4, 7, 4, 4)})
    End Sub

    ''' <summary>
    ''' Styles a text box and wires its edits. source=True marks the file path boxes, whose changes
    ''' drop the loaded table. Other boxes only drop the built preview.
    ''' </summary>
    Private Sub TextEditor(box As TextBox, source As Boolean)
        box.Margin = New Thickness(4)
        box.Padding = New Thickness(8, 6, 8, 6)
        box.MinHeight = 34
        box.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        box.SetResourceReference(BackgroundProperty, "ParameterInputBrush")
        AddHandler box.TextChanged, Sub()
                                        If source Then
                                            InvalidateSource()
                                        Else
                                            InvalidatePreview()
                                        End If
                                    End Sub
    End Sub

    ''' <summary>
    ''' Adds a localized option box. Clicking it only invalidates the preview, because these options
    ''' affect building but not reading.
    ''' </summary>
    Private Sub Check(panel As Panel, box As CheckBox, key As String, value As Boolean)
        box.Content = New TextBlock() With {.Text = T(key), .TextWrapping = TextWrapping.Wrap}
        box.IsChecked = value
        box.Margin = New Thickness(4, 5, 4, 5)
        panel.Children.Add(box)
        AddHandler box.Click, Sub() InvalidatePreview()
    End Sub

    ''' <summary>
    ''' Grid columns are always defined by hand. Virtualization keeps large column and row sets
    ''' responsive.
    ''' </summary>
    Private Sub GridSettings(grid As DataGrid, readOnlyGrid As Boolean)
        grid.AutoGenerateColumns = False
        grid.CanUserAddRows = False
        grid.CanUserDeleteRows = False
        grid.IsReadOnly = readOnlyGrid
        grid.EnableRowVirtualization = True
        grid.EnableColumnVirtualization = True
        grid.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        grid.SetResourceReference(BackgroundProperty, "ParameterInputBrush")
        grid.Margin = New Thickness(4)
        grid.HeadersVisibility = DataGridHeadersVisibility.Column
    End Sub

    ''' <summary>
    ''' Read-only columns bind OneWay. Editable ones bind TwoWay and write back on LostFocus, which
    ''' is why BuildPreview commits pending edits first.
    ''' </summary>
    Private Sub TextColumn(grid As DataGrid, header As String, path As String, Optional readOnlyColumn As Boolean = True, Optional columnWidth As Double = 100)
        grid.Columns.Add(New DataGridTextColumn() With {
            .Header = header,
            .IsReadOnly = readOnlyColumn,
            .MinWidth = columnWidth,
            .Binding = New Binding(path) With {.Mode = If(readOnlyColumn, BindingMode.OneWay, BindingMode.TwoWay), .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus}})
    End Sub

    ''' <summary>
    ''' Adds a tab page. Only the first tab added is enabled, because Items.Count is 0 only at that
    ''' moment; LoadSources and BuildPreview unlock the later tabs.
    ''' </summary>
    Private Function Tab(key As String) As DockPanel
        Dim page = New DockPanel() With {.Margin = New Thickness(12)}
        _tabs.Items.Add(New TabItem() With {.Header = T(key), .Content = page, .IsEnabled = _tabs.Items.Count = 0})
        Return page
    End Function

    ''' <summary>
    ''' Creates every control in a plain layout, then hands the panels to ModernizeWorkspace, which
    ''' rearranges them into cards. PrepareImportWorkspace is called before any control is built.
    ''' </summary>
    Private Sub BuildInterface()
        PrepareImportWorkspace()
        Dim layout = New DockPanel() With {.Margin = New Thickness(10)}
        Content = layout
        Dim bottom = New StackPanel()
        DockPanel.SetDock(bottom, Dock.Bottom)
        layout.Children.Add(bottom)
        _progress.Height = 9
        _progress.Margin = New Thickness(5)
        _progress.Maximum = 100
        _status.TextWrapping = TextWrapping.Wrap
        _status.Margin = New Thickness(5)
        bottom.Children.Add(_progress)
        bottom.Children.Add(_status)
        Dim actions = New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right}
        For Each item In {Tuple.Create(_previous, "Previous"), Tuple.Create(_next, "Next"), Tuple.Create(_import, "Import"), Tuple.Create(_cancel, "Close")}
            item.Item1.Content = T(item.Item2)
            item.Item1.Margin = New Thickness(4)
            item.Item1.Padding = New Thickness(12, 6, 12, 6)
            actions.Children.Add(item.Item1)
        Next
        bottom.Children.Add(actions)
        ' Steps back one tab, clamped at the first one.
        AddHandler _previous.Click, Sub() _tabs.SelectedIndex = Math.Max(0, _tabs.SelectedIndex - 1)
        AddHandler _next.Click, AddressOf NextStep
        AddHandler _import.Click, AddressOf ImportResult
        ' The same button closes the window when idle and cancels the running job otherwise.
        ' UpdateButtons relabels it to match.
        AddHandler _cancel.Click, Sub()
                                      If _cancelSource Is Nothing Then
                                          Close()
                                      Else
                                          _cancelSource.Cancel()
                                      End If
                                  End Sub
        layout.Children.Add(_tabs)
        ' Switching tabs changes which of Previous and Next apply, so the buttons are refreshed.
        AddHandler _tabs.SelectionChanged, Sub() UpdateButtons()

        ' File and format settings.
        Dim files = Tab("Files")
        Dim inputs = New StackPanel()
        Dim format = New StackPanel()
        files.Children.Add(inputs)
        Caption(inputs, "FilesHelp")
        FileInput(inputs, "DataFile", _dataPath, False)
        FileInput(inputs, "MetadataFile", _metadataPath, True)
        Dim excelFormat = New WrapPanel()
        excelFormat.Children.Add(New TextBlock() With {.Text = T("Sheet"), .Margin = New Thickness(4, 9, 4, 4)})
        _sheet.MinWidth = 180
        _sheet.Margin = New Thickness(4)
        excelFormat.Children.Add(_sheet)
        excelFormat.Children.Add(New TextBlock() With {.Text = T("Separator"), .Margin = New Thickness(12, 9, 4, 4)})
        ' The order matters. Index 0 means automatic detection (Nothing), and indexes 1–5 map in
        ' LoadSources to comma, semicolon, tab, pipe and space.
        _separator.ItemsSource = {T("Auto"), T("Comma"), T("Semicolon"), T("TabSeparator"), "|", T("Space")}
        _separator.SelectedIndex = 0
        _separator.MinWidth = 130
        _separator.Margin = New Thickness(4)
        excelFormat.Children.Add(_separator)
        _header.Content = T("Header")
        _header.IsChecked = True
        _header.Margin = New Thickness(12, 9, 4, 4)
        excelFormat.Children.Add(_header)
        format.Children.Add(excelFormat)
        ' Sheet, separator and header choices all change how the data is read, so they discard the
        ' loaded table rather than just the preview.
        AddHandler _sheet.SelectionChanged, Sub() InvalidateSource()
        AddHandler _separator.SelectionChanged, Sub() InvalidateSource()
        AddHandler _header.Click, Sub() InvalidateSource()
        Dim sampling = New WrapPanel()
        sampling.Children.Add(New TextBlock() With {.Text = T("SampleRows"), .Margin = New Thickness(4, 9, 8, 4)})
        ' The row limit passed to ReadTextSample. It applies only to text files, because
        ' spreadsheets are read in full by ReadFile.
        _sampleRows.ItemsSource = {25000, 50000, 100000, 250000}
        _sampleRows.ItemStringFormat = "N0"
        _sampleRows.SelectedIndex = 0
        _sampleRows.MinWidth = 140
        _sampleRows.Margin = New Thickness(4)
        sampling.Children.Add(_sampleRows)
        format.Children.Add(sampling)
        AddHandler _sampleRows.SelectionChanged, Sub() InvalidateSource()
        Caption(format, "SampleRowsHelp")
        Caption(format, "MetadataHelp")
        Caption(format, "NumberHelp")

        ' Geometry, model fields, naming and per-column importer settings.
        Dim structurePage = Tab("Structure")
        Dim controls = New StackPanel()
        DockPanel.SetDock(controls, Dock.Top)
        structurePage.Children.Add(controls)
        Dim naming = New Grid()
        naming.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        naming.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(2, GridUnitType.Star)})
        Dim leftFields = New StackPanel()
        Dim rightFields = New StackPanel()
        Caption(leftFields, "NodeName")
        TextEditor(_name, False)
        leftFields.Children.Add(_name)
        naming.Children.Add(leftFields)
        Caption(rightFields, "Description")
        TextEditor(_description, False)
        rightFields.Children.Add(_description)
        Grid.SetColumn(rightFields, 1)
        naming.Children.Add(rightFields)
        controls.Children.Add(naming)
        Dim position = New WrapPanel()
        position.Children.Add(New TextBlock() With {.Text = T("Position"), .Margin = New Thickness(4, 10, 4, 4)})
        ' Settings casts the selected index directly to BlockImportPosition and ShowSettings casts
        ' back, so this item order must follow that enum's order.
        _position.ItemsSource = {T("Coordinates"), T("Indices")}
        _position.SelectedIndex = 0
        _position.Margin = New Thickness(4)
        _position.MinWidth = 240
        position.Children.Add(_position)
        AddHandler _position.SelectionChanged, Sub() InvalidatePreview()
        Dim reanalyzeButton = New Button() With {.Content = T("Reanalyze"), .Margin = New Thickness(8, 4, 4, 4), .Padding = New Thickness(8, 4, 8, 4)}
        AddHandler reanalyzeButton.Click, AddressOf Reanalyze
        position.Children.Add(reanalyzeButton)
        controls.Children.Add(position)
        Dim geometry As New Grid()
        ' Initial layout puts each label in row 0 and its box in row 1 under column i.
        ' ModernizeWorkspace later reflows these into three columns.
        For i = 0 To 6
            geometry.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        Next
        geometry.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        geometry.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim labels = {"OriginX", "OriginY", "OriginZ", "SizeX", "SizeY", "SizeZ"}
        For i = 0 To labels.Length - 1
            Dim label = New TextBlock() With {.Text = T(labels(i)), .Margin = New Thickness(4)}
            Grid.SetColumn(label, i)
            geometry.Children.Add(label)
            Dim value = New TextBox()
            TextEditor(value, False)
            Grid.SetColumn(value, i)
            Grid.SetRow(value, 1)
            geometry.Children.Add(value)
            ' The first three boxes are the origin; the rest are sizes, stored at i − 3.
            If i < 3 Then
                _origin(i) = value
            Else
                _size(i - 3) = value
            End If
        Next
        controls.Children.Add(geometry)
        Dim modelFields = New WrapPanel()
        ' Each tuple pairs a "BlockModelFields" localization key with its combo. The combos show
        ' each column's Original header and are filled by LoadSources.
        For Each field In {("WeightField", _weightField), ("LithologyField", _lithologyField), ("DensityField", _densityField)}
            Dim group = New StackPanel() With {.Margin = New Thickness(4), .MinWidth = 190}
            group.Children.Add(New TextBlock() With {.Text = RMFreeCore.Localization.LocalizationService.T("BlockModelFields", field.Item1)})
            field.Item2.DisplayMemberPath = "Original"
            field.Item2.MinHeight = 26
            group.Children.Add(field.Item2)
            modelFields.Children.Add(group)
            AddHandler field.Item2.SelectionChanged, Sub() InvalidatePreview()
        Next
        controls.Children.Add(modelFields)
        _fromDensity.Content = RMFreeCore.Localization.LocalizationService.T("BlockModelFields", "FromDensity")
        _fromDensity.Margin = New Thickness(4)
        controls.Children.Add(_fromDensity)
        AddHandler _fromDensity.Click, Sub()
                                           ' The two combos are mutually exclusive: weight is
                                           ' selectable only when not derived from density, and
                                           ' density only when it is.
                                           _weightField.IsEnabled = (Not _fromDensity.IsChecked).Value
                                           _densityField.IsEnabled = _fromDensity.IsChecked.Value
                                           InvalidatePreview()
                                       End Sub
        ' Matches the initial unchecked state of _fromDensity, which leaves the weight combo
        ' enabled.
        _densityField.IsEnabled = False
        Check(controls, _positive, "Positive", True)
        Check(controls, _irregular, "AllowIrregular", False)
        Check(controls, _skip, "SkipInvalid", False)
        _notes.TextWrapping = TextWrapping.Wrap
        _notes.Margin = New Thickness(4)
        controls.Children.Add(New ScrollViewer() With {.Content = _notes, .MaxHeight = 80, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        GridSettings(_fields, False)
        structurePage.Children.Add(_fields)
        ' Include is editable here, and Settings rejects a chosen model field whose Include is
        ' false.
        _fields.Columns.Add(New DataGridCheckBoxColumn() With {.Header = T("Include"), .Binding = New Binding("Include") With {.Mode = BindingMode.TwoWay}})
        TextColumn(_fields, T("Original"), "Original", True, 135)
        TextColumn(_fields, T("Target"), "Name", False, 135)
        ' Lists every BlockImportRole with a label looked up under "Role" plus the enum name, such
        ' as "Role" & r.ToString().
        Dim roles = [Enum].GetValues(GetType(BlockImportRole)).Cast(Of BlockImportRole)() _
            .Select(Function(r) New OptionItem() With {.Value = r, .Label = T("Role" & r.ToString())}).ToArray()
        _fields.Columns.Add(New DataGridComboBoxColumn() With {
            .Header = T("Role"), .ItemsSource = roles, .DisplayMemberPath = "Label",
            .SelectedValuePath = "Value", .SelectedValueBinding = New Binding("Role") With {.Mode = BindingMode.TwoWay}, .MinWidth = 135})
        ' Types are labelled with the plain enum name as the localization key.
        Dim types = [Enum].GetValues(GetType(BlockFieldType)).Cast(Of BlockFieldType)() _
            .Select(Function(fieldType) New OptionItem() With {.Value = fieldType, .Label = T(fieldType.ToString())}).ToArray()
        _fields.Columns.Add(New DataGridComboBoxColumn() With {
            .Header = T("Type"), .ItemsSource = types, .DisplayMemberPath = "Label",
            .SelectedValuePath = "Value", .SelectedValueBinding = New Binding("Type") With {.Mode = BindingMode.TwoWay}, .MinWidth = 100})
        TextColumn(_fields, T("Unit"), "Unit", False, 70)
        TextColumn(_fields, T("Description"), "Description", False, 150)
        TextColumn(_fields, T("Examples"), "Example", True, 160)
        ' Both the start and the end of a cell edit drop the preview, so any change to column
        ' mapping forces a rebuild before import.
        AddHandler _fields.BeginningEdit, Sub() InvalidatePreview()
        AddHandler _fields.CellEditEnding, Sub() InvalidatePreview()

        ' Summary and generated cells.
        Dim previewPage = Tab("Preview")
        _summary.TextWrapping = TextWrapping.Wrap
        _summary.Margin = New Thickness(4)
        Dim summaryScroll = New ScrollViewer() With {.Content = _summary, .MaxHeight = 220, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        DockPanel.SetDock(summaryScroll, Dock.Top)
        previewPage.Children.Add(summaryScroll)
        GridSettings(_preview, True)
        previewPage.Children.Add(_preview)
        ' Receives the panels built above so it can move them into the card layout.
        ModernizeWorkspace(actions, files, inputs, format, structurePage, controls, naming, geometry, previewPage, summaryScroll)
    End Sub

    ''' <summary>
    ''' Builds a caption, a path box and a Browse button. metadata selects the file filter and
    ''' whether picking a data file also triggers sheet discovery.
    ''' </summary>
    Private Sub FileInput(panel As Panel, key As String, box As TextBox, metadata As Boolean)
        Caption(panel, key)
        Dim row = New DockPanel()
        Dim browse = New Button() With {.Content = T("Browse"), .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(4)}
        DockPanel.SetDock(browse, Dock.Right)
        row.Children.Add(browse)
        TextEditor(box, True)
        row.Children.Add(box)
        panel.Children.Add(row)
        AddHandler browse.Click, Async Sub()
                                     Dim dialog = New OpenFileDialog() With {.Title = T(key), .Filter = T(If(metadata, "MetadataFilter", "DataFilter")), .CheckFileExists = True}
                                     ' ShowDialog returns a nullable Boolean, so this returns on
                                     ' both False and Nothing.
                                     If dialog.ShowDialog(Me) <> True Then Return
                                     box.Text = dialog.FileName
                                     ' For a data file, a metadata file at the path given by
                                     ' BlockCsvExporter.MetadataPath is filled in automatically
                                     ' when one exists.
                                     If metadata Then Return
                                     Dim metadataFile As String = BlockCsvExporter.MetadataPath(dialog.FileName)
                                     If File.Exists(metadataFile) Then _metadataPath.Text = metadataFile
                                     Dim source = BeginWork()
                                     Try
                                         Dim extension = Path.GetExtension(dialog.FileName).ToLowerInvariant()
                                         ' Sheet names are read on a worker thread. .xlsx and .xls
                                         ' use different readers, and any other extension yields
                                         ' an empty list.
                                         Dim sheets = Await System.Threading.Tasks.Task.Run(
                                             Function() If(extension = ".xlsx", BlockImportFile.Worksheets(dialog.FileName),
                                                 If(extension = ".xls", BlockSpreadsheetReader.Sheets(dialog.FileName), Array.Empty(Of String)())), source.Token)
                                         ' Suppresses invalidation while the sheet list is
                                         ' replaced. The path change above has already discarded
                                         ' any loaded table.
                                         _updating = True
                                         _sheet.ItemsSource = sheets
                                         ' Selects the first sheet, or none (-1) for text files
                                         ' and sheetless workbooks.
                                         _sheet.SelectedIndex = If(sheets.Length > 0, 0, -1)
                                     Catch ex As Exception
                                         _status.Text = T("Failed", ErrorText(ex.Message))
                                     Finally
                                         ' Reset in Finally so a failed read cannot leave change
                                         ' events suppressed or the job lock held.
                                         _updating = False
                                         EndWork(source)
                                     End Try
                                 End Sub
    End Sub

    ''' <summary>
    ''' Rebuilds the preview grid with nine fixed index, center and size columns, then one column
    ''' per result field bound by position. For example, three fields give bindings Values[0] to
    ''' Values[2] and twelve columns in all. Only the first 250 blocks are shown.
    ''' </summary>
    Private Sub PreviewColumns(result As BlockImportResult)
        _preview.Columns.Clear()
        For Each columnName In {"Idx", "Idy", "Idz", "X", "Y", "Z", "SizeX", "SizeY", "SizeZ"}
            TextColumn(_preview, columnName, columnName, True, 80)
        Next

        For i = 0 To result.Fields.Count - 1
            TextColumn(_preview, result.Fields(i).Name, "Values[" & i & "]", True, 100)
        Next

        _preview.ItemsSource = result.Blocks.Take(250).Select(
            Function(b) New PreviewRow() With {.Idx = b.Idx, .Idy = b.Idy, .Idz = b.Idz, .X = b.Center.X, .Y = b.Center.Y, .Z = b.Center.Z, .SizeX = b.SizeX, .SizeY = b.SizeY, .SizeZ = b.SizeZ, .Values = b.Values}).ToArray()
    End Sub

    ''' <summary>
    ''' Stays -1 until an import succeeds, then holds the value returned by
    ''' BlockTableImportOperations.Add.
    ''' </summary>
    Public Property ImportedIndex As Integer = -1

    Public Sub New(project As ProyectoGeom, refresh As Action)
        _project = project
        _refresh = refresh
        Title = T("Title")
        Width = 1180
        Height = 830
        MinWidth = 940
        MinHeight = 650
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' Defines the brushes locally on the window, so the resource references set here and in
        ' TextEditor and GridSettings resolve to white and black.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        BuildInterface()
        ' Event suppression ends only after every control has its initial value.
        _updating = False
        UpdateButtons()
    End Sub


    ''' <summary>
    ''' Recomputes every action's enabled state. All are locked while a job runs. Next is offered on
    ''' the first two tabs, and Import only when a result exists and it has no invalid rows or
    ''' invalid rows are to be skipped.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim editable = _cancelSource Is Nothing
        _previous.IsEnabled = editable AndAlso _tabs.SelectedIndex > 0
        _next.IsEnabled = editable AndAlso _tabs.SelectedIndex < 2
        _import.IsEnabled = editable AndAlso _result IsNot Nothing AndAlso (_result.InvalidRows = 0 OrElse _settings.SkipInvalid)
        _tabs.IsEnabled = editable
        _cancel.Content = T(If(editable, "Close", "Cancel"))
        HighlightImportAction(_next, _import)
    End Sub

    ' Changing source controls invalidates loaded data because the files,
    ' sheet, separator, header and sample size can all affect the import.
    Private Sub InvalidateSource()
        If _updating Then Return
        _table = Nothing
        _analysis = Nothing
        InvalidatePreview()
        ' Locks the later tabs so the user has to return through Next on the first tab, which
        ' reloads because _table is now Nothing.
        DirectCast(_tabs.Items(1), TabItem).IsEnabled = False
        DirectCast(_tabs.Items(2), TabItem).IsEnabled = False
    End Sub

    ''' <summary>
    ''' Discards the built result and its display. Import becomes disabled through UpdateButtons
    ''' because _result is Nothing.
    ''' </summary>
    Private Sub InvalidatePreview()
        If _updating Then Return
        _result = Nothing
        _preview.ItemsSource = Nothing
        _summary.Text = String.Empty
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Starts a cancellable job. Its token is shared with Task.Run and the worker code, and the
    ''' non-null field is what locks the UI.
    ''' </summary>
    Private Function BeginWork() As CancellationTokenSource
        _cancelSource = New CancellationTokenSource()
        _progress.IsIndeterminate = True
        UpdateButtons()
        Return _cancelSource
    End Function

    ''' <summary>
    ''' Ends the job started by BeginWork. It disposes the token source, unlocks the UI, and
    ''' performs a close that OnClosing deferred.
    ''' </summary>
    Private Sub EndWork(source As CancellationTokenSource)
        _cancelSource = Nothing
        source.Dispose()
        _progress.IsIndeterminate = False
        UpdateButtons()
        If _closeWhenDone Then Close()
    End Sub

    ''' <summary>
    ''' Parses one geometry box through BlockTableImport.Number. On failure it throws with the key
    ''' "InvalidGrid", which ErrorText localizes, so an empty box stops the preview.
    ''' </summary>
    Private Function Parse(box As TextBox) As Double
        Dim value As Double
        If Not BlockTableImport.Number(box.Text, value) Then Throw New ArgumentException("InvalidGrid")
        Return value
    End Function

    ''' <summary>
    ''' Validates the model-field choices and gathers all dialog options into new settings.
    ''' Lithology is always required. Weight is required unless density is checked, in which case
    ''' density is required instead. Throws "RequiredModelFields" otherwise, and "InvalidGrid" from
    ''' Parse for bad geometry.
    ''' </summary>
    Private Function Settings() As BlockImportSettings
        Dim weightField = TryCast(_weightField.SelectedItem, BlockImportColumn)
        Dim lithologyField = TryCast(_lithologyField.SelectedItem, BlockImportColumn)
        Dim densityField = TryCast(_densityField.SelectedItem, BlockImportColumn)
        If lithologyField Is Nothing OrElse Not lithologyField.Include OrElse
           (_fromDensity.IsChecked = False AndAlso (weightField Is Nothing OrElse Not weightField.Include)) OrElse
           (_fromDensity.IsChecked = True AndAlso (densityField Is Nothing OrElse Not densityField.Include)) Then Throw New ArgumentException("RequiredModelFields")
        Return New BlockImportSettings() With {
            .Name = _name.Text.Trim(),
            .Description = _description.Text,
            .Position = CType(_position.SelectedIndex, BlockImportPosition),
            .RequireModelFields = True,
            .WeightField = If(_fromDensity.IsChecked.GetValueOrDefault(), "", If(weightField?.Name, "")),
            .LithologyField = lithologyField.Name,
            .DensityField = If(densityField?.Name, ""),
            .Origin = _origin.Select(Function(b) Parse(b)).ToArray(),
            .Size = _size.Select(Function(b) Parse(b)).ToArray(),
            .PositiveIndices = _positive.IsChecked.Value,
            .AllowIrregular = _irregular.IsChecked.Value,
            .SkipInvalid = _skip.IsChecked.Value}
    End Function

    ''' <summary>
    ''' Reads a whole table without touching any controls, so worker lambdas can call it with
    ''' captured values. For .xls files, the requested sheet, or else the first sheet, is read
    ''' through BlockSpreadsheetReader, and "MissingSheet" is thrown when there is none. All other
    ''' files go to BlockImportFile.Read.
    ''' </summary>
    Private Shared Function ReadFile(path As String, sheet As String, separator As Char?, header As Boolean, token As CancellationToken) As BlockImportTable
        If System.IO.Path.GetExtension(path).Equals(".xls", StringComparison.OrdinalIgnoreCase) Then
            Dim names = BlockSpreadsheetReader.Sheets(path)
            Dim name = If(String.IsNullOrEmpty(sheet), names.FirstOrDefault(), sheet)
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("MissingSheet")
            Return BlockImportFile.FromRows(path, BlockSpreadsheetReader.Read(path, name, token), header, name, names, ControlChars.NullChar, token, False, Integer.MaxValue)
        End If
        Return BlockImportFile.Read(path, sheet, separator, header, token)
    End Function

    Private Sub ShowSettings(importSettings As BlockImportSettings)
        _name.Text = importSettings.Name
        _description.Text = importSettings.Description
        _position.SelectedIndex = CInt(importSettings.Position)
        For i = 0 To 2
            ' Uses up to 12 significant digits in the user's culture. Non-finite values show as
            ' blank, which Parse later rejects until the user fills them in.
            _origin(i).Text = If(IsFinite(importSettings.Origin(i)), importSettings.Origin(i).ToString("G12", CultureInfo.CurrentCulture), "")
            _size(i).Text = If(IsFinite(importSettings.Size(i)), importSettings.Size(i).ToString("G12", CultureInfo.CurrentCulture), "")
        Next
    End Sub

    ''' <summary>
    ''' Turns an error key into display text. Three model-field keys come from the
    ''' "BlockModelFields" section. Otherwise only the part before the first colon is localized and
    ''' the rest is appended, so "MissingSheet:Data" becomes the translation followed by ": Data".
    ''' An untranslated key returns the original message.
    ''' </summary>
    Private Function ErrorText(message As String) As String
        If {"RequiredModelFields", "MissingModelValue", "InvalidWeight"}.Contains(message) Then Return RMFreeCore.Localization.LocalizationService.T("BlockModelFields", message)
        Dim parts = message.Split({":"c}, 2)
        Dim localized = T(parts(0))
        Return If(localized = parts(0), message, localized & If(parts.Length > 1, ": " & parts(1), ""))
    End Function

    ''' <summary>
    ''' Closing during a job is refused once. The job is cancelled instead, and EndWork closes the
    ''' window when it finishes.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        If _cancelSource IsNot Nothing Then
            _closeWhenDone = True
            _cancelSource.Cancel()
            e.Cancel = True
        End If
        MyBase.OnClosing(e)
    End Sub

    ''' <summary>
    ''' Moves the panels built by BuildInterface into two-column card layouts, using the given width
    ''' fractions for the first card on each page.
    ''' </summary>
    Private Sub ModernizeWorkspace(buttons As WrapPanel, files As DockPanel, inputs As StackPanel, format As StackPanel, structurePage As DockPanel, options As StackPanel, naming As Grid, geometry As Grid, preview As DockPanel, summary As ScrollViewer)
        ' Keep guidance, controls and generated data as separate surfaces.
        files.Children.Clear()
        files.Children.Add(ImportColumns(ImportCard("Files", WorkspaceScroll(inputs)), ImportCard("Format", WorkspaceScroll(format)), 0.64))
        StackImportFields(naming)
        geometry.ColumnDefinitions.Clear()
        geometry.RowDefinitions.Clear()
        For i = 1 To 3
            geometry.ColumnDefinitions.Add(New ColumnDefinition())
        Next
        For i = 1 To 4
            geometry.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Next
        ' Reflows the six label and box pairs from one row of six into three columns. For example,
        ' the SizeY box at column 4, row 1 moves to column 4 Mod 3 = 1 and row 4 \ 3 * 2 + 1 = 3.
        For Each item As FrameworkElement In geometry.Children
            Dim column = Grid.GetColumn(item), oldRow = Grid.GetRow(item)
            Grid.SetColumn(item, column Mod 3)
            Grid.SetRow(item, column \ 3 * 2 + oldRow)
            If TypeOf item Is TextBlock Then DirectCast(item, TextBlock).TextWrapping = TextWrapping.Wrap
        Next
        structurePage.Children.Clear()
        structurePage.Children.Add(ImportColumns(ImportCard("BlockOptions", WorkspaceScroll(options)), ImportCard("Columns", _fields), 0.36))
        preview.Children.Clear()
        ' Detaches _summary from its original ScrollViewer so it can be placed in the new summary
        ' card.
        summary.Content = Nothing
        preview.Children.Add(ImportColumns(ImportCard("Summary", WorkspaceScroll(_summary)), ImportCard("Preview", _preview), 0.3))
        FinishImportWorkspace("BlockIntro", _tabs, _status, _progress, buttons)
    End Sub

    ''' <summary>
    ''' Reads the data file, loads metadata and analyzes the table on a worker thread, then fills
    ''' the structure tab. Control values are captured first because the worker cannot touch WPF
    ''' controls. Errors propagate to NextStep.
    ''' </summary>
    Private Async Function LoadSources() As Task
        Dim dataPath = _dataPath.Text.Trim(), metadataInput = _metadataPath.Text.Trim()
        Dim sheetName = TryCast(_sheet.SelectedItem, String), separator As Char? = Nothing
        ' Maps separator indexes 1–5 onto this array. Index 0 leaves Nothing for automatic
        ' detection.
        If _separator.SelectedIndex > 0 Then separator = {","c, ";"c, ControlChars.Tab, "|"c, " "c}(_separator.SelectedIndex - 1)
        Dim header = _header.IsChecked, sampleRows = CInt(_sampleRows.SelectedItem)
        Dim source = BeginWork()
        _status.Text = T("Reading")

        Try
            Dim loaded = Await System.Threading.Tasks.Task.Run(
                Function()
                    Dim extension = Path.GetExtension(dataPath).ToLowerInvariant()
                    ' Spreadsheets are read in full, while text files are read only up to
                    ' sampleRows rows and marked as a sample.
                    Dim table = If(extension = ".xlsx" OrElse extension = ".xls",
                        ReadFile(dataPath, sheetName, separator, header.Value, source.Token),
                        BlockImportFile.ReadTextSample(dataPath, separator, header.Value, source.Token, sampleRows))
                    Dim metadata = New BlockImportMetadata()
                    If Not String.IsNullOrWhiteSpace(metadataInput) Then
                        ' Metadata that is not JSON is first tried as plain text. If PlainText
                        ' returns Nothing, the file is read as a table with a header row instead.
                        metadata = If(Not Path.GetExtension(metadataInput).Equals(".json", StringComparison.OrdinalIgnoreCase),
                            If(BlockImportMetadata.PlainText(metadataInput), BlockImportMetadata.Table(ReadFile(metadataInput, Nothing, Nothing, True, source.Token))),
                            BlockImportMetadata.Json(metadataInput))
                    End If
                    Return (table, metadata, BlockTableImport.Analyze(table, metadata, source.Token, Nothing))
                End Function, source.Token)

            ' If cancellation arrived after the worker finished, the loaded data is discarded and
            ' NextStep reports "Canceled".
            source.Token.ThrowIfCancellationRequested()
            ' Without this, replacing the sheet list and settings would fire InvalidateSource and
            ' wipe the data just loaded.
            _updating = True
            _table = loaded.Item1
            _metadata = loaded.Item2
            _analysis = loaded.Item3
            _sheet.ItemsSource = _table.Sheets
            _sheet.SelectedItem = _table.Sheet
            _fields.ItemsSource = _analysis.Columns
            ShowSettings(_analysis.Settings)
            For Each box In {_weightField, _lithologyField, _densityField}
                box.ItemsSource = _analysis.Columns
            Next

            ' Pre-selects model fields whose lower-cased names match common names. When nothing
            ' matches, the selection stays empty and Settings will reject the preview until the
            ' user chooses.
            _weightField.SelectedItem = _analysis.Columns.FirstOrDefault(Function(c) {"peso", "weight", "tonnes", "tonnage"}.Contains(c.Name.ToLowerInvariant()))
            _lithologyField.SelectedItem = _analysis.Columns.FirstOrDefault(Function(c) {"lito", "lithology", "litologia", "lithologie", "rock"}.Contains(c.Name.ToLowerInvariant()))
            _densityField.SelectedItem = _analysis.Columns.FirstOrDefault(Function(c) {"densidad", "density", "densidade", "densite", "sg"}.Contains(c.Name.ToLowerInvariant()))
            _notes.Text = T("Analyzed", _table.Rows.Count, _table.Headers.Length) & Environment.NewLine &
                String.Join(Environment.NewLine, _analysis.Notes.Select(Function(n) ErrorText(n)))
            ' Sample loads state how many rows the analysis actually saw.
            If _table.IsTextSample Then _notes.Text &= Environment.NewLine & T("SampleAnalysis", _table.Rows.Count)

            DirectCast(_tabs.Items(1), TabItem).IsEnabled = True
            _tabs.SelectedIndex = 1
            _status.Text = T("ReviewStructure")
        Finally
            _updating = False
            EndWork(source)
        End Try

    End Function

    ''' <summary>
    ''' Builds the block preview on a worker thread from a snapshot of the current column mapping
    ''' and settings. The grid's pending edit is committed first, and a failed commit aborts with
    ''' "InvalidValue". Settings validation runs before any work starts, so invalid input never
    ''' begins a job.
    ''' </summary>
    Private Async Function BuildPreview() As Task
        If Not _fields.CommitEdit(DataGridEditingUnit.Cell, True) OrElse
           Not _fields.CommitEdit(DataGridEditingUnit.Row, True) Then Throw New ArgumentException("InvalidValue")
        Dim importSettings = Settings()
        ' Copies each column into a new object so neither the worker nor a later streaming import
        ' sees grid edits made after this point.
        Dim table = _table, columns = _analysis.Columns.Select(
            Function(c) New BlockImportColumn() With {.Source = c.Source, .Name = c.Name, .Type = c.Type, .Role = c.Role, .Include = c.Include, .Unit = c.Unit, .Description = c.Description}).ToArray()
        InvalidatePreview()
        Dim source = BeginWork()
        _status.Text = T(If(table.IsTextSample, "SamplePreviewStatus", "BuildingPreview"))
        Try
            ' Progress is created on the UI thread, so its callback runs there. The first report
            ' switches the bar from indeterminate to a value.
            Dim progress = New Progress(Of Integer)(Sub(value)
                                                        _progress.IsIndeterminate = False
                                                        _progress.Value = value
                                                    End Sub)
            ' BlockTableImport.Build receives the progress reporter and the shared token.
            Dim result = Await System.Threading.Tasks.Task.Run(Function() BlockTableImport.Build(table, columns, importSettings, source.Token, progress), source.Token)
            source.Token.ThrowIfCancellationRequested()
            _result = result
            ' Settings and columns are stored only on success, together with the result they
            ' produced.
            _settings = importSettings
            _importColumns = columns
            PreviewColumns(result)
            _summary.Text = T(If(table.IsTextSample, "SampleSummary", "PreviewSummary"), result.Blocks.Count, result.InvalidRows, result.Fields.Count) & Environment.NewLine & T("AppliedOrigin", result.Origin(0), result.Origin(1), result.Origin(2))
            _summary.Text &= Environment.NewLine & T(If(table.IsTextSample, "SamplePreview", "PreviewLimit"))
            If result.ReindexedAxes > 0 Then _summary.Text &= Environment.NewLine & T("IrregularIndices")
            ' Adds a note when any block index goes past 999.
            If result.Blocks.Any(Function(b) b.Idx > 999 OrElse b.Idy > 999 OrElse b.Idz > 999) Then _summary.Text &= Environment.NewLine & T("FreeRange")
            If result.InvalidRows > 0 Then _summary.Text &= Environment.NewLine & String.Join(Environment.NewLine, result.Problems.Select(Function(p) T("RowProblem", p.Row, ErrorText(p.Message))))
            DirectCast(_tabs.Items(2), TabItem).IsEnabled = True
            _tabs.SelectedIndex = 2
            ' Reports invalid rows only when they would block the import. Otherwise it shows the
            ' ready message for a sample or a full preview.
            _status.Text = T(If(result.InvalidRows > 0 AndAlso Not importSettings.SkipInvalid, "InvalidRows", If(table.IsTextSample, "SampleReady", "Ready")))
        Finally
            EndWork(source)
        End Try
    End Function

    ''' <summary>
    ''' Next handler. On the first tab it loads the sources unless they are still valid, in which
    ''' case it only moves on. From the other tabs it builds the preview. Because this is an Async
    ''' Sub, every failure is caught here and shown in the status line.
    ''' </summary>
    Private Async Sub NextStep(sender As Object, e As RoutedEventArgs)
        If _cancelSource IsNot Nothing Then Return
        Try
            If _tabs.SelectedIndex = 0 Then
                If _table Is Nothing OrElse _analysis Is Nothing Then
                    Await LoadSources()
                Else
                    _tabs.SelectedIndex = 1
                End If
            Else
                Await BuildPreview()
            End If
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            _status.Text = T("Failed", ErrorText(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Reruns the analysis with the current column edits passed in, then refreshes the settings
    ''' boxes and notes. The user's node name and description are kept by saving them around
    ''' ShowSettings. _analysis and the column grid are left unchanged.
    ''' </summary>
    Private Async Sub Reanalyze(sender As Object, e As RoutedEventArgs)
        If _table Is Nothing OrElse _cancelSource IsNot Nothing Then Return
        _fields.CommitEdit(DataGridEditingUnit.Cell, True)
        _fields.CommitEdit(DataGridEditingUnit.Row, True)
        InvalidatePreview()
        Dim source = BeginWork()
        Try
            Dim columns = _analysis.Columns.ToArray()
            Dim analysis = Await System.Threading.Tasks.Task.Run(Function() BlockTableImport.Analyze(_table, _metadata, source.Token, columns), source.Token)
            source.Token.ThrowIfCancellationRequested()
            ' Suppression stops the refreshed boxes from invalidating again while they are filled.
            _updating = True
            Dim nodeName = _name.Text, description = _description.Text
            ShowSettings(analysis.Settings)
            _name.Text = nodeName
            _description.Text = description
            _notes.Text = String.Join(Environment.NewLine, analysis.Notes.Select(Function(n) ErrorText(n)))
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            _status.Text = T("Failed", ErrorText(ex.Message))
        Finally
            _updating = False
            EndWork(source)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the previewed result to the project. For text samples, the blocks are first rebuilt
    ''' from the full file with BuildStreaming, using the same snapshot of settings and columns. If
    ''' that pass finds invalid rows and skipping is off, the problems are listed and nothing is
    ''' added.
    ''' </summary>
    Private Async Sub ImportResult(sender As Object, e As RoutedEventArgs)
        If _result Is Nothing OrElse _cancelSource IsNot Nothing Then Return
        Dim source = BeginWork()
        Try
            Dim result = _result
            If _table.IsTextSample Then
                ' The preview is deliberately bounded; persisted text imports
                ' read the complete stream after confirmation.
                _status.Text = T("StreamingImport")
                Dim progress = New Progress(Of Integer)(Sub(value)
                                                            ' A report of 0 keeps the bar indeterminate until
                                                            ' real progress arrives.
                                                            _progress.IsIndeterminate = (value = 0)
                                                            _progress.Value = value
                                                        End Sub)
                result = Await System.Threading.Tasks.Task.Run(Function() BlockTableImport.BuildStreaming(
                    _table, _importColumns, _settings, source.Token, progress), source.Token)
                source.Token.ThrowIfCancellationRequested()
                If result.InvalidRows > 0 AndAlso Not _settings.SkipInvalid Then
                    _status.Text = T("InvalidRows") & Environment.NewLine & String.Join(Environment.NewLine, result.Problems.Select(Function(p) T("RowProblem", p.Row, ErrorText(p.Message))))
                    ' Returns without adding anything. Finally still releases the job lock.
                    Return
                End If
            End If

            ImportedIndex = BlockTableImportOperations.Add(_project, result, _settings, _table.Source, _metadataPath.Text.Trim(), _metadata, T("Command"), _table.IsTextSample)
            _refresh.Invoke()
            ' Clearing the result disables Import, so the same result cannot be added twice.
            _result = Nothing
            _status.Text = T("Imported")
            UpdateButtons()
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            _status.Text = T("Failed", ErrorText(ex.Message))
        Finally
            EndWork(source)
        End Try
    End Sub

End Class
