' Shows a modal window that reads an index of free deposit records on a background task and lists
' each record as a grid row. A row can be imported only if its file exists and the catalog does
' not already know it. The user ticks rows and picks a copy destination folder, a UTM zone and a
' hemisphere. When the window loads it reads the default index; a button picks another index file,
' but only while no read is running. Accept checks the inputs, gathers the ticked importable rows
' into SelectedDeposits and sets DialogResult. Closing the window cancels any pending read so that
' late results leave the controls alone.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.IO.Xml

Public Class FreeDepositsDialog

    Inherits ParameterWindow

    Private ReadOnly _catalog As DepositsCatalog

    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False, .EnableRowVirtualization = True, .RowHeight = 38.0, .SelectionMode = DataGridSelectionMode.Extended, .HeadersVisibility = DataGridHeadersVisibility.Column}

    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap}

    Private ReadOnly _path As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Opacity = 0.7}

    Private ReadOnly _destination As New TextBox

    Private ReadOnly _utm As New ComboBox

    Private ReadOnly _hemi As New ComboBox

    Private ReadOnly _accept As New Button

    ''' <summary>
    ''' Holds a value only while ReadIndex is running; BrowseIndexAsync uses it as a busy flag so
    ''' two reads never overlap.
    ''' </summary>
    Private _cancellation As CancellationTokenSource

    ''' <summary>
    ''' Set by the Closed handler; ReadIndex checks it after its await so that a read finishing late
    ''' does not update the controls of a closed window.
    ''' </summary>
    Private _closed As Boolean

    ''' <summary>
    ''' Bound to the grid and replaced with a new list on each read, never cleared in place.
    ''' </summary>
    Private _entries As New List(Of Entry)

    Private _SelectedDeposits As New List(Of FreeDepositEntry)

    Public Property SelectedDeposits As List(Of FreeDepositEntry)
        Get
            Return _SelectedDeposits
        End Get
        Set(value As List(Of FreeDepositEntry))
            _SelectedDeposits = value
        End Set
    End Property

    Public ReadOnly Property Destination As String
        Get
            Return _destination.Text
        End Get
    End Property

    Public ReadOnly Property UtmZone As Integer
        Get
            ' ExecuteAccept will not close while no zone is selected, so after a successful accept
            ' this is a zone from 1 to 60.
            Return CInt(_utm.SelectedItem)
        End Get
    End Property

    Public ReadOnly Property Hemisphere As String
        Get
            ' Index 1 is the "South" item; any other index, including -1 for no selection, gives
            ' "N".
            Return If(_hemi.SelectedIndex = 1,
                      "S",
                      "N")
        End Get
    End Property

    Public Sub New(catalog As DepositsCatalog)
        _catalog = catalog
        Title = DepositsDialog.T("SyncFree")
        Width = 1000.0
        Height = 680.0
        MinWidth = 820.0
        MinHeight = 560.0
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Dim root As New DockPanel With {.Margin = New Thickness(22.0)}
        Dim header As New StackPanel
        header.Children.Add(New TextBlock With {.Text = Title, .FontSize = 25.0, .FontWeight = FontWeights.SemiBold})
        header.Children.Add(New TextBlock With {.Text = DepositsDialog.T("FreeHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0.0, 8.0, 0.0, 10.0)})
        header.Children.Add(_path)
        Dim find As New Button With {.Content = DepositsDialog.T("FindFreeIndex"), .HorizontalAlignment = HorizontalAlignment.Left, .Padding = New Thickness(12.0, 6.0, 12.0, 6.0), .Margin = New Thickness(0.0, 8.0, 0.0, 12.0)}
        AddHandler find.Click, AddressOf BrowseIndexAsync
        header.Children.Add(find)
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)
        Dim footer As New StackPanel With {.Margin = New Thickness(0.0, 16.0, 0.0, 0.0)}
        footer.Children.Add(New TextBlock With {.Text = DepositsDialog.T("CopyDestination"), .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0.0, 0.0, 0.0, 5.0)})
        Dim pathPanel As New DockPanel
        Dim browse As New Button With {.Content = DepositsDialog.T("BrowseFolder"), .Padding = New Thickness(10.0, 5.0, 10.0, 5.0), .Margin = New Thickness(10.0, 0.0, 0.0, 0.0)}
        DockPanel.SetDock(browse, Dock.Right)
        pathPanel.Children.Add(browse)
        ' Default copy target under the catalog's storage root; the user can edit it or browse for
        ' another folder.
        _destination.Text = Path.Combine(catalog.Storage.Root, "Yacimientos", "RecMinFree")
        _destination.Padding = New Thickness(8.0, 5.0, 8.0, 5.0)
        pathPanel.Children.Add(_destination)
        AddHandler browse.Click, AddressOf BrowseDestination
        footer.Children.Add(pathPanel)
        Dim coordinates As New WrapPanel With {.Margin = New Thickness(0.0, 12.0, 0.0, 12.0)}
        coordinates.Children.Add(New TextBlock With {.Text = DepositsDialog.T("UtmZone"), .VerticalAlignment = VerticalAlignment.Center})
        ' Zones 1 to 60 with no initial selection, so the user must pick one before Accept
        ' succeeds.
        _utm.ItemsSource = Enumerable.Range(1, 60).ToArray()
        _utm.Width = 85.0
        _utm.Margin = New Thickness(10.0, 0.0, 20.0, 0.0)
        coordinates.Children.Add(_utm)
        coordinates.Children.Add(New TextBlock With {.Text = DepositsDialog.T("Hemisphere"), .VerticalAlignment = VerticalAlignment.Center})
        _hemi.ItemsSource = {DepositsDialog.T("North"), DepositsDialog.T("South")}
        _hemi.SelectedIndex = 0
        _hemi.Width = 170.0
        _hemi.Margin = New Thickness(10.0, 0.0, 0.0, 0.0)
        coordinates.Children.Add(_hemi)
        footer.Children.Add(coordinates)
        footer.Children.Add(_status)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0.0, 10.0, 0.0, 0.0)}
        Dim cancel As New Button With {.Content = DepositsDialog.T("Cancel"), .IsCancel = True, .Padding = New Thickness(18.0, 8.0, 18.0, 8.0)}
        AddHandler cancel.Click, AddressOf ExecuteCancel
        _accept.Content = DepositsDialog.T("AddSelected")
        _accept.Padding = New Thickness(18.0, 8.0, 18.0, 8.0)
        _accept.Margin = New Thickness(10.0, 0.0, 0.0, 0.0)
        AddHandler _accept.Click, AddressOf ExecuteAccept
        buttons.Children.Add(cancel)
        buttons.Children.Add(_accept)
        footer.Children.Add(buttons)
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)
        ' Binds each check cell's IsEnabled to CanImport, so rows that are missing or already
        ' linked cannot be ticked.
        Dim noImport As New Style(GetType(DataGridCell))
        noImport.Setters.Add(New Setter(IsEnabledProperty, New Binding("CanImport")))
        _grid.Columns.Add(New DataGridCheckBoxColumn With {.Header = DepositsDialog.T("Select"), .Binding = New Binding("Include") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}, .CellStyle = noImport, .Width = 65.0})
        ' Each tuple is (binding path, header translation key, minimum width); for example, the
        ' "File" column binds Entry.File under the "SourceFile" header.
        For Each item In {("Name", "Name", 180),
                          ("File", "SourceFile", 330),
                          ("State", "State", 170)}
            _grid.Columns.Add(New DataGridTextColumn With {.Header = DepositsDialog.T(item.Item2), .Binding = New Binding(item.Item1), .IsReadOnly = True, .MinWidth = item.Item3, .Width = New DataGridLength(1.0, DataGridLengthUnitType.Star)})
        Next
        For Each c In _grid.Columns.OfType(Of DataGridTextColumn)()
            Dim textStyle As New Style(GetType(TextBlock))
            textStyle.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
            textStyle.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(6.0, 0.0, 6.0, 0.0)))
            textStyle.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            c.ElementStyle = textStyle
        Next
        Dim file As New Style(GetType(DataGridCell))
        file.Setters.Add(New Setter(ToolTipProperty, New Binding("File")))
        ' Index 2 is the File column, because the check column sits at index 0. The tooltip shows
        ' the full path when the ellipsis trims the cell text.
        _grid.Columns(2).CellStyle = file
        root.Children.Add(_grid)
        Content = root
        AddHandler Closed, AddressOf CancelPendingWork
        ' Reads the default index as soon as the window is shown.
        AddHandler Loaded, Async Sub() Await ReadIndex(DepositDatabaseProvisioner.DefaultFreeIndex(catalog.Storage))
    End Sub

    Private Sub BrowseDestination()
        Using dialog As New Forms.FolderBrowserDialog With {.ShowNewFolderButton = True}
            ' Starts the folder picker at the current destination only if that folder exists.
            If Directory.Exists(_destination.Text) Then dialog.SelectedPath = _destination.Text
            If dialog.ShowDialog() = Forms.DialogResult.OK Then _destination.Text = dialog.SelectedPath
        End Using
    End Sub

    Private Sub ExecuteCancel()
        Close()
    End Sub

    Private Sub ExecuteAccept()
        ' Commits the pending cell edit and then the row edit, so a checkbox toggled just before
        ' clicking Accept reaches Include.
        _grid.CommitEdit(DataGridEditingUnit.Cell, True)
        _grid.CommitEdit(DataGridEditingUnit.Row, True)
        If _utm.SelectedItem Is Nothing Then
            _status.Text = DepositsDialog.T("InvalidUtm")
        ElseIf Not IsPathFullyQualified(_destination.Text) Then
            _status.Text = DepositsDialog.T("InvalidDirectory")
        Else
            ' Filters on CanImport as well as Include, so a row ticked earlier whose entry cannot
            ' be imported is never returned.
            SelectedDeposits = _entries _
                               .Where(Function(entry) entry.Include AndAlso entry.CanImport) _
                               .Select(Function(entry) entry.Source).ToList()
            If SelectedDeposits.Count = 0 Then
                _status.Text = DepositsDialog.T("SelectFree")
            Else
                ' Setting DialogResult closes a window shown with ShowDialog; every validation
                ' failure above leaves it open.
                DialogResult = True
            End If
        End If
    End Sub

    Private Sub CancelPendingWork()
        ' Raises the flag before cancelling, so the read's handlers see it whenever they run.
        _closed = True
        _cancellation?.Cancel()
    End Sub

    Private Function NewEntry(row As FreeDepositEntry) As Entry
        ' The state is chosen with "known" first: a known file gives AlreadyLinked even when it
        ' exists. A file that is unknown and exists gives Available, and one that is unknown and
        ' absent gives MissingFreeDatabase. Only the Available case can be imported.
        Dim exists = File.Exists(row.FilePath)
        Dim known = _catalog.IsKnownFreeSource(row.FilePath)
        Return New Entry With {.Source = row, .CanImport = exists AndAlso Not known, .State = DepositsDialog.T(If(known, "AlreadyLinked", If(exists, "Available", "MissingFreeDatabase")))}
    End Function

    ''' <summary>
    ''' One grid row per index record; Name and File pass through to the record. Only Include
    ''' changes after creation, and it raises no change notification.
    ''' </summary>
    Public Class Entry

        Public Property Include As Boolean

        Public Property Source As FreeDepositEntry

        Public Property CanImport As Boolean

        Public Property State As String

        Public ReadOnly Property Name As String
            Get
                Return Source.Name
            End Get
        End Property

        Public ReadOnly Property File As String
            Get
                Return Source.FilePath
            End Get
        End Property

    End Class

    Private Async Function ReadIndex(path As String) As Task

        ' Clears the grid and disables Accept before reading, so no stale rows from an earlier
        ' index stay selectable.
        _entries = New List(Of Entry)
        _grid.ItemsSource = Nothing
        Dim cancel As New CancellationTokenSource
        _cancellation = cancel
        _accept.IsEnabled = False
        _status.Text = DepositsDialog.T("LoadingFree")
        _path.Text = path
        Try
            ' Task.Run checks the token only before the delegate starts; ReadFreeIndex does not
            ' receive it, so a read that has already started runs to the end, which is why _closed
            ' is checked afterwards.
            Dim deposits = Await Task.Run(Function() DepositDatabaseProvisioner.ReadFreeIndex(path), cancel.Token)
            If _closed Then Exit Function
            _entries = deposits.Select(AddressOf NewEntry).ToList()
            _grid.ItemsSource = _entries
            _status.Text = DepositsDialog.T("FreeCount", _entries.Count)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Any other failure reads as a missing index, and _entries stays the empty list set
            ' above.
            If Not _closed Then _status.Text = DepositsDialog.T("MissingFreeIndex")
        Finally
            ' Clearing the source lets BrowseIndexAsync start another read.
            _cancellation = Nothing
            cancel.Dispose()
            ' Accept stays disabled unless at least one row is Available; for example, an index
            ' whose rows are all AlreadyLinked, or a failed read, leaves it off.
            If Not _closed Then _accept.IsEnabled = _entries.Any(Function(entry) entry.CanImport)
        End Try

    End Function

    Private Async Sub BrowseIndexAsync()
        ' Ignores the click while a read is still pending.
        If _cancellation IsNot Nothing Then Exit Sub
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = DepositsDialog.T("AccessFilter"), .CheckFileExists = True}
        ' ShowDialog returns a nullable Boolean, so cancelling or closing the file dialog gives
        ' False or Nothing and no read starts.
        If dialog.ShowDialog(Me) = True Then Await ReadIndex(dialog.FileName)
    End Sub

End Class
