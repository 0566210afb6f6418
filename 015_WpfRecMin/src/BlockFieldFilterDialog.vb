' Builds the block field filter window in code and drives its cascade. Choosing a block loads the
' filterable fields, choosing a field rebuilds the comparison list and resets the value, and
' editing the comparison or value reruns the preview. _loading suppresses these handlers while
' lists are repopulated; each step then calls the next one explicitly, passing on an optional
' completion text to show above the new status. _cancellation marks a running apply, during which
' project changes are ignored, value queries are refused and closing is deferred. _active turns
' false once the window closes or DeactivateProject runs, which stops the pending steps.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Blocks
Imports GarmeRen

Public Class BlockFieldFilterDialog
    Inherits ParameterWindow

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Called with the group index after blocks are changed.
    ''' </summary>
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _blocks As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _fields As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _comparison As New ComboBox
    Private ReadOnly _value As New TextBox With {.Text = "0"}
    Private ReadOnly _values As New ComboBox With {
        .DisplayMemberPath = "Label",
        .MinWidth = 220,
        .MaxDropDownHeight = 250,
        .Margin = New Thickness(8, 0, 0, 0)
    }
    Private ReadOnly _queryValues As New Button With {.Padding = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _valuesStatus As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 8)}
    Private _valuesCancellation As CancellationTokenSource
    ''' <summary>
    ''' True when the selected field holds strings; it decides between text and numeric comparisons.
    ''' </summary>
    Private _textField As Boolean
    Private ReadOnly _range As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _deactivate As New Button With {.MinWidth = 170, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    Private ReadOnly _delete As New Button With {.MinWidth = 150, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    Private _analysisCancellation As CancellationTokenSource
    Private _cancellation As CancellationTokenSource
    Private _active As Boolean = True
    ''' <summary>
    ''' Set while combo boxes are repopulated, so their change events do not start LoadFields,
    ''' FieldChanged or Analyze halfway through.
    ''' </summary>
    Private _loading As Boolean
    ''' <summary>
    ''' Set when a close arrives during an apply; ApplyMatches then closes the window when it ends.
    ''' </summary>
    Private _closingRequested As Boolean
    ''' <summary>
    ''' Preview from the last finished analysis; both are Nothing whenever no apply is allowed.
    ''' </summary>
    Private _snapshot As BlockFieldFilterOperations.SnapshotData
    Private _result As BlockFieldFilterResult

    ''' <summary>
    ''' Looks up a text in the BlockFieldFilter section of the localization service.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("BlockFieldFilter", key, args)
    End Function

    Public Sub New(project As ProyectoGeom, sourceIndex As Integer, refresh As Action(Of Integer))
        _project = project
        _refresh = refresh
        Localize(Me, Window.TitleProperty, "BlockFieldFilter", "Title")
        Width = 560
        SizeToContent = SizeToContent.Height
        Dim lowestMaxHeight As Double = 420.0
        ' Never below 420; e.g. a work area 1040 high gives 980.
        MaxHeight = Math.Max(lowestMaxHeight, System.Windows.SystemParameters.WorkArea.Height - 60)
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ' Local brushes, so the resource references below resolve to white and black within this
        ' window.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Dim root As New StackPanel With {.Margin = New Thickness(18)}
        ' Each input gets a localized label above it and the same margin and colors.
        For Each item In New Tuple(Of String, Control)() {
            Tuple.Create("Blocks", CType(_blocks, Control)),
            Tuple.Create("Field", CType(_fields, Control)),
            Tuple.Create("Comparison", CType(_comparison, Control)),
            Tuple.Create("Value", CType(_value, Control))
        }
            Dim label = Localized(Of TextBlock)(New TextBlock With {.Text = T(item.Item1)}, TextBlock.TextProperty, "BlockFieldFilter", item.Item1)
            label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            root.Children.Add(label)
            item.Item2.Margin = New Thickness(0, 4, 0, 12)
            item.Item2.Foreground = Brushes.Black
            item.Item2.Background = Brushes.White
            root.Children.Add(item.Item2)
        Next
        Dim valuePanel As New DockPanel With {.Margin = New Thickness(0, 0, 0, 6)}
        Localize(_queryValues, ContentControl.ContentProperty, "BlockFieldFilter", "QueryValues")
        _queryValues.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _queryValues.SetResourceReference(Control.BackgroundProperty, "ParameterButtonBrush")
        _values.Foreground = Brushes.Black
        _values.Background = Brushes.White
        valuePanel.Children.Add(_queryValues)
        valuePanel.Children.Add(_values)
        root.Children.Add(valuePanel)
        root.Children.Add(_valuesStatus)
        root.Children.Add(_range)
        Dim hint = Localized(Of TextBlock)(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 0)}, _
                                          TextBlock.TextProperty, "BlockFieldFilter", "Hint")
        For Each text As TextBlock In {_range, _status, _valuesStatus, hint}
            text.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Next
        root.Children.Add(hint)
        root.Children.Add(_status)
        Dim commandPanel As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_delete, ContentControl.ContentProperty, "BlockFieldFilter", "Delete")
        Localize(_close, ContentControl.ContentProperty, "BlockFieldFilter", "Close")
        Localize(_deactivate, ContentControl.ContentProperty, "BlockFieldFilter", "Deactivate")
        For Each button In {_deactivate, _delete, _close}
            button.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            button.SetResourceReference(Control.BackgroundProperty, "ParameterButtonBrush")
            commandPanel.Children.Add(button)
        Next
        root.Children.Add(commandPanel)
        Dim scroll As New ScrollViewer With {.Content = root, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroll
        AddHandler _blocks.SelectionChanged, Sub() LoadFields()
        AddHandler _fields.SelectionChanged, Sub() FieldChanged()
        AddHandler _comparison.SelectionChanged, Sub() Analyze()
        AddHandler _value.TextChanged, Sub() Analyze()
        AddHandler _queryValues.Click, Sub() QueryValues()
        AddHandler _values.SelectionChanged, Sub()
                                                 Dim choice = TryCast(_values.SelectedItem, ValueChoice)
                                                 If choice IsNot Nothing Then _value.Text = choice.Value
                                             End Sub
        AddHandler _deactivate.Click, AddressOf DeactivateBlocks
        AddHandler _delete.Click, AddressOf DeleteBlocks
        AddHandler _close.Click, Sub() Close()
        AddHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' Stops background work and detaches from the project, so its change events no longer
        ' reach this window.
        AddHandler Closed, Sub()
                               _active = False
                               _analysisCancellation?.Cancel()
                               _valuesCancellation?.Cancel()
                               RemoveHandler _project.ProyectoModificado, AddressOf SourcesChanged
                           End Sub
        ' While an apply runs, the close is deferred. The apply's token is cancelled, and the flag
        ' makes ApplyMatches call Close in its Finally, once _cancellation is Nothing again.
        AddHandler Closing, Sub(sender As Object, e As CancelEventArgs)
                                If _cancellation IsNot Nothing Then
                                    _closingRequested = True
                                    _cancellation.Cancel()
                                    e.Cancel = True
                                End If
                            End Sub
        ' Initial load; the cascade ends in the first Analyze.
        RefreshSources(sourceIndex)
    End Sub

    Private Sub RefreshSources(index As Integer, Optional completion As String = Nothing)
        ' Suppresses LoadFields from the SelectionChanged events raised by the next two
        ' assignments; LoadFields is called once explicitly below.
        _loading = True
        Dim sources = BlockT3Operations.Sources(_project, TipoEntidad.Bloque).Select(
            Function(i) New BlockT3Dialog.Choice With {.Index = i, .Name = _project.Bloques.Groups(i).Name}).ToList()
        _blocks.ItemsSource = sources
        ' Keeps the requested group if it is still offered, otherwise takes the first. With no
        ' sources the selection is Nothing and Analyze reports NoSources.
        _blocks.SelectedItem = If(sources.FirstOrDefault(
            Function(choice) choice.Index = index), sources.FirstOrDefault())
        _loading = False
        LoadFields(completion)
    End Sub

    Private Sub LoadFields(Optional completion As String = Nothing)
        If _loading OrElse Not _active OrElse _project.IsDisposed Then Return
        Dim oldField = TryCast(_fields.SelectedItem, BlockFieldDef)
        Dim choice = TryCast(_blocks.SelectedItem, BlockT3Dialog.Choice)
        _loading = True
        Dim fields As New List(Of BlockFieldDef)
        If choice IsNot Nothing Then
            ' Only fields that BlockFieldFilter.IsFilterable accepts are listed, and each is a
            ' clone.
            fields = _project.Bloques.Groups(choice.Index).Fields.
                Where(Function(field) BlockFieldFilter.IsFilterable(field)).Select(Function(field) field.Clone()).ToList()
        End If
        _fields.ItemsSource = fields
        _fields.SelectedItem = If(fields.FirstOrDefault(
            Function(field) oldField IsNot Nothing AndAlso field.Index = oldField.Index AndAlso field.Name = oldField.Name), fields.FirstOrDefault())
        _loading = False
        FieldChanged(completion)
    End Sub

    Private Sub FieldChanged(Optional completion As String = Nothing)
        If _loading Then Return
        _valuesCancellation?.Cancel()
        _values.ItemsSource = Nothing
        _valuesStatus.Text = ""
        Dim field = TryCast(_fields.SelectedItem, BlockFieldDef)
        Dim oldText = _textField
        Dim oldComparison = _comparison.SelectedIndex
        ' String fields use text comparisons; any other type, or no field, uses numeric ones.
        _textField = field IsNot Nothing AndAlso field.DataType = BlockFieldType.String
        _loading = True
        _comparison.Items.Clear()
        Dim comparisons = If(_textField, {"Equal", "NotEqual", "Contains", "NotContains", "StartsWith", "EndsWith"},
                                          {"GreaterOrEqual", "Greater", "Less", "LessOrEqual", "Equal", "NotEqual"})
        For Each comparison In comparisons
            _comparison.Items.Add(LocalizedChoice("BlockFieldFilter", comparison))
        Next
        ' The old comparison is kept only when the field kind did not change, because the two
        ' lists map the same index to different enum values.
        _comparison.SelectedIndex = If(oldText = _textField AndAlso oldComparison >= 0, oldComparison, 0)
        ' Changing kind resets the value to "" or "0"; the TextChanged event this raises is
        ' ignored because _loading is set.
        If oldText <> _textField Then _value.Text = If(_textField, "", "0")
        _loading = False
        _queryValues.IsEnabled = field IsNot Nothing AndAlso _active AndAlso _cancellation Is Nothing
        Analyze(completion)
    End Sub

    Private Sub SourcesChanged()
        ' Ignored during an apply, because ApplyMatches reloads the sources itself when it ends.
        If _active AndAlso Not _project.IsDisposed AndAlso _cancellation Is Nothing Then
            Dim choice = TryCast(_blocks.SelectedItem, BlockT3Dialog.Choice)
            ' With no selection, -1 lets RefreshSources fall back to the first source.
            RefreshSources(If(choice Is Nothing, -1, choice.Index))
        End If
    End Sub

    ''' <summary>
    ''' Marks the window inactive, cancels background work and closes it. During an apply the close
    ''' is deferred, so the window is hidden until ApplyMatches closes it.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        _analysisCancellation?.Cancel()
        _valuesCancellation?.Cancel()
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub

End Class
