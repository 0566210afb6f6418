Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory

''' <summary>
''' The deposit catalogue of the user storage: lists its deposits, adds those of a RecMin Free index
''' (FreeDepositsDialog, each database copied into the chosen folder) or of another catalogue
''' (ProDepositsDialog), and opens the drill-hole catalogues and sample control of the selected deposit,
''' whose saves are raised as CatalogSaved and SampleControlSaved.
''' </summary>
Public Class DepositsDialog
    Inherits ParameterWindow

    Public Event CatalogSaved(source As SondeoDataSourceContext, snapshot As SondeoCatalogSnapshot)
    Public Event SampleControlSaved(source As SondeoDataSourceContext, snapshot As SondeoSampleControlSnapshot)

    ''' <summary>
    ''' Set once in the constructor and used by every Reload, so all catalogues this window builds
    ''' read the same storage.
    ''' </summary>
    Private ReadOnly _storage As RecMinUserStorage
    ''' <summary>
    ''' Replaced on each Reload, so the sub-dialogs and the add actions always work on the catalogue
    ''' most recently read from storage.
    ''' </summary>
    Private _catalog As DepositsCatalog
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .HeadersVisibility = DataGridHeadersVisibility.Column}
    Private ReadOnly _kind As New ComboBox With {.MinWidth = 150, .Margin = New Thickness(0, 0, 8, 0)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 0)}

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("Deposits", key, args)
    End Function

    ''' <summary>Opens the catalogue of storage (the default storage when Nothing) with the deposit named selected chosen.</summary>
    Public Sub New(storage As RecMinUserStorage, selected As String)
        _storage = If(storage, RecMinUserStorage.Default)
        Title = T("Title")
        Width = 900
        Height = 560
        MinWidth = 640
        MinHeight = 400
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' Each tuple pairs the localisation key of the header with the DepositInfo property it
        ' binds to. Star widths of 1 share the grid width equally among the four columns.
        For Each item In {("Name", "Nombre"), ("Type", "TipoBd"), ("Database", "BdGeodata"), ("File", "FileAccess")}
            _grid.Columns.Add(New DataGridTextColumn With {.Header = T(item.Item1), .Binding = New Data.Binding(item.Item2), .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})
        Next
        ' Every SondeoCatalogKind value is offered and the first is preselected, so EditCatalog
        ' has a kind to pass without the user choosing one.
        _kind.ItemsSource = [Enum].GetValues(GetType(SondeoCatalogKind))
        _kind.SelectedIndex = 0

        Dim actions As New WrapPanel With {.Margin = New Thickness(0, 10, 0, 0)}
        actions.Children.Add(ActionButton("SyncFree", AddressOf AddFreeAsync))
        actions.Children.Add(ActionButton("SyncPro", AddressOf AddPro))
        actions.Children.Add(_kind)
        actions.Children.Add(ActionButton("EditCatalog", AddressOf EditCatalog))
        actions.Children.Add(ActionButton("SampleControl", AddressOf EditSampleControl))
        ' IsCancel makes Escape press this button and close the window.
        Dim close = ActionButton("Close", Sub() Me.Close())
        close.IsCancel = True
        actions.Children.Add(close)

        Dim root As New DockPanel With {.Margin = New Thickness(18)}
        Dim footer As New StackPanel
        footer.Children.Add(actions)
        footer.Children.Add(_status)
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)
        root.Children.Add(_grid)
        Content = root
        ' Reload runs last so the grid columns exist first, and _catalog is set before any button
        ' can use it.
        Reload(selected)
    End Sub

    Private Function ActionButton(key As String, action As Action) As Button
        Dim button As New Button With {.Content = T(key), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(0, 0, 8, 6)}
        ' The handler drops the sender and event arguments and only calls the action, so plain
        ' parameterless methods can be wired.
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    ''' <summary>
    ''' The catalogue is re-read from storage and its deposits sorted by name without regard to
    ''' case. For example, "beta" and "Alfa" list as Alfa, beta. The named deposit is selected when
    ''' found; otherwise nothing is selected.
    ''' </summary>
    Private Sub Reload(selected As String)
        _catalog = New DepositsCatalog(_storage)
        Dim deposits = _catalog.Table.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) DepositsCatalog.Deposit(r)).
            OrderBy(Function(d) d.Nombre, StringComparer.CurrentCultureIgnoreCase).ToList()
        _grid.ItemsSource = deposits
        _grid.SelectedItem = deposits.FirstOrDefault(Function(d) String.Equals(d.Nombre, selected, StringComparison.CurrentCultureIgnoreCase))
    End Sub

    Private Function SelectedSource() As SondeoDataSourceContext
        Dim deposit = TryCast(_grid.SelectedItem, DepositInfo)
        ' With no selection the status line asks for a deposit and Nothing is returned, which
        ' makes both edit actions stop.
        If deposit Is Nothing Then _status.Text = T("SelectDeposit") : Return Nothing
        Return SondeoTableSetService.Context(deposit)
    End Function

    Private Async Sub AddFreeAsync()
        Dim dialog As New FreeDepositsDialog(_catalog) With {.Owner = Me}
        If dialog.ShowDialog() <> True Then Return
        Dim added As New List(Of String)
        ' The window stays disabled while the copies run, so no other action can change _catalog
        ' meanwhile. Finally re-enables it.
        IsEnabled = False
        Try
            ' Each entry is handled on its own. A failure only sets the status line and the loop
            ' goes on, so a later failure message replaces an earlier one.
            For Each entry In dialog.SelectedDeposits
                ' The copy is adapted to the full Access layout (DepositDatabaseProvisioner.AdaptFreeCopy).
                Dim name = Path.GetFileNameWithoutExtension(entry.FilePath)
                ' The database keeps the source file's name with an .mdb extension. For example,
                ' entry file Norte.accdb gives BdGeodata Norte and FileAccess
                ' Destination\Norte.mdb.
                Dim deposit As New DepositInfo With {.Nombre = entry.Name, .ZonaUtm = dialog.UtmZone, .Hemi = dialog.Hemisphere,
                    .TipoBd = BlockDatabaseType.MDB, .Directorio = dialog.Destination, .BdGeodata = name,
                    .FileAccess = Path.Combine(dialog.Destination, name & ".mdb")}
                Try
                    Await DepositDatabaseProvisioner.EnsureAsync(deposit, _catalog.DirectoryPath, entry.FilePath, requireNew:=True)
                    ' The deposit is added and saved only after provisioning succeeds, and it is
                    ' saved at once, so deposits already added stay even if a later entry fails.
                    _catalog.Add(deposit)
                    _catalog.Save()
                    added.Add(deposit.Nombre)
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is System.Data.Common.DbException OrElse TypeOf ex Is PlatformNotSupportedException
                    _status.Text = T("AddFailed", entry.Name, T(ex.Message))
                End Try
            Next
        Finally
            IsEnabled = True
        End Try
        ' When anything was added, the count replaces any failure text and the first added deposit
        ' is selected. When nothing was added, the last failure message stays.
        If added.Count > 0 Then _status.Text = T("Added", added.Count) : Reload(added(0))
    End Sub

    Private Sub AddPro()
        Dim dialog As New ProDepositsDialog(_catalog) With {.Owner = Me}
        ' A confirmed dialog without a review also ends here, because Import needs it.
        If dialog.ShowDialog() <> True OrElse dialog.Review Is Nothing Then Return
        Try
            Dim added = _catalog.Import(dialog.Review, dialog.SelectedDeposits)
            _catalog.Save()
            _status.Text = T("Added", added.Count)
            ' Reload runs only when something was added. The count is shown even when it is zero.
            If added.Count > 0 Then Reload(added(0).Nombre)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidOperationException
            ' The name argument is empty because the failure belongs to the import as a whole, not
            ' to one deposit.
            _status.Text = T("AddFailed", "", T(ex.Message))
        End Try
    End Sub

    Private Sub EditCatalog()
        Dim source = SelectedSource()
        If source Is Nothing Then Return
        ' The source is captured once, so saves raised later refer to the deposit selected when
        ' the dialog opened. The sample-control callback reads the grid selection again.
        Dim dialog As New SondeoCatalogDialog(source, CType(_kind.SelectedItem, SondeoCatalogKind),
                                              Sub(snapshot) RaiseEvent CatalogSaved(source, snapshot),
                                              sampleControl:=AddressOf EditSampleControl) With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

    Private Sub EditSampleControl()
        Dim source = SelectedSource()
        If source Is Nothing Then Return
        ' The sample control opens with an empty field array, and each save is passed on as
        ' SampleControlSaved.
        Dim dialog As New SondeoSampleControlDialog(source, Array.Empty(Of SondeoSampleField)(),
                                                    Sub(snapshot) RaiseEvent SampleControlSaved(source, snapshot)) With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

End Class
