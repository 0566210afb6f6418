' A modal window that reads a deposit catalog from a directory on a background task, shows each
' entry as a checkable grid row and hands back the ticked entries that can be imported. The
' constructor builds the whole layout in code and starts the first read once the window has
' loaded. ReadCatalog is the only path that refills _entries, and FilterRows rebuilds the grid's
' item list from _entries whenever the data, the search text or the pending-only box changes. A
' non-null _cancellation marks a read in progress, so browsing and any second read are refused
' until it ends, and closing the window cancels it. After DialogResult becomes True the caller
' reads SelectedDeposits and Review.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32
Imports RMFreeCore.IO.Xml
Public Class ProDepositsDialog : Inherits ParameterWindow

#Region "Rows"

    ''' <summary>
    ''' Row wrapper for the grid. Include is the only stored state and is bound two-way to the row's
    ''' checkbox; every other property reads through to Source on each access. The class raises no
    ''' change notifications, so code that sets Include directly must refresh the grid to redraw it.
    ''' </summary>
    Public Class Entry
        Public Property Include As Boolean
        Public Property Source As RecMinProCatalog.Entry

        Public ReadOnly Property CanImport As Boolean
            Get
                Return Source.CanImport
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Source.Name
            End Get
        End Property
        Public ReadOnly Property Type As String
            Get
                Return Source.Type
            End Get
        End Property
        Public ReadOnly Property Target As String
            Get
                Return Source.Target
            End Get
        End Property
        Public ReadOnly Property State As String
            Get
                ' The state text is looked up as a localized key built from the enum name, so a
                ' state named Pending is shown through the key "ProState.Pending".
                Return DepositsDialog.T("ProState." & Source.State.ToString())
            End Get
        End Property
    End Class

#End Region 'Rows

    Private ReadOnly _catalog As DepositsCatalog
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
                                                 .CanUserAddRows = False,
                                                 .CanUserDeleteRows = False,
                                                 .EnableRowVirtualization = True,
                                                 .RowHeight = 38,
                                                 .SelectionMode = DataGridSelectionMode.Extended,
                                                 .HeadersVisibility = DataGridHeadersVisibility.Column}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _path As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Opacity = 0.7}
    Private ReadOnly _search As New TextBox
    Private ReadOnly _onlyPending As New CheckBox
    Private ReadOnly _accept As New Button
    Private ReadOnly _browse As New Button
    Private ReadOnly _reload As New Button
    Private ReadOnly _selectPending As New Button
    ''' <summary>
    ''' Starts at the storage's projects source and is overwritten by every ReadCatalog call, even
    ''' one that later fails, so Reload retries the last requested place.
    ''' </summary>
    Private _directory As String
    ''' <summary>
    ''' Non-null only while a read is running; it doubles as the busy flag checked by ReadCatalog
    ''' and BrowseClick.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set by the Closed handler so a read that finishes afterwards leaves the controls alone.
    ''' </summary>
    Private _closed As Boolean
    ''' <summary>
    ''' Not ReadOnly because each successful read replaces the list wholesale.
    ''' </summary>
    Private _entries As New List(Of Entry)
    ''' <summary>
    ''' Cleared at the start of every read, so it is Nothing whenever the latest read failed or was
    ''' cancelled.
    ''' </summary>
    Public Property Review As RecMinProCatalog
    Public Property SelectedDeposits As New List(Of RecMinProCatalog.Entry)

    Public Sub New(catalog As DepositsCatalog)
        _catalog = catalog
        _directory = catalog.Storage.Sources.Projects

        Title = DepositsDialog.T("SyncPro")
        Width = 1080
        Height = 680
        MinWidth = 860
        MinHeight = 540
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim root = New DockPanel With {.Margin = New Thickness(22)}

        Dim header = New StackPanel
        header.Children.Add(New TextBlock With {.Text = DepositsDialog.T("ProHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 10)})
        header.Children.Add(_path)
        Dim toolbar = New WrapPanel With {.Margin = New Thickness(0, 8, 0, 10)}
        _browse.Content = DepositsDialog.T("FindProCatalog")
        _reload.Content = DepositsDialog.T("ProReload")
        _selectPending.Content = DepositsDialog.T("ProSelectPending")
        For Each toolButton In {_browse, _reload, _selectPending}
            toolButton.Padding = New Thickness(12, 6, 12, 6)
            toolButton.Margin = New Thickness(0, 0, 8, 0)
            toolbar.Children.Add(toolButton)
        Next
        AddHandler _browse.Click, AddressOf BrowseClick
        AddHandler _reload.Click, AddressOf ReloadClick
        AddHandler _selectPending.Click, AddressOf SelectPendingClick
        header.Children.Add(toolbar)

        Dim filter = New DockPanel With {.Margin = New Thickness(0, 0, 0, 10)}
        Dim searchLabel = New TextBlock With {.Text = DepositsDialog.T("Search"),
                                             .VerticalAlignment = VerticalAlignment.Center,
                                             .Margin = New Thickness(0, 0, 10, 0)}
        DockPanel.SetDock(searchLabel, Dock.Left)
        filter.Children.Add(searchLabel)
        _onlyPending.Content = DepositsDialog.T("ProOnlyPending")
        _onlyPending.VerticalAlignment = VerticalAlignment.Center
        _onlyPending.Margin = New Thickness(16, 0, 0, 0)
        ' DockPanel lets its last child fill the leftover space, so _search is added after the
        ' left-docked label and the right-docked checkbox in order to stretch between them.
        DockPanel.SetDock(_onlyPending, Dock.Right)
        filter.Children.Add(_onlyPending)
        _search.Padding = New Thickness(8, 5, 8, 5)
        _search.ToolTip = DepositsDialog.T("Search")
        filter.Children.Add(_search)
        AddHandler _onlyPending.Checked, Sub() FilterRows()
        AddHandler _onlyPending.Unchecked, Sub() FilterRows()
        AddHandler _search.TextChanged, Sub() FilterRows()

        header.Children.Add(filter)
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)

        Dim footer = New StackPanel With {.Margin = New Thickness(0, 14, 0, 0)}
        footer.Children.Add(_status)
        Dim buttons = New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        Dim cancel = New Button With {.Content = DepositsDialog.T("Cancel"), .IsCancel = True, .Padding = New Thickness(18, 8, 18, 8)}
        AddHandler cancel.Click, Sub() Close()
        _accept.Content = DepositsDialog.T("AddSelected")
        _accept.Padding = New Thickness(18, 8, 18, 8)
        _accept.Margin = New Thickness(10, 0, 0, 0)
        AddHandler _accept.Click, AddressOf FinishClick
        buttons.Children.Add(cancel)
        buttons.Children.Add(_accept)
        footer.Children.Add(buttons)
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)

        ' The select column is a template checkbox. The PropertyChanged trigger writes Include on
        ' each click without waiting for the cell to lose focus, and IsEnabled follows CanImport,
        ' so rows that cannot be imported cannot be ticked.
        Dim toggle = New FrameworkElementFactory(GetType(CheckBox))
        toggle.SetBinding(Primitives.ToggleButton.IsCheckedProperty, New Binding("Include") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
        toggle.SetBinding(IsEnabledProperty, New Binding("CanImport"))
        toggle.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
        toggle.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center)
        _grid.Columns.Add(New DataGridTemplateColumn With {.Header = DepositsDialog.T("Select"),
                                                          .CellTemplate = New DataTemplate With {.VisualTree = toggle},
                                                          .Width = 65})

        ' Each tuple holds a header key, the bound property and a star weight. The weights total
        ' 4.1, so Target gets 1.4/4.1, about 34%, of the width left after the 65-pixel select
        ' column.
        For Each spec In {("Name", "Name", 1.0),
                          ("TypeShort", "Type", 0.6),
                          ("ProTarget", "Target", 1.4),
                          ("State", "State", 1.1)}
            Dim column = New DataGridTextColumn With {.Header = DepositsDialog.T(spec.Item1),
                                                     .Binding = New Binding(spec.Item2),
                                                     .IsReadOnly = True,
                                                     .Width = New DataGridLength(spec.Item3, DataGridLengthUnitType.Star)}
            Dim cellStyle = New Style(GetType(TextBlock))
            cellStyle.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            ' The tooltip repeats the bound value, so text cut off by the ellipsis can still be
            ' read in full.
            cellStyle.Setters.Add(New Setter(ToolTipProperty, New Binding(spec.Item2)))
            cellStyle.Setters.Add(New Setter(VerticalAlignmentProperty, VerticalAlignment.Center))
            column.ElementStyle = cellStyle
            _grid.Columns.Add(column)
        Next
        ' The grid is added last so it fills the centre between the docked header and footer.
        root.Children.Add(_grid)

        Content = root
        SetPrimaryAction(_accept)

        AddHandler Closed, Sub()
                               _closed = True
                               _cancellation?.Cancel()
                           End Sub
        ' The first read starts only after the window has loaded. ReadCatalog catches its own
        ' exceptions, so this Async Sub does not let them escape.
        AddHandler Loaded, Async Sub() Await ReadCatalog(_directory)
    End Sub

    Private Sub FilterRows()
        ' Builds a fresh list on every call. An empty search matches every name, because IndexOf
        ' of an empty string returns 0. With pending-only ticked and the search text "ab", an
        ' importable row named "Slab" stays, while any row that cannot be imported is dropped
        ' whatever its name.
        _grid.ItemsSource = _entries.Where(Function(row) (Not _onlyPending.IsChecked.GetValueOrDefault() OrElse row.CanImport) AndAlso row.Name.IndexOf(_search.Text.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
    End Sub

    Private Sub SetBusy(busy As Boolean)
        _browse.IsEnabled = Not busy
        _reload.IsEnabled = Not busy
        ' Selecting and accepting are only possible when no read is running and at least one entry
        ' can be imported.
        _selectPending.IsEnabled = Not busy AndAlso _entries.Any(Function(row) row.CanImport)
        _accept.IsEnabled = Not busy AndAlso _entries.Any(Function(row) row.CanImport)
    End Sub

    Private Sub SelectPendingClick()
        For Each row In _entries
            ' Runs over every entry, including rows hidden by the filter, and clears ticks on rows
            ' that cannot be imported.
            row.Include = row.CanImport
        Next
        _grid.Items.Refresh()
    End Sub

    Private Sub FinishClick()
        ' Cell and then row are committed so that a checkbox edit still open in the grid reaches
        ' Include before the query below reads it.
        _grid.CommitEdit(DataGridEditingUnit.Cell, True)
        _grid.CommitEdit(DataGridEditingUnit.Row, True)
        ' CanImport is checked again as well as Include, so only importable entries are returned.
        SelectedDeposits = (From row In _entries
                            Where row.Include AndAlso row.CanImport).Select(Function(row) row.Source).ToList()

        ' An empty selection keeps the dialog open with a prompt; setting DialogResult closes the
        ' modal window.
        If SelectedDeposits.Count = 0 Then
            _status.Text = DepositsDialog.T("ProChoose")
        Else
            DialogResult = True
        End If
    End Sub

    Private Async Function ReadCatalog(directory As String) As Task
        ' A read already running wins; this call is dropped rather than queued.
        If _cancellation IsNot Nothing Then Return

        _directory = directory
        _path.Text = directory
        ' Old results are cleared before loading so the grid shows nothing while the read runs.
        Review = Nothing
        _entries.Clear()
        FilterRows()

        Dim cancellation = New CancellationTokenSource
        _cancellation = cancellation
        SetBusy(True)

        _status.Text = DepositsDialog.T("LoadingPro")
        ' Cancellation, which happens when the window closes, is swallowed without a message.
        Try
            ' The catalog is read on the thread pool. The same token goes to Task.Run and to Read,
            ' so closing the window can stop the read before it starts or while it runs.
            Dim result = Await Task.Run(Function() RecMinProCatalog.Read(directory, _catalog, cancellation.Token), cancellation.Token)
            ' If the window closed while the read ran, the result is dropped, but the Finally
            ' block still releases the token.
            If _closed Then Return

            Review = result
            _entries = result.Entries.Select(Function(item) New Entry With {.Source = item}).ToList()
            FilterRows()
            ' Four counts fill the ProCount message: all entries, importable ones, pending ones,
            ' and those that are neither importable nor pending. For example, 10 entries with 6
            ' importable and 4 pending are shown with those numbers, and the last count covers the
            ' rest.
            _status.Text = DepositsDialog.T("ProCount", _entries.Count,
                                              _entries.Where(Function(row) row.CanImport).Count(),
                                              _entries.Where(Function(row) row.Source.State = ProDepositState.Pending).Count(),
                                              _entries.Where(Function(row) Not row.CanImport AndAlso row.Source.State <> ProDepositState.Pending).Count())
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' An ArgumentException whose message is one of the three known keys is shown as that
            ' localized message; any other failure is reported as a missing catalog.
            If Not _closed Then _status.Text = DepositsDialog.T(If(TypeOf ex Is ArgumentException AndAlso
                                                                   {"MissingProCatalog", "ProSourceChanged", "ProInvalidSource"}.Contains(ex.Message),
                                                                   ex.Message, "MissingProCatalog"))
        Finally
            ' Clearing the busy flag here runs on success, failure and cancellation alike, so
            ' later reads are accepted again.
            _cancellation = Nothing
            cancellation.Dispose()
            If Not _closed Then SetBusy(False)
        End Try
    End Function

    Private Async Sub BrowseClick()
        If _cancellation IsNot Nothing Then Return

        Dim dialog = New OpenFileDialog With {.Filter = DepositsDialog.T("ProCatalogFilter"),
                                             .CheckFileExists = True}
        ' The picker starts in the current directory only if that directory still exists.
        If IO.Directory.Exists(_directory) Then dialog.InitialDirectory = _directory
        If dialog.ShowDialog(Me) Then
            ' The user picks the catalog file, but the read works on the folder that holds it.
            Await ReadCatalog(IO.Path.GetDirectoryName(dialog.FileName))
        End If
    End Sub

    Private Async Sub ReloadClick()
        ' Rereads the last requested directory; the call does nothing while a read is already
        ' running.
        Await ReadCatalog(_directory)
    End Sub

End Class
