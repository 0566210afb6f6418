' Edits how sample fields are ordered and shown for one data source. Data is loaded on a
' background task into a snapshot whose Draft table feeds a grid. There, rows can be filtered by a
' search box, reordered by dragging the first column or with Up/Down, and have their Visible,
' Calculations and Decimals values edited. Save sends the snapshot to the writer and then passes
' it to the saved callback. A non-null _cancel marks a load or save in flight; closing cancels it,
' and _closed stops any UI updates after the awaits.
Imports System.Windows
Imports Wpf = System.Windows.Controls

Public Class SondeoSampleControlDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Holds the result of Clone, so a Connection replaced in the constructor is set on that object
    ''' rather than on the argument passed in.
    ''' </summary>
    Private ReadOnly _source As RMFreeCore.Models.SondeoDataSourceContext
    Private ReadOnly _user As String
    Private ReadOnly _seeds As List(Of RMFreeCore.Models.SondeoSampleField)
    Private ReadOnly _saved As Action(Of RMFreeCore.Data.Factory.SondeoSampleControlSnapshot)
    ''' <summary>
    ''' Defaults to SondeoSampleControlService.Load over _source, _user and _seeds when no loader is
    ''' supplied.
    ''' </summary>
    Private ReadOnly _loader As Func(Of System.Threading.CancellationToken, RMFreeCore.Data.Factory.SondeoSampleControlSnapshot)
    Private ReadOnly _writer As Func(Of RMFreeCore.Data.Factory.SondeoSampleControlSnapshot, System.Threading.CancellationToken, Integer)

    Private ReadOnly _grid As New Wpf.DataGrid() With {
        .AutoGenerateColumns = False, .CanUserAddRows = False,
        .CanUserDeleteRows = False, .CanUserSortColumns = False, .CanUserReorderColumns = False,
        .SelectionMode = Wpf.DataGridSelectionMode.Single, .RowHeight = 42, .HeadersVisibility = Wpf.DataGridHeadersVisibility.Column,
        .GridLinesVisibility = Wpf.DataGridGridLinesVisibility.None, .EnableRowVirtualization = True,
        .AllowDrop = True
    }
    Private ReadOnly _search As New Wpf.TextBox()
    Private ReadOnly _status As New Wpf.TextBlock()
    Private ReadOnly _save As New Wpf.Button()
    Private ReadOnly _reset As New Wpf.Button()

    ''' <summary>
    ''' Stays Nothing until LoadData finishes, so every handler checks it before touching Draft.
    ''' </summary>
    Private _snapshot As RMFreeCore.Data.Factory.SondeoSampleControlSnapshot
    ''' <summary>
    ''' Non-null only while a load or save runs; SaveData and MoveSelection use it as a busy flag,
    ''' and the Closed handler cancels through it.
    ''' </summary>
    Private _cancel As System.Threading.CancellationTokenSource
    Private _closed As Boolean
    Private _dragOrigin As Point
    ''' <summary>
    ''' Set by DragStart only when the press lands in the first column, and cleared once a drag
    ''' begins or is abandoned.
    ''' </summary>
    Private _dragged As DataRowView

    ''' <summary>
    ''' Looks keys up under the SondeoSampleControl localization section; this is also how ShowError
    ''' turns exception messages into text.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("SondeoSampleControl", key, args)
    End Function

    Public Sub New(source As RMFreeCore.Models.SondeoDataSourceContext,
                   seeds As IEnumerable(Of RMFreeCore.Models.SondeoSampleField),
                   saved As Action(Of RMFreeCore.Data.Factory.SondeoSampleControlSnapshot),
                   Optional loader As Func(Of System.Threading.CancellationToken, RMFreeCore.Data.Factory.SondeoSampleControlSnapshot) = Nothing,
                   Optional writer As Func(Of RMFreeCore.Data.Factory.SondeoSampleControlSnapshot, System.Threading.CancellationToken, Integer) = Nothing)
        _source = source.Clone()
        _user = RMFreeCore.Common.AppContextGlobal.Usuario
        _seeds = seeds.ToList()
        _saved = saved
        ' Only takes effect when the caller gives no loader and the deposit is not Access, because
        ' only then does the built-in loader use _source.Connection.
        If loader Is Nothing AndAlso Not _source.Deposit.IsAccess Then
            ' El codigo del Deposito puede referirse a una conexion heredada por otro equipo.
            ' Si el host coincide con una fila local, conservamos datos sensibles locales en
            ' lugar de persistir un password remoto degradado dentro del proyecto.
            Dim stored = RMFreeCore.IO.Xml.ConnectionsXmlReader.LoadConnectionByCodigo(RMFreeCore.Common.RecMinPaths.AppDataPath, _source.Deposit.IdConnection)
            Dim current = _source.Connection
            ' The stored connection is used when no connection is set, or when host (ignoring
            ' case), port and user (exact case) all match. For example, host DB01 against db01
            ' matches, but user Admin against admin does not.
            If stored IsNot Nothing AndAlso (current Is Nothing OrElse
               (String.Equals(current.Host, stored.Host, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(current.Port, stored.Port, StringComparison.Ordinal) AndAlso
                String.Equals(current.User, stored.User, StringComparison.Ordinal))) Then
                _source.Connection = stored
            End If
        End If
        ' These lambdas read _source when called, so they pick up any Connection swapped in just
        ' above.
        _loader = If(loader,
            Function(token As System.Threading.CancellationToken) RMFreeCore.Data.Factory.SondeoSampleControlService.Load(_source, _user, _seeds, token))
        _writer = If(writer,
            Function(snapshot As RMFreeCore.Data.Factory.SondeoSampleControlSnapshot, token As System.Threading.CancellationToken) RMFreeCore.Data.Factory.SondeoSampleControlService.Save(_source, snapshot, token))
        Title = T("Title")
        Width = 1050 : Height = 740 : MinWidth = 860 : MinHeight = 580
        FontFamily = New Windows.Media.FontFamily("Segoe UI")
        WindowStartupLocation = WindowStartupLocation.CenterOwner : ShowInTaskbar = False
        Content = BuildInterface()
        AddHandler Loaded, AddressOf LoadData
        ' Flags the closing so that code which resumes after an await skips UI work, and cancels
        ' the token of any pending load or save.
        AddHandler Closed, Sub()
                               _closed = True
                               _cancel?.Cancel()
                           End Sub
        ' The window starts disabled with a loading message; LoadData, run on Loaded, re-enables
        ' it.
        SetBusy(True) : _status.Text = T("Loading")
    End Sub

    Private Function BuildInterface() As UIElement
        Dim root As New Wpf.DockPanel() With {.Margin = New Thickness(24)}
        Dim header As New Wpf.StackPanel() With {.Margin = New Thickness(0, 0, 0, 18)}
        header.Children.Add(New Wpf.TextBlock() With {.Text = Title, .FontSize = 28, .FontWeight = FontWeights.SemiBold})
        header.Children.Add(New Wpf.TextBlock() With {.Text = $"{_source.Deposit.Nombre} · {T("User", _user)}", .Margin = New Thickness(0, 8, 0, 10), .Opacity = 0.8})
        header.Children.Add(New Wpf.TextBlock() With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Opacity = 0.75})
        Wpf.DockPanel.SetDock(header, Wpf.Dock.Top) : root.Children.Add(header)

        Dim footer As New Wpf.Grid() With {.Margin = New Thickness(0, 18, 0, 0)}
        footer.ColumnDefinitions.Add(New Wpf.ColumnDefinition())
        footer.ColumnDefinitions.Add(New Wpf.ColumnDefinition() With {.Width = GridLength.Auto})
        _status.TextWrapping = TextWrapping.Wrap : _status.VerticalAlignment = VerticalAlignment.Center : _status.Margin = New Thickness(0, 0, 15, 0)
        footer.Children.Add(_status)
        Dim actions As New Wpf.StackPanel() With {.Orientation = Wpf.Orientation.Horizontal}
        Dim cancel As New Wpf.Button() With {.Content = T("Cancel"), .IsCancel = True, .Padding = New Thickness(20, 9, 20, 9)}
        AddHandler cancel.Click, Sub() Close()
        _save.Content = T("Save") : _save.Padding = New Thickness(22, 9, 22, 9) : _save.Margin = New Thickness(10, 0, 0, 0)
        _save.IsDefault = True : _save.SetResourceReference(Wpf.Control.BackgroundProperty, "ParameterAccentBrush")
        _save.Foreground = Windows.Media.Brushes.White : AddHandler _save.Click, AddressOf SaveData
        actions.Children.Add(cancel) : actions.Children.Add(_save) : Wpf.Grid.SetColumn(actions, 1) : footer.Children.Add(actions)
        Wpf.DockPanel.SetDock(footer, Wpf.Dock.Bottom) : root.Children.Add(footer)

        Dim body As New Wpf.DockPanel()
        Dim toolbar As New Wpf.DockPanel() With {.Margin = New Thickness(0, 0, 0, 14)}
        Dim actionBar As New Wpf.StackPanel() With {.Orientation = Wpf.Orientation.Horizontal}
        ' Each button captures its own copy of the offset: -1 for Up, 1 for Down.
        For Each offset In {-1, 1}
            Dim value = offset : Dim button As New Wpf.Button() With {.Content = T(If(value < 0, "Up", "Down")), .Padding = New Thickness(12, 7, 12, 7), .Margin = New Thickness(8, 0, 0, 0)}
            AddHandler button.Click, Sub() MoveSelection(value)
            actionBar.Children.Add(button)
        Next
        _reset.Content = T("Reset") : _reset.Padding = New Thickness(12, 7, 12, 7) : _reset.Margin = New Thickness(8, 0, 0, 0)
        AddHandler _reset.Click, Sub()
                                     If _snapshot IsNot Nothing Then
                                         ' Both pending edits are cancelled before Reset, so a
                                         ' cell still being edited cannot write its value back
                                         ' into the restored table. Clearing the search also
                                         ' clears the row filter through FilterRows.
                                         _grid.CancelEdit(Wpf.DataGridEditingUnit.Cell) : _grid.CancelEdit(Wpf.DataGridEditingUnit.Row) : _snapshot.Reset() : _search.Text = "" : _status.Text = T("Ready")
                                     End If
                                 End Sub
        actionBar.Children.Add(_reset) : Wpf.DockPanel.SetDock(actionBar, Wpf.Dock.Right) : toolbar.Children.Add(actionBar)
        _search.MinWidth = 170 : _search.Padding = New Thickness(8, 5, 8, 5) : _search.ToolTip = T("Search") : AddHandler _search.TextChanged, Sub() FilterRows()
        Dim searchPanel As New Wpf.DockPanel()
        searchPanel.Children.Add(New Wpf.TextBlock() With {.Text = T("Search"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 8, 0)}) : searchPanel.Children.Add(_search)
        toolbar.Children.Add(searchPanel) : Wpf.DockPanel.SetDock(toolbar, Wpf.Dock.Top) : body.Children.Add(toolbar)
        ' Each tuple holds a header key, a bound column and a minimum width. Only Element gets a
        ' star width, which fills the space left over; "Drag" gets the grip glyph as its header
        ' instead of localized text. All four are read-only, and column 0 is the drag handle that
        ' DragStart checks.
        For Each column In {("Drag", "Order", 65), ("Code", "ElementId", 70), ("Element", "Name", 220), ("Unit", "Unit", 80)}
            _grid.Columns.Add(New Wpf.DataGridTextColumn() With {.Header = If(column.Item1 = "Drag", "⋮⋮", T(column.Item1)), .Binding = New Windows.Data.Binding(column.Item2), .IsReadOnly = True, .MinWidth = column.Item3, .Width = If(column.Item1 = "Element", New Wpf.DataGridLength(1, Wpf.DataGridLengthUnitType.Star), New Wpf.DataGridLength(column.Item3))})
        Next
        For Each column In {("Visible", "Visible"), ("Calculations", "Calculations")}
            _grid.Columns.Add(New Wpf.DataGridCheckBoxColumn() With {.Header = New Wpf.TextBlock() With {.Text = T(column.Item1), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 130, .TextAlignment = TextAlignment.Center}, .Binding = New Windows.Data.Binding(column.Item2) With {.Mode = Windows.Data.BindingMode.TwoWay, .UpdateSourceTrigger = Windows.Data.UpdateSourceTrigger.PropertyChanged}, .MinWidth = 120})
        Next
        ' Values are pushed only on focus loss, and conversion exceptions become validation
        ' errors. An invalid entry therefore makes CommitEdit return false, which SaveData reports
        ' as InvalidDecimals.
        _grid.Columns.Add(New Wpf.DataGridTextColumn() With {.Header = T("Decimals"), .MinWidth = 100, .Binding = New Windows.Data.Binding("Decimals") With {.Mode = Windows.Data.BindingMode.TwoWay, .UpdateSourceTrigger = Windows.Data.UpdateSourceTrigger.LostFocus, .ValidatesOnExceptions = True}})
        ' Gives every text column, Decimals included, a vertically centred TextBlock with side
        ' margins.
        For Each column In _grid.Columns.OfType(Of Wpf.DataGridTextColumn)() : Dim style As New Windows.Style(GetType(Wpf.TextBlock)) : style.Setters.Add(New Windows.Setter(VerticalAlignmentProperty, VerticalAlignment.Center)) : style.Setters.Add(New Windows.Setter(MarginProperty, New Thickness(6, 0, 6, 0))) : column.ElementStyle = style : Next

        _grid.SetResourceReference(Wpf.Control.BackgroundProperty, "ParameterInputBrush") : _grid.SetResourceReference(Wpf.Control.ForegroundProperty, "AppForegroundBrush")
        AddHandler _grid.PreviewMouseLeftButtonDown, AddressOf DragStart
        AddHandler _grid.PreviewMouseMove, AddressOf DragMove
        AddHandler _grid.DragOver, AddressOf DragOverGrid
        AddHandler _grid.Drop, AddressOf DropRow
        ' The status change is posted to the dispatcher, so it runs after the edit-ending handling
        ' rather than inside it.
        AddHandler _grid.CellEditEnding, Sub() Dispatcher.BeginInvoke(New Action(Sub() _status.Text = T("Pending")))
        body.Children.Add(_grid)
        Dim frame As New Wpf.Border() With {.CornerRadius = New CornerRadius(12), .Padding = New Thickness(16), .BorderThickness = New Thickness(1), .Child = body}
        frame.SetResourceReference(Wpf.Border.BackgroundProperty, "ParameterInputBrush") : frame.SetResourceReference(Wpf.Border.BorderBrushProperty, "ParameterBorderBrush")
        root.Children.Add(frame)
        Return root
    End Function

    Private Sub SetBusy(busy As Boolean)
        ' Reset needs a loaded snapshot. Save also needs a non-blank UserCode, so a missing user
        ' leaves saving off after loading.
        _grid.IsEnabled = Not busy : _search.IsEnabled = Not busy : _reset.IsEnabled = Not busy AndAlso _snapshot IsNot Nothing
        _save.IsEnabled = Not busy AndAlso _snapshot IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_snapshot.UserCode)
    End Sub

    Private Sub ShowError(ex As Exception)
        ' Exceptions whose Message is exactly one of these keys show that localized text; any
        ' other message shows the generic Failed text.
        Dim validationMessages As String() = {"MissingUser", "InvalidUser", "MissingField", "DuplicateCode", "InvalidDecimals",
                                              "InvalidOrder", "Changed", "NonTransactionalTable", "ReadOnly"}
        _status.Text = T(If(validationMessages.Contains(ex.Message), ex.Message, "Failed"))
    End Sub

    Private Sub FilterRows()
        If _snapshot Is Nothing Then Return
        Dim value = _search.Text.Trim()
        Dim escaped = ""
        For Each ch In value
            ' Quotes are doubled and each of [, %, *, ] is wrapped in brackets for the RowFilter
            ' LIKE syntax. For example, 50% becomes 50[%], and O'Neil becomes O''Neil.
            escaped &= If(ch = "'"c, "''", If("[%*]".Contains(ch), "[" & ch & "]", ch.ToString()))
        Next
        ' An empty or all-space search clears the filter. Otherwise rows match when the text
        ' appears anywhere in Name or Unit.
        _snapshot.Draft.DefaultView.RowFilter = If(value.Length = 0, "", $"Name LIKE '%{escaped}%' OR Unit LIKE '%{escaped}%'")
    End Sub

    Private Function RowAt(position As Point) As DataRowView
        Dim current = TryCast(_grid.InputHitTest(position), DependencyObject)
        ' Walks up the visual tree from the hit element until it reaches the containing
        ' DataGridRow, or until none is left.
        While current IsNot Nothing AndAlso Not TypeOf current Is Wpf.DataGridRow : current = Windows.Media.VisualTreeHelper.GetParent(current) : End While
        Return TryCast(TryCast(current, Wpf.DataGridRow)?.Item, DataRowView)
    End Function

    Private Sub DragStart(sender As Object, e As Input.MouseButtonEventArgs)
        _dragged = Nothing
        If _snapshot Is Nothing Then Return
        Dim row = TryCast(Wpf.ItemsControl.ContainerFromElement(_grid, TryCast(e.OriginalSource, DependencyObject)), Wpf.DataGridRow)
        If row Is Nothing Then Return
        Dim cell As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While cell IsNot Nothing AndAlso Not TypeOf cell Is Wpf.DataGridCell : cell = Windows.Media.VisualTreeHelper.GetParent(cell) : End While
        ' Only a press inside the first column arms a drag, so clicks on the checkbox and Decimals
        ' cells keep working as normal.
        If TryCast(cell, Wpf.DataGridCell)?.Column IsNot _grid.Columns(0) Then Return
        _dragOrigin = e.GetPosition(_grid) : _dragged = TryCast(row.Item, DataRowView)
    End Sub

    Private Sub DragMove(sender As Object, e As Input.MouseEventArgs)
        If _dragged Is Nothing OrElse e.LeftButton <> Input.MouseButtonState.Pressed Then Return
        Dim position = e.GetPosition(_grid)
        ' The drag starts only once the pointer passes the system minimum drag distance on either
        ' axis.
        If Math.Abs(position.X - _dragOrigin.X) >= SystemParameters.MinimumHorizontalDragDistance OrElse Math.Abs(position.Y - _dragOrigin.Y) >= SystemParameters.MinimumVerticalDragDistance Then
            ' Pending edits are committed before dragging; if a commit fails, for example on a bad
            ' Decimals value, the drag is dropped.
            If Not (_grid.CommitEdit(Wpf.DataGridEditingUnit.Cell, True) AndAlso _grid.CommitEdit(Wpf.DataGridEditingUnit.Row, True)) Then _dragged = Nothing : Return
            ' _dragged is cleared before DoDragDrop, so later mouse moves cannot start a second
            ' drag.
            Dim value = _dragged : _dragged = Nothing
            DragDrop.DoDragDrop(_grid, New DataObject("RecMinX.SampleControlRow", value), DragDropEffects.Move)
        End If
    End Sub

    Private Sub DragOverGrid(sender As Object, e As DragEventArgs)
        Dim moving = TryCast(e.Data.GetData("RecMinX.SampleControlRow"), DataRowView)
        ' Only a row view from this snapshot's own Draft table is accepted as a move.
        e.Effects = If(moving IsNot Nothing AndAlso _snapshot IsNot Nothing AndAlso ReferenceEquals(moving.Row.Table, _snapshot.Draft), DragDropEffects.Move, DragDropEffects.None)
        Dim target = RowAt(e.GetPosition(_grid))
        If e.Effects = DragDropEffects.Move AndAlso target IsNot Nothing Then _grid.ScrollIntoView(target)
        e.Handled = True
    End Sub

    Private Sub DropRow(sender As Object, e As DragEventArgs)
        Dim moving = TryCast(e.Data.GetData("RecMinX.SampleControlRow"), DataRowView) : Dim target = RowAt(e.GetPosition(_grid))
        If moving Is Nothing OrElse _snapshot Is Nothing OrElse Not ReferenceEquals(moving.Row.Table, _snapshot.Draft) Then Return
        ' A drop below the last row, where no row is hit, targets the last visible item, which
        ' moves the row to the end.
        If target Is Nothing AndAlso _grid.Items.Count > 0 Then target = TryCast(_grid.Items(_grid.Items.Count - 1), DataRowView)
        If target IsNot Nothing Then MoveRow(moving, CInt(target("ElementId"))) : e.Handled = True
    End Sub

    Private Sub MoveRow(moving As DataRowView, target As Integer)
        ' Snapshot.Move takes element ids, not grid positions. The moved row is then reselected
        ' and scrolled into view.
        _snapshot.Move(CInt(moving("ElementId")), target) : _grid.SelectedItem = moving : _grid.ScrollIntoView(moving) : _status.Text = T("Pending")
    End Sub

    Private Sub MoveSelection(offset As Integer)
        ' Moves are ignored while a load or save runs, and also when a pending cell or row edit
        ' fails to commit.
        If _snapshot Is Nothing OrElse _cancel IsNot Nothing OrElse Not _grid.CommitEdit(Wpf.DataGridEditingUnit.Cell, True) OrElse Not _grid.CommitEdit(Wpf.DataGridEditingUnit.Row, True) Then Return
        Dim moving = TryCast(_grid.SelectedItem, DataRowView) : Dim index = _grid.SelectedIndex + offset
        ' The target is the neighbouring item in the filtered view. With a filter on, Up from
        ' visible index 3 moves relative to the element at visible index 2, even if hidden rows
        ' sit between them.
        If moving IsNot Nothing AndAlso index >= 0 AndAlso index < _grid.Items.Count Then MoveRow(moving, CInt(DirectCast(_grid.Items(index), DataRowView)("ElementId")))
    End Sub

    Private Async Sub LoadData(sender As Object, e As RoutedEventArgs)
        _save.Foreground = Windows.Media.Brushes.White
        Dim cts As New System.Threading.CancellationTokenSource() : _cancel = cts
        Try
            ' The token is passed to both Task.Run and the loader. A close before the task starts
            ' ends in OperationCanceledException, which is swallowed below.
            _snapshot = Await Task.Run(Function() _loader(cts.Token), cts.Token)
            If _closed Then Return
            _grid.ItemsSource = _snapshot.Draft.DefaultView
            ' The first row is selected when any exist, so Up/Down have a starting point;
            ' otherwise the index is -1.
            _grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
            _status.Text = T(If(String.IsNullOrWhiteSpace(_snapshot.UserCode), "MissingUser", "Ready"))
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _closed Then ShowError(ex)
        Finally
            ' Always clears and disposes the token source, but re-enables controls only if the
            ' window is still open.
            _cancel = Nothing : cts.Dispose() : If Not _closed Then SetBusy(False)
        End Try
    End Sub

    Private Async Sub SaveData(sender As Object, e As RoutedEventArgs)
        If _snapshot Is Nothing OrElse _cancel IsNot Nothing Then Return
        ' A failed commit leaves the snapshot unchanged and nothing is written.
        If Not (_grid.CommitEdit(Wpf.DataGridEditingUnit.Cell, True) AndAlso _grid.CommitEdit(Wpf.DataGridEditingUnit.Row, True)) Then _status.Text = T("InvalidDecimals") : Return
        Dim cts As New System.Threading.CancellationTokenSource() : _cancel = cts
        SetBusy(True) : _status.Text = T("Saving")
        Try
            Await Task.Run(Function() _writer(_snapshot, cts.Token), cts.Token)
            If _closed Then Return
            ' The callback gets the same snapshot that was just written, before DialogResult is
            ' set.
            _saved?.Invoke(_snapshot) : DialogResult = True
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _closed Then ShowError(ex)
        Finally
            ' Runs even after the early return on close, so _cancel never stays set.
            _cancel = Nothing : cts.Dispose() : If Not _closed Then SetBusy(False)
        End Try
    End Sub
End Class
