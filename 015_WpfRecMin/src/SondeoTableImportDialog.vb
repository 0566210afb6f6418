' Builds the controls of a borehole import dialog and handles the choice between importing files
' into the project and saving them to a database deposit. ConfigureDatabaseDestination fills the
' deposit list and wires the destination selectors. UpdateDestinationCaptions and
' ReadDatabaseDestination both read the shared destination checkbox and the _databaseOnly flag.
' The smaller helpers build the tabs, checkboxes, path boxes and data grids used elsewhere in the
' dialog, including the grid of import issues.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports MelviLor
Imports GalvaRo.Boreholes
Imports RMFreeCore.Models
Imports RMFreeForms
Imports GarmeRen

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' When set, its deposit is listed first and the database destination starts checked; in
    ''' database-only mode ReadDatabaseDestination builds its context from this value instead of
    ''' from the selected deposit.
    ''' </summary>
    Private ReadOnly _initialDatabase As SondeoDataSourceContext
    Private _databasePanel As StackPanel
    Private _loadingDestination As Boolean
    Private _databaseGeneration As Integer
    Private _previewDatabaseSource As SondeoDataSourceContext
    Private _destinationFileHelp As TextBlock
    Private _nodeTransfer As SondeoNodeDatabaseTransfer.Snapshot
    Private _nodeSaved As Boolean
    Private _nodeSummary As TextBlock
    Private _databaseReview As RMFreeCore.Data.Factory.SondeoDatabaseImportPreview
    Private _databaseRequest As RMFreeCore.Data.Factory.SondeoDatabaseImportRequest
    Private _reviewFiles As List(Of SondeoImportFile)
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action
    Private _elementEditor As DataGrid
    Private _files As List(Of SondeoImportFile)
    Private _result As SondeoImportResult
    Private _settings As SondeoImportSettings
    Private _cancelSource As CancellationTokenSource
    Private _closeWhenDone As Boolean
    ''' <summary>
    ''' Locks the destination checkbox and deposit selector, hides the replace option and Manage
    ''' button, and switches help texts to their upsert wording.
    ''' </summary>
    Private ReadOnly _databaseOnly As Boolean
    Private _filesWorkspace As Grid
    Private _filesCard As Border

    ''' <summary>
    ''' The database-only flag outranks the checkbox for the help text. Only the Assays and Survey
    ''' captions change; keys come from the enum name, so Assays gives "AssaysDatabaseFile" or
    ''' "AssaysFile", and Survey in database-only mode always shows "SurveyDatabaseOptional".
    ''' </summary>
    Private Sub UpdateDestinationCaptions()
        Dim database As Boolean = _databaseDestination.IsChecked.GetValueOrDefault()
        _import.Content = If(database, DT("SaveDatabase"), T("Import"))
        If _destinationFileHelp IsNot Nothing Then _destinationFileHelp.Text = If(_databaseOnly, DT("UpsertFilesHelp"), If(database, DT("DatabaseFilesHelp"), T("FilesHelp")))
        For Each kind In {SondeoImportKind.Assays, SondeoImportKind.Survey}
            ' Kinds with no caption control are skipped rather than throwing KeyNotFoundException.
            If _destinationFileCaptions.ContainsKey(kind) Then
                _destinationFileCaptions(kind).Text = If(_databaseOnly AndAlso kind = SondeoImportKind.Survey, DT("SurveyDatabaseOptional"), If(database, DT(kind.ToString() & "DatabaseFile"), T(kind.ToString() & "File")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves database-related text through SondeoTableSetsDialog's lookup, while T handles this
    ''' dialog's own keys.
    ''' </summary>
    Private Shared Function DT(key As String, ParamArray args() As Object) As String
        Return SondeoTableSetsDialog.T(key, args)
    End Function

    ''' <summary>
    ''' Adds the destination checkbox and a panel with three labelled selectors plus a Manage
    ''' button, followed by the replace option, help text and status line.
    ''' </summary>
    Private Sub ConfigureDatabaseDestination(panel As Panel)
        _databaseDestination.Content = DT("SaveDatabase")
        _databaseDestination.Margin = New Thickness(4, 6, 4, 6)
        panel.Children.Add(_databaseDestination)
        _databasePanel = New StackPanel With {.Margin = New Thickness(4)}
        ' The panel stays disabled until a database destination applies; below, only an initial
        ' database enables it.
        _databasePanel.IsEnabled = False
        Dim row As New WrapPanel()
        For Each item In {
            Tuple.Create("Deposit", _databaseDeposit),
            Tuple.Create("Samples", _databaseSamples),
            Tuple.Create("Lithology", _databaseGeology)}
            Dim stack As New StackPanel With {.Margin = New Thickness(0, 0, 12, 6)}
            stack.Children.Add(New TextBlock With {.Text = DT(item.Item1), .Margin = New Thickness(0, 0, 0, 4)})
            stack.Children.Add(item.Item2) : row.Children.Add(stack)
        Next
        Dim manage As New Button With {.Content = DT("Manage"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4), .VerticalAlignment = VerticalAlignment.Bottom}
        row.Children.Add(manage)
        _databasePanel.Children.Add(row)
        _databaseReplace.Content = DT("ReplaceIntervals") : _databaseReplace.Margin = New Thickness(0, 4, 0, 6)
        _databasePanel.Children.Add(_databaseReplace)
        _databasePanel.Children.Add(New TextBlock With {.Text = DT(If(_databaseOnly, "UpsertHelp", "ImportHelp")), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 6)})
        _databasePanel.Children.Add(_databaseStatus)
        panel.Children.Add(_databasePanel)
        ' Only deposits stored in Access or on a server are offered as targets.
        Dim deposits = RMFreeCore.IO.Xml.DepositsXmlReader.LoadDeposits(RMFreeCore.Common.RecMinPaths.AppDataPath).Where(Function(d) d.IsAccess OrElse d.IsServer).ToList()
        ' Removes any entry matching the initial deposit by both Nombre and Codigo, then puts that
        ' deposit first. For example, [A, B, C] with B matching becomes [initial, A, C], so index
        ' 0 selects it.
        If _initialDatabase?.Deposit IsNot Nothing Then
            deposits.RemoveAll(Function(d) d.Nombre = _initialDatabase.Deposit.Nombre AndAlso d.Codigo = _initialDatabase.Deposit.Codigo)
            deposits.Insert(0, _initialDatabase.Deposit)
        End If
        _databaseDeposit.ItemsSource = deposits
        ' With no deposits nothing is selected, and ReadDatabaseDestination will then throw.
        If deposits.Count > 0 Then _databaseDeposit.SelectedIndex = 0
        ' Handlers are attached after ItemsSource and SelectedIndex are set, so the initial
        ' selection does not raise Database_OnChecked.
        AddHandler _databaseDestination.Click, AddressOf DatabaseDestination_Changed
        AddHandler _databaseDeposit.SelectionChanged, AddressOf Database_OnChecked
        AddHandler _databaseSamples.SelectionChanged, AddressOf ChangeTableSet
        AddHandler _databaseGeology.SelectionChanged, AddressOf ChangeTableSet
        AddHandler _databaseReplace.Click, AddressOf UpdateDatabaseScope
        AddHandler manage.Click, AddressOf BtnCreateSet_Click
        ' Setting IsChecked in code raises no Click event, so the panel is enabled here directly
        ' and the remaining setup waits for the Loaded event.
        If _initialDatabase IsNot Nothing Then
            _databaseDestination.IsChecked = True : _databasePanel.IsEnabled = True : AddHandler Loaded, AddressOf SondeoTableImportDialog_SourceInitialized
        End If
        ' Database-only mode fixes both the destination and the deposit, leaving only the table
        ' sets selectable.
        If _databaseOnly Then
            _databaseDestination.IsEnabled = False : _databaseDeposit.IsEnabled = False : _databaseReplace.Visibility = Windows.Visibility.Collapsed : manage.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Throws ArgumentException("IncompleteSet") if a selector is empty or a table set is not
    ''' Ready. A deposit must be selected even in database-only mode, though there the context comes
    ''' from _initialDatabase.Clone(). The samples set supplies the assay data and field catalog
    ''' tables; the lithology set supplies the data and legend tables.
    ''' </summary>
    Private Function ReadDatabaseDestination() As SondeoDataSourceContext
        Dim deposit = TryCast(_databaseDeposit.SelectedItem, DepositInfo)
        Dim samples = TryCast(_databaseSamples.SelectedItem, RMFreeCore.Data.Factory.SondeoTableSet), geology = TryCast(_databaseGeology.SelectedItem, RMFreeCore.Data.Factory.SondeoTableSet)
        If deposit Is Nothing OrElse samples Is Nothing OrElse geology Is Nothing OrElse Not samples.Ready OrElse Not geology.Ready Then Throw New ArgumentException("IncompleteSet")
        Dim destination = If(_databaseOnly, _initialDatabase.Clone(), RMFreeCore.Data.Factory.SondeoTableSetService.Context(deposit))
        destination.AssaysTable = samples.DataTable : destination.AssayFieldsTable = samples.CatalogTable
        destination.LithologyTable = geology.DataTable : destination.LithologyLegendTable = geology.CatalogTable
        Return destination
    End Function

    ''' <summary>
    ''' Shows a read-only grid with five text columns, then a button column and a wide Problem
    ''' column. The rows come from result.Issues through IssuePreview, and the grid is added as a
    ''' new preview tab.
    ''' </summary>
    Private Sub ShowIssueTable(result As SondeoImportResult)
        Dim grid = TableGrid() : grid.IsReadOnly = True
        For Each c In {"Kind", "Row", "RelatedRow", "Hole", "Severity"}
            Column(grid, c, c)
        Next
        Dim repair As New FrameworkElementFactory(GetType(Button))
        repair.SetValue(ContentControl.ContentProperty, T("ResolveOverlap")) : repair.SetValue(FrameworkElement.MarginProperty, New Thickness(3))
        ' Each row's RepairVisibility decides whether its button appears, and every generated
        ' button reports clicks to ResolveOverlapClick.
        repair.SetBinding(UIElement.VisibilityProperty, New Binding("RepairVisibility"))
        repair.[AddHandler](ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf ResolveOverlapClick))
        grid.Columns.Add(New DataGridTemplateColumn With {.Header = T("ResolveOverlap"), .CellTemplate = New DataTemplate With {.VisualTree = repair}})
        Column(grid, "Problem", "Problem", width:=400)
        Dim rows = result.Issues.Select(AddressOf IssuePreview).ToArray()
        grid.ItemsSource = rows
        _previewTabs.Items.Add(New TabItem With {.Header = T("Issues"), .Content = grid})
    End Sub

    ''' <summary>
    ''' Returns the TextBlock so callers can change its text later.
    ''' </summary>
    Private Function Caption(panel As Panel, key As String) As TextBlock
        Dim result As New TextBlock With {.Text = T(key), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4, 6, 4, 5)}
        panel.Children.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Resource references keep the brushes in step with theme changes. Every text change calls
    ''' SetPath, with the flag telling which path box changed.
    ''' </summary>
    Private Sub Editor(box As TextBox, source As Boolean)
        box.Margin = New Thickness(4)
        box.Padding = New Thickness(8, 6, 8, 6)
        box.MinHeight = 34
        box.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        box.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
        AddHandler box.TextChanged, Sub()
                                        SetPath(source)
                                    End Sub
    End Sub

    Private Sub Checkbox(panel As Panel, box As CheckBox, key As String, value As Boolean)
        box.Content = New TextBlock With {.Text = T(key), .TextWrapping = TextWrapping.Wrap}
        box.IsChecked = value
        box.Margin = New Thickness(4, 6, 4, 6)
        panel.Children.Add(box)
        ' Click fires only on user toggles, so setting IsChecked in code does not call
        ' ApplyOptions.
        AddHandler box.Click, Sub()
                                  ApplyOptions()
                              End Sub
    End Sub

    ''' <summary>
    ''' Only the first tab added is enabled, because Items.Count is zero only at that point; later
    ''' pages start disabled.
    ''' </summary>
    Private Function Page(key As String) As DockPanel
        Dim result As New DockPanel With {.Margin = New Thickness(12)}
        _tabs.Items.Add(New TabItem With {.Header = T(key), .Content = result, .IsEnabled = (_tabs.Items.Count = 0)})
        Return result
    End Function

    ''' <summary>
    ''' Rows cannot be added or deleted here; with row and column virtualization, only visible cells
    ''' are materialised.
    ''' </summary>
    Private Function TableGrid() As DataGrid
        Dim grid As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False, .EnableRowVirtualization = True, .EnableColumnVirtualization = True, .Margin = New Thickness(4), .HeadersVisibility = DataGridHeadersVisibility.Column}
        grid.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        grid.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
        Return grid
    End Function

    ''' <summary>
    ''' The key sets both the header text and the number format, and the path sets the bound
    ''' property. Read-only columns bind OneWay; editable ones bind TwoWay and commit on LostFocus.
    ''' </summary>
    Private Sub Column(grid As DataGrid, key As String, path As String, Optional editable As Boolean = False, Optional width As Double = 110)
        Dim valueBinding As New Binding(path) With {.Mode = If(editable, BindingMode.TwoWay, BindingMode.OneWay), .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus}
        ' Read-only numeric columns show up to four decimals, so 12.345678 shows as "12.3457" and
        ' 5 as "5".
        If Not editable AndAlso {"X", "Y", "Z", "Length", "Depth", "Azimuth", "Dip", "From", "To"}.Contains(key) Then valueBinding.StringFormat = "{0:0.####}"
        grid.Columns.Add(New DataGridTextColumn With {.Header = T(key), .MinWidth = width, .IsReadOnly = Not editable, .Binding = valueBinding})
    End Sub

    ''' <summary>
    ''' Shows a plain TextBlock, and when editing, an editable ComboBox suggesting CommonUnits.
    ''' </summary>
    Private Sub UnitColumn(grid As DataGrid)
        Dim display As New FrameworkElementFactory(GetType(TextBlock)) : display.SetBinding(TextBlock.TextProperty, New Binding("Unit"))
        Dim edit As New FrameworkElementFactory(GetType(ComboBox))
        ' Text search is off, so typing is not auto-completed to a list entry, and PropertyChanged
        ' writes each keystroke to Unit.
        edit.SetValue(ComboBox.IsEditableProperty, True) : edit.SetValue(ItemsControl.IsTextSearchEnabledProperty, False) : edit.SetValue(ItemsControl.ItemsSourceProperty, SondeoAssayImport.CommonUnits)
        edit.SetBinding(ComboBox.TextProperty, New Binding("Unit") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
        grid.Columns.Add(New DataGridTemplateColumn With {.Header = T("Unit"), .MinWidth = 95, .CellTemplate = New DataTemplate With {.VisualTree = display}, .CellEditingTemplate = New DataTemplate With {.VisualTree = edit}})
    End Sub

    ''' <summary>
    ''' Adds one option per BlockFieldType value, labelled by translating its enum name. The chosen
    ''' Value is written back two-way to the row's Type.
    ''' </summary>
    Private Sub TypeColumn(grid As DataGrid)
        Dim types = [Enum].GetValues(GetType(BlockFieldType)).Cast(Of BlockFieldType)().Select(Function(fieldType) New OptionItem With {.Value = fieldType, .Label = T(fieldType.ToString())}).ToArray()
        grid.Columns.Add(New DataGridComboBoxColumn With {.Header = T("Type"), .ItemsSource = types, .DisplayMemberPath = "Label", .SelectedValuePath = "Value", .SelectedValueBinding = New Binding("Type") With {.Mode = BindingMode.TwoWay}, .MinWidth = 100})
    End Sub
End Class
