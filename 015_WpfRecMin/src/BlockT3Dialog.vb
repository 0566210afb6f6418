' A modal dialog for choosing a block group, a triangle mesh, a mode and a criterion, then running
' a block filter and an optional fraction calculation on background tasks. The constructor builds
' every control and fills the two source lists. Start runs DeleteBlocks, which captures a snapshot
' and reads all options on the UI thread. It then awaits BlockT3Filter.Calculate and, optionally,
' BlockT3Fractions.Calculate, and hands the results to BlockT3Operations.Apply. `_cancellation` is
' non-Nothing only while a run is in progress, and the Closing handler, SourcesChanged and Start
' re-entry all check it; `_active` turns False once the project is deactivated.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class BlockT3Dialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Pairs a group's display name with its index in the project. The combos show Name through
    ''' DisplayMemberPath, and RefreshSources restores a selection by matching Index.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Index As Integer
    End Class

    Private ReadOnly _saveFraction As New CheckBox With {
            .Margin = New Thickness(0, 10, 0, 6)}
    Private ReadOnly _onlyCalculate As New CheckBox With {
            .Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _fractionOptions As New StackPanel With {.Visibility = Visibility.Collapsed}
    Private ReadOnly _fractionRegion As New ComboBox With {.Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _fractionName As New TextBox With {.Text = "FRACCION_T3", .Margin = New Thickness(0, 4, 0, 6), .Padding = New Thickness(4)}
    Private ReadOnly _precision As New ComboBox With {.Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _percentage As New CheckBox With {.Margin = New Thickness(0, 4, 0, 6)}

    ''' <summary>
    ''' Called from the constructor after `_mode` has its items and initial selection. The
    ''' SelectionChanged handler is attached only here, so it does not run for that first selection.
    ''' </summary>
    Private Sub InitializeFractions(panel As StackPanel)
        With _saveFraction
            .SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        End With
        With _onlyCalculate
            .SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        End With
        With _percentage
            .SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        End With

        Localize(_saveFraction, ContentControl.ContentProperty, "BlockT3", "SaveFraction")
        Localize(_onlyCalculate, ContentControl.ContentProperty, "BlockT3", "OnlyCalculate")

        panel.Children.Add(_saveFraction)
        panel.Children.Add(_onlyCalculate)
        panel.Children.Add(_fractionOptions)

        ' Each label gets its text from T straight away and is also passed to Localized under the
        ' same key. The input control goes directly below its label.
        For Each parameter In {Tuple.Create(Of String, Control)("FractionRegion", _fractionRegion),
                               Tuple.Create(Of String, Control)("FractionName", _fractionName),
                               Tuple.Create(Of String, Control)("Precision", _precision)}
            _fractionOptions.Children.Add(Localized(New TextBlock With {.Text = T(parameter.Item1)}, TextBlock.TextProperty, "BlockT3", parameter.Item1))
            _fractionOptions.Children.Add(parameter.Item2)
            parameter.Item2.Foreground = Brushes.Black
            parameter.Item2.Background = Brushes.White
        Next

        ' The item order must match BlockT3Region, because DeleteBlocks casts
        ' `_fractionRegion.SelectedIndex` straight to that enum.
        For Each region In {"RegionInside", "RegionOutside", "RegionBelow", "RegionAbove"}
            _fractionRegion.Items.Add(LocalizedChoice("BlockT3", region))
        Next
        ' Index 1 (RegionOutside) is the value the mode handler would pick for mode 0 (Inside),
        ' which is selected before the handler is attached.
        _fractionRegion.SelectedIndex = 1
        For Each value In {5, 10, 20, 50}
            _precision.Items.Add(value)
        Next
        ' The boxed Integer 10 equals the added item 10, so the second entry is selected;
        ' DeleteBlocks reads it back with CInt.
        _precision.SelectedItem = 10

        Localize(_percentage, ContentControl.ContentProperty, "BlockT3", "DisplayPercentage")
        _fractionOptions.Children.Add(_percentage)
        _fractionOptions.Children.Add(Localized(New TextBlock With {.Text = T("FractionHint"), .TextWrapping = TextWrapping.Wrap}, TextBlock.TextProperty, "BlockT3", "FractionHint"))

        AddHandler _mode.SelectionChanged,
            Sub()
                ' Maps the mode index to a fraction region index: Inside→Outside, Outside→Inside,
                ' Below→Above and Above→Below. KeepAbove (4) maps to 3 (RegionAbove) and KeepBelow
                ' (5) to 2 (RegionBelow). Math.Max turns a cleared selection (-1) into index 0.
                _fractionRegion.SelectedIndex = {1, 0, 3, 2, 3, 2}(Math.Max(0, _mode.SelectedIndex))
                Localize(_hint, TextBlock.TextProperty, "BlockT3", If(_mode.SelectedIndex >= 4, "KeepHint", "Hint"))
            End Sub
        ' Keeps the two boxes consistent: checking "only calculate" forces "save fraction" on, and
        ' unchecking "save fraction" clears "only calculate".
        AddHandler _saveFraction.Checked, Sub() UpdateFractionControls()
        AddHandler _saveFraction.Unchecked,
            Sub()
                _onlyCalculate.IsChecked = False
                UpdateFractionControls()
            End Sub
        AddHandler _onlyCalculate.Checked,
            Sub()
                _saveFraction.IsChecked = True
                UpdateFractionControls()
            End Sub
        AddHandler _onlyCalculate.Unchecked, Sub() UpdateFractionControls()
    End Sub

    ''' <summary>
    ''' Mode and criterion are disabled while "only calculate" is checked, because DeleteBlocks then
    ''' skips the filter and never reads them. They also stay disabled once the dialog is inactive.
    ''' The start button label switches between CalculateOnly and Start.
    ''' </summary>
    Private Sub UpdateFractionControls()
        _fractionOptions.Visibility = If(_saveFraction.IsChecked, Visibility.Visible, Visibility.Collapsed)
        _mode.IsEnabled = _active AndAlso Not _onlyCalculate.IsChecked
        _criterion.IsEnabled = _mode.IsEnabled
        Localize(_start, ContentControl.ContentProperty, "BlockT3", If(_onlyCalculate.IsChecked, "CalculateOnly", "Start"))
    End Sub

    ''' <summary>
    ''' The name must start with a letter, followed by letters, digits or underscores, up to 63
    ''' characters in total; "FRACCION_T3" passes and "2T3" fails. An existing field matched
    ''' case-insensitively is accepted only if it is a Double made by T3ColumnQuadrature, so an
    ''' earlier fraction field can be reused but no other field is.
    ''' </summary>
    Private Function ValidateFractionField(group As BlockGroup, name As String) As Boolean
        If Not System.Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z][A-Za-z0-9_]{0,62}$") Then
            Localize(_status, TextBlock.TextProperty, "BlockT3", "InvalidFieldName")
            Return False
        End If

        Dim field = group.Fields.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        If field IsNot Nothing AndAlso (field.CalculationMethod <> "T3ColumnQuadrature" OrElse field.DataType <> BlockFieldType.Double) Then
            Localize(_status, TextBlock.TextProperty, "BlockT3", "FieldExists")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Looks up a key in the "BlockT3" localization section; args are passed to the service with
    ''' the key.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("BlockT3", key, args)
    End Function

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _blocks As New ComboBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _mesh As New ComboBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _mode As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _criterion As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _start As New Button() With {.MinWidth = 120, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _close As New Button() With {.MinWidth = 90, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _hint As New TextBlock With {.TextWrapping=TextWrapping.Wrap}
    Private ReadOnly _progress As New ProgressBar With {.Minimum = 0, .Maximum = 100, .Height = 12}
    ''' <summary>
    ''' Set at the start of a run and cleared in DeleteBlocks' Finally block; non-Nothing means a
    ''' calculation is in progress.
    ''' </summary>
    Private _cancellation As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' False after DeactivateProject; blocks new runs and source refreshes, and keeps inputs
    ''' disabled after a run ends.
    ''' </summary>
    Private _active As Boolean = True
    ''' <summary>
    ''' Set when a close is attempted during a run, so the Finally block can finish the close once
    ''' the run ends.
    ''' </summary>
    Private _closingRequested As Boolean


    ''' <summary>
    ''' `sourceIndex` preselects a block group. `refresh` is called with the block group index after
    ''' a run changes the project.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, sourceIndex As Integer, refresh As Action(Of Integer))
        _project = project
        _refresh = refresh

        Localize(Me, TitleProperty, "BlockT3", "Title")
        Width = 560
        SizeToContent = SizeToContent.Height
        ' Height follows content, capped at the work area minus 60 but never below 420; the
        ' ScrollViewer handles any overflow.
        MaxHeight = Math.Max(420, SystemParameters.WorkArea.Height - 60)
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Window-local resources give white/black brushes to everything bound to these keys, and
        ' the combos and text box are set to black on white explicitly.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")

        Dim panel As New StackPanel With {.Margin = New Thickness(18)}
        For Each parameter In {Tuple.Create(Of String, ComboBox)("Blocks", _blocks),
                               Tuple.Create(Of String, ComboBox)("Mesh", _mesh), Tuple.Create(Of String, ComboBox)("Mode", _mode),
                               Tuple.Create(Of String, ComboBox)("Criterion", _criterion)}
            panel.Children.Add(Localized(New TextBlock With {.Text = T(parameter.Item1)}, TextBlock.TextProperty, "BlockT3", parameter.Item1))
            panel.Children.Add(parameter.Item2)
            parameter.Item2.Foreground = Brushes.Black
            parameter.Item2.Background = Brushes.White
        Next
        _mode.Items.Add(LocalizedChoice("BlockT3", "Inside"))
        _mode.Items.Add(LocalizedChoice("BlockT3", "Outside"))
        _mode.SelectedIndex = 0
        _mode.Items.Add(LocalizedChoice("BlockT3", "Below"))
        _mode.Items.Add(LocalizedChoice("BlockT3", "Above"))
        _mode.Items.Add(LocalizedChoice("BlockT3", "KeepAbove"))
        _mode.Items.Add(LocalizedChoice("BlockT3", "KeepBelow"))
        _criterion.Items.Add(LocalizedChoice("BlockT3", "Centroid"))
        _criterion.Items.Add(LocalizedChoice("BlockT3", "WholeBlock"))
        _criterion.SelectedIndex = 0
        Localize(_hint, TextBlock.TextProperty, "BlockT3", "Hint")
        panel.Children.Add(_hint)

        InitializeFractions(panel)
        panel.Children.Add(_status)
        panel.Children.Add(_progress)

        Dim buttonPanel As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_start, ContentControl.ContentProperty, "BlockT3", "Start")
        Localize(_close, ContentControl.ContentProperty, "BlockT3", "Close")
        buttonPanel.Children.Add(_start)
        buttonPanel.Children.Add(_close)
        panel.Children.Add(buttonPanel)
        Dim scroller As New ScrollViewer With {.Content = panel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroller

        ' -1 for the mesh matches no index, so the first available mesh is selected.
        RefreshSources(sourceIndex, -1)
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf DeleteBlocks
        AddHandler _close.Click, Sub() Close()

        ' The handler is removed on Closed so the project no longer calls into a closed window.
        AddHandler _project.ProyectoModificado, AddressOf SourcesChanged
        AddHandler Closed, Sub() RemoveHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' While a run is active, closing only requests cancellation and keeps the window open. The
        ' Finally block in DeleteBlocks calls Close again after clearing `_cancellation`, and this
        ' handler then lets it through.
        AddHandler Closing,
      Sub(sender, e)
          If _cancellation IsNot Nothing Then
              _closingRequested = True
              _cancellation.Cancel()
              Localize(_status, TextBlock.TextProperty, "BlockT3", "Canceling")
              e.Cancel = True
          End If
      End Sub
    End Sub

    ''' <summary>
    ''' Rebuilds both lists from BlockT3Operations.Sources for blocks and triangles. It keeps the
    ''' requested index if still present, otherwise takes the first entry; for example, if index 3
    ''' is gone, the first choice is selected. Start is enabled only when both lists have a
    ''' selection; otherwise the status shows NoSources.
    ''' </summary>
    Private Sub RefreshSources(blockIndex As Integer, meshIndex As Integer)
        For Each combo In {Tuple.Create(_blocks, TipoEntidad.Bloque, blockIndex),
                           Tuple.Create(_mesh, TipoEntidad.Triangulo, meshIndex)}
            Dim choices = BlockT3Operations.Sources(_project, combo.Item2).Select(Function(i) New Choice With {.Index = i, .Name = _project.GetGroup(combo.Item2, i).Name}).ToList()
            combo.Item1.ItemsSource = choices
            combo.Item1.SelectedItem = If(choices.FirstOrDefault(Function(c) c.Index = combo.Item3), choices.FirstOrDefault())
        Next
        _start.IsEnabled = _blocks.SelectedItem IsNot Nothing AndAlso _mesh.SelectedItem IsNot Nothing
        If Not _start.IsEnabled Then Localize(_status, TextBlock.TextProperty, "BlockT3", "NoSources")
    End Sub

    ''' <summary>
    ''' Ignored during a run so the selection stays fixed while the snapshot is in use; the Finally
    ''' block refreshes the lists afterwards anyway.
    ''' </summary>
    Private Sub SourcesChanged()
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        Dim blockChoice = TryCast(_blocks.SelectedItem, Choice)
        Dim meshChoice = TryCast(_mesh.SelectedItem, Choice)
        RefreshSources(If(blockChoice Is Nothing, -1, blockChoice.Index), If(meshChoice Is Nothing, -1, meshChoice.Index))
    End Sub

    ''' <summary>
    ''' During a run, the Closing handler cancels this Close and sets `_closingRequested`, so Hide
    ''' keeps the window out of sight until the run ends. With `_active` False, the run throws
    ''' OperationCanceledException instead of applying anything.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub


    ''' <summary>
    ''' Async Sub event handler; every failure after the snapshot is caught below and shown in the
    ''' status line.
    ''' </summary>
    Private Async Sub DeleteBlocks(sender As Object, e As RoutedEventArgs)
        Dim blockChoice = TryCast(_blocks.SelectedItem, Choice)
        Dim meshChoice = TryCast(_mesh.SelectedItem, Choice)
        If blockChoice Is Nothing OrElse meshChoice Is Nothing OrElse _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return

        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim snapshot As BlockT3Operations.SnapshotData
        Try
            ' Capture's ArgumentException message is used directly as a localization key.
            snapshot = BlockT3Operations.Capture(_project, blockChoice.Index, meshChoice.Index)
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockT3", ex.Message)
            Return
        End Try
        ' Index 4 (KeepAbove) gives region Above and index 5 (KeepBelow) gives Below. keepAbove is
        ' True for both; it is passed to the filter and selects the KeepFinished message.
        Dim keepAbove = _mode.SelectedIndex >= 4
        Dim region = {BlockT3Region.Inside, BlockT3Region.Outside,
                      BlockT3Region.Below, BlockT3Region.Above,
                      BlockT3Region.Above, BlockT3Region.Below}(_mode.SelectedIndex)
        ' Relies on the criterion items being added in the same order as BlockT3Criterion.
        Dim criterion = CType(_criterion.SelectedIndex, BlockT3Criterion)
        ' All options are read here on the UI thread, because the background tasks must not touch
        ' WPF controls.
        Dim saveFraction = _saveFraction.IsChecked
        Dim onlyCalculate = _onlyCalculate.IsChecked
        Dim fractionRegion = CType(_fractionRegion.SelectedIndex, BlockT3Region)
        Dim fractionName = _fractionName.Text.Trim()
        Dim precision = CInt(_precision.SelectedItem)
        Dim percentage = _percentage.IsChecked
        ' Validation needs the snapshot's block group fields. It returns before `_cancellation` is
        ' set, so the inputs stay enabled.
        If saveFraction AndAlso Not ValidateFractionField(snapshot.BlockGroup, fractionName) Then Return
        Dim cancellation As New System.Threading.CancellationTokenSource()
        _cancellation = cancellation

        ' Close stays enabled and is relabeled Cancel; its Close call is turned into a
        ' cancellation by the Closing handler.
        For Each control In {CType(_blocks, Control), _mesh, _mode, _criterion, _start}
            control.IsEnabled = False
        Next
        _fractionOptions.IsEnabled = False
        _saveFraction.IsEnabled = False
        _onlyCalculate.IsEnabled = False
        Localize(_close, ContentControl.ContentProperty, "BlockT3", "Cancel")
        Localize(_status, TextBlock.TextProperty, "BlockT3", "Calculating")
        _progress.Value = 0
        _progress.IsIndeterminate = True

        Try
            ' Progress is created on the UI thread, so reports arrive there. The identity check
            ' drops late reports once this run's source is cleared or replaced.
            Dim progress As New Progress(Of Integer)(Sub(value)
                                                         If _cancellation IsNot cancellation Then Return
                                                         _progress.IsIndeterminate = False
                                                         _progress.Value = value
                                                     End Sub)
            Dim result As BlockT3FilterResult
            If onlyCalculate.GetValueOrDefault() Then
                ' Only calculating: no block is marked for removal (an all-False array the length
                ' of the snapshot's blocks) and all counts are zero.
                result = New BlockT3FilterResult(New Boolean(snapshot.Blocks.Length - 1) {}, 0, 0, 0)
            Else
                result = Await Task.Run(Function() BlockT3Filter.Calculate(snapshot.Blocks, snapshot.Mesh,
                                                                           region, criterion, cancellation.Token,
                                                                           progress, keepAbove), cancellation.Token)
            End If
            Dim fractions As Nullable(Of Double)() = Nothing
            If saveFraction.GetValueOrDefault Then
                Localize(_status, TextBlock.TextProperty, "BlockT3", "CalculatingFractions")
                ' The fraction calculation receives `result.Remove`, the same mask used later to
                ' count kept blocks.
                fractions = Await Task.Run(Function() BlockT3Fractions.Calculate(snapshot.Blocks, snapshot.Mesh,
                                                                                 fractionRegion, precision, result.Remove, cancellation.Token,
                                                                                 progress), cancellation.Token)
            End If
            ' The last cancellation point before Apply. A deactivated project or disposed project
            ' is also treated as a cancellation, so nothing is written.
            cancellation.Token.ThrowIfCancellationRequested()
            If Not _active OrElse _project.IsDisposed Then Throw New OperationCanceledException()
            ' `count` is used below as the number of blocks removed, and the command text differs
            ' when only fractions are calculated.
            Dim count = BlockT3Operations.Apply(_project, snapshot, result, T(If(onlyCalculate, "FractionCommand", "Command")), fractions,
                                                fractionName, fractionRegion, precision, percentage.Value)
            If count > 0 OrElse saveFraction.GetValueOrDefault() Then
                _refresh(blockChoice.Index)
            End If
            ' Example: 1000 blocks with count 200 reports 200 and 800, plus the boundary and
            ' uncertain counts; Axis 0, 1 or 2 is shown as X, Y or Z.
            _status.Text = If(onlyCalculate, T("OnlyFinished", snapshot.Blocks.Length),
                          T(If(keepAbove, "KeepFinished", "Finished"), count, snapshot.Blocks.Length - count,
                      result.Boundary, result.Uncertain, {"X", "Y", "Z"}(result.Axis)))
            If saveFraction.GetValueOrDefault() Then
                ' Counts kept blocks that received a value. The last number is kept blocks without
                ' one: 1000 blocks, 200 removed and 750 calculated gives 50.
                Dim calculatedCount = fractions.Where(Function(v, i) Not result.Remove(i) AndAlso v.HasValue).Count()
                _status.Text &= Environment.NewLine & T("FractionsFinished",
                                                        fractionName, calculatedCount, snapshot.Blocks.Length - count - calculatedCount)
            End If
        Catch ex As OperationCanceledException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockT3", "Canceled")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            ' InvalidSource and ChangedSource are shown under their own keys, InvalidMesh and
            ' NoVolume both show the InvalidMesh text, and any other message is formatted into
            ' Failed.
            Dim coded = {"InvalidSource", "ChangedSource", "InvalidMesh", "NoVolume"}
            _status.Text = If(coded.Contains(ex.Message),
                              T(If({"InvalidSource", "ChangedSource"}.Contains(ex.Message), ex.Message, "InvalidMesh")),
                              T("Failed", ex.Message))
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockT3", "Failed", ex.Message)
        Finally
            ' Cleared first so that the Closing handler, SourcesChanged and late progress reports
            ' all see that the run has ended.
            _cancellation = Nothing
            cancellation.Dispose()
            _progress.IsIndeterminate = False
            If _active AndAlso Not _project.IsDisposed Then
                ' RefreshSources may overwrite the status with NoSources, so the result text is
                ' saved and restored.
                Dim status = _status.Text
                RefreshSources(blockChoice.Index, meshChoice.Index)
                _status.Text = status
            End If
            ' Start is not re-enabled here: RefreshSources set it when active, and otherwise it
            ' stays disabled from the start of the run.
            _blocks.IsEnabled = _active
            _mesh.IsEnabled = _active
            _mode.IsEnabled = _active
            _criterion.IsEnabled = _active
            Localize(_close, ContentControl.ContentProperty, "BlockT3", "Close")
            _fractionOptions.IsEnabled = _active
            _saveFraction.IsEnabled = _active
            _onlyCalculate.IsEnabled = _active
            ' Reapplies the "only calculate" rule, which can disable mode and criterion again
            ' after they were enabled just above.
            UpdateFractionControls()
            ' Finishes a close requested during the run; `_cancellation` is now Nothing, so the
            ' Closing handler allows it.
            If _closingRequested Then Close()
        End Try
    End Sub

End Class
