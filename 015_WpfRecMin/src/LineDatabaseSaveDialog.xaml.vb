' Builds a modal WPF window in code where the user picks a deposit, a sector and a scope, renames
' each given line, and saves renamed copies to the line database. Choosing a deposit runs
' LoadAsync, which fetches that deposit's sector catalog on a worker thread and fills the sector
' list; Save is enabled only after a load succeeds. LoadAsync and SaveAsync share one
' CancellationTokenSource field that also marks work in progress: while it is set, new loads and
' saves return early and Busy locks the inputs. Closing the window during work cancels it instead,
' and the window closes once that work ends.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports RMFreeCore.Localization

''' <summary>
''' Modal save composer for the line database. Opens a compact window with
''' destination selector (deposit, sector, scope) and the lines to save, each with its name.
''' </summary>
Public Class LineDatabaseSaveDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Looks up text in the "LineDatabaseSave" section and passes args on to the localization
    ''' service; shared labels come from LineDatabaseDialog.T instead.
    ''' </summary>
    Public Shared Function T(ByVal key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("LineDatabaseSave", key, args)
    End Function

    ''' <summary>
    ''' One entry of the sector combo. The leading "no sector" entry has Id Nothing, and the chosen
    ''' Id is copied into every saved header.
    ''' </summary>
    Private Class SectorChoice
        Public Property Id As Integer?
        Public Property Name As String
    End Class

    Private ReadOnly _body As StackPanel = New StackPanel()
    Private ReadOnly _deposit As ComboBox = New ComboBox() With {.DisplayMemberPath = "Nombre"}
    Private ReadOnly _sector As ComboBox = New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _scope As ComboBox = New ComboBox()
    Private ReadOnly _status As TextBlock = New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _save As Button = New Button() With {.MinWidth = 95, .Padding = New Thickness(10, 5, 10, 5), .Margin = New Thickness(4)}
    Private ReadOnly _close As Button = New Button() With {.MinWidth = 95, .Padding = New Thickness(10, 5, 10, 5), .Margin = New Thickness(4)}
    ''' <summary>
    ''' _lines and _names are parallel: _names(i) holds the edited name for _lines(i). SaveAsync
    ''' depends on their order and count matching.
    ''' </summary>
    Private ReadOnly _lines As IReadOnlyList(Of DatabaseLineData)
    Private ReadOnly _names As List(Of TextBox) = New List(Of TextBox)()
    ''' <summary>
    ''' Not Nothing only while a load or save is running. The Closing handler and both guards test
    ''' it.
    ''' </summary>
    Private _cancel As CancellationTokenSource
    Private _closeRequested As Boolean
    ''' <summary>
    ''' True only after a sector catalog has loaded for the current deposit. It gates SaveAsync and
    ''' the Save button.
    ''' </summary>
    Private _ready As Boolean
    ''' <summary>
    ''' Set when the linked reference matched a deposit. The combo then stays disabled, even after
    ''' Busy(False).
    ''' </summary>
    Private _lockedDeposit As Boolean

    Public ReadOnly Property SelectedDeposit As DepositInfo
        Get
            Return TryCast(_deposit.SelectedItem, DepositInfo)
        End Get
    End Property

    ''' <summary>
    ''' Appends a caption above its control, so controls appear in the order of the calls.
    ''' </summary>
    Private Sub Field(ByVal caption As String, ByVal control As FrameworkElement)
        _body.Children.Add(New TextBlock() With {.Text = caption, .Margin = New Thickness(0, 10, 0, 4)})
        _body.Children.Add(control)
    End Sub

    Public Sub New(ByVal lines As IReadOnlyList(Of DatabaseLineData), Optional ByVal linked As RecMinDepositReference = Nothing, Optional ByVal deposits As IEnumerable(Of DepositInfo) = Nothing)
        _lines = lines
        Title = T("Menu")
        Width = 590
        Height = 550
        MinWidth = 450
        MinHeight = 380
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim root = New DockPanel() With {.Margin = New Thickness(16)}
        Dim footer = New StackPanel()
        footer.Children.Add(_status)
        Dim buttons = New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        _save.Content = T("Save")
        _close.Content = LineDatabaseDialog.T("Close")
        buttons.Children.Add(_save)
        buttons.Children.Add(_close)
        footer.Children.Add(buttons)
        ' The footer is docked to the bottom and added first, so the ScrollViewer added later
        ' fills the remaining space.
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)

        Field(LineDatabaseDialog.T("Deposit"), _deposit)
        Field(LineDatabaseDialog.T("Sector"), _sector)
        _scope.Items.Add(LineDatabaseDialog.T("General"))
        _scope.Items.Add(LineDatabaseDialog.T("Mine"))
        _scope.SelectedIndex = 0
        Field(LineDatabaseDialog.T("Scope"), _scope)
        _body.Children.Add(New TextBlock() With {.Text = T("Names"), .Margin = New Thickness(0, 14, 0, 4), .TextWrapping = TextWrapping.Wrap})
        For Each line As DatabaseLineData In lines
            Dim name As TextBox = New TextBox() With {.Text = line.Header.Name, .Margin = New Thickness(0, 3, 0, 3)}
            _names.Add(name)
            _body.Children.Add(name)
        Next

        root.Children.Add(New ScrollViewer() With {.Content = _body, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Content = root

        ' With no deposits passed in, the list is read from the deposits XML in the app data
        ' folder.
        _deposit.ItemsSource = If(deposits, DepositsXmlReader.LoadDeposits(RecMinPaths.AppDataPath)).ToArray()
        _deposit.SelectedIndex = -1
        If linked IsNot Nothing Then
            ' If the reference matches none of the loaded deposits, the selection stays at -1 and
            ' the combo stays editable.
            _deposit.SelectedItem = linked.Resolve(_deposit.Items.Cast(Of DepositInfo)())
        End If
        _lockedDeposit = _deposit.SelectedIndex >= 0
        _deposit.IsEnabled = Not _lockedDeposit
        _status.Text = T(If(_deposit.Items.Count = 0, "NoDeposits", "ChooseDeposit"))
        _save.IsEnabled = False

        AddHandler _deposit.SelectionChanged, Async Sub(sender, e) Await LoadAsync()
        ' A preselected deposit raised SelectionChanged before its handler was attached, so the
        ' first load is started here.
        AddHandler Loaded, Async Sub(sender, e)
                               If SelectedDeposit IsNot Nothing Then
                                   Await LoadAsync()
                               End If
                           End Sub
        AddHandler _save.Click, Async Sub(sender, e) Await SaveAsync()
        AddHandler _close.Click, Sub(sender, e) Close()
        ' While work is pending, the close is refused, the request is recorded and the token is
        ' signalled. The operation's Finally block later calls Close again, when _cancel is
        ' Nothing, so the window then closes.
        AddHandler Closing, Sub(sender As Object, e As CancelEventArgs)
                                If _cancel IsNot Nothing Then
                                    _closeRequested = True
                                    _cancel.Cancel()
                                    e.Cancel = True
                                End If
                            End Sub
    End Sub

    Private Sub Busy(ByVal value As Boolean)
        _body.IsEnabled = Not value
        _deposit.IsEnabled = Not value AndAlso Not _lockedDeposit
        _save.IsEnabled = Not value AndAlso _ready
        ' The Close button reads Cancel while busy. Clicking it calls Close, and the Closing
        ' handler turns that into a cancellation.
        _close.Content = LineDatabaseDialog.T(If(value, "Cancel", "Close"))
    End Sub

    Private Async Function LoadAsync() As Task
        If _cancel IsNot Nothing OrElse SelectedDeposit Is Nothing Then Return
        ' Captured so the worker uses the deposit selected when the load started.
        Dim deposit As DepositInfo = SelectedDeposit
        Dim tokenSource As CancellationTokenSource = New CancellationTokenSource()
        _cancel = tokenSource
        ' Cleared first so a failed load for a new deposit leaves Save disabled.
        _ready = False
        Busy(True)
        _status.Text = LineDatabaseDialog.T("Loading")

        Try
            Dim catalog As DatabaseLineCatalog = Await Task.Run(Function() LineDatabaseService.CatalogForSave(deposit, RecMinPaths.AppDataPath, tokenSource.Token), tokenSource.Token)
            ' If cancellation arrives just after the catalog returns, it is still reported as
            ' Canceled and the results are not applied.
            tokenSource.Token.ThrowIfCancellationRequested()
            Dim choices As New List(Of SectorChoice)()
            choices.Add(New SectorChoice() With {.Name = T("NoSector")})
            choices.AddRange(catalog.Sectors.Select(Function(s) New SectorChoice() With {.Id = s.Id, .Name = s.Name}))
            _sector.ItemsSource = choices
            _sector.SelectedIndex = 0
            _ready = True
            _status.Text = T("Ready", _lines.Count)
        Catch e As OperationCanceledException
            _status.Text = T("Canceled")
        Catch e As Exception
            _status.Text = T("Failed", e.Message)
        Finally
            ' _cancel is cleared before Busy(False) and any pending Close, so the Closing handler
            ' lets the window close.
            _cancel = Nothing
            tokenSource.Dispose()
            Busy(False)
            If _closeRequested Then Close()
        End Try
    End Function

    Private Async Function SaveAsync() As Task
        If Not _ready OrElse _cancel IsNot Nothing Then Return
        Dim deposit As DepositInfo = SelectedDeposit
        Dim sector As SectorChoice = CType(_sector.SelectedItem, SectorChoice)
        ' Scope index 0 (General) stores the owner "GENE"; index 1 stores the current user.
        Dim owner As String = If(_scope.SelectedIndex = 0, "GENE", AppContextGlobal.Usuario)
        Dim rows As List(Of DatabaseLineData) = New List(Of DatabaseLineData)()
        For i As Integer = 0 To _lines.Count - 1
            Dim header As DatabaseLineHeader = _lines(i).Header
            ' Each row gets a new header with an empty first argument, the trimmed edited name,
            ' the owner and the sector Id. The style fields are copied and the original segments
            ' are reused. For example, "  Road A " is saved as "Road A".
            rows.Add(New DatabaseLineData(New DatabaseLineHeader("", _names(i).Text.Trim(), owner, sector.Id, header.Color, header.LineType, header.Width, header.Closed, header.FillMode, header.FillColor), _lines(i).Segments))
        Next
        Dim tokenSource As CancellationTokenSource = New CancellationTokenSource()
        Dim saved As Boolean
        _cancel = tokenSource
        Busy(True)
        _status.Text = T("Saving")

        Try
            Await Task.Run(Function() LineDatabaseService.Save(deposit, RecMinPaths.AppDataPath, rows, tokenSource.Token), tokenSource.Token)
            saved = True
        Catch e As OperationCanceledException
            _status.Text = T("Canceled")
        Catch e As Exception
            ' A message equal to one of these codes is shown through its localized text; any other
            ' message is shown as it is. For example, "DuplicateName" appears in the Failed text
            ' as T("DuplicateName").
            Dim code As String() = {"DuplicateName", "EmptyLines", "InvalidCoordinates", "FieldTooLong", "NonTransactionalTable", "UnsupportedLineId", "IncompatibleLineSchema"}
            _status.Text = T("Failed", If(code.Contains(e.Message), T(e.Message), e.Message))
        Finally
            _cancel = Nothing
            tokenSource.Dispose()
            Busy(False)
        End Try

        ' Runs after the Finally block. Setting DialogResult to True closes a dialog opened with
        ' ShowDialog and reports success; otherwise a close requested during the save is carried
        ' out now.
        If saved Then
            DialogResult = True
        ElseIf _closeRequested Then
            Close()
        End If
    End Function
End Class
