' Builds a name-sorted index over sondeo objects and a modeless WPF window that filters it as the
' user types and reports the selected sondeo through a locate callback. The index is sorted once
' on a background task after the window loads; only then does typing trigger refreshes, each of
' which cancels the previous one, waits 180 ms and runs the match on the thread pool. Every
' selection change calls the locate callback at once; a double-click on a row, or Locate with a
' selection, also closes the window. The flags _ready and _closed keep results from being applied
' before sorting finishes or after closing. SondeoSetOwner exposes a raw window handle as a
' Windows Forms owner.
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports RMFreeCore.Localization
Imports Rect = System.Windows.Rect

''' <summary>
''' Índice de sondeos ordenados por nombre y optimizado para filtrado incremental.
''' </summary>
Public NotInheritable Class SondeoSearchIndex

    ''' <summary>
    ''' Holds one entry per source sondeo; Sort reorders it in place and Find scans it in its
    ''' current order.
    ''' </summary>
    Private ReadOnly _entries As Entry()
    Private ReadOnly _compare As CompareInfo

    ''' <summary>
    ''' Crea un índice compacto a partir de una colección de sondeos.
    ''' </summary>
    ''' <param name="holes">Sondeos origen. Solo se capturan propiedades ligeras para evitar representaciones pesadas.</param>
    ''' <param name="culture">Cultura activa para comparar y ordenar.</param>
    Public Sub New(holes As IEnumerable(Of GarmeRen.Sondeo), culture As CultureInfo)
        ' The source sequence is enumerated once here, so later changes to that collection are not
        ' seen by the index.
        _entries = (From hole As GarmeRen.Sondeo In holes Select New Entry(hole)).ToArray()
        _compare = culture.CompareInfo
    End Sub

    ''' <summary>
    ''' Ordena el índice por nombre, usando el identificador como desempate estable.
    ''' </summary>
    Public Sub Sort()
        Array.Sort(_entries, Collections.Generic.Comparer(Of Entry).Create(
            Function(a As Entry, b As Entry) As Integer
                ' Culture-aware and case-insensitive: "SD-2" and "sd-2" compare equal, so their
                ' ids decide the order.
                Dim result As Integer = _compare.Compare(a.Name, b.Name, CompareOptions.IgnoreCase)
                If result = 0 Then Return _compare.Compare(a.Id, b.Id, CompareOptions.IgnoreCase)
                Return result
            End Function))
    End Sub

    ''' <summary>
    ''' Retorna todos los sondeos o los que contienen la cadena introducida en nombre o identificador.
    ''' </summary>
    ''' <param name="query">Texto abierto de búsqueda.</param>
    ''' <param name="cancellation">Token para abortar una búsqueda superada por una más reciente.</param>
    Public Function Find(query As String, cancellation As CancellationToken) As Entry()
        ' A null or whitespace-only query becomes empty, and an empty query matches every entry.
        query = If(query, "").Trim()
        Dim result As New List(Of Entry)
        For Each item As Entry In _entries
            ' Checked per entry so a superseded search stops mid-scan; the
            ' OperationCanceledException is absorbed by RefreshResults.
            cancellation.ThrowIfCancellationRequested()
            ' IgnoreNonSpace also drops accents, so "perez" matches "Pérez"; a hit in either name
            ' or id keeps the entry.
            If query.Length = 0 OrElse
               _compare.IndexOf(item.Name, query, CompareOptions.IgnoreCase Or CompareOptions.IgnoreNonSpace) >= 0 OrElse
               _compare.IndexOf(item.Id, query, CompareOptions.IgnoreCase Or CompareOptions.IgnoreNonSpace) >= 0 Then
                result.Add(item)
            End If
        Next
        ' Matches keep index order, so once Sort has run the filtered list is sorted too.
        Return result.ToArray()
    End Function

    ''' <summary>Número total de sondeos indexados.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _entries.Length
        End Get
    End Property

    ''' <summary>
    ''' Elemento compacto del índice. La referencia original evita materializar una fila por sondeo al enlazar la lista.
    ''' </summary>
    Public NotInheritable Class Entry
        Public ReadOnly Property Hole As GarmeRen.Sondeo
        Public ReadOnly Property Name As String
        Public ReadOnly Property Id As String

        Public Sub New(value As GarmeRen.Sondeo)
            Hole = value
            ' Sondeos with a blank Nombre are shown and sorted by their Id.
            Name = If(String.IsNullOrWhiteSpace(value.Nombre), value.Id, value.Nombre)
            Id = value.Id
        End Sub
    End Class

End Class

