' Builds a resizable WPF dialog that summarises the blocks of one chosen block group and lets the
' user overwrite or delete their field values, either in the model alone or also in a linked
' database. RefreshAsync captures a snapshot of the selected group and reads its metadata and,
' when a database is linked, its column schema on worker threads. It then rebuilds the field check
' boxes and the grade, weight and factor pickers, and CalculateAsync fills the statistics table.
' UpdateAsync and DeleteAsync work from that same snapshot: they confirm with the user, write
' through the updater, apply the change to the project and refresh again. Each long operation
' checks _busy on entry and shares one CancellationTokenSource, so only one runs at a time, and
' closing, project changes and DeactivateProject cancel it rather than interrupt it.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports MelviLor
Imports MelviLor.BlockDatabaseOperations
Imports MelviLor.BlockInformationOperations
Imports MelviLor.BlockReportOperations
Imports MelviLor.ModeloGeometria.Clipping
Imports GalvaRo.Blocks
Imports RMFreeCore
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeForms
Imports GarmeRen

Public Class BlockInformationDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Holds the Summary, Update and Delete pages added by AddWorkspacePage; the source card sits
    ''' above it inside _options.
    ''' </summary>
    Private ReadOnly _workspaceTabs As New TabControl()
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _updater As BlockDatabaseUpdater
    Private ReadOnly _confirm As Func(Of String, Boolean)
    Private ReadOnly _source As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _link As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    ''' <summary>
    ''' Root grid holding the source card and the tabs. Busy disables it as a whole, which leaves
    ''' the footer's Close/Cancel button clickable during an operation.
    ''' </summary>
    Private ReadOnly _options As New Grid()
    Private ReadOnly _fields As New ListBox With {.Height = 180}
    Private ReadOnly _type As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 6)}
    Private ReadOnly _value As New TextBox With {.AcceptsReturn = True, .Height = 90, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
    Private ReadOnly _null As New CheckBox()
    Private ReadOnly _formula As New Button With {.Content = "ƒx", .Width = 34, .Margin = New Thickness(6, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Top, .Padding = New Thickness(3)}
    ''' <summary>
    ''' Columns handed to the formula editor and used to normalise and compile expressions. When
    ''' linked they are the database schema columns; otherwise they are derived from the captured
    ''' fields. Each refresh resets the list to empty first.
    ''' </summary>
    Private _formulaFields() As DbColumnInfo = Array.Empty(Of DbColumnInfo)()
    Private ReadOnly _validation As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 6)}
    ''' <summary>
    ''' Each radio button's index equals the BlockActivityScope value it stands for; Scope(),
    ''' DrawTable and the delete buttons rely on this order.
    ''' </summary>
    Private ReadOnly _scopes() As RadioButton = {New RadioButton(), New RadioButton(), New RadioButton()}
    Private ReadOnly _update As New Button()
    Private ReadOnly _delete() As Button = {New Button(), New Button(), New Button()}
    Private ReadOnly _grade As New ListBox With {.DisplayMemberPath = "Name", .Height = 115}
    Private ReadOnly _weight As New ComboBox With {.DisplayMemberPath = "Name", .MinWidth = 160}
    Private ReadOnly _factor As New ComboBox With {.DisplayMemberPath = "Name", .MinWidth = 160}
    Private ReadOnly _table As New Grid()
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 4)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 10, .Minimum = 0, .Maximum = 100}
    Private ReadOnly _close As New Button()
    ''' <summary>
    ''' _checks and _columns are keyed by block field name, ignoring case, and RefreshAsync rebuilds
    ''' them together. Each key in _checks therefore has a column in _columns, which ChosenUpdates,
    ''' ShowType and UpdateButtons index without checking.
    ''' </summary>
    Private ReadOnly _checks As New Dictionary(Of String, CheckBox)(StringComparer.OrdinalIgnoreCase)
    Private _columns As New Dictionary(Of String, DbColumnInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Captured state of the selected group that the summary, update and delete work from; it stays
    ''' Nothing until a refresh succeeds.
    ''' </summary>
    Private _snapshot As BlockReportOperations.SnapshotData
    ''' <summary>
    ''' Token source of the running operation, or Nothing when idle. WriteProgress compares against
    ''' it to drop reports from an older operation.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' _initializing silences selection handlers while lists are refilled. _applying marks the
    ''' dialog's own project edits so ProjectChanged ignores them. _closing records a close request
    ''' made while busy. _schemaReady is true when the source is unlinked or its schema was read.
    ''' </summary>
    Private _initializing As Boolean, _busy As Boolean, _closed As Boolean, _applying As Boolean, _closing As Boolean, _schemaReady As Boolean
    Private _LastResult As BlockInformationResult

    ''' <summary>
    ''' Lays out a source card above three tabs (Summary, Update, Delete) and a footer with status
    ''' text, a progress bar and the Close button, and wires the layout-local handlers.
    ''' </summary>
    Private Sub BuildModernInterface()
        UseRecMinDialogStyle()

        ' These sizes replace the ones set earlier in the constructor. Heights are capped at 36
        ' pixels less than the work area so the window fits on screen.
        Width = 1120
        Height = Math.Min(850, SystemParameters.WorkArea.Height - 36)
        MinWidth = 880
        MinHeight = Math.Min(680, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        ResizeMode = ResizeMode.CanResize
        Dim source As New StackPanel()
        source.Children.Add(WorkspaceField("BlockInformation", "Source", _source))
        source.Children.Add(_link)
        Dim sourceCard = WorkspaceCard("Source", source, "BlockWorkspace")
        sourceCard.Margin = New Thickness(0, 0, 0, 14)
        _options.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        _options.RowDefinitions.Add(New RowDefinition())
        _options.Children.Add(sourceCard)
        Grid.SetRow(_workspaceTabs, 1)
        _options.Children.Add(_workspaceTabs)

        Dim statisticsGrid As New Grid()
        statisticsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(270)})
        statisticsGrid.ColumnDefinitions.Add(New ColumnDefinition())
        Dim parameters As New StackPanel()
        parameters.Children.Add(WorkspaceField("BlockInformation", "WeightField", _weight))
        parameters.Children.Add(WorkspaceField("BlockInformation", "Factor", _factor))
        parameters.Children.Add(WorkspaceField("BlockInformation", "Grade", _grade))
        Dim refreshButton = New Button() With {.HorizontalAlignment = HorizontalAlignment.Left}
        Localize(refreshButton, ContentControl.ContentProperty, "BlockInformation", "Refresh")
        parameters.Children.Add(refreshButton)
        ' Refresh reruns the full snapshot and schema read, not just the calculation.
        AddHandler refreshButton.Click, Async Sub() Await RefreshAsync()
        Dim parameterCard = WorkspaceCard("Parameters", ParameterWindow.WorkspaceScroll(parameters), "BlockWorkspace")
        parameterCard.Margin = New Thickness(0, 0, 12, 0)
        statisticsGrid.Children.Add(parameterCard)
        Dim statisticsPanel As New DockPanel()
        Dim formulaHint As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 0)}
        Localize(formulaHint, TextBlock.TextProperty, "BlockInformation", "FormulaHint")
        DockPanel.SetDock(formulaHint, Dock.Bottom)
        statisticsPanel.Children.Add(formulaHint)
        statisticsPanel.Children.Add(WorkspaceScroll(_table))
        Dim summaryCard = WorkspaceCard("Statistics", statisticsPanel, "BlockWorkspace")
        Grid.SetColumn(summaryCard, 1)
        statisticsGrid.Children.Add(summaryCard)
        AddWorkspacePage("Summary", statisticsGrid)

        Dim updatePage As New DockPanel()
        Dim updateActions As New DockPanel() With {.Margin = New Thickness(0, 12, 0, 0)}
        Localize(_update, ContentControl.ContentProperty, "BlockInformation", "Update")
        SetPrimaryAction(_update)
        _update.MinWidth = 160
        _update.VerticalAlignment = VerticalAlignment.Top
        _update.Margin = New Thickness(12, 0, 0, 0)
        DockPanel.SetDock(_update, Dock.Right)
        updateActions.Children.Add(_update)
        Dim scopeRows As New WrapPanel()
        ' Checking a scope re-evaluates the buttons because Update needs at least one block in the
        ' chosen scope.
        For i = 0 To 2
            _scopes(i).GroupName = "BlockInformationScope"
            _scopes(i).Margin = New Thickness(0, 6, 18, 6)
            scopeRows.Children.Add(_scopes(i))
            AddHandler _scopes(i).Checked, Sub() UpdateButtons()
        Next
        ' The first scope starts checked and the three share a group name, so Scope() normally
        ' finds exactly one checked button.
        _scopes(0).IsChecked = True
        updateActions.Children.Add(WorkspaceField("BlockInformation", "Scope", scopeRows))
        DockPanel.SetDock(updateActions, Dock.Bottom)
        updatePage.Children.Add(updateActions)
        Dim updateGrid As New Grid()
        updateGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.4, GridUnitType.Star)})
        updateGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.6, GridUnitType.Star)})
        ' NaN clears the fixed 180 height from the initializer so the list stretches with its
        ' card, down to 110.
        _fields.Height = Double.NaN
        _fields.MinHeight = 110
        Dim fieldsPanel As New DockPanel()
        DockPanel.SetDock(_type, Dock.Bottom)
        fieldsPanel.Children.Add(_type)
        fieldsPanel.Children.Add(_fields)
        Dim fieldsCard = WorkspaceCard("Fields", fieldsPanel, "BlockWorkspace")
        fieldsCard.Margin = New Thickness(0, 0, 12, 0)
        updateGrid.Children.Add(fieldsCard)
        Dim updatePanel As New StackPanel()
        Dim value As New DockPanel()
        _value.Height = 126
        _formula.MinHeight = 34
        DockPanel.SetDock(_formula, Dock.Right)
        value.Children.Add(_formula)
        value.Children.Add(_value)
        updatePanel.Children.Add(WorkspaceField("BlockInformation", "Value", value))
        Localize(_formula, FrameworkElement.ToolTipProperty, "DatabaseFormula", "Open")
        AddHandler _formula.Click, Sub() EditFormula()
        Localize(_null, ContentControl.ContentProperty, "BlockInformation", "Null")
        updatePanel.Children.Add(_null)
        updatePanel.Children.Add(_validation)
        Dim multipleHint As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 16, 0, 0)}
        Localize(multipleHint, TextBlock.TextProperty, "BlockInformation", "MultipleHint")
        updatePanel.Children.Add(multipleHint)
        Dim valueCard = WorkspaceCard("Value", ParameterWindow.WorkspaceScroll(updatePanel), "BlockWorkspace")
        Grid.SetColumn(valueCard, 1)
        updateGrid.Children.Add(valueCard)
        updatePage.Children.Add(updateGrid)
        AddWorkspacePage("Update", updatePage)

        Dim deletePanel As New StackPanel()
        deletePanel.Children.Add(WorkspaceCaption("DeleteHelp", False, "BlockWorkspace"))
        For i = 0 To 2
            ' scopeValue is declared inside the loop, so each Click handler captures its own scope
            ' rather than the final loop value. The localization key is "Delete" plus the enum
            ' name.
            Dim scopeValue = CType(i, BlockActivityScope)
            Localize(_delete(i), ContentControl.ContentProperty, "BlockInformation", "Delete" & scopeValue.ToString())
            _delete(i).HorizontalAlignment = HorizontalAlignment.Left
            _delete(i).MinWidth = 250
            _delete(i).Margin = New Thickness(0, 8, 0, 0)
            deletePanel.Children.Add(_delete(i))
            AddHandler _delete(i).Click, Async Sub() Await DeleteAsync(scopeValue)
        Next
        AddWorkspacePage("Delete", WorkspaceCard("Delete", ParameterWindow.WorkspaceScroll(deletePanel), "BlockWorkspace"))

        Dim footerGrid As New Grid() With {.Margin = New Thickness(0, 16, 0, 0)}
        footerGrid.ColumnDefinitions.Add(New ColumnDefinition())
        footerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        Dim statusPanel As New StackPanel() With {.Margin = New Thickness(0, 0, 18, 0)}
        Dim statusScroll = ParameterWindow.WorkspaceScroll(_status)
        ' Keeps long error texts from pushing the Close button off the footer; they scroll
        ' instead.
        statusScroll.MaxHeight = 70
        statusPanel.Children.Add(statusScroll)
        _progress.Height = 6
        statusPanel.Children.Add(_progress)
        footerGrid.Children.Add(statusPanel)
        Localize(_close, ContentControl.ContentProperty, "BlockInformation", "Close")
        _close.MinWidth = 100
        _close.VerticalAlignment = VerticalAlignment.Top
        Grid.SetColumn(_close, 1)
        footerGrid.Children.Add(_close)

        Content = WorkspaceShell("InformationIntro", _options, footerGrid, "BlockWorkspace")
    End Sub

    ''' <summary>
    ''' Wraps a page in a localized tab. The body must be a FrameworkElement, because DirectCast
    ''' throws for any other UIElement.
    ''' </summary>
    Private Sub AddWorkspacePage(key As String, body As UIElement)
        Dim item As New TabItem With {.Content = body, .Padding = New Thickness(18, 10, 18, 10)}
        Localize(item, HeaderedContentControl.HeaderProperty, "BlockWorkspace", key)
        DirectCast(body, FrameworkElement).Margin = New Thickness(0, 14, 0, 0)
        _workspaceTabs.Items.Add(item)
    End Sub
    Public Property LastResult As BlockInformationResult
        Get
            Return _LastResult
        End Get
        Set(value As BlockInformationResult)
            _LastResult = value
        End Set
    End Property
    ''' <summary>
    ''' Shortcut for strings in the "BlockInformation" localization section, formatted with args.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("BlockInformation", key, args)
    End Function
    ''' <summary>
    ''' The updater and confirm delegates are injectable; defaults are a new updater and a Yes/No
    ''' warning box whose default answer is No.
    ''' </summary>
    Sub New(project As ProyectoGeom, selected As Integer, Optional updater As BlockDatabaseUpdater = Nothing, Optional confirm As Func(Of String, Boolean) = Nothing)
        _project = project
        _updater = If(updater, New BlockDatabaseUpdater(Nothing))
        _confirm = If(confirm, Function(message As String) MessageBox.Show(Me, message, T("Title"), MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes)
        Localize(Me, Window.TitleProperty, "BlockInformation", "Title")
        Width = 940
        Height = Math.Min(870, SystemParameters.WorkArea.Height - 50)
        MinWidth = 760
        MinHeight = 580
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ShowInTaskbar = False
        ' Fixes the dialog to a white background and black text through local resources that the
        ' resource references below resolve to.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        BuildModernInterface()
        ' Picking another source runs a full refresh, except while the constructor fills the list.
        AddHandler _source.SelectionChanged, Async Sub()
                                                 If _initializing Then Return
                                                 Await RefreshAsync()
                                             End Sub
        AddHandler _fields.SelectionChanged, Sub() ShowType()
        AddHandler _value.TextChanged, Sub() UpdateButtons()
        AddHandler _null.Checked, Sub() UpdateButtons()
        AddHandler _null.Unchecked, Sub() UpdateButtons()
        ' Weight, factor and grade changes only recompute statistics from the current snapshot.
        ' They are ignored while lists are being filled or while another operation runs.
        For Each combo In {_weight, _factor}
            AddHandler combo.SelectionChanged, Async Sub()
                                                   If _initializing OrElse _busy Then Return
                                                   Await RecalculateAsync()
                                               End Sub
        Next
        AddHandler _grade.SelectionChanged, Async Sub()
                                                If _initializing OrElse _busy Then Return
                                                Await RecalculateAsync()
                                            End Sub
        AddHandler _update.Click, Async Sub() Await UpdateAsync()
        ' The same button cancels while busy and closes when idle; Busy swaps its caption.
        AddHandler _close.Click, Sub()
                                     If _busy Then
                                         _cancellation?.Cancel()
                                     Else
                                         Close()
                                     End If
                                 End Sub
        ' A close attempted while busy is refused and turned into a cancellation; _closing makes
        ' the operation call Close once it has finished cleaning up.
        AddHandler Me.Closing, Sub(sender As Object, e As CancelEventArgs)
                                   If _busy Then
                                       _closing = True
                                       _cancellation?.Cancel()
                                       e.Cancel = True
                                   End If
                               End Sub
        ' Detaches from project notifications so a closed dialog no longer reacts to model
        ' changes.
        AddHandler Me.Closed, Sub()
                                  _closed = True
                                  RemoveHandler _project.ProyectoModificado, New ProyectoGeom.ProyectoModificadoEventHandler(AddressOf ProjectChanged)
                              End Sub
        _initializing = True
        ' Lists only groups that are not deleted and hold blocks, but keeps each group's original
        ' index. For example, with group 0 deleted, group 1 empty and group 2 populated, the
        ' single choice has Index 2.
        _source.ItemsSource = Enumerable.Range(0, project.Bloques.Groups.Count).Where(Function(i) Not project.Bloques.Groups(i).Deleted AndAlso project.Bloques.Groups(i).Count > 0).Select(Function(i) New SourceChoice() With {.Name = project.Bloques.Groups(i).Name, .Index = i}).ToArray()
        ' Falls back to the first listed group when the requested one was filtered out, and to
        ' Nothing when the list is empty.
        _source.SelectedItem = If(Enumerable.Cast(Of SourceChoice)(_source.Items).FirstOrDefault(Function(c) c.Index = selected), Enumerable.Cast(Of SourceChoice)(_source.Items).FirstOrDefault())
        _initializing = False
        ' The first snapshot is read only once the window has loaded, not during construction.
        AddHandler Me.Loaded, Async Sub() Await RefreshAsync()
        AddHandler _project.ProyectoModificado, New ProyectoGeom.ProyectoModificadoEventHandler(AddressOf ProjectChanged)
        UpdateButtons()
    End Sub

    Private Shared Sub StyleButton(button As Button)
        button.Padding = New Thickness(12, 5, 12, 5)
        button.Margin = New Thickness(0, 4, 10, 4)
    End Sub

    Private Sub Label(panel As Panel, key As String)
        Dim caption As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 4)}
        Localize(caption, TextBlock.TextProperty, "BlockInformation", key)
        panel.Children.Add(caption)
    End Sub

    ''' <summary>
    ''' Re-applies texts built in code, which localization bindings do not update, after a language
    ''' change.
    ''' </summary>
    Protected Overrides Sub RefreshLocalizedContent()
        _close.Content = T(If(_busy, "Cancel", "Close"))
        If _snapshot IsNot Nothing Then
            _link.Text = If(BlockDatabaseUpdater.HasSource(_snapshot.Context), T("Linked", BlockDatabaseOperations.Destination(_snapshot.Context)), T("Unlinked"))
            ShowType()
        End If
        If LastResult IsNot Nothing Then DrawTable(LastResult, TryCast(_grade.SelectedItem, BlockFieldDef))
        For Each combo In {_weight, _factor}
            ' The "None" entries (Index below zero) are renamed in place, and Items.Refresh
            ' redraws them under the new language.
            For Each none In combo.Items.OfType(Of BlockFieldDef)().Where(Function(f) f.Index < 0)
                none.Name = T("None")
            Next
            combo.Items.Refresh()
        Next
        If Not _busy AndAlso _snapshot Is Nothing Then _status.Text = T("NoBlocks")
        UpdateButtons()
    End Sub

    Private Class SourceChoice
        Public Property Name As String
        Public Property Index As Integer
    End Class

    ''' <summary>
    ''' Group index of the selected source, or -1 when nothing is selected;
    ''' BlockReportOperations.Available decides whether that index is usable.
    ''' </summary>
    Private Function SourceIndex() As Integer
        Return If(TryCast(_source.SelectedItem, SourceChoice)?.Index, -1)
    End Function

    ''' <summary>
    ''' Converts the position of the checked radio button into the scope value.
    ''' </summary>
    Private Function Scope() As BlockActivityScope
        Return CType(Array.FindIndex(_scopes, Function(r) r.IsChecked = True), BlockActivityScope)
    End Function

    ''' <summary>
    ''' Closes now when idle; otherwise it cancels the running operation and leaves the actual Close
    ''' to that operation's cleanup.
    ''' </summary>
    Public Sub DeactivateProject()
        If _busy Then
            _closing = True
            _cancellation?.Cancel()
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the busy state and its UI together: the whole options area is disabled, the bar
    ''' becomes indeterminate until the first progress report, and the footer button reads Cancel.
    ''' </summary>
    Private Sub Busy(value As Boolean)
        _busy = value
        _options.IsEnabled = Not value
        _progress.IsIndeterminate = value
        _close.Content = T(If(value, "Cancel", "Close"))
        If Not value Then UpdateButtons()
    End Sub

    ''' <summary>
    ''' Turns each checked field into an update from the single shared value text. Every checked
    ''' column receives the same text or null, parsed with the current culture. Errors come back as
    ''' ArgumentExceptions whose message is already localized and prefixed with the column name.
    ''' </summary>
    Private Function ChosenUpdates() As List(Of BlockDatabaseFieldUpdate)
        Dim result As New List(Of BlockDatabaseFieldUpdate)()
        For Each entry In _checks
            If Not entry.Value.IsChecked Then Continue For
            Dim column = _columns(entry.Key)
            Try
                result.Add(New BlockDatabaseFieldUpdate(column, DatabaseFieldValue.Parse(column, _value.Text, _null.IsChecked = True, Globalization.CultureInfo.CurrentCulture), Nothing))
            Catch ex As ArgumentException
                ' A numeric column whose text is not a plain number is retried as a formula; the
                ' normalised expression is stored in place of a parsed value.
                If Not _null.IsChecked AndAlso DatabaseNumericFormula.IsNumeric(column) AndAlso ex.Message = "InvalidFieldValue" Then
                    Try
                        Dim expression = DatabaseNumericFormula.Normalize(_value.Text, _formulaFields, FormulaEngine())
                        result.Add(New BlockDatabaseFieldUpdate(column, Nothing, expression))
                        Continue For
                    Catch ex2 As ArgumentException
                        Throw New ArgumentException(column.Name & ": " & DatabaseFormulaDialog.T("Invalid"))
                    End Try
                End If
                Throw New ArgumentException(column.Name & ": " & BlockDatabaseDialog.T(ex.Message))
            End Try
        Next
        ' Formulas may not be mixed with non-numeric columns. For example, with numeric "Au" and a
        ' text column both checked and the text "Cu*2", Au becomes a formula; if the text column
        ' accepts the same text as a string, this check still throws NumericOnly.
        If result.Any(Function(update) update.Expression IsNot Nothing) AndAlso result.Any(Function(update) Not DatabaseNumericFormula.IsNumeric(update.Column)) Then
            Throw New ArgumentException(DatabaseFormulaDialog.T("NumericOnly"))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Database engine type used for formula syntax, or None when there is no snapshot or the
    ''' source is not linked.
    ''' </summary>
    Private Function FormulaEngine() As BlockDatabaseType
        If _snapshot Is Nothing OrElse Not BlockDatabaseUpdater.HasSource(_snapshot.Context) Then Return BlockDatabaseType.None
        Return _snapshot.Context.DatabaseInfo.TipoDb
    End Function

    Private Sub EditFormula()
        If Not _formula.IsEnabled Then Return
        Dim brush = TryCast(Background, SolidColorBrush)
        ' The editor gets this window's handle as owner, the current value text, and a dark-theme
        ' flag set when the background's red channel is below 128.
        Dim formula = DatabaseFormulaDialog.Edit(New Interop.WindowInteropHelper(Me).EnsureHandle(), _formulaFields, FormulaEngine(), _value.Text, brush IsNot Nothing AndAlso brush.Color.R < 128)
        If formula IsNot Nothing Then
            _value.Text = formula
            _value.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected field's column description, such as "Zone: String (50) · Required", or
    ''' "Au: Double · Nullable" when no maximum length is set.
    ''' </summary>
    Private Sub ShowType()
        Dim field = TryCast(_fields.SelectedItem, CheckBox)
        If field Is Nothing Then Return
        Dim column = _columns(CStr(field.Tag))
        _type.Text = column.Name & ": " & column.DataType.Name & If(column.MaxLength.HasValue, " (" & column.MaxLength.Value & ")", "") & " · " & T(If(column.IsNullable, "Nullable", "Required"))
    End Sub

    ''' <summary>
    ''' Central enabling logic, called after nearly every state change. It also runs ChosenUpdates
    ''' as a validation pass, so parse and formula errors show in _validation instead of
    ''' propagating.
    ''' </summary>
    Private Sub UpdateButtons()
        If _update Is Nothing Then Return
        Dim hasSource = _snapshot IsNot Nothing AndAlso BlockDatabaseUpdater.HasSource(_snapshot.Context)
        Dim scopedBlocks = If(_snapshot Is Nothing, 0, _snapshot.Blocks.Count(Function(b) BlockInformation.Matches(b, Scope())))
        Dim hasUpdates = False
        _validation.Text = ""
        Try
            hasUpdates = ChosenUpdates().Count > 0
        Catch ex As ArgumentException
            _validation.Text = ex.Message
        End Try
        ' Update needs an idle dialog, at least one block in scope and at least one valid update.
        ' A linked source also needs its schema read successfully.
        _update.IsEnabled = Not _busy AndAlso scopedBlocks > 0 AndAlso hasUpdates AndAlso (Not hasSource OrElse _schemaReady)
        _value.IsEnabled = _null.IsChecked <> True
        Dim numericFields = _checks.Where(Function(p) p.Value.IsChecked = True).Select(Function(p) _columns(p.Key)).ToArray()
        ' The formula button is offered only when every checked field is numeric and Null is not
        ' ticked.
        _formula.IsEnabled = Not _busy AndAlso _schemaReady AndAlso (_null.IsChecked <> True AndAlso numericFields.Length > 0 AndAlso numericFields.All(Function(c) DatabaseNumericFormula.IsNumeric(c)))
        For i = 0 To 2
            ' Deleting only applies to linked sources. hasSource is false whenever _snapshot is
            ' Nothing, so the AndAlso never dereferences a missing snapshot.
            _delete(i).IsEnabled = Not _busy AndAlso hasSource AndAlso _snapshot.Blocks.Any(Function(b) BlockInformation.Matches(b, CType(i, BlockActivityScope)))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the 7×4 statistics grid: a header row of the three scopes, then six measure rows,
    ''' with one column per scope taken from result.All, Active and Inactive in that order.
    ''' </summary>
    Private Sub DrawTable(result As BlockInformationResult, grade As BlockFieldDef)
        _table.Children.Clear()
        _table.RowDefinitions.Clear()
        _table.ColumnDefinitions.Clear()
        For i = 0 To 3
            _table.ColumnDefinitions.Add(New ColumnDefinition())
        Next
        Dim values As BlockInformationSummary() = {result.All, result.Active, result.Inactive}
        Dim names As String() = {"Count", "Volume", "WeightValue", "Content", "Mean", "Density"}
        For row = 0 To 6
            _table.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            For column As Integer = 0 To 3
                Dim text As String
                If row = 0 Then
                    text = If(column = 0, "", T(CType(column - 1, BlockActivityScope).ToString()))
                ElseIf column = 0 Then
                    ' Content and Mean (rows 4 and 5) carry the grade field's name, since they are
                    ' computed for that field.
                    text = T(names(row - 1)) & If((row = 4 OrElse row = 5) AndAlso grade IsNot Nothing, " " & grade.Name, "")
                Else
                    Dim item = values(column - 1)
                    Dim cells As Double?() = {item.Count, item.Volume, item.Weight, item.Content, item.Mean, item.Density}
                    Dim value As Double? = cells(row - 1)
                    ' Rows 1–3 (count, volume, weight) use whole numbers and rows 4–6 use four
                    ' decimals. A missing value shows as a dash. For example, row 3 in column 2
                    ' prints result.Active.Weight with N0.
                    text = If(value Is Nothing, "—", CDbl(value).ToString(If(row <= 3, "N0", "N4"), Globalization.CultureInfo.CurrentCulture))
                End If
                Dim cell As New TextBlock() With {.Text = text, .Padding = New Thickness(6, 5, 6, 5), .TextAlignment = If(column = 0, TextAlignment.Left, TextAlignment.Right), .FontWeight = If(row = 0, FontWeights.Bold, FontWeights.Normal)}
                Grid.SetRow(cell, row)
                Grid.SetColumn(cell, column)
                _table.Children.Add(cell)
            Next
        Next
        For i = 0 To 2
            ' Adds each scope's block count to its radio label on the Update page, such as
            ' "(1,234)", so the scope choice shows how many blocks it affects.
            _scopes(i).Content = T(CType(i, BlockActivityScope).ToString()) & " (" & values(i).Count.ToString("N0") & ")"
        Next
    End Sub

    ''' <summary>
    ''' Maps exceptions to status text. Delete failures report an unknown outcome, report-value
    ''' errors append the offending field, and "ChangedSource" maps to the Changed text. Other
    ''' messages are looked up as database dialog keys and shown raw when no translation exists.
    ''' </summary>
    Private Shared Function ErrorText(ex As Exception) As String
        If TypeOf ex Is BlockDatabaseDeleteException Then Return BlockDatabaseDialog.T("UnknownOutcome")
        If TypeOf ex Is BlockReportValueException Then Return BlockReportFormatter.T(ex.Message) & ": " & CType(ex, BlockReportValueException).Field
        If ex.Message = "ChangedSource" Then Return T("Changed")
        Dim text = BlockDatabaseDialog.T(ex.Message)
        Return If(text = ex.Message, ex.Message, text)
    End Function

    ''' <summary>
    ''' Progress(Of Integer) is created on the UI thread, so reports run there. Reports are dropped
    ''' once the window has closed or a newer operation has replaced this token source. The first
    ''' report switches the bar from indeterminate to a percentage.
    ''' </summary>
    Private Function WriteProgress(cancellation As CancellationTokenSource) As IProgress(Of Integer)
        Return New Progress(Of Integer)(
            Sub(percent)
                If cancellation Is _cancellation AndAlso Not _closed Then
                    _progress.IsIndeterminate = False
                    _progress.Value = percent
                End If
            End Sub)
    End Function

    ''' <summary>
    ''' Rebuilds everything from the selected group. It returns silently while busy, after close, or
    ''' once the project is disposed; an unavailable group clears the dialog and shows NoBlocks. The
    ''' optional message replaces "Ready" as the final status, which is how updates and deletes
    ''' report their outcome.
    ''' </summary>
    Public Async Function RefreshAsync(Optional ByVal message As String = Nothing) As Task
        If _busy OrElse _closed OrElse _project.IsDisposed Then Return
        Dim groupIndex = SourceIndex()
        If Not MelviLor.BlockReportOperations.Available(_project, groupIndex) Then
            _snapshot = Nothing
            LastResult = Nothing
            _fields.Items.Clear()
            _checks.Clear()
            _table.Children.Clear()
            _status.Text = T("NoBlocks")
            UpdateButtons()
            Return
        End If
        ' Clears the previous snapshot and results before reading, so a failed refresh never
        ' leaves stale data that Update or Delete could act on.
        Busy(True)
        _status.Text = T("Reading")
        _snapshot = Nothing
        _schemaReady = False
        _formulaFields = Array.Empty(Of DbColumnInfo)()
        LastResult = Nothing
        _table.Children.Clear()
        Dim cancellation = New CancellationTokenSource
        _cancellation = cancellation
        Dim databaseCache As Boolean
        Dim schemaColumns As List(Of DbColumnInfo)
        Try
            ' The capture is taken on the UI thread. Metadata and the database schema are read
            ' from it on worker threads under the same token.
            Dim capture = MelviLor.BlockReportOperations.Capture(_project, groupIndex, True)
            Dim meta = Await Task.Run(Function() MelviLor.BlockReportOperations.ResolveMetadata(capture, cancellation.Token), cancellation.Token)
            databaseCache = BlockDatabaseUpdater.HasSource(capture.Context)
            schemaColumns = Nothing
            If databaseCache Then schemaColumns = Await Task.Run(Function() _updater.ReadFields(capture.Context, cancellation.Token), cancellation.Token)
            ' Confirms the project still matches the capture after the awaits, before any of it is
            ' shown.
            BlockInformationOperations.CheckCurrent(_project, groupIndex, capture)
            _snapshot = capture
            ' A linked source whose schema came back Nothing keeps _schemaReady false, which keeps
            ' Update and the formula button disabled.
            _schemaReady = Not databaseCache OrElse schemaColumns IsNot Nothing
            _formulaFields = If(schemaColumns Is Nothing, capture.Fields.Select(Function(f) BlockInformationOperations.Column(f)).ToArray(), schemaColumns.ToArray())
            _link.Text = If(databaseCache, T("Linked", BlockDatabaseOperations.Destination(capture.Context)), T("Unlinked"))
            ' Remembers which fields were ticked, so a refresh keeps the user's choice for fields
            ' that still exist and are writable.
            Dim displayed = _checks.Where(Function(p) p.Value.IsChecked = True).Select(Function(p) p.Key).ToHashSet(StringComparer.OrdinalIgnoreCase)
            _fields.Items.Clear()
            _checks.Clear()
            _columns.Clear()
            For Each field In capture.Fields
                Dim column As DbColumnInfo = Nothing
                ' The database's own column description is preferred, matched by name ignoring
                ' case; otherwise one is derived from the block field.
                column = If(schemaColumns Is Nothing, Nothing, schemaColumns.FirstOrDefault(Function(c) c.Name.Equals(field.Name, StringComparison.OrdinalIgnoreCase)))
                If column Is Nothing Then
                    column = MelviLor.BlockInformationOperations.Column(field)
                End If
                ' Only fields the updater can write are listed, and the "id1" column is always
                ' left out.
                If BlockDatabaseUpdater.CanUpdateField(column) AndAlso Not StringComparer.OrdinalIgnoreCase.Equals(column.Name, "id1") Then
                    ' On a linked source, fields missing from the database schema are shown
                    ' disabled and unticked; on an unlinked source every listed field is usable.
                    Dim hasDatabase = Not databaseCache OrElse (schemaColumns IsNot Nothing AndAlso schemaColumns.Any(Function(c) c.Name.Equals(field.Name, StringComparison.OrdinalIgnoreCase)))
                    Dim check = New CheckBox() With {.Content = field.Name, .Tag = field.Name, .IsChecked = hasDatabase AndAlso displayed.Contains(field.Name), .IsEnabled = hasDatabase, .Margin = New Thickness(3)}
                    _columns.Add(field.Name, column)
                    _checks.Add(field.Name, check)
                    _fields.Items.Add(check)
                    AddHandler check.Click, Sub()
                                                _fields.SelectedItem = check
                                                ShowType()
                                                UpdateButtons()
                                            End Sub
                End If
            Next
            If _fields.Items.Count > 0 Then _fields.SelectedIndex = 0
            Dim fields = MelviLor.BlockReportOperations.NumericFields(capture)
            Dim currentGrade = TryCast(_grade.SelectedItem, BlockFieldDef)?.Name
            Dim currentWeight = TryCast(_weight.SelectedItem, BlockFieldDef)?.Name
            Dim currentFactor = TryCast(_factor.SelectedItem, BlockFieldDef)?.Name
            ' Suppresses the combo and list handlers while item sources change, so CalculateAsync
            ' below runs once instead of once per selection.
            _initializing = True
            _grade.ItemsSource = fields
            ' Keeps the previous grade by name, else the capture's colour field, else the first
            ' numeric field.
            _grade.SelectedItem = If(fields.FirstOrDefault(Function(f) f.Name.Equals(If(currentGrade, capture.ColorField), StringComparison.OrdinalIgnoreCase)), fields.FirstOrDefault())
            Dim none As New BlockFieldDef With {.Index = -1, .Name = T("None")}
            _weight.ItemsSource = {none}.Concat(fields).ToArray()
            _factor.ItemsSource = {none}.Concat(fields).ToArray()
            ' Weight keeps its previous name or the metadata's weight field, then the first field
            ' flagged IsPeso, then None. Factor falls back only to None.
            _weight.SelectedItem = If(fields.FirstOrDefault(Function(f) f.Name.Equals(If(currentWeight, meta.FieldWeight), StringComparison.OrdinalIgnoreCase)), If(fields.FirstOrDefault(Function(f) f.IsPeso), none))
            _factor.SelectedItem = If(fields.FirstOrDefault(Function(f) f.Name.Equals(If(currentFactor, meta.FieldFactorVolume), StringComparison.OrdinalIgnoreCase)), none)
            _initializing = False
            Await CalculateAsync(cancellation.Token)
            _status.Text = If(message, T("Ready"))
        Catch ex As OperationCanceledException
            _status.Text = T("Changed")
        Catch ex As Exception
            ' Any failure leaves the schema unready, which keeps Update disabled until a later
            ' refresh succeeds.
            _schemaReady = False
            _status.Text = ErrorText(ex)
        Finally
            _initializing = False
            _cancellation = Nothing
            cancellation.Dispose()
            Busy(False)
            ' Completes a close requested while busy, after Busy(False) has restored the UI.
            If _closing Then Close()
        End Try
    End Function

    ''' <summary>
    ''' Computes statistics for the current snapshot with the selected weight, grade and factor,
    ''' loading only the values those fields need.
    ''' </summary>
    Private Async Function CalculateAsync(cancellation As CancellationToken) As Task
        If _snapshot Is Nothing Then Return
        Dim capture = _snapshot, weight = TryCast(_weight.SelectedItem, BlockFieldDef), grade = TryCast(_grade.SelectedItem, BlockFieldDef), factor = TryCast(_factor.SelectedItem, BlockFieldDef)
        ' The "None" placeholder (Index -1) means no weight or factor.
        If weight?.Index < 0 Then weight = Nothing
        If factor?.Index < 0 Then factor = Nothing
        ' Removes duplicate field indices so a field picked twice is loaded once; for example,
        ' weight and grade both at index 3 load one field.
        Dim arguments = {weight, grade, factor}.Where(Function(f) f IsNot Nothing).GroupBy(Function(f) f.Index).Select(Function(g) g.First()).ToArray()
        Dim result = Await Task.Run(Function()
                                        BlockReportOperations.LoadFields(capture, arguments, cancellation, Nothing)
                                        Return BlockInformation.Calculate(capture.Blocks, weight, grade, factor, cancellation)
                                    End Function, cancellation)
        ' Verifies the source is unchanged before the new result replaces the displayed one.
        MelviLor.BlockInformationOperations.CheckCurrent(_project, SourceIndex(), capture)
        LastResult = result
        DrawTable(result, grade)
    End Function

    ''' <summary>
    ''' Recomputes from the existing snapshot without re-reading metadata or schema; used when the
    ''' weight, factor or grade selection changes.
    ''' </summary>
    Public Async Function RecalculateAsync() As Task
        If _snapshot Is Nothing OrElse _busy OrElse _closed Then Return
        Busy(True)
        _status.Text = T("Reading")
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        Try
            Await CalculateAsync(cancellation.Token)
            _status.Text = T("Ready")
        Catch ex As OperationCanceledException
            _status.Text = T("Changed")
        Catch ex As Exception
            _status.Text = ErrorText(ex)
        Finally
            _cancellation = Nothing
            cancellation.Dispose()
            Busy(False)
            If _closing Then Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the shared value or formula into the checked fields of every block in the chosen
    ''' scope. The database is written first when the source is linked, then the model change is
    ''' applied and the dialog refreshes with a summary message.
    ''' </summary>
    Public Async Function UpdateAsync() As Task
        Dim hasDatabaseFields As Boolean, fieldMessage As String = Nothing
        If Not _update.IsEnabled OrElse _busy Then Return
        Dim updates = ChosenUpdates()
        Dim capture = _snapshot
        Dim groupIndex = SourceIndex()
        Dim chosenScope = Scope()
        ' Database keys are built from block indices and de-duplicated, so the confirmed count and
        ' the update affect each key once.
        Dim blocks = capture.Blocks.Where(Function(b) BlockInformation.Matches(b, chosenScope)).Select(Function(b) New BlockDatabaseKey(b.Idx, b.Idy, b.Idz)).Distinct().ToArray()
        hasDatabaseFields = BlockDatabaseUpdater.HasSource(capture.Context)
        Dim formulaExpression = updates.FirstOrDefault(Function(update) update.Expression IsNot Nothing)?.Expression
        ' Only one expression is used; ChosenUpdates yields the same normalised text for every
        ' numeric column, so the first one found stands for all.
        If Not _confirm(T(If(hasDatabaseFields, "ConfirmUpdateLinked", "ConfirmUpdate"), blocks.Length, String.Join(", ", updates.Select(Function(update) update.Column.Name)), T(chosenScope.ToString())) & If(hasDatabaseFields, System.Environment.NewLine & BlockDatabaseOperations.Destination(capture.Context), "") & If(formulaExpression IsNot Nothing, Environment.NewLine & DatabaseFormulaDialog.T("Expression") & ": " & formulaExpression, "")) Then Return
        Busy(True)
        _status.Text = T("Updating")
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        Dim databaseUpdates As IReadOnlyDictionary(Of BlockDatabaseKey, IReadOnlyList(Of BlockDatabaseFieldUpdate)) = Nothing, hasModelUpdates As Boolean = False
        Try
            ' All field values are loaded so the model command and formula evaluation see complete
            ' block data.
            Await Task.Run(Sub() BlockReportOperations.LoadFields(capture, capture.Fields, cancellation.Token, Nothing), cancellation.Token)
            ' Linked formula: the updater evaluates the expression against the database and
            ' returns per-key rows, which are later applied to the model.
            If formulaExpression IsNot Nothing AndAlso hasDatabaseFields Then
                Dim progress = WriteProgress(cancellation)
                Dim result = Await Task.Run(
                    Function()
                        Return _updater.UpdateFieldsFormula(capture.Context, blocks, updates.Select(Function(u) u.Column).ToArray(), formulaExpression, cancellation.Token, progress)
                    End Function, cancellation.Token)
                databaseUpdates = result.Rows
                hasModelUpdates = True
            ElseIf formulaExpression IsNot Nothing Then
                Dim formula = DatabaseNumericFormula.Compile(formulaExpression, _formulaFields, FormulaEngine())
                Dim fields = capture.Fields.ToDictionary(Function(f) f.Name, StringComparer.Ordinal)
                Dim plans = New Dictionary(Of BlockDatabaseKey, IReadOnlyList(Of BlockDatabaseFieldUpdate))
                For Each block In capture.Blocks.Where(Function(b) BlockInformation.Matches(b, chosenScope))
                    cancellation.Token.ThrowIfCancellationRequested()
                    ' Field values are looked up by exact name. A block without values, or with
                    ' too few, passes Nothing for that field to the formula.
                    Dim calculated = formula(Function(name) If(block.Values IsNot Nothing AndAlso fields(name).Index < block.Values.Length, block.Values(fields(name).Index), Nothing))
                    plans(New BlockDatabaseKey(block.Idx, block.Idy, block.Idz)) = updates.Select(Function(u) New BlockDatabaseFieldUpdate(u.Column, DatabaseNumericFormula.ConvertResult(u.Column, calculated), Nothing)).ToArray()
                Next
                databaseUpdates = plans
            End If
            ' The model command is prepared before the plain database write, so preparation errors
            ' stop the update before the database changes.
            Dim clip = MelviLor.BlockInformationOperations.PrepareUpdate(_project, groupIndex, capture, chosenScope, updates, T("Title"), databaseUpdates)
            If hasDatabaseFields AndAlso formulaExpression Is Nothing Then
                Dim progress = WriteProgress(cancellation)
                Await Task.Run(Function()
                                   Return _updater.UpdateFields(capture.Context, blocks, updates, cancellation.Token, progress)
                               End Function, cancellation.Token)
                hasModelUpdates = True
            End If
            MelviLor.BlockInformationOperations.CheckCurrent(_project, groupIndex, capture)
            ' Marks the following project edits as the dialog's own, so ProjectChanged does not
            ' cancel or refresh in the middle.
            _applying = True
            ' With a linked source the command is executed directly and followed by a change
            ' notification; otherwise it goes through the project's EjecutarComando.
            If hasDatabaseFields Then
                clip.Execute()
                _project.NotifyProyectoModificado()
            Else
                _project.EjecutarComando(clip)
            End If
            fieldMessage = T("Updated", blocks.Length, updates.Count)
        Catch ex As OperationCanceledException
            _status.Text = T("Cancelled")
        Catch ex As Exception
            ' Once the database has been written, an error gets an extra first line warning that
            ' the database changed even though the model step failed.
            _status.Text = If(hasModelUpdates, T("DatabaseUpdatedModelChanged") & Environment.NewLine, "") & ErrorText(ex)
        Finally
            _applying = False
            _cancellation = Nothing
            cancellation.Dispose()
            Busy(False)
        End Try
        ' A pending close wins over the follow-up refresh; the refresh runs only after a completed
        ' update.
        If _closing Then
            Close()
        ElseIf fieldMessage IsNot Nothing Then
            Await RefreshAsync(fieldMessage)
        End If
    End Function

    ''' <summary>
    ''' Deletes the database rows of every block in the given scope and then detaches the model
    ''' group from the database. It requires an idle dialog, a snapshot and a linked source, and
    ''' confirms with the block count, scope, group name and destination.
    ''' </summary>
    Public Async Function DeleteAsync(scopeValue As BlockActivityScope) As Task
        If _busy OrElse _snapshot Is Nothing OrElse Not BlockDatabaseUpdater.HasSource(_snapshot.Context) Then Return
        Dim capture = _snapshot
        Dim groupIndex = SourceIndex()
        Dim blocks = capture.Blocks.Where(Function(b) BlockInformation.Matches(b, scopeValue)).Select(Function(b) New BlockDatabaseKey(b.Idx, b.Idy, b.Idz)).Distinct().ToArray()
        If blocks.Length = 0 OrElse Not _confirm(T("ConfirmDelete", blocks.Length, T(scopeValue.ToString()), capture.Name, BlockDatabaseOperations.Destination(capture.Context))) Then Return
        Busy(True)
        _status.Text = T("Deleting")
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        Dim deleteResult As BlockDatabaseDeleteResult = Nothing, fieldMessage As String = Nothing
        Try
            Await Task.Run(Sub() MelviLor.BlockReportOperations.LoadFields(capture, capture.Fields, cancellation.Token, Nothing), cancellation.Token)
            MelviLor.BlockInformationOperations.CheckCurrent(_project, groupIndex, capture)
            ' Field values are loaded and cached in the project before any rows are deleted.
            MelviLor.BlockInformationOperations.CacheFields(_project, groupIndex, capture)
            Dim progress = WriteProgress(cancellation)
            deleteResult = Await Task.Run(Function() _updater.Delete(capture.Context, blocks, cancellation.Token, progress, Nothing), cancellation.Token)
            _applying = True
            ' Detaching only follows a finished delete; the result message reports deleted and
            ' not-found counts.
            MelviLor.BlockInformationOperations.Detach(_project, groupIndex, capture)
            fieldMessage = T("Deleted", deleteResult.Deleted, deleteResult.NotFound)
        Catch ex As BlockDatabaseDeleteException
            _applying = True
            MelviLor.BlockInformationOperations.Detach(_project, groupIndex, _snapshot)
            fieldMessage = T("DeleteUnknownDetached") & Environment.NewLine & BlockDatabaseDialog.T("UnknownOutcome")
        Catch ex As OperationCanceledException
            _status.Text = T("Cancelled")
        Catch ex As Exception
            _status.Text = ErrorText(ex)
        Finally
            _applying = False
            _cancellation = Nothing
            cancellation.Dispose()
            Busy(False)
        End Try
        If _closing Then
            Close()
        ElseIf fieldMessage IsNot Nothing Then
            Await RefreshAsync(fieldMessage)
        End If
    End Function

    ''' <summary>
    ''' Reacts to project changes made outside this dialog. A running operation is cancelled, and
    ''' its own cleanup reports the change.
    ''' </summary>
    Private Sub ProjectChanged()
        If _applying OrElse _closed Then Return
        If _busy Then
            _cancellation?.Cancel()
            Return
        End If
        ' When idle, the refresh is queued on the dispatcher, so it runs after the change
        ' notification has returned rather than inside it.
        Dispatcher.BeginInvoke(New Action(Async Sub() Await RefreshAsync()))
    End Sub
End Class
