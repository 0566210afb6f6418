Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports MelviLor
Imports RMFreeCore.Localization
Imports RMFreeForms
Imports GarmeRen

Public Class LocalLithologyColorsDialog
    Inherits ParameterWindow

    Public Class Row
        Implements INotifyPropertyChanged
        Public Property Key As String
        Public Property Name As String
        Public Property Description As String
        Public Property Intervals As Integer

        Private _argb As Integer
        Public Property ColorArgb As Integer
            Get
                Return _argb
            End Get
            Set(value As Integer)
                _argb = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ColorBrush)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Hex)))
            End Set
        End Property

        Public ReadOnly Property ColorBrush As Brush
            Get
                Dim c = System.Drawing.Color.FromArgb(_argb)
                Dim b As New SolidColorBrush(Windows.Media.Color.FromRgb(c.R, c.G, c.B))
                b.Freeze()
                Return b
            End Get
        End Property

        Public ReadOnly Property Hex As String
            Get
                Return "#" & (_argb And &HFFFFFF).ToString("X6", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("LocalLithologyColors", key, args)
    End Function

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _snapshot As LocalLithologyColorOperations.Snapshot
    Private ReadOnly _saved As Action
    Private ReadOnly _chooseColor As Func(Of Integer, Integer?)
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False, .IsReadOnly = True, .CanUserAddRows = False, .CanUserDeleteRows = False,
        .EnableRowVirtualization = True, .SelectionMode = DataGridSelectionMode.Single, .RowHeight = 38}
    Private ReadOnly _search As New TextBox()
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _color As New Button()
    Private ReadOnly _generate As New Button()
    Private ReadOnly _save As New Button()
    Private ReadOnly _rows As List(Of Row)

    Public Sub New(project As ProyectoGeom, index As Integer, saved As Action, Optional chooseColor As Func(Of Integer, Integer?) = Nothing)
        _project = project
        _snapshot = LocalLithologyColorOperations.Capture(project, index)
        _saved = saved
        _chooseColor = If(chooseColor, Function(initial As Integer) As Integer?
                                          Using dialog As New GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {.Color = System.Drawing.Color.FromArgb(initial)}
                                              Return If(GeometryColorPicker.Show(dialog, Me) = Forms.DialogResult.OK, dialog.Color.ToArgb(), CType(Nothing, Integer?))
                                          End Using
                                      End Function)
        _rows = _snapshot.Entries.Select(Function(e) New Row() With {.Key = e.Key, .Name = e.Name, .Description = e.Description, .ColorArgb = e.ColorArgb, .Intervals = e.Intervals}).ToList()
        Title = T("Title")
        Width = 850
        Height = 580
        MinWidth = 650
        MinHeight = 420
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim root As New DockPanel With {.Margin = New Thickness(18)}
        Dim header As New StackPanel()
        header.Children.Add(New TextBlock With {.Text = T("Source", _snapshot.Group.Name), .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap})
        header.Children.Add(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 12)})
        _generate.Content = T("Generate")
        _generate.Padding = New Thickness(12, 6, 12, 6)
        _generate.HorizontalAlignment = HorizontalAlignment.Left
        AddHandler _generate.Click, Sub() GenerateColors()
        header.Children.Add(_generate)
        header.Children.Add(New TextBlock With {.Text = T("Search"), .Margin = New Thickness(0, 12, 0, 4)})
        _search.Padding = New Thickness(8, 5, 8, 5)
        _search.Margin = New Thickness(0, 0, 0, 12)
        header.Children.Add(_search)
        AddHandler _search.TextChanged, Sub() FilterRows()
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)

        Dim footer As New StackPanel With {.Margin = New Thickness(0, 12, 0, 0)}
        _status.Text = If(_rows.Count = 0, T("Empty"), T("Count", _rows.Count))
        footer.Children.Add(_status)
        Dim commands As New DockPanel With {.Margin = New Thickness(0, 12, 0, 0)}
        Dim actions As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim cancel As New Button With {.Content = T("Cancel"), .IsCancel = True, .Padding = New Thickness(14, 6, 14, 6)}
        AddHandler cancel.Click, Sub() Close()
        _save.Content = T("Save")
        _save.Padding = New Thickness(14, 6, 14, 6)
        _save.Margin = New Thickness(8, 0, 0, 0)
        AddHandler _save.Click, Sub() ApplyColors()
        actions.Children.Add(cancel)
        actions.Children.Add(_save)
        DockPanel.SetDock(actions, Dock.Right)
        commands.Children.Add(actions)
        _color.Content = T("ChooseColor")
        _color.Padding = New Thickness(14, 6, 14, 6)
        _color.HorizontalAlignment = HorizontalAlignment.Left
        AddHandler _color.Click, Sub() ChangeColor()
        commands.Children.Add(_color)
        footer.Children.Add(commands)
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)

        Dim swatch As New FrameworkElementFactory(GetType(Border))
        swatch.SetValue(FrameworkElement.WidthProperty, 34.0R)
        swatch.SetValue(FrameworkElement.HeightProperty, 20.0R)
        swatch.SetValue(Border.CornerRadiusProperty, New CornerRadius(3))
        swatch.SetValue(Border.BorderBrushProperty, Brushes.DimGray)
        swatch.SetValue(Border.BorderThicknessProperty, New Thickness(1))
        swatch.SetBinding(Border.BackgroundProperty, New Binding(NameOf(Row.ColorBrush)))
        _grid.Columns.Add(New DataGridTemplateColumn With {.Header = T("Color"), .CellTemplate = New DataTemplate() With {.VisualTree = swatch}, .Width = 65})
        For Each column In {("Name", 1.1), ("Description", 1.5), ("Intervals", 0.6), ("Hex", 0.6)}
            Dim textColumn As New DataGridTextColumn With {.Header = T(column.Item1), .Binding = New Binding(column.Item1), .Width = New DataGridLength(column.Item2, DataGridLengthUnitType.Star)}
            Dim trimming As New Style(GetType(TextBlock))
            trimming.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            trimming.Setters.Add(New Setter(FrameworkElement.ToolTipProperty, New Binding(column.Item1)))
            textColumn.ElementStyle = trimming
            _grid.Columns.Add(textColumn)
        Next
        AddHandler _grid.SelectionChanged, Sub() _color.IsEnabled = _grid.SelectedItem IsNot Nothing
        AddHandler _grid.MouseDoubleClick, Sub() ChangeColor()
        root.Children.Add(_grid)
        Content = root
        SetPrimaryAction(_save)
        FilterRows()
        _save.IsEnabled = _rows.Count > 0
        _generate.IsEnabled = _rows.Count > 0
    End Sub

    Private Sub FilterRows()
        _grid.ItemsSource = _rows.Where(Function(r) r.Name.IndexOf(_search.Text.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
        _grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
        _color.IsEnabled = _grid.SelectedItem IsNot Nothing
    End Sub

    Private Sub ChangeColor()
        Dim selected = TryCast(_grid.SelectedItem, Row)
        If selected Is Nothing Then Return
        Dim chosen = _chooseColor(selected.ColorArgb)
        If chosen.HasValue Then selected.ColorArgb = chosen.Value
    End Sub

    Private Sub GenerateColors()
        Dim colors = LithologyColorPalette.Assign(_rows.Select(Function(r) r.Key), Nothing, Nothing)
        For Each item In _rows
            item.ColorArgb = colors(item.Key)
        Next
        _status.Text = T("Generated", _rows.Count)
    End Sub

    Private Sub ApplyColors()
        Try
            Dim colors = _rows.ToDictionary(Function(r) r.Key, Function(r) r.ColorArgb, StringComparer.OrdinalIgnoreCase)
            If LocalLithologyColorOperations.Apply(_project, _snapshot, colors, T("Title")) Then _saved?.Invoke()
            DialogResult = True
        Catch ex As ArgumentException
            _status.Text = T(If(New String() {"MissingSource", "SourceChanged", "InvalidColors"}.Contains(ex.Message), ex.Message, "Failed"))
        Catch
            _status.Text = T("Failed")
        End Try
    End Sub
End Class