''' <summary>
''' Ventana no modal de búsqueda de sondeos con índice precalculado, filtro incremental y virtualización.
''' </summary>
Public NotInheritable Class SondeoSearchWindow
    Inherits ParameterWindow

    Const LocalizationPrefix As String = "SondeoSearch"
    ''' <summary>
    ''' Looks up a key under the "SondeoSearch" prefix, passing any format arguments through.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T(LocalizationPrefix, key, args)
    End Function

    Private ReadOnly _index As SondeoSearchIndex
    Private ReadOnly _locate As Action(Of GarmeRen.Sondeo)
    Private ReadOnly _query As New TextBox With {
        .Margin = New Thickness(0, 6, 0, 10)}
    ''' <summary>
    ''' Read-only grid with single full-row selection; row and column virtualization create
    ''' containers only for visible cells, which keeps large indexes responsive.
    ''' </summary>
    Private ReadOnly _list As New DataGrid With {
        .AutoGenerateColumns = False,
        .IsReadOnly = True,
        .CanUserAddRows = False,
        .CanUserDeleteRows = False,
        .CanUserSortColumns = False,
        .SelectionMode = DataGridSelectionMode.Single,
        .SelectionUnit = DataGridSelectionUnit.FullRow,
        .EnableRowVirtualization = True,
        .EnableColumnVirtualization = True,
        .HeadersVisibility = DataGridHeadersVisibility.Column}
    Private ReadOnly _count As New TextBlock With {.Margin = New Thickness(0, 8, 0, 8)}
    ''' <summary>
    ''' Source of the most recent refresh; each refresh replaces it and clears it on exit only if no
    ''' newer refresh took its place.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set by the Closed handler so pending async work does not touch the window afterwards.
    ''' </summary>
    Private _closed As Boolean
    ''' <summary>
    ''' Becomes True only after the background sort completes; text changes before that are ignored.
    ''' </summary>
    Private _ready As Boolean
    Private ReadOnly _accept As New Button()
    Private ReadOnly _closeButton As New Button()

    ''' <summary>
    ''' Crea la ventana. El índice se construye una sola vez con los sondeos ya materializados por el llamador.
    ''' </summary>
    ''' <param name="holes">Sondeos sobre los que se realiza la búsqueda.</param>
    ''' <param name="locate">Acción asociada a localizar el sondeo seleccionado.</param>
    Public Sub New(holes As IEnumerable(Of GarmeRen.Sondeo), locate As Action(Of GarmeRen.Sondeo))
        _index = New SondeoSearchIndex(holes, CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture))
        _locate = locate
        BuildModernWorkspace()
        ' Locating on every selection change lets arrow-key browsing move the target without
        ' closing the window.
        AddHandler _list.SelectionChanged, Sub()
                                               _accept.IsEnabled = _list.SelectedItem IsNot Nothing
                                               LocateSelection()
                                           End Sub
        AddHandler _list.MouseDoubleClick, Sub(sender, e)
                                               ' FindRow keeps double-clicks on headers or scroll
                                               ' bars from closing the window.
                                               If _list.SelectedItem IsNot Nothing AndAlso FindRow(TryCast(e.OriginalSource, DependencyObject)) Then Close()
                                           End Sub
        AddHandler _query.TextChanged, Async Sub()
                                           ' Async Sub handler: exceptions other than cancellation
                                           ' are not caught inside RefreshResults.
                                           If _ready Then Await RefreshResults()
                                       End Sub
        AddHandler Loaded, Async Sub()
                               _count.Text = T("Loading")
                               ' Sorting runs off the UI thread; the await resumes on the UI
                               ' thread before the flags and controls are touched.
                               Await Task.Run(AddressOf _index.Sort)
                               ' The window may have closed while sorting, in which case nothing
                               ' is shown.
                               If _closed Then Return
                               _ready = True
                               ' First fill skips the debounce and reads the current text, so
                               ' anything typed during loading is applied.
                               Await RefreshResults(False)
                               _query.Focus()
                           End Sub
        AddHandler Closed, Sub()
                               _closed = True
                               ' Stops any in-flight filter so its results are discarded.
                               _cancellation?.Cancel()
                           End Sub
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the clicked element; a non-Visual source such as a text Run
    ''' stops the walk and counts as no row.
    ''' </summary>
    Private Shared Function FindRow(value As DependencyObject) As Boolean
        While value IsNot Nothing
            If TypeOf value Is DataGridRow Then Return True
            If Not TypeOf value Is System.Windows.Media.Visual Then Exit While
            value = System.Windows.Media.VisualTreeHelper.GetParent(value)
        End While
        Return False
    End Function

    Private Sub LocateSelection()
        If _closed Then Return
        Dim entry As SondeoSearchIndex.Entry = TryCast(_list.SelectedItem, SondeoSearchIndex.Entry)
        If entry IsNot Nothing Then _locate(entry.Hole)
    End Sub

    Private Sub BuildModernWorkspace()
        UseRecMinDialogStyle()
        FontSize = 13
        Const PreferredWidth As Double = 760.0
        Const PreferredHeight As Double = 740.0
        Const MinimumWidth As Double = 560.0
        Const MinimumHeight As Double = 540.0
        ' Each size is capped at the work area minus 36 px: with a 600 px tall work area, Height
        ' and MinHeight both become 564 and MaxHeight is 564.
        Width = Math.Min(PreferredWidth, SystemParameters.WorkArea.Width - 36.0)
        Height = Math.Min(PreferredHeight, SystemParameters.WorkArea.Height - 36.0)
        MinWidth = Math.Min(MinimumWidth, SystemParameters.WorkArea.Width - 36.0)
        MinHeight = Math.Min(MinimumHeight, SystemParameters.WorkArea.Height - 36.0)
        MaxHeight = SystemParameters.WorkArea.Height - 36.0
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Localize(Me, TitleProperty, LocalizationPrefix, "Title")

        Dim shell As New DockPanel()
        _query.Margin = New Thickness(0)
        Dim queryCard As Border = DialogCard(WorkspaceField(LocalizationPrefix, "Filter", _query))
        queryCard.Margin = New Thickness(0, 0, 0, 14)
        DockPanel.SetDock(queryCard, Dock.Top)
        shell.Children.Add(queryCard)
        _list.Columns.Add(New DataGridTextColumn() With {
            .Header = T("Name"),
            .Binding = New System.Windows.Data.Binding("Name"),
            .MinWidth = 180,
            .Width = New DataGridLength(2, DataGridLengthUnitType.Star)})
        _list.Columns.Add(New DataGridTextColumn() With {
            .Header = T("Id"),
            .Binding = New System.Windows.Data.Binding("Id"),
            .MinWidth = 80,
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})
        VirtualizingPanel.SetVirtualizationMode(_list, VirtualizationMode.Recycling)
        ScrollViewer.SetCanContentScroll(_list, True)
        shell.Children.Add(WorkspaceCard("Results", _list, "SondeoToolsWorkspace"))

        Dim footer As New DockPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
        Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Center}
        ' Enter triggers Locate only once a row is selected; Esc closes through the cancel button.
        _accept.IsDefault = True
        _accept.IsEnabled = False
        _closeButton.IsCancel = True
        Localize(_accept, ContentControl.ContentProperty, LocalizationPrefix, "Locate")
        Localize(_closeButton, ContentControl.ContentProperty, LocalizationPrefix, "Close")
        ' Adding Close before Locate puts Locate at the right end of the button row.
        For Each button As Button In {_closeButton, _accept}
            button.MinWidth = 110
            button.Margin = New Thickness(8, 0, 0, 0)
            buttons.Children.Add(button)
        Next
        AddHandler _accept.Click, AddressOf Accept
        AddHandler _closeButton.Click, AddressOf Cancel
        SetPrimaryAction(_accept)
        DockPanel.SetDock(buttons, Dock.Right)
        footer.Children.Add(buttons)
        _count.TextWrapping = TextWrapping.Wrap
        _count.Margin = New Thickness(0, 0, 14, 0)
        Dim countSheet As ScrollViewer = WorkspaceScroll(_count)
        ' Long count or status text scrolls instead of growing the footer past 70 px.
        countSheet.MaxHeight = 70
        footer.Children.Add(countSheet)

        Content = WorkspaceShell("SearchIntro", shell, footer)
    End Sub

    Private Sub Accept()
        LocateSelection()
        ' Without a selection Locate does nothing and the window stays open.
        If _list.SelectedItem IsNot Nothing Then Close()
    End Sub

    Private Sub Cancel()
        Close()
    End Sub

    Private Async Function RefreshResults(Optional debounce As Boolean = True) As Task
        ' Cancelling the previous source before installing a new one ensures only the newest query
        ' can reach the grid.
        _cancellation?.Cancel()
        Dim cancellation As New CancellationTokenSource()
        _cancellation = cancellation
        ' The text is read on the UI thread so the background search never touches the TextBox.
        Dim query As String = _query.Text
        Try
            ' Typing "ab" quickly: the refresh for "a" is cancelled during its delay, ends
            ' silently through the catch, and only "ab" is searched.
            If debounce Then Await Task.Delay(180, cancellation.Token)
            Dim result As SondeoSearchIndex.Entry() = Await Task.Run(Function() _index.Find(query, cancellation.Token), cancellation.Token)
            ' Cancellation can arrive after Find returns, so stale or post-close results are
            ' dropped here.
            If _closed OrElse cancellation.IsCancellationRequested Then Return
            _list.ItemsSource = result
            ' Formats the number of matches together with the total number of indexed sondeos.
            _count.Text = T("Count", result.Length, _index.Count)
        Catch e As OperationCanceledException
        Finally
            ' Clears the field only if it still points at this refresh's source, then disposes
            ' that source, which is no longer needed.
            If _cancellation Is cancellation Then _cancellation = Nothing
            cancellation.Dispose()
        End Try
    End Function

End Class

''' <summary>
''' Adapts a raw window handle to Windows Forms IWin32Window so it can be passed where an owner
''' window is expected.
''' </summary>
Friend Class SondeoSetOwner
    Implements Forms.IWin32Window

    Private ReadOnly value As IntPtr

    Public Sub New(handle As IntPtr)
        Me.value = handle
    End Sub

    Public ReadOnly Property Handle As IntPtr Implements Forms.IWin32Window.Handle
        Get
            Return value
        End Get
    End Property

End Class
