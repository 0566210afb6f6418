' Lets the user pick a deposit and load its line catalog in the background. The user then filters
' line names by scope, user, sector and search text, moves names between an available list and a
' selected list, and reads the chosen lines. Choosing a deposit, or the Loaded event when a
' default deposit was resolved, runs LoadCatalogAsync, which fills the user and sector combos.
' Each filter change then rebuilds the available list through RefreshNames and Filtered. OpenAsync
' reads the matching headers, sets Result and closes with DialogResult True. The _cancellation
' field marks a running load or read for both operations and for the closing handler.
Imports System
Imports System.Linq
Imports System.Collections.Generic
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports RMFreeCore.Models

Public Class LineDatabaseDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Entry in the sector combo. An entry with a Nothing Id is the all-sectors choice, which
    ''' accepts every header, including headers that have no sector.
    ''' </summary>
    Private Class SectorChoice
        Public Property Id As Integer?
        Public Property Name As String
    End Class

#Region "Miembros"

    Private ReadOnly _body As New Grid()
    Private ReadOnly _deposit As New ComboBox() With {.DisplayMemberPath = "Nombre", .MinWidth = 240}
    Private ReadOnly _scope As New ComboBox()
    Private ReadOnly _user As New ComboBox()
    Private ReadOnly _sector As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _search As New TextBox()
    Private ReadOnly _available As New ListBox() With {.SelectionMode = SelectionMode.Extended}
    Private ReadOnly _selected As New ListBox() With {.SelectionMode = SelectionMode.Extended}
    Private ReadOnly _surface As New CheckBox()
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _open As New Button() With {.MinWidth = 90, .Padding = New Thickness(10, 5, 10, 5), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button() With {.MinWidth = 90, .Padding = New Thickness(10, 5, 10, 5), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Stays Nothing until a load succeeds. While it is Nothing, Filtered yields nothing and
    ''' RefreshNames leaves the status text alone.
    ''' </summary>
    Private _catalog As DatabaseLineCatalog
    ''' <summary>
    ''' While True, RefreshNames returns at once. This keeps the SelectionChanged events raised by
    ''' refilling the combos from clearing the selected list over and over.
    ''' </summary>
    Private _loading As Boolean = True
    ''' <summary>
    ''' Set when a close is vetoed during a background operation. The operation's Finally block then
    ''' calls Close again once _cancellation is cleared.
    ''' </summary>
    Private _closeRequested As Boolean
    ''' <summary>
    ''' Non-Nothing only while a load or read runs. It blocks re-entry into both operations, keeps
    ''' Open disabled and turns a close into a cancellation.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Move buttons keyed by the same action strings that MoveNames accepts.
    ''' </summary>
    Private ReadOnly _moveButtons As New Dictionary(Of String, Button)()
    ''' <summary>
    ''' Set only by OpenAsync, and only when the read returns at least one row. It stays Nothing
    ''' when the dialog is closed or cancelled.
    ''' </summary>
    Public Property Result() As IReadOnlyList(Of DatabaseLineData)
    Public ReadOnly Property SelectedDeposit() As DepositInfo
        Get
            Return TryCast(_deposit.SelectedItem, DepositInfo)
        End Get
    End Property

    Public ReadOnly Property AsSurfaces() As Boolean
        Get
            Return CBool(_surface.IsChecked)
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Looks up keys in the "LineDatabase" localization section. Format arguments such as the two
    ''' counts for "Counts" or the message for "Failed" are passed through.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("LineDatabase", key, args)
    End Function

    Private Shared Function Field(caption As String, control As FrameworkElement) As StackPanel
        Dim panel As New StackPanel() With {.Margin = New Thickness(0, 4, 8, 4)}
        panel.Children.Add(New TextBlock() With {.Text = T(caption), .Margin = New Thickness(0, 0, 0, 4)})
        panel.Children.Add(control)
        Return panel
    End Function

    ''' <summary>
    ''' Builds the layout first. It then fills the scope combo with three entries whose indices
    ''' UserName relies on. When no deposits are passed, it reads them from the app data XML
    ''' instead. Handlers are attached only after the initial selections, so resolving the default
    ''' deposit starts no load here; OnLoadedDialogAsync starts it instead.
    ''' </summary>
    Public Sub New(Optional deposits As IEnumerable(Of DepositInfo) = Nothing,
                   Optional defaultDeposit As RecMinDepositReference = Nothing)
        BuildModernWorkspace()
        For Each item In {"General", "Mine", "Other"}
            _scope.Items.Add(T(item))
        Next

        _scope.SelectedIndex = 0
        _deposit.ItemsSource = If(deposits, DepositsXmlReader.LoadDeposits(RecMinPaths.AppDataPath)).ToArray()
        ' No deposit is chosen unless defaultDeposit resolves to one of the items.
        _deposit.SelectedIndex = -1
        _status.Text = T(If(_deposit.Items.Count = 0, "NoDeposits", "ChooseDeposit"))
        If defaultDeposit IsNot Nothing Then
            _deposit.SelectedItem = defaultDeposit.Resolve(_deposit.Items.Cast(Of DepositInfo)())
        End If

        AddHandler _deposit.SelectionChanged, AddressOf OnProjectChanged
        AddHandler _scope.SelectionChanged, AddressOf OnScopeChanged
        AddHandler _user.SelectionChanged, AddressOf OnFilterChanged
        AddHandler _sector.SelectionChanged, AddressOf OnFilterChanged
        AddHandler _search.TextChanged, AddressOf OnSearchChanged
        AddHandler _available.MouseDoubleClick, AddressOf OnAvailableDoubleClick
        AddHandler _selected.MouseDoubleClick, AddressOf OnSelectedDoubleClick
        AddHandler _open.Click, AddressOf OnOpenClick
        AddHandler _close.Click, AddressOf OnCloseClick
        AddHandler Closing, AddressOf OnClosingDuringLoad
        ' _loading is cleared before the first refresh so that the user combo and the Open button
        ' get their initial state. With no catalog yet, the list is empty and the deposit prompt
        ' stays in the status bar.
        _loading = False
        RefreshNames(False)
        AddHandler Loaded, AddressOf OnLoadedDialogAsync
    End Sub

#End Region

#Region "Privados"


    ''' <summary>
    ''' Maps scope index 0 to the fixed owner "GENE", index 1 to the logged-in user and index 2 to
    ''' the user combo choice. The last is Nothing when the combo has no selection.
    ''' </summary>
    Private Function UserName() As String
        Select Case _scope.SelectedIndex
            Case 0 : Return "GENE"
            Case 1 : Return AppContextGlobal.Usuario
            Case Else : Return TryCast(_user.SelectedItem, String)
        End Select
    End Function

    ''' <summary>
    ''' Keeps headers whose owner matches case-insensitively. A sector with an Id requires the
    ''' header's sector to equal it, so headers without a sector drop out. Several headers may share
    ''' a name, which is why OpenAsync can read more headers than names.
    ''' </summary>
    Private Function Filtered() As IEnumerable(Of DatabaseLineHeader)
        If _catalog Is Nothing Then Return Enumerable.Empty(Of DatabaseLineHeader)()
        Dim user = UserName()
        Dim sector = TryCast(_sector.SelectedItem, SectorChoice)
        Return _catalog.Lines.Where(Function(h) String.Equals(h.User, user, StringComparison.OrdinalIgnoreCase) AndAlso
                                                  (sector Is Nothing OrElse New Func(Of SectorChoice, Boolean)(Function(s)
                                                                               If s.Id Is Nothing Then Return True
                                                                               Return h.Sector IsNot Nothing AndAlso h.Sector.Value = s.Id
                                                                           End Function).Invoke(sector)))
    End Function

    ''' <summary>
    ''' Takes the distinct names from the filtered headers, sorts them by culture ignoring case, and
    ''' keeps those that contain the trimmed search text and are not already selected. For example,
    ''' " ab " becomes "ab" and matches "LAB-1". Empty search text keeps every name, because IndexOf
    ''' of an empty string returns 0. Filter changes pass clear True, because selected names may not
    ''' exist under the new filter; search changes keep the selection.
    ''' </summary>
    Private Sub RefreshNames(clear As Boolean)
        If _loading Then Return
        ' The user combo only matters for the third scope.
        _user.IsEnabled = _scope.SelectedIndex = 2
        If clear Then _selected.Items.Clear()
        Dim names = Filtered().Select(Function(h) h.Name).Distinct(StringComparer.Ordinal) _
            .OrderBy(Function(n) n, StringComparer.CurrentCultureIgnoreCase) _
            .Where(Function(n) n.IndexOf(_search.Text.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0 AndAlso Not _selected.Items.Contains(n)).ToArray()
        _available.ItemsSource = names
        _open.IsEnabled = _selected.Items.Count > 0 AndAlso _cancellation Is Nothing
        If _catalog IsNot Nothing Then _status.Text = T("Counts", names.Length, _selected.Items.Count)
    End Sub

    ''' <summary>
    ''' Copies each source with ToArray before looping, because adding or removing items changes the
    ''' collections being enumerated. AddAll takes only what the available list shows, which is
    ''' already narrowed by the search text. The final refresh hides moved names from the available
    ''' list and updates the counts.
    ''' </summary>
    Private Sub MoveNames(action As String)
        Select Case action
            Case "Add", "AddAll"
                For Each name As String In If(action = "AddAll", _available.Items.Cast(Of String)(), _available.SelectedItems.Cast(Of String)()).ToArray()
                    If Not _selected.Items.Contains(name) Then _selected.Items.Add(name)
                Next
            Case "Remove"
                For Each name As String In _selected.SelectedItems.Cast(Of String)().ToArray() : _selected.Items.Remove(name) : Next
            Case "RemoveAll" : _selected.Items.Clear()
        End Select
        RefreshNames(False)
    End Sub

    ''' <summary>
    ''' Disables the filters and lists but not the Close button, which is relabelled Cancel. Its
    ''' click calls Close, which the closing handler turns into a cancellation.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _body.IsEnabled = Not busy
        _surface.IsEnabled = Not busy
        _open.IsEnabled = Not busy AndAlso _selected.Items.Count > 0
        _close.Content = T(If(busy, "Cancel", "Close"))
    End Sub

#End Region

#Region "Interfaz principal"

    ''' <summary>
    ''' Sizes are clamped to the work area less 36. On a 1366x728 work area the window is 1220 wide
    ''' and 692 high, with a minimum height of 680. The body has a 28% filter card and a selection
    ''' grid: available list, move buttons, selected list.
    ''' </summary>
    Private Sub BuildModernWorkspace()
        UseRecMinDialogStyle()
        FontSize = 13
        Title = T("Title")
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Width = Math.Min(1220R, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(820R, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(1000R, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(680R, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        ResizeMode = ResizeMode.CanResize

        _body.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.28, GridUnitType.Star)})
        _body.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.72, GridUnitType.Star)})

        Dim filters As New StackPanel()
        _deposit.MinWidth = 0
        For Each item In {("Deposit", DirectCast(_deposit, UIElement)), ("Scope", _scope), ("User", _user), ("Sector", _sector), ("Search", _search)}
            filters.Children.Add(WorkspaceField("LineDatabase", item.Item1, item.Item2))
        Next
        Dim surfaceText = New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
        ParameterWindow.Localize(surfaceText, TextBlock.TextProperty, "LineDatabase", "AsSurface")
        _surface.Content = surfaceText
        _surface.Margin = New Thickness(0, 4, 0, 12)
        filters.Children.Add(_surface)
        filters.Children.Add(WorkspaceCaption("LineSelectionHint", False, "GeometryOpeningWorkspace"))
        Dim filterCard = WorkspaceCard("SourceFilters", ParameterWindow.WorkspaceScroll(filters), "GeometryOpeningWorkspace")
        filterCard.Margin = New Thickness(0, 0, 14, 0)
        _body.Children.Add(filterCard)

        Dim selection As New Grid()
        selection.ColumnDefinitions.Add(New ColumnDefinition())
        selection.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        selection.ColumnDefinitions.Add(New ColumnDefinition())
        For Each list In {_available, _selected}
            list.SetValue(ScrollViewer.HorizontalScrollBarVisibilityProperty, ScrollBarVisibility.Auto)
            list.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Auto)
        Next
        selection.Children.Add(WorkspaceCard("Available", _available, "LineDatabase"))
        Dim selectedCard = WorkspaceCard("Selected", _selected, "LineDatabase")
        Grid.SetColumn(selectedCard, 2)
        selection.Children.Add(selectedCard)

        Dim actions As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 8, 0)}
        For Each key In {"Add", "AddAll", "Remove", "RemoveAll"}
            Dim item = key
            Dim moveButton = New Button() With {.Margin = New Thickness(0, 4, 0, 4), .Padding = New Thickness(10, 8, 10, 8)}
            Localize(moveButton, ContentControl.ContentProperty, "LineDatabase", item)
            ' The key is copied into a local so each handler captures its own action name.
            AddHandler moveButton.Click, Sub() MoveNames(item)
            actions.Children.Add(moveButton) : _moveButtons.Add(item, moveButton)
        Next
        Grid.SetColumn(actions, 1)
        selection.Children.Add(actions)
        Grid.SetColumn(selection, 1)
        _body.Children.Add(selection)

        Dim bottom As New DockPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
        Dim commands As New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right}
        _open.Content = T("Open") : _close.Content = T("Close") : _open.IsEnabled = False
        For Each commandButton In {_close, _open}
            commandButton.MinWidth = 110 : commandButton.Padding = New Thickness(16, 8, 16, 8) : commandButton.Margin = New Thickness(8, 0, 0, 0)
            commands.Children.Add(commandButton)
        Next
        SetPrimaryAction(_open)
        DockPanel.SetDock(commands, Dock.Right)
        bottom.Children.Add(commands)
        _status.Margin = New Thickness(0, 0, 14, 0)
        Dim statusScroll = ParameterWindow.WorkspaceScroll(_status)
        statusScroll.MaxHeight = 70
        bottom.Children.Add(statusScroll)
        Content = WorkspaceShell("LineIntro", _body, bottom, "GeometryOpeningWorkspace")
    End Sub

#End Region

#Region "Eventos manejados"

    Private Sub OnScopeChanged(sender As Object, e As SelectionChangedEventArgs)
        RefreshNames(True)
    End Sub
    Private Sub OnFilterChanged(sender As Object, e As SelectionChangedEventArgs)
        RefreshNames(True)
    End Sub
    Private Sub OnSearchChanged(sender As Object, e As TextChangedEventArgs)
        RefreshNames(False)
    End Sub
    Private Sub OnAvailableDoubleClick(sender As Object, e As MouseButtonEventArgs)
        MoveNames("Add")
    End Sub
    Private Sub OnSelectedDoubleClick(sender As Object, e As MouseButtonEventArgs)
        MoveNames("Remove")
    End Sub
    Private Sub OnCloseClick(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' While an operation runs, the close is vetoed and cancellation is requested. The operation's
    ''' Finally then calls Close after clearing _cancellation, so that second close goes through.
    ''' </summary>
    Private Sub OnClosingDuringLoad(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If _cancellation Is Nothing Then Return
        _closeRequested = True
        _cancellation.Cancel()
        e.Cancel = True
    End Sub

#End Region

    ''' <summary>
    ''' Resets the catalog, lists and combos, then runs the catalog query on a worker thread. Back
    ''' on the UI thread, it fills the users as non-empty names, distinct ignoring case and sorted,
    ''' preselecting the current user or else the first. It fills the sectors with the all-sectors
    ''' entry first.
    ''' </summary>
    Private Async Function LoadCatalogAsync() As Task
        If _cancellation IsNot Nothing Then Return
        Dim deposit = TryCast(_deposit.SelectedItem, DepositInfo)
        If deposit Is Nothing Then Return
        ' Setting _loading stops the combo refills from triggering refreshes until the Finally
        ' block.
        _loading = True : _catalog = Nothing
        _selected.Items.Clear() : _available.ItemsSource = Nothing : _user.ItemsSource = Nothing : _sector.ItemsSource = Nothing
        Dim cts = New CancellationTokenSource() : _cancellation = cts : SetBusy(True)
        _status.Text = T("Loading")
        Try
            Dim catalog = Await Task.Run(Function() LineDatabaseService.Catalog(deposit, RecMinPaths.AppDataPath, cts.Token), cts.Token)
            ' Checking the token after the await discards a result that arrives after a
            ' cancellation was requested.
            cts.Token.ThrowIfCancellationRequested() : _catalog = catalog
            _user.ItemsSource = catalog.Lines.Select(Function(h) h.User).Where(Function(u) u.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(u) u).ToArray()
            _user.SelectedItem = AppContextGlobal.Usuario : If _user.SelectedIndex < 0 Then _user.SelectedIndex = 0
            Dim sectors As New List(Of SectorChoice)() From {New SectorChoice() With {.Name = T("AllSectors")}}
            sectors.AddRange(catalog.Sectors.Select(Function(s) New SectorChoice() With {.Id = s.Id, .Name = s.Name}))
            _sector.ItemsSource = sectors : _sector.SelectedIndex = 0
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            ' Runs on the UI thread whether the load succeeds, fails or is cancelled. RefreshNames
            ' skips the status text while _catalog is Nothing, so an error or cancellation message
            ' stays visible.
            _loading = False : _cancellation = Nothing : cts.Dispose() : SetBusy(False) : RefreshNames(False)
            If _closeRequested Then Close()
        End Try
    End Function

    ''' <summary>
    ''' Re-derives the headers from the current filters, so each selected name opens every header
    ''' with that name under the current scope, user and sector. It returns early when nothing
    ''' matches.
    ''' </summary>
    Private Async Function OpenAsync() As Task
        If _cancellation IsNot Nothing OrElse _catalog Is Nothing Then Return
        Dim names = _selected.Items.Cast(Of String)().ToHashSet(StringComparer.Ordinal)
        Dim headers = Filtered().Where(Function(h) names.Contains(h.Name)).ToArray()
        Dim deposit = DirectCast(_deposit.SelectedItem, DepositInfo)
        If headers.Length = 0 Then Return
        Dim cts = New CancellationTokenSource() : _cancellation = cts
        SetBusy(True) : _status.Text = T("Reading")
        Try
            Dim rows = Await Task.Run(Function() LineDatabaseService.Read(deposit, RecMinPaths.AppDataPath, headers, cts.Token), cts.Token)
            cts.Token.ThrowIfCancellationRequested()
            ' Returning here still runs Finally. Result stays Nothing, so the dialog stays open
            ' showing the no-segments message.
            If rows.Count = 0 Then _status.Text = T("NoSegments") : Return
            Me.Result = rows
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            _cancellation = Nothing : cts.Dispose() : SetBusy(False)
            If _closeRequested Then Close()
        End Try
        ' DialogResult is set after Finally, when _cancellation is Nothing, so the closing handler
        ' lets it through. It is skipped when a close was already requested, because Finally has
        ' already closed the window.
        If Me.Result IsNot Nothing AndAlso Not _closeRequested Then DialogResult = True
    End Function

    Private Async Sub OnProjectChanged(sender As Object, e As SelectionChangedEventArgs)
        Await LoadCatalogAsync()
    End Sub

    Private Async Sub OnLoadedDialogAsync(sender As Object, e As RoutedEventArgs)
        ' Starts the load for a default deposit chosen in the constructor before the
        ' SelectionChanged handler was attached.
        If _deposit.SelectedIndex >= 0 AndAlso _catalog Is Nothing Then Await LoadCatalogAsync()
    End Sub

    Private Async Sub OnOpenClick(sender As Object, e As RoutedEventArgs)
        Await OpenAsync()
    End Sub

End Class
