' Builds the WPF layout of a tabbed import wizard for borehole tables: a bottom strip with a
' progress bar, status text and navigation buttons, plus Files, Mapping and Preview pages placed
' in the shared _tabs control. BuildInterface creates every page and wires clicks and selection
' changes to handlers elsewhere in the class. FileInput adds one card per import kind and
' registers its SourceInput in _sources. BuildMappingTabs clears and refills _mappingTabs and
' _grids from _files, so grid and tab positions match file positions. PreviewTable only appends
' tabs to _previewTabs and never clears them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports GalvaRo.Boreholes

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    'Method: Build the UI or dialog presentation
    Private Sub BuildInterface()
        PrepareImportWorkspace()

        Dim panel As New DockPanel With {
                .Margin = New Thickness(10)
            }
        Content = panel
        Dim bottom As New StackPanel
        DockPanel.SetDock(bottom, Dock.Bottom)
        panel.Children.Add(bottom)

        _progress.Height = 9
        ' A maximum of 100 lets progress values be written as percentages.
        _progress.Maximum = 100
        _progress.Margin = New Thickness(5)
        bottom.Children.Add(_progress)
        _status.Margin = New Thickness(5)
        _status.TextWrapping = TextWrapping.Wrap
        bottom.Children.Add(_status)

        Dim buttons As New WrapPanel With {
            .HorizontalAlignment = HorizontalAlignment.Right
        }


        ' Each button takes its caption from the paired key and gets the same margin and padding.
        ' The array order sets the left-to-right order in the right-aligned WrapPanel.
        For Each item As Tuple(Of Button, String) In {
            Tuple.Create(_previous, "Previous"),
            Tuple.Create(_next, "Next"),
            Tuple.Create(_import, "Import"),
            Tuple.Create(_cancel, "Close")
        }
            item.Item1.Content = T(item.Item2)
            item.Item1.Margin = New Thickness(4)
            item.Item1.Padding = New Thickness(12, 6, 12, 6)
            buttons.Children.Add(item.Item1)
        Next
        bottom.Children.Add(buttons)
        ' The tab control is added after the bottom strip. As the DockPanel's last child, it fills
        ' whatever space the docked strip leaves.
        panel.Children.Add(_tabs)

        AddHandler _tabs.SelectionChanged, AddressOf TabSelectionChanged
        AddHandler _previous.Click, AddressOf PreviousTab
        AddHandler _next.Click, AddressOf NextStep
        AddHandler _import.Click, AddressOf ImportResult
        AddHandler _cancel.Click, AddressOf CancelOrClose

        Dim files As DockPanel = Page("Files")
        Dim fileList As New StackPanel
        files.Children.Add(New ScrollViewer With {
                    .Content = fileList,
                    .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                })
        ConfigureDatabaseDestination(_destinationHost)

        ' The returned caption is kept in a field, unlike the closing FileHelp caption, so other
        ' members can change it later.
        _destinationFileHelp = Caption(fileList, "FilesHelp")

        ' One file card is built per SondeoImportKind member, in the order Enum.GetValues returns
        ' them (ascending underlying value). A new enum member therefore gets a card with no
        ' change here.
        For Each kind In [Enum].GetValues(GetType(SondeoImportKind)).Cast(Of SondeoImportKind)()
            FileInput(fileList, kind)
        Next
        Caption(fileList, "FileHelp")

        Dim mapping As DockPanel = Page("Mapping")
        Dim fieldHost As New StackPanel
        DockPanel.SetDock(fieldHost, Dock.Top)
        mapping.Children.Add(fieldHost)
        ' The two default columns share the width equally: name on the left and description in
        ' column 1.
        Dim fields As New Grid
        fields.ColumnDefinitions.Add(New ColumnDefinition())
        fields.ColumnDefinitions.Add(New ColumnDefinition())
        Dim name As New StackPanel
        Dim description As New StackPanel
        Caption(name, "NodeName")
        Editor(_name, False)
        name.Children.Add(_name)
        fields.Children.Add(name)
        Caption(description, "Description")
        Editor(_description, False)
        description.Children.Add(_description)
        Grid.SetColumn(description, 1)
        fields.Children.Add(description)
        fieldHost.Children.Add(fields)
        ' Collapsed rather than hidden, so the name and description row takes no space when only
        ' the database destination applies.
        If _databaseOnly Then
            fields.Visibility = Visibility.Collapsed
        End If

        Dim geometry As New WrapPanel
        geometry.Children.Add(New TextBlock With {
                .Text = T("DipConvention"),
                .Margin = New Thickness(4, 10, 4, 4)
            })
        ' The list holds enum names as text in GetValues order, so a selected index identifies a
        ' member by position. Index 0 is the first member.
        _dip.ItemsSource = [Enum].GetValues(GetType(SondeoDipConvention)).Cast(Of SondeoDipConvention)() _
            .Select(Function(value) value.ToString()) _
            .ToArray()
        _dip.SelectedIndex = 0
        _dip.MinWidth = 270
        _dip.Margin = New Thickness(4)
        geometry.Children.Add(_dip)
        geometry.Children.Add(New TextBlock With {
            .Text = T("AngleUnit"),
            .Margin = New Thickness(12, 10, 4, 4)
        })
        _angle.ItemsSource = [Enum].GetValues(GetType(SondeoAngleUnit)).Cast(Of SondeoAngleUnit)() _
            .Select(Function(value) value.ToString()) _
            .ToArray()
        _angle.SelectedIndex = 0
        _angle.MinWidth = 140
        _angle.Margin = New Thickness(4)
        geometry.Children.Add(_angle)
        fieldHost.Children.Add(geometry)
        ' Handlers are attached after the initial SelectedIndex is set, so the defaults do not
        ' raise change events during construction.
        AddHandler _dip.SelectionChanged, AddressOf DipConventionChanged
        AddHandler _angle.SelectionChanged, AddressOf AngleUnitChanged

        Checkbox(fieldHost, _extend, "Extend", True)
        Checkbox(fieldHost, _skip, "SkipErrors", False)
        Checkbox(fieldHost, _keepUnits, "KeepUnitsInNames", False)
        Checkbox(fieldHost, _mergeLithology, "MergeAdjacentLithology", True)

        Dim valueInputs As New WrapPanel
        For Each combo As Tuple(Of ComboBox, String) In {
            Tuple.Create(_belowValues, "BelowValues"),
            Tuple.Create(_missingValues, "MissingValues"),
            Tuple.Create(_otherValues, "OtherValues")
        }
            Dim valueInput As New StackPanel With {.Margin = New Thickness(4)}
            valueInput.Children.Add(New TextBlock With {
                .Text = T(combo.Item2),
                .TextWrapping = TextWrapping.Wrap,
                .MaxWidth = 270,
                .Margin = New Thickness(0, 0, 0, 4)
            })
            ' The below-values combo offers the first five SondeoAssayConversion members and
            ' starts on position 2, the third. Missing and other values offer only the first three
            ' and start on position 1.
            Dim assays = [Enum].GetValues(GetType(SondeoAssayConversion)).Cast(Of SondeoAssayConversion)().Take(If(combo.Item1 Is _belowValues, 5, 3))
            combo.Item1.ItemsSource = assays.Select(Function(value) value.ToString()).ToArray()
            combo.Item1.SelectedIndex = If(combo.Item1 Is _belowValues, 2, 1)
            combo.Item1.MinWidth = 190
            valueInput.Children.Add(combo.Item1)
            valueInputs.Children.Add(valueInput)
            ' As with the dip and angle combos, this handler is attached only after the default
            ' index is set.
            AddHandler combo.Item1.SelectionChanged, AddressOf ValueConversionChanged
        Next
        fieldHost.Children.Add(valueInputs)
        _valuesSummary.Margin = New Thickness(4)
        _valuesSummary.TextWrapping = TextWrapping.Wrap
        fieldHost.Children.Add(_valuesSummary)
        Caption(fieldHost, "MappingHelp")
        mapping.Children.Add(_mappingTabs)

        Dim preview As DockPanel = Page("Preview")
        _summary.TextWrapping = TextWrapping.Wrap
        _summary.Margin = New Thickness(4)
        ' The summary is capped at 150 pixels and scrolls. Docked to the top, it leaves the rest
        ' of the page to _previewTabs, which is added last.
        Dim summary As New ScrollViewer With {
            .Content = _summary,
            .MaxHeight = 150,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }
        DockPanel.SetDock(summary, Dock.Top)
        preview.Children.Add(summary)
        preview.Children.Add(_previewTabs)

        ' Both calls run only after every page is populated, receiving containers built above.
        StackImportFields(fields)
        ModernizeWorkspace(buttons, files, fileList, mapping, fieldHost, preview, summary)
    End Sub

    ''' <summary>
    ''' Adds one bordered card for a single import kind: a bold caption, a path box with a Browse
    ''' button, separator choice and header checkbox.
    ''' </summary>
    Private Sub FileInput(panel As Panel, kind As SondeoImportKind)
        Dim card As New StackPanel
        Dim cardBorder As Border = DialogCard(card, 14)
        cardBorder.Margin = New Thickness(0, 8, 0, 4)
        panel.Children.Add(cardBorder)
        ' From here on, controls go into the card instead of the outer file list.
        panel = card
        Dim input As New SourceInput
        ' Dictionary.Add throws if the kind is already present, so a second build for the same
        ' dialog would fail here.
        _sources.Add(kind, input)

        ' The caption key is the kind name plus "File", for example Assays gives "AssaysFile". The
        ' indexer overwrites instead of throwing on a repeated kind.
        _destinationFileCaptions(kind) = Caption(panel, kind.ToString() & "File")
        _destinationFileCaptions(kind).FontWeight = FontWeights.SemiBold
        Dim filePanel As New DockPanel
        Dim browseButton As New Button With {
                .Content = T("Browse"),
                .Margin = New Thickness(4),
                .Padding = New Thickness(12, 4, 12, 4)
            }
        DockPanel.SetDock(browseButton, Dock.Right)
        filePanel.Children.Add(browseButton)
        Editor(input.Path, True)
        filePanel.Children.Add(input.Path)
        panel.Children.Add(filePanel)

        Dim options As New WrapPanel
        options.Children.Add(New TextBlock With {
                .Text = T("Separator"),
                .Margin = New Thickness(4, 9, 4, 4)
            })
        ' Position 0 is Auto and is selected by default. The pipe entry is the only label used
        ' literally rather than passed through as a key.
        input.Separator.ItemsSource = {
            T("Auto"),
            T("Comma"),
            T("Semicolon"),
            T("TabSeparator"),
            "|",
            T("Space")}
        input.Separator.SelectedIndex = 0
        input.Separator.MinWidth = 130
        input.Separator.Margin = New Thickness(4)
        options.Children.Add(input.Separator)
        input.Header.Content = T("Header")
        input.Header.IsChecked = True
        input.Header.Margin = New Thickness(12, 9, 4, 4)
        options.Children.Add(input.Header)
        panel.Children.Add(options)

        ' The lambdas drop the event arguments. The Browse lambda captures this card's own input,
        ' so each button fills its own path box.
        AddHandler input.Separator.SelectionChanged, Sub() FileInputChanged()
        AddHandler input.Header.Click, Sub() FileHeaderToggled()
        AddHandler browseButton.Click, Sub() Choose(input.Path)
    End Sub

    'Method: Refresh a user-interface state
    Private Sub BuildMappingTabs()
        ' Both collections are cleared together so that a rebuild does not duplicate tabs. Index i
        ' of _grids stays aligned with file i and tab i.
        _mappingTabs.Items.Clear()
        _grids.Clear()
        For Each file As SondeoImportFile In _files
            Dim grid As DataGrid = TableGrid()
            _grids.Add(grid)
            ' Only assay tables get the Include checkbox and the name, type, unit and description
            ' columns. Other kinds show just the original name, role and examples.
            If file.Kind = SondeoImportKind.Assays Then
                grid.Columns.Add(New DataGridCheckBoxColumn() With {
                    .Header = T("Include"),
                    .Binding = New Binding("Include") With {.Mode = BindingMode.TwoWay}
                })
            End If
            Column(grid, "Original", "Original", False, 160)
            ' Role choices come from SondeoTableImport.Roles for this kind, each labelled by the
            ' key "Role" plus the value's name.
            Dim roleOptions As OptionItem() = SondeoTableImport.Roles(file.Kind).Select(Function(value)
                                                                                            Return New OptionItem() With
                                                                                        {
                                                                                            .Value = value,
                                                                                            .Label = T("Role" & value.ToString())
                                                                                        }
                                                                                        End Function).ToArray()
            ' With SelectedValuePath set to Value, the Role property of each row receives the raw
            ' role value, not the OptionItem wrapper.
            grid.Columns.Add(New DataGridComboBoxColumn() With {
                .Header = T("Role"),
                .ItemsSource = roleOptions,
                .DisplayMemberPath = "Label",
                .SelectedValuePath = "Value",
                .SelectedValueBinding = New Binding("Role") With {.Mode = BindingMode.TwoWay},
                .MinWidth = 155
            })
            If file.Kind = SondeoImportKind.Assays Then
                Column(grid, "ElementName", "Name", True, 130)
                TypeColumn(grid)
                UnitColumn(grid)
                Column(grid, "Description", "Description", True, 150)
            End If
            Column(grid, "Examples", "Example", False, 200)
            ' Columns are defined before the source is set, and each binds by property name to the
            ' items in file.Columns.
            grid.ItemsSource = file.Columns
            AddHandler grid.BeginningEdit, Sub() ClearDipSelection()
            ' CellEditEnding fires before the edited value is committed to the bound item. Posting
            ' RefreshMapping at Background priority lets it run after the commit, so it sees the
            ' new value.
            AddHandler grid.CellEditEnding, Sub() grid.Dispatcher.BeginInvoke(New Action(Sub() RefreshMapping()), System.Windows.Threading.DispatcherPriority.Background)
            ' The header shows the kind label and the row count with group separators, for example
            ' 12345 rows as "12,345" in an English culture.
            _mappingTabs.Items.Add(New TabItem() With {
                .Header = $"{T(file.Kind.ToString())} · {file.Table.Rows.Count:N0}",
                .Content = grid
            })
        Next
        _mappingTabs.SelectedIndex = 0
    End Sub

    'Method: Show a table preview, summary, or validation text
    Private Sub PreviewTable(key As String, rows As Object, ParamArray columns As String())
        ' Each call appends a new read-only tab, passing each column name as both arguments to
        ' Column with width 110. Rows can be any object the DataGrid accepts as ItemsSource.
        Dim grid As DataGrid = TableGrid()
        grid.IsReadOnly = True
        For Each columnName In columns
            Column(grid, columnName, columnName, False, 110)
        Next
        grid.ItemsSource = rows
        _previewTabs.Items.Add(New TabItem() With {
            .Header = T(key),
            .Content = grid
        })
    End Sub

End Class
