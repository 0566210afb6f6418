' Lets the user browse, filter, add, edit, delete and save the records of one catalog table, kept
' as an in-memory draft until saved. The constructor builds the whole layout up front and marks
' the window busy; the Loaded event then runs the loader on a background thread and binds the grid
' to the draft's DefaultView. Picking a row rebuilds the editor panel for that row, and each
' editor writes straight into the DataRow and then refreshes the counters and Save state. Three
' fields coordinate everything: _loading silences handlers while state is rebuilt, _cancel is
' non-null while a load or save runs, and _invalid holds fields whose text failed to parse. Save
' runs the writer in the background, then calls the saved callback and closes with a true result.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports RMFreeCore
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeForms
Imports GarmeRen

Public Class SondeoCatalogDialog : Inherits ParameterWindow

    ''' <summary>
    ''' Current search expression for the draft's RowFilter, or empty when the search box is blank;
    ''' the name editor widens it so the row being renamed stays visible.
    ''' </summary>
    Private _baseFilter As String = ""
    ''' <summary>
    ''' Two-column grid shared by the orden/decimales and flag editors of the current record;
    ''' cleared in SelectRecord so each record creates a fresh one.
    ''' </summary>
    Private _numericEditors As UniformGrid
    Private _flags As UniformGrid

    ''' <summary>
    ''' Wraps content in a rounded, bordered panel. The brushes are resource references, so they
    ''' follow later theme resource changes instead of being fixed at creation.
    ''' </summary>
    Private Function Card(inner As UIElement, Optional cardPadding As Double = 18) As Border
        Dim frame = New Border With {
            .Child = inner,
            .CornerRadius = New CornerRadius(10),
            .Padding = New Thickness(cardPadding),
            .BorderThickness = New Thickness(1)
        }
        frame.SetResourceReference(Border.BackgroundProperty, "ParameterInputBrush")
        frame.SetResourceReference(Border.BorderBrushProperty, "ParameterBorderBrush")
        Return frame
    End Function

    ''' <summary>
    ''' Lays out the title area on top, the status and buttons at the bottom, and a body with a
    ''' fixed 340-wide list column and a star-sized detail column. It reuses the controls created at
    ''' field declaration. It reads _source.Deposit, _kind and _sampleControl, so the constructor
    ''' sets and checks them before calling it.
    ''' </summary>
    Private Function BuildInterface() As UIElement
        Dim root = New DockPanel() With {
            .Margin = New Thickness(24)
        }

        Dim titleBlock = New StackPanel() With {.Margin = New Thickness(0, 0, 0, 18)}
        titleBlock.Children.Add(New TextBlock() With {.Text = T("Catalog"), .FontSize = 11, .Opacity = 0.7, .Margin = New Thickness(0, 0, 0, 3)})
        titleBlock.Children.Add(New TextBlock() With {.Text = Me.Title, .FontSize = 28, .FontWeight = FontWeights.SemiBold})
        Dim deposit = _source.Deposit
        ' Access sources show the file path, others show host and database; a missing Connection
        ' leaves the host part empty.
        Dim location = If(deposit.IsAccess, deposit.FileAccess, $"{_source.Connection?.Host} / {deposit.BdGeodata}")
        titleBlock.Children.Add(New TextBlock() With {
            .Text = $"{deposit.Nombre} · {deposit.TipoBd} · {location}",
            .TextTrimming = TextTrimming.CharacterEllipsis,
            .ToolTip = location,
            .Margin = New Thickness(0, 8, 0, 0),
            .Opacity = 0.75
        })
        ' Top and bottom are docked before the body is added last, so the body fills whatever
        ' space remains.
        DockPanel.SetDock(titleBlock, Dock.Top)
        root.Children.Add(titleBlock)

        Dim actionsGrid = New Grid() With {.Margin = New Thickness(0, 18, 0, 0)}
        actionsGrid.ColumnDefinitions.Add(New ColumnDefinition())
        actionsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        actionsGrid.Children.Add(_status)
        Dim actionPanel = New StackPanel() With {.Orientation = Orientation.Horizontal}
        ' IsCancel lets Esc close the window, and IsDefault below lets Enter trigger Save.
        Dim cancelButton = New Button() With {.Content = T("Cancel"), .IsCancel = True, .Padding = New Thickness(20, 9, 20, 9)}
        AddHandler cancelButton.Click, Sub() Close()
        _save.Content = T("Save")
        _save.IsDefault = True
        _save.Padding = New Thickness(22, 9, 22, 9)
        _save.Margin = New Thickness(10, 0, 0, 0)
        _save.FontWeight = FontWeights.SemiBold
        _save.SetResourceReference(Control.BorderBrushProperty, "ParameterAccentBrush")
        _save.SetResourceReference(Control.BackgroundProperty, "ParameterAccentBrush")
        AddHandler _save.Click, AddressOf SaveClicked
        actionPanel.Children.Add(cancelButton)
        actionPanel.Children.Add(_save)
        Grid.SetColumn(actionPanel, 1)
        actionsGrid.Children.Add(actionPanel)
        DockPanel.SetDock(actionsGrid, Dock.Bottom)
        root.Children.Add(actionsGrid)

        Dim body = New Grid()
        body.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(340)})
        body.ColumnDefinitions.Add(New ColumnDefinition())

        Dim listHost = New DockPanel()
        Dim listTools = New StackPanel()
        Dim toolRow = New DockPanel() With {.Margin = New Thickness(0, 0, 0, 12)}
        _add.Content = "+ " & T("New")
        _add.Padding = New Thickness(12, 7, 12, 7)
        AddHandler _add.Click, Sub() OnAddClick()
        ' The add button is docked right before the count is added, so the count text takes the
        ' rest of the row.
        DockPanel.SetDock(_add, Dock.Right)
        toolRow.Children.Add(_add)
        _count.VerticalAlignment = VerticalAlignment.Center
        _count.Opacity = 0.75
        toolRow.Children.Add(_count)
        listTools.Children.Add(toolRow)
        listTools.Children.Add(New TextBlock() With {.Text = T("Search"), .FontSize = 12, .Margin = New Thickness(0, 0, 0, 4)})
        _search.Height = 36
        _search.Padding = New Thickness(8, 3, 8, 3)
        _search.Margin = New Thickness(0, 0, 0, 12)
        AddHandler _search.TextChanged, Sub() OnSearchChanged()
        listTools.Children.Add(_search)
        DockPanel.SetDock(listTools, Dock.Top)
        listHost.Children.Add(listTools)
        ' Added last, the grid fills the space under the search tools.
        listHost.Children.Add(_grid)
        AddHandler _grid.SelectionChanged, Sub() OnSelectionChanged()
        Dim listCard = Card(listHost, 14)
        listCard.Margin = New Thickness(0, 0, 16, 0)
        body.Children.Add(listCard)

        Dim detail = New DockPanel()
        Dim header = New StackPanel() With {.Margin = New Thickness(0, 0, 0, 18)}
        _code.FontSize = 12
        _code.Opacity = 0.65
        _code.Margin = New Thickness(0, 0, 0, 5)
        header.Children.Add(_code)
        _detailTitle.FontSize = 21
        _detailTitle.FontWeight = FontWeights.SemiBold
        _detailTitle.TextWrapping = TextWrapping.Wrap
        header.Children.Add(_detailTitle)
        DockPanel.SetDock(header, Dock.Top)
        detail.Children.Add(header)
        Dim footer = New StackPanel()
        Dim rowHint = New TextBlock() With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .FontSize = 12, .Opacity = 0.7, .Margin = New Thickness(0, 16, 0, 14)}
        footer.Children.Add(rowHint)
        Dim rowActions = New StackPanel() With {.Orientation = Orientation.Horizontal}
        _reset.Content = T("Reset")
        _reset.Padding = New Thickness(12, 6, 12, 6)
        AddHandler _reset.Click, Sub() OnResetClick()
        _delete.Content = T("Delete")
        _delete.Margin = New Thickness(10, 0, 0, 0)
        _delete.Padding = New Thickness(12, 6, 12, 6)
        AddHandler _delete.Click, Sub() OnDeleteClick()
        rowActions.Children.Add(_reset)
        rowActions.Children.Add(_delete)
        footer.Children.Add(rowActions)
        ' The sample-control button appears only for the assay elements (whose table it edits per user) and is disabled when no
        ' callback was given.
        If _kind = SondeoCatalogKind.Elements Then
            Dim sampleButton = New Button() With {.Content = T("SampleControlLink"),
                                                  .HorizontalAlignment = HorizontalAlignment.Left,
                                                  .Margin = New Thickness(0, 14, 0, 0),
                                                  .Padding = New Thickness(12, 7, 12, 7),
                                                  .IsEnabled = _sampleControl IsNot Nothing}
            AddHandler sampleButton.Click, Sub() OnSampleControlClick()
            footer.Children.Add(sampleButton)
        End If
        DockPanel.SetDock(footer, Dock.Bottom)
        detail.Children.Add(footer)
        ' Added after header and footer, the scrolling field list fills the space between them.
        detail.Children.Add(New ScrollViewer() With {.Content = _fields, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Dim detailCard = Card(detail, 22)
        Grid.SetColumn(detailCard, 1)
        body.Children.Add(detailCard)
        root.Children.Add(body)
        Return root
    End Function

    ''' <summary>
    ''' Columns bind with an indexer path such as "[Nombre]" against each DataRowView, using the
    ''' column names the snapshot reports, so this can only run once a snapshot has loaded.
    ''' </summary>
    Private Sub BuildListColumns()
        _grid.Columns.Clear()
        _grid.Columns.Add(New DataGridTextColumn() With {
            .Header = T("Name"),
            .Binding = New Binding("[" & _snapshot.Name & "]"),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)
        })
        _grid.Columns.Add(New DataGridTextColumn() With {
            .Header = T("Code"),
            .Binding = New Binding("[" & _snapshot.Key & "]"),
            .Width = New DataGridLength(65)
        })
    End Sub

    ''' <summary>
    ''' Builds a substring LIKE filter on the name column. Quotes are doubled and the wildcard and
    ''' bracket characters are wrapped in brackets, so typing a%b' gives the pattern a[%]b'' and
    ''' matches the literal text. The name is converted to a string so the filter also works on a
    ''' non-text column.
    ''' </summary>
    Private Sub FilterRecords()
        If _loading OrElse _snapshot Is Nothing Then Return
        Dim value = _search.Text
        Dim pattern = String.Concat(value.Select(Function(c) If(c = "'"C, "''", If("[]%*".Contains(c), "[" & c & "]", c.ToString()))))
        _baseFilter = If(pattern.Length = 0, "", "Convert([" & _snapshot.Name & "], 'System.String') LIKE '%" & pattern & "%'")
        _snapshot.Draft.DefaultView.RowFilter = _baseFilter
        ' Selecting index 0 raises SelectionChanged, which loads that row into the detail panel.
        If _grid.SelectedIndex < 0 AndAlso _grid.Items.Count > 0 Then _grid.SelectedIndex = 0
        UpdatePending()
    End Sub

    ''' <summary>
    ''' Rebuilds the detail panel for the grid's selected row. _loading stays true during the
    ''' rebuild so editor events raised while initial values are set, and any nested selection
    ''' change, do not write back into the row.
    ''' </summary>
    Private Sub SelectRecord()
        If _loading OrElse _snapshot Is Nothing Then Return
        _numericEditors = Nothing
        _flags = Nothing
        _loading = True
        _row = TryCast(_grid.SelectedItem, DataRowView)?.Row
        _invalid.Clear()
        _fields.Children.Clear()
        _inputs.Clear()
        _detailTitle.Text = If(_row Is Nothing, T("Choose"), Convert.ToString(_row(_snapshot.Name)))
        _code.Text = If(_row Is Nothing, T("Details"), T("CodeValue", _row(_snapshot.Key)))
        If _row IsNot Nothing Then
            ' The key is left out because the header shows it. IndexOf returns -1 for unlisted
            ' fields, which ties them with the name field at the front. Stable ordering keeps
            ' their original sequence, so Nombre, Extra, Unidad, Orden sorts as Nombre, Extra,
            ' Unidad, Orden with keys -1, -1, 1, 4.
            For Each field In (From f In _snapshot.Fields Where f.Name <> _snapshot.Key
                               Order By If(f.Name = _snapshot.Name, -1, Array.IndexOf({"descripcion", "unidad", "colores", "color", "orden", "decimales", "tabla", "calculo", "ver"}, f.Name.ToLowerInvariant())))
                AddEditor(field)
            Next
        End If
        _loading = False
        _delete.IsEnabled = (_row IsNot Nothing)
        UpdatePending()
    End Sub

    ''' <summary>
    ''' Picks one editor per field: the shared color button, a legend combo for "colores", a check
    ''' box for Boolean or flag fields, and otherwise a text box. Each editor writes its value into
    ''' _row and calls UpdatePending, and is registered in _inputs by field name.
    ''' </summary>
    Private Sub AddEditor(field As DbColumnInfo)
        Dim fieldName = field.Name.ToLowerInvariant()
        Dim label = T(If(field.Name = _snapshot.Name, "Name", fieldName))
        Dim container = New StackPanel() With {.Margin = New Thickness(0, 0, 12, 8)}
        container.Children.Add(New TextBlock() With {.Text = label, .FontWeight = FontWeights.SemiBold, .FontSize = 12, .Margin = New Thickness(0, 0, 0, 5)})
        Dim editor As Control
        If fieldName = "color" Then
            ' The color button is one instance reused across records. It is detached from the
            ' previous record's container, because a WPF element can only have one parent. The
            ' handler is removed before it is added, so it stays subscribed exactly once.
            Dim oldParent = TryCast(_color.Parent, Panel)
            oldParent?.Children.Remove(_color)
            editor = _color
            UpdateColor()
            RemoveHandler _color.Click, AddressOf ChangeColor
            AddHandler _color.Click, AddressOf ChangeColor
        ElseIf fieldName = "colores" Then
            ' Whether the record takes numeric legends comes from NumericElements by record key,
            ' and defaults to numeric when the key is absent. Legends are also limited to names
            ' that fit the column's MaxLength.
            Dim isNumeric = If(_snapshot.NumericElements.ContainsKey(Convert.ToInt32(_row(_snapshot.Key))), _snapshot.NumericElements(Convert.ToInt32(_row(_snapshot.Key))), True)
            Dim legendNames = LegendsXmlReader.LoadLegendDefinitions(RecMinPaths.AppDrawPath).Where(Function(legend) legend.IsNumeric = isNumeric AndAlso If(field.MaxLength.HasValue, legend.Name.Length <= field.MaxLength.Value, True)).
                                                                   OrderBy(Function(legend) legend.Name, StringComparer.CurrentCultureIgnoreCase).Select(Function(legend) legend.Name).ToList()
            ' The leading empty entry lets the user clear the value; choosing it stores an empty
            ' string rather than DBNull.
            legendNames.Insert(0, "")
            ' If the stored legend name is not in the list, the combo starts with no selection.
            Dim currentValue = If(_row.IsNull(field.Name), "", Convert.ToString(_row(field.Name)))

            Dim legendsCombo As New ComboBox() With {
                .ItemsSource = legendNames,
                .SelectedItem = currentValue,
                .Padding = New Thickness(8, 3, 8, 3),
                .MinHeight = 34,
                .ToolTip = T("LegendHint")
                }
            editor = legendsCombo

            Dim legendPreview = New LegendComboPreview(legendsCombo, Me,
                                                               (From legend In LegendsXmlReader.LoadLegendPreviews(RecMinPaths.AppDrawPath)
                                                                Where legend.IsNumeric = isNumeric AndAlso legendNames.Contains(legend.Name)).
                                                                Select(Function(preview) New LegendOptionVM(preview)),
                                                               Function()
                                                                   Dim previews = LegendsXmlReader.LoadLegendPreviews(RecMinPaths.AppDrawPath).Where(Function(preview) preview.IsNumeric = isNumeric AndAlso If(field.MaxLength.HasValue, preview.Name.Length <= field.MaxLength.Value, True))
                                                                   Return previews.OrderBy(Function(preview) preview.Name, StringComparer.CurrentCultureIgnoreCase).Select(Function(preview) New LegendOptionVM(preview))
                                                               End Function)
            ' Stored in Tag so the combo keeps a reference to its preview helper.
            legendsCombo.Tag = legendPreview

            AddHandler legendsCombo.SelectionChanged, Sub()
                                                          ' A null selection is ignored so clearing the items
                                                          ' never writes into the row.
                                                          If _loading OrElse _row Is Nothing OrElse legendsCombo.SelectedItem Is Nothing Then Return
                                                          _row(field.Name) = If(TryCast(legendsCombo.SelectedItem, String), "")
                                                          UpdatePending()
                                                      End Sub
        ElseIf field.DataType Is GetType(Boolean) OrElse {"tabla", "calculo", "ver"}.Contains(fieldName) Then
            ' The box is three-state only for nullable columns; the indeterminate state maps to
            ' DBNull.
            Dim check = New CheckBox() With {.IsThreeState = field.IsNullable}
            check.IsChecked = If(_row.IsNull(field.Name), CType(Nothing, Boolean?), Convert.ToBoolean(_row(field.Name)))
            check.Content = T("Enabled")
            check.Padding = New Thickness(2, 6, 2, 6)
            editor = check
            Dim toggle As RoutedEventHandler = Sub(s, e)
                                                   If _loading OrElse _row Is Nothing Then Return
                                                   ' Boolean columns take the checked value directly,
                                                   ' and other flag columns get 1 or 0 converted to
                                                   ' their type, so a checked Int16 "ver" column stores
                                                   ' 1 as Int16.
                                                   _row(field.Name) = If(check.IsChecked Is Nothing, DBNull.Value, If(field.DataType Is GetType(Boolean), CType(check.IsChecked, Object), Convert.ChangeType(If(CType(check.IsChecked, Boolean), 1, 0), field.DataType)))
                                                   UpdatePending()
                                               End Sub
            ' One handler serves all three state events, so every transition, including to
            ' indeterminate, is written back.
            AddHandler check.Checked, toggle
            AddHandler check.Unchecked, toggle
            AddHandler check.Indeterminate, toggle
        Else
            ' Values are shown in the current culture and parsed back in the same culture, so
            ' decimals round-trip with the user's separator.
            Dim input = New TextBox() With {.Text = If(_row.IsNull(field.Name), "", Convert.ToString(_row(field.Name), CultureInfo.CurrentCulture))}
            input.Padding = New Thickness(8, 3, 8, 3)
            input.Height = 34
            If fieldName = "descripcion" Then
                input.AcceptsReturn = True
                input.TextWrapping = TextWrapping.Wrap
                input.MinHeight = 56
                input.Height = 56
            End If
            editor = input
            AddHandler input.TextChanged, Sub()
                                              If _loading OrElse _row Is Nothing Then Return
                                              Try
                                                  ' The third argument is true only for an empty box
                                                  ' on a nullable column that is not a string.
                                                  Dim value = DatabaseFieldValue.Parse(field, input.Text, input.Text.Length = 0 AndAlso field.IsNullable AndAlso field.DataType IsNot GetType(String), CultureInfo.CurrentCulture)
                                                  '-----REFRESCANDO EL FILTRO DEL GRID EN TODOS LOS CARACTERES-----
                                                  If field.Name = _snapshot.Name AndAlso _baseFilter.Length > 0 Then _snapshot.Draft.DefaultView.RowFilter = "(" & _baseFilter & ") OR [" & _snapshot.Key & "] = " & Convert.ToInt64(_row(_snapshot.Key)).ToString(CultureInfo.InvariantCulture)
                                                  ' A value that fails to parse is never written, so
                                                  ' the row keeps its last valid value while the field
                                                  ' is marked invalid.
                                                  _row(field.Name) = If(value, DBNull.Value)
                                                  ' A successful parse clears this field's invalid
                                                  ' mark and restores the themed border.
                                                  _invalid.Remove(field.Name)
                                                  input.SetResourceReference(Control.BorderBrushProperty, "ParameterBorderBrush")
                                                  If field.Name = _snapshot.Name Then _detailTitle.Text = input.Text
                                              Catch ex As Exception
                                                  ' The HashSet ignores repeats, so one field counts
                                                  ' once however many bad edits it gets; while any
                                                  ' entry remains, Save is disabled.
                                                  _invalid.Add(field.Name)
                                                  input.BorderBrush = Brushes.IndianRed
                                              End Try
                                              UpdatePending()
                                          End Sub
        End If
        ' Every editor gets a minimum height of at least 32.
        editor.MinHeight = Math.Max(editor.MinHeight, 32)
        _inputs(field.Name) = editor
        container.Children.Add(editor)
        ' The grid is created on the first orden, decimales or flag field and inserted at that
        ' point in the field list. The ordering above places these fields next to each other.
        If {"orden", "decimales"}.Contains(fieldName) Then
            If _numericEditors Is Nothing Then
                _numericEditors = New UniformGrid() With {.Columns = 2}
                _fields.Children.Add(_numericEditors)
            End If
            _numericEditors.Children.Add(container)
        ElseIf {"tabla", "calculo", "ver"}.Contains(fieldName) Then
            If _numericEditors Is Nothing Then
                _numericEditors = New UniformGrid() With {.Columns = 2}
                _fields.Children.Add(_numericEditors)
            End If
            _numericEditors.Children.Add(container)
        Else
            _fields.Children.Add(container)
        End If
    End Sub

    ''' <summary>
    ''' Shows visible versus total rows. The status shows invalid input first, then ready when
    ''' nothing changed, otherwise the pending count. Save is enabled only when no load or save is
    ''' running and no field is invalid.
    ''' </summary>
    Private Sub UpdatePending()
        If _loading OrElse _snapshot Is Nothing OrElse _closed Then Return
        _count.Text = T("Count", _snapshot.Draft.DefaultView.Count, _snapshot.Draft.Rows.Count)
        _status.Text = If(_invalid.Count > 0, T("Invalid"), If(_snapshot.ChangedRows = 0, T("Ready"), T("PendingCount", _snapshot.ChangedRows)))
        _save.IsEnabled = _cancel Is Nothing AndAlso _invalid.Count = 0
    End Sub

    ''' <summary>
    ''' Redraws the color button as a swatch and hex code; a null value shows gray. Only R, G and B
    ''' are used, so R=255, G=128, B=0 displays as #FF8000.
    ''' </summary>
    Private Sub UpdateColor()
        If _row Is Nothing Then Return
        Dim colorField = _snapshot.Fields.FirstOrDefault(Function(f) f.Name.Equals("color", StringComparison.OrdinalIgnoreCase))
        If colorField Is Nothing Then Return
        Dim interval = System.Drawing.Color.FromArgb(If(_row.IsNull(colorField.Name), System.Drawing.Color.Gray.ToArgb(), SondeoIntervalColor.ToArgb(Convert.ToInt32(_row(colorField.Name)))))
        Dim swatchPanel = New StackPanel() With {.Orientation = Orientation.Horizontal}
        swatchPanel.Children.Add(New Border() With {.Width = 32, .Height = 24, .CornerRadius = New CornerRadius(5), .Background = New SolidColorBrush(Color.FromRgb(interval.R, interval.G, interval.B)), .Margin = New Thickness(0, 0, 12, 0)})
        swatchPanel.Children.Add(New TextBlock() With {.Text = "#" & interval.R.ToString("X2") & interval.G.ToString("X2") & interval.B.ToString("X2") & "  ·  " & T("color"), .VerticalAlignment = VerticalAlignment.Center})
        _color.Content = swatchPanel
        _color.HorizontalContentAlignment = HorizontalAlignment.Left
        _color.Padding = New Thickness(10, 7, 10, 7)
    End Sub

    ''' <summary>
    ''' Only wired to the editor built for the color field, so First finds that field. A null value
    ''' opens the picker with 0. On OK the chosen color is stored as an OLE color converted to the
    ''' column type, so R=255, G=128, B=0 is stored as 0x0080FF.
    ''' </summary>
    Private Sub ChangeColor(sender As Object, e As RoutedEventArgs)
        If _row Is Nothing Then Return
        Dim colorField = _snapshot.Fields.First(Function(c) c.Name.Equals("color", StringComparison.OrdinalIgnoreCase))
        Dim current = If(_row.IsNull(colorField.Name), 0, Convert.ToInt32(_row(colorField.Name)))
        Using dialog = New GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {.Color = System.Drawing.Color.FromArgb(SondeoIntervalColor.ToArgb(current))}
            If GeometryColorPicker.Show(dialog, Me) <> System.Windows.Forms.DialogResult.OK Then Return
            _row(colorField.Name) = Convert.ChangeType(System.Drawing.ColorTranslator.ToOle(dialog.Color), colorField.DataType)
            UpdateColor()
            UpdatePending()
        End Using
    End Sub

    ''' <summary>
    ''' Looks up a localized string in the SondeoCatalog section, formatting it with any arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("SondeoCatalog", key, args)
    End Function

    Private ReadOnly _source As SondeoDataSourceContext
    Private ReadOnly _kind As SondeoCatalogKind
    Private ReadOnly _saved As Action(Of SondeoCatalogSnapshot)
    Private ReadOnly _sampleControl As Action
    ''' <summary>
    ''' Defaults to SondeoCatalogService when no loader is passed; always invoked on a thread-pool
    ''' thread.
    ''' </summary>
    Private ReadOnly _loader As Func(Of CancellationToken, SondeoCatalogSnapshot)
    Private ReadOnly _writer As Func(Of SondeoCatalogSnapshot, CancellationToken, Integer)
    ''' <summary>
    ''' The grid is read-only; all editing goes through the detail panel.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .CanUserAddRows = False, .CanUserDeleteRows = False, .SelectionMode = DataGridSelectionMode.Single, .RowHeight = 42, .HeadersVisibility = DataGridHeadersVisibility.Column, .GridLinesVisibility = DataGridGridLinesVisibility.None, .BorderThickness = New Thickness(0)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 16, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _search As New TextBox()
    Private ReadOnly _count As New TextBlock()
    Private ReadOnly _detailTitle As New TextBlock()
    Private ReadOnly _code As New TextBlock()
    Private ReadOnly _fields As New StackPanel()
    Private ReadOnly _add As New Button()
    Private ReadOnly _delete As New Button()
    Private ReadOnly _reset As New Button()
    Private ReadOnly _save As New Button()
    Private ReadOnly _color As New Button()
    Private ReadOnly _inputs As New Dictionary(Of String, Control)()
    Private ReadOnly _invalid As New HashSet(Of String)()
    Private _snapshot As SondeoCatalogSnapshot
    ''' <summary>
    ''' Non-null while a load or save is running; also serves as the busy marker checked by
    ''' UpdatePending and SaveClicked.
    ''' </summary>
    Private _cancel As CancellationTokenSource
    ''' <summary>
    ''' Set when the window closes, so pending background work discards its results instead of
    ''' touching the UI.
    ''' </summary>
    Private _closed As Boolean
    Private _loading As Boolean
    Private _row As DataRow

    ''' <summary>
    ''' Requires a deposit. For a non-Access source with no custom loader, it adopts the stored
    ''' connection with the deposit's IdConnection when the current connection is missing or matches
    ''' its host (any case), port and user. Loading starts only on Loaded, so the window appears in
    ''' its busy state first.
    ''' </summary>
    Public Sub New(source As SondeoDataSourceContext, kind As SondeoCatalogKind, saved As Action(Of SondeoCatalogSnapshot), Optional loader As Func(Of CancellationToken, SondeoCatalogSnapshot) = Nothing, Optional writer As Func(Of SondeoCatalogSnapshot, CancellationToken, Integer) = Nothing, Optional sampleControl As Action = Nothing)
        _source = source.Clone()
        _kind = kind
        _saved = saved
        _sampleControl = sampleControl
        If _source.Deposit Is Nothing Then Throw New ArgumentException("MissingSource")
        If loader Is Nothing AndAlso Not _source.Deposit.IsAccess Then
            Dim storedConnection = ConnectionsXmlReader.LoadConnectionByCodigo(RecMinPaths.AppDataPath, _source.Deposit.IdConnection)
            Dim current = _source.Connection
            If storedConnection IsNot Nothing AndAlso (current Is Nothing OrElse (String.Equals(current.Host, storedConnection.Host, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(current.Port, storedConnection.Port, StringComparison.Ordinal) AndAlso String.Equals(current.User, storedConnection.User, StringComparison.Ordinal))) Then _source.Connection = storedConnection
        End If
        _loader = If(loader, Function(token) SondeoCatalogService.Load(_source, _kind, token))
        _writer = If(writer, Function(snapshot, token) SondeoCatalogService.Save(_source, snapshot, token))
        Title = T(kind.ToString())
        Width = 1100
        Height = 760
        MinWidth = 900
        MinHeight = 600
        FontFamily = New FontFamily("Segoe UI")
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Content = BuildInterface()
        ' Closing cancels any running load or save through the shared token source.
        AddHandler Closed, Sub()
                               _closed = True
                               _cancel?.Cancel()
                           End Sub
        AddHandler Loaded, AddressOf LoadCatalog
        SetBusy(True)
        _status.Text = T("Loading")
    End Sub

    ''' <summary>
    ''' Save is enabled here whenever the window is idle and no field is invalid; a following
    ''' UpdatePending call also checks whether an operation is still running.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _grid.IsEnabled = Not busy
        _search.IsEnabled = Not busy
        _add.IsEnabled = Not busy
        _fields.IsEnabled = Not busy AndAlso _row IsNot Nothing
        _delete.IsEnabled = Not busy AndAlso _row IsNot Nothing
        _reset.IsEnabled = Not busy AndAlso _snapshot IsNot Nothing
        _save.IsEnabled = Not busy AndAlso _invalid.Count = 0
    End Sub

    ''' <summary>
    ''' Messages that match one of the known keys are shown localized, so an exception with message
    ''' "DuplicateName" shows T("DuplicateName"); any other message shows the generic invalid text.
    ''' </summary>
    Private Sub ShowError(ex As Exception)
        Dim reserved = {"MissingTable", "MissingField", "ReadOnly", "NameRequired", "DuplicateName", "DuplicateCode", "InvalidDecimals", "Changed", "Referenced", "NonTransactionalTable"}
        _status.Text = T(If(reserved.Contains(ex.Message), ex.Message, "Invalid"))
    End Sub

    ''' <summary>
    ''' Clears the search first so the new row cannot be hidden by the filter. Selecting its view
    ''' raises SelectionChanged, which builds the editors, so the name box then exists to be focused
    ''' and fully selected for overwriting.
    ''' </summary>
    Private Sub OnAddClick()
        If _snapshot Is Nothing Then Return
        Try
            _search.Text = ""
            Dim row = _snapshot.Add()
            row(_snapshot.Name) = T("Untitled") & " " & Convert.ToString(row(_snapshot.Key))
            _grid.SelectedItem = _snapshot.Draft.DefaultView.Cast(Of DataRowView)().[Single](Function(v) ReferenceEquals(v.Row, row))
            _grid.ScrollIntoView(_grid.SelectedItem)
            If _inputs.ContainsKey(_snapshot.Name) Then
                _inputs(_snapshot.Name).Focus()
                TryCast(_inputs(_snapshot.Name), TextBox)?.SelectAll()
            End If
            UpdatePending()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub OnSearchChanged()
        FilterRecords()
    End Sub

    Private Sub OnSelectionChanged()
        SelectRecord()
    End Sub

    ''' <summary>
    ''' _loading is raised around the reset and search clearing, so the TextChanged and selection
    ''' events they cause are ignored. Filtering and selection are then done explicitly in order.
    ''' SelectRecord is called directly because the index may not change and raise no event.
    ''' </summary>
    Private Sub OnResetClick()
        If _snapshot Is Nothing Then Return
        _loading = True
        _snapshot.Reset()
        _search.Text = ""
        _loading = False
        FilterRecords()
        _grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
        SelectRecord()
        UpdatePending()
    End Sub

    ''' <summary>
    ''' Selects the first remaining row and rebuilds the panel directly, since the selected index
    ''' may stay at 0 and raise no event.
    ''' </summary>
    Private Sub OnDeleteClick()
        If _row Is Nothing Then Return
        _snapshot.Remove(_row)
        _grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
        SelectRecord()
        UpdatePending()
    End Sub

    Private Sub OnSampleControlClick()
        _sampleControl?.Invoke()
    End Sub

    ''' <summary>
    ''' Runs when the window loads. The loader runs on the thread pool, and the continuation returns
    ''' to the UI thread. Passing the token to Task.Run also cancels a load that has not started
    ''' yet. A cancellation ends quietly and other errors show in the status line; after a failed
    ''' load the controls stay disabled.
    ''' </summary>
    Private Async Sub LoadCatalog(sender As Object, e As RoutedEventArgs)
        ' White text for contrast on the accent background set on the Save button.
        _save.Foreground = Brushes.White
        Dim cancel = New CancellationTokenSource()
        _cancel = cancel
        Try
            Dim snapshot = Await Task.Run(Function() _loader(cancel.Token), cancel.Token)
            If _closed Then Return
            _snapshot = snapshot
            BuildListColumns()
            _grid.ItemsSource = _snapshot.Draft.DefaultView
            ' Row changes and deletions in the draft, including ones made outside the editors,
            ' refresh the counters.
            AddHandler _snapshot.Draft.RowChanged, Sub() UpdatePending()
            AddHandler _snapshot.Draft.RowDeleted, Sub() UpdatePending()
            _grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
            SelectRecord()
            SetBusy(False)
            UpdatePending()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _closed Then ShowError(ex)
        Finally
            ' _cancel is cleared before refreshing, because the UpdatePending call inside Try
            ' still saw it set and left Save disabled.
            _cancel = Nothing
            cancel.Dispose()
            If Not _closed AndAlso _snapshot IsNot Nothing Then
                SetBusy(False)
                UpdatePending()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The guard stops a second save while one is running or while any field is invalid. On success
    ''' the saved callback receives the snapshot and DialogResult closes the dialog. On failure the
    ''' controls are re-enabled so the user can correct the data and retry.
    ''' </summary>
    Private Async Sub SaveClicked(sender As Object, e As RoutedEventArgs)
        If _snapshot Is Nothing OrElse _cancel IsNot Nothing OrElse _invalid.Count > 0 Then Return
        Dim cancel = New CancellationTokenSource()
        _cancel = cancel
        SetBusy(True)
        _status.Text = T("Saving")
        Try
            Await Task.Run(Function() _writer(_snapshot, cancel.Token), cancel.Token)
            If _closed Then Return
            _saved?.Invoke(_snapshot)
            DialogResult = True
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _closed Then ShowError(ex)
        Finally
            _cancel = Nothing
            cancel.Dispose()
            If Not _closed Then SetBusy(False)
        End Try
    End Sub

End Class
