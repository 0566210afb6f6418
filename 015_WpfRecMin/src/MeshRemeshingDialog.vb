' A WPF dialog that collects isotropic remeshing parameters for a mesh chosen from the project,
' runs the remesh off the UI thread and adds the result to the project as new geometry. The
' constructor builds the form, restores the last-used values from a preferences store, and wires
' every input so that UpdateControls keeps the enabled state in step. RemeshAsync captures a
' snapshot of the source on a worker thread, remeshes it with progress reports, applies the result
' and writes statistics to the status text. The _cancellation field doubles as the running flag:
' while it is set, inputs are disabled, Close acts as Cancel and closing the window only hides it.
' Parameters are saved when a run starts and again when the window closes.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports MelviLor
Imports GalvaRo.Surfaces
Imports RMFreeCore.Localization

Partial Public Class MeshRemeshingDialog

    Inherits ParameterWindow
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    ''' <summary>
    ''' Items are the Choice objects from AvailableChoices, shown by their Name.
    ''' </summary>
    Private ReadOnly _source As ComboBox = New ComboBox With {.DisplayMemberPath = NameOf(MeshIntersectionDialog.Choice.Name)}
    Private ReadOnly _name As TextBox = New TextBox
    Private ReadOnly _length As TextBox = New TextBox With {.Text = "5"}
    Private ReadOnly _deviation As TextBox = New TextBox With {.Text = "0.25"}
    Private ReadOnly _volume As TextBox = New TextBox With {.Text = "2"}
    ''' <summary>
    ''' Only these four counts are offered, so RestoreParameters falls back to 5 when a remembered
    ''' count is not one of them.
    ''' </summary>
    Private ReadOnly _iterations As ComboBox = New ComboBox With {.ItemsSource = {3, 5, 8, 12}, .SelectedItem = 5}
    Private ReadOnly _boundary As CheckBox = New CheckBox With {.IsChecked = True}
    Private ReadOnly _features As CheckBox = New CheckBox With {.IsChecked = True}
    Private ReadOnly _angle As TextBox = New TextBox With {.Text = "45"}
    Private ReadOnly _adaptive As CheckBox = New CheckBox
    Private ReadOnly _smooth As CheckBox = New CheckBox
    ''' <summary>
    ''' Snaps to whole values from 1 to 10; the value is used only while smoothing is checked,
    ''' otherwise RemeshAsync passes 0.
    ''' </summary>
    Private ReadOnly _intensity As Slider = New Slider With {
        .Minimum = 1, .Maximum = 10, .Value = 3, .IsSnapToTickEnabled = True, .TickFrequency = 1
    }
    Private ReadOnly _status As TextBlock = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _progress As ProgressBar = New ProgressBar With {.Height = 16, .Maximum = 100, .Visibility = Visibility.Collapsed}
    Private ReadOnly _start As Button = New Button With {.MinWidth = 145, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
    Private ReadOnly _close As Button = New Button With {.MinWidth = 100, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Non-null only while a remesh runs. UpdateControls, the Close button, the Closing handler and
    ''' the progress callback all read it to tell whether work is in progress.
    ''' </summary>
    Private _cancellation As System.Threading.CancellationTokenSource
    Private ReadOnly _preferences As TriangulationProcessingPreferences
    Private ReadOnly _memory As MeshRemeshingMemory
    Private ReadOnly _backgroundCalculation As BackgroundCalculation
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("MeshRemeshing", key, args)
    End Function
    Public Shared Function AvailableChoices(project As ProyectoGeom) As List(Of MeshIntersectionDialog.Choice)
        ' Keeps the intersection dialog's choices for which TaubinSmoothingOperations reports the
        ' index as available; RemeshAsync calls it again to check that the source still qualifies.
        Return MeshIntersectionDialog.AvailableChoices(project).Where(Function(c) TaubinSmoothingOperations.Available(project, c.Index)).ToList
    End Function
    Sub New(project As ProyectoGeom, refresh As Action(Of Integer), Optional selectedIndex As Integer = -1, Optional preferencesPath As String = Nothing)
        _project = project
        _refresh = refresh
        ' _memory is read once here, updated in place by RememberParameters and saved back through
        ' the same preferences object.
        _preferences = New TriangulationProcessingPreferences("MeshRemeshingLastParameters.json", preferencesPath)
        _memory = _preferences.Read(Of MeshRemeshingMemory)()

        Title = T("Title")
        Width = 650
        SizeToContent = SizeToContent.Height
        MaxHeight = SystemParameters.WorkArea.Height - 50
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ShowInTaskbar = False

        Dim form As StackPanel = New StackPanel With {.Margin = New Thickness(20)}
        ' Puts a localized label above each control and gives the control uniform padding.
        Dim add As Action(Of String, Control) =
            Sub(key, control)
                form.Children.Add(New TextBlock With {.Text = T(key), .Margin = New Thickness(0, 6, 0, 3)})
                control.Padding = New Thickness(5)
                form.Children.Add(control)
            End Sub
        form.Children.Add(New TextBlock With {
            .Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 10)})
        add("Source", _source)
        add("NodeName", _name)

        Dim values As Grid = New Grid With {.Margin = New Thickness(0, 8, 0, 8)}
        values.ColumnDefinitions.Add(New ColumnDefinition)
        values.ColumnDefinitions.Add(New ColumnDefinition)
        Dim numbers As Control() = {_length, _deviation, _iterations, _volume}
        Dim labels = {"Length", "Deviation", "Iterations", "Volume"}
        ' Lays the four inputs out two per row: i=0 and i=1 go in row 0 (columns 0 and 1), i=2 and
        ' i=3 in row 1. A row is added on each even i, and the margins leave an 8-unit gap between
        ' the columns.
        For i = 0 To numbers.Length - 1
            If i Mod 2 = 0 Then values.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            Dim panel As StackPanel = New StackPanel With {.Margin = New Thickness(If(i Mod 2 = 0, 0, 8), 3, If(i Mod 2 = 0, 8, 0), 6)}
            panel.Children.Add(New TextBlock With {.Text = T(labels(i)), .Margin = New Thickness(0, 0, 0, 4)})
            numbers(i).Padding = New Thickness(5)
            panel.Children.Add(numbers(i))
            Grid.SetRow(panel, i \ 2)
            Grid.SetColumn(panel, i Mod 2)
            values.Children.Add(panel)
        Next
        form.Children.Add(values)

        For Each value In {(_boundary, "Boundary"), (_features, "Features"), (_adaptive, "Adaptive"), (_smooth, "Smooth")}
            value.Item1.Content = T(value.Item2)
            value.Item1.Margin = New Thickness(0, 5, 0, 4)
            form.Children.Add(value.Item1)
        Next

        Dim more As Grid = New Grid With {.Margin = New Thickness(0, 3, 0, 6)}
        more.ColumnDefinitions.Add(New ColumnDefinition)
        more.ColumnDefinitions.Add(New ColumnDefinition)
        Dim anglePanel As StackPanel = New StackPanel With {.Margin = New Thickness(0, 0, 12, 0)}
        anglePanel.Children.Add(New TextBlock With {.Text = T("Angle")})
        _angle.Padding = New Thickness(5)
        anglePanel.Children.Add(_angle)
        Dim strength As StackPanel = New StackPanel
        ' Starts at 3 to match the slider default; the ValueChanged handler is attached before
        ' RestoreParameters runs, so a restored value different from 3 updates this label.
        Dim label = New TextBlock With {.Text = T("Intensity", 3)}
        strength.Children.Add(label)
        strength.Children.Add(_intensity)
        AddHandler _intensity.ValueChanged,
            Sub()
                label.Text = T("Intensity", CInt(_intensity.Value))
            End Sub
        more.Children.Add(anglePanel)
        Grid.SetColumn(strength, 1)
        more.Children.Add(strength)
        form.Children.Add(more)

        form.Children.Add(New TextBlock With {.Text = T("LimitsHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 0)})

        form.Children.Add(_status)
        form.Children.Add(_progress)

        Dim buttons As WrapPanel = New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        _start.Content = T("Create")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        form.Children.Add(buttons)
        ModelingHelpDialog.Attach(Me, buttons, "Remeshing")
        _backgroundCalculation = BackgroundCalculation.Attach(Me, project, "Remeshing", buttons, _status, _progress,
                                                              Sub()
                                                                  ' The null check covers a cancel request that
                                                                  ' arrives when no run is active.
                                                                  _cancellation?.Cancel()
                                                              End Sub)

        ProcessingWorkspace(form, _status, _progress, buttons)

        Dim choices = AvailableChoices(project)
        Dim selected = TriangulationProcessingPreferences.FindSource(project, choices, _memory.Source)
        _source.ItemsSource = choices
        ' Selection order: the remembered source if FindSource finds it, else the choice whose
        ' Index equals selectedIndex, else the first choice, else nothing when the list is empty
        ' (which keeps Start disabled).
        _source.SelectedItem = If(selected, If(choices.FirstOrDefault(Function(choice) choice.Index = selectedIndex), choices.FirstOrDefault))
        UpdateName()
        RestoreParameters()
        ' The remembered output name replaces the generated one only when the remembered source
        ' was found, so it is not reused for a different mesh.
        If selected IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_memory.OutputName) Then
            _name.Text = _memory.OutputName
        End If

        ' Attached after the initial selection, so that setting doesn't fire it. Changing the
        ' source later replaces any typed name with the generated default.
        AddHandler _source.SelectionChanged,
            Sub()
                UpdateName()
                UpdateControls()
            End Sub
        For Each value In {_name, _length, _deviation, _volume, _angle}
            AddHandler value.TextChanged,
                Sub()
                    UpdateControls()
                End Sub
        Next
        For Each value In {_features, _smooth}
            AddHandler value.Checked,
                Sub()
                    UpdateControls()
                End Sub
            AddHandler value.Unchecked,
                Sub()
                    UpdateControls()
                End Sub
        Next
        SetPrimaryAction(_start)

        AddHandler _start.Click,
            Async Sub()
                Await RemeshAsync()
            End Sub
        ' While running, the button cancels through _backgroundCalculation, which in turn calls
        ' the callback passed to Attach above.
        AddHandler _close.Click,
            Sub()
                If _cancellation IsNot Nothing Then
                    _backgroundCalculation.Cancel()
                Else
                    Close()
                End If
            End Sub
        ' Closing during a run is refused and the window is only hidden while the work continues,
        ' so Closed, and with it RememberParameters, fires only on a real close.
        AddHandler Closing,
            Sub(sender As Object, e As CancelEventArgs)
                If _cancellation IsNot Nothing Then
                    e.Cancel = True
                    Hide()
                End If
            End Sub
        AddHandler Closed,
            Sub()
                RememberParameters()
            End Sub

        ' Sets the initial enabled state, because the handlers above only react to later changes.
        UpdateControls()
    End Sub
    Private Sub RestoreParameters()
        Dim culture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)
        ' Each remembered number must pass ValidNumber with lower bound 0, otherwise the field's
        ' initial default is used. "R" formatting in the current culture gives text that Number
        ' parses back to the same value.
        _length.Text = If(TriangulationProcessingPreferences.ValidNumber(_memory.TargetLength, 0, True), _memory.TargetLength, 5).ToString("R", culture)
        _deviation.Text = If(TriangulationProcessingPreferences.ValidNumber(_memory.MaxDeviation, 0, False), _memory.MaxDeviation, 0.25).ToString("R", culture)
        _volume.Text = If(TriangulationProcessingPreferences.ValidNumber(_memory.MaxVolumeChange, 0, False), _memory.MaxVolumeChange, 2).ToString("R", culture)
        ' The feature angle is also capped at 180, matching the check in UpdateControls.
        _angle.Text = If(TriangulationProcessingPreferences.ValidNumber(_memory.FeatureAngle, 0, True) AndAlso _memory.FeatureAngle <= 180, _memory.FeatureAngle, 45).ToString("R", culture)
        _iterations.SelectedItem = If({3, 5, 8, 12}.Contains(_memory.Iterations), _memory.Iterations, 5)
        _boundary.IsChecked = _memory.PreserveBoundary
        _features.IsChecked = _memory.PreserveFeatures
        _adaptive.IsChecked = _memory.Adaptive
        _smooth.IsChecked = _memory.Smooth
        _intensity.Value = If(_memory.Intensity >= 1 AndAlso _memory.Intensity <= 10, _memory.Intensity, 3)
    End Sub
    ''' <summary>
    ''' Values whose text does not parse or fails the range check leave the previously remembered
    ''' value in place. The result of the save is returned so that RemeshAsync can report a failed
    ''' save.
    ''' </summary>
    Private Function RememberParameters() As Boolean
        Dim value = Number(_length)
        If TriangulationProcessingPreferences.ValidNumber(value, 0, True) Then _memory.TargetLength = value
        value = Number(_deviation)
        If TriangulationProcessingPreferences.ValidNumber(value, 0, False) Then _memory.MaxDeviation = value
        value = Number(_volume)
        If TriangulationProcessingPreferences.ValidNumber(value, 0, False) Then _memory.MaxVolumeChange = value
        value = Number(_angle)
        If TriangulationProcessingPreferences.ValidNumber(value, 0, True) AndAlso value <= 180 Then _memory.FeatureAngle = value
        _memory.Iterations = CInt(_iterations.SelectedItem)
        _memory.Intensity = CInt(_intensity.Value)
        _memory.PreserveBoundary = CBool(_boundary.IsChecked)
        _memory.PreserveFeatures = CBool(_features.IsChecked)
        _memory.Adaptive = CBool(_adaptive.IsChecked)
        _memory.Smooth = CBool(_smooth.IsChecked)
        Dim choice = TryCast(_source.SelectedItem, MeshIntersectionDialog.Choice)
        ' The source and output name are stored only when the selected choice can be captured as a
        ' source, so an unusable selection keeps the previous memory.
        Dim source = If(choice Is Nothing, Nothing, TriangulationProcessingPreferences.CaptureSource(_project, choice.Index))
        If source IsNot Nothing Then
            _memory.Source = source
            ' A blank name is stored as Nothing, which the constructor treats as "use the
            ' generated name".
            _memory.OutputName = If(String.IsNullOrWhiteSpace(_name.Text), Nothing, _name.Text.Trim())
        End If
        Return _preferences.Save(_memory)
    End Function
    Private Sub UpdateName()
        Dim choice = TryCast(_source.SelectedItem, MeshIntersectionDialog.Choice)
        ' With no selection the name is cleared, which also disables Start.
        _name.Text = If(choice Is Nothing, String.Empty, T("Name", choice.Name))
    End Sub
    ''' <summary>
    ''' Tries the current UI culture first, then the invariant culture. For example "0.25" in a
    ''' comma-decimal culture fails the first parse, because Float allows no group separators, and
    ''' then parses as 0.25 invariantly. Text that fails both parses yields NaN.
    ''' </summary>
    Private Shared Function Number([field] As TextBox) As Double
        Dim value As Double
        Return If(Double.TryParse([field].Text, NumberStyles.Float, CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture), value) OrElse
                  Double.TryParse([field].Text, NumberStyles.Float, CultureInfo.InvariantCulture, value), value, Double.NaN)
    End Function
    Private Sub UpdateControls()
        Dim working As Boolean = _cancellation IsNot Nothing
        For Each item As Control In {_source, _name, _length, _deviation, _volume, _iterations, _boundary, _features, _adaptive, _smooth}
            item.IsEnabled = Not working
        Next
        ' The angle only matters when features are preserved, and the intensity only when
        ' smoothing is on.
        _angle.IsEnabled = Not working AndAlso _features.IsChecked
        _intensity.IsEnabled = Not working AndAlso _smooth.IsChecked
        ' NaN from unparsable text fails IsFinite and every comparison, so bad text disables
        ' Start. The length must be strictly positive (0 is rejected), while deviation and volume
        ' may be 0. The angle is checked only when Preserve features is checked and must lie in
        ' (0, 180].
        _start.IsEnabled = Not working AndAlso _source.SelectedItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_name.Text) AndAlso
                           IsFinite(Number(_length)) AndAlso Number(_length) > 0 AndAlso
                           IsFinite(Number(_deviation)) AndAlso Number(_deviation) >= 0 AndAlso
                           IsFinite(Number(_volume)) AndAlso Number(_volume) >= 0 AndAlso (
                               _features.IsChecked <> True OrElse (Number(_angle) > 0 AndAlso Number(_angle) <= 180))
        _close.Content = T(If(working, "Cancel", "Close"))
        _progress.Visibility = If(working, Visibility.Visible, Visibility.Collapsed)
    End Sub
    Private Async Function RemeshAsync() As Task
        ' Guards against a second start from a repeated click or the primary-action key while a
        ' run is active or the inputs are invalid.
        If _cancellation IsNot Nothing OrElse Not _start.IsEnabled Then Return
        If Not BackgroundCalculation.CanStart(_project) Then
            _status.Text = BackgroundCalculation.T("OtherRunning")
            Return
        End If

        Dim choice = TryCast(_source.SelectedItem, MeshIntersectionDialog.Choice)
        ' Saving happens before the run, and its result is reported in Finally whatever the
        ' outcome.
        Dim remember = RememberParameters()
        Dim cancellation = New System.Threading.CancellationTokenSource
        ' Setting the field before UpdateControls is what switches the UI into the running state.
        _cancellation = cancellation
        ' With features off the angle is fixed at 45, and with smoothing off the intensity passed
        ' is 0.
        Dim options = New IsotropicRemesher.Options(Number(_length), Number(_deviation), CInt(_iterations.SelectedItem), CBool(_boundary.IsChecked),
                                                    CBool(_features.IsChecked), If(_features.IsChecked, Number(_angle), 45), CBool(_adaptive.IsChecked),
                                                    If(_smooth.IsChecked, CInt(_intensity.Value), 0), Number(_volume), 1000000)
        Dim outputName As String = _name.Text.Trim
        _status.Text = T("Preparing")
        _progress.Value = 0
        _progress.IsIndeterminate = True
        UpdateControls()
        Dim startedWork = False
        Dim canceled = False

        Try
            ' On a refused start the Finally block still clears the running state and reports
            ' completion with nothing started.
            If Not _backgroundCalculation.Begin() Then Return
            ' Lets the UI render the running state before the source is checked again.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            ' The source may have gone away since it was selected. Throwing the key
            ' "SourceChanged" lets the ArgumentException handler show its localized message.
            If Not AvailableChoices(_project).Any(Function(c) c.Index = choice.Index) Then
                Throw New ArgumentException("SourceChanged")
            End If
            Dim snapshot = Await Task.Run(Function() TaubinSmoothingOperations.Capture(_project, choice.Index, False, cancellation.Token), cancellation.Token)
            ' Created on the UI thread, so reports arrive there. A report whose run is no longer
            ' current (the field has been cleared or replaced) is ignored, so late reports cannot
            ' overwrite the final status.
            Dim progress = New Progress(Of Integer)(
                Sub(value)
                    If _cancellation IsNot cancellation Then Return
                    _progress.IsIndeterminate = False
                    _progress.Value = value
                    _status.Text = T("Progress", value)
                End Sub)
            Dim work = Await Task.Run(
                Function() IsotropicRemesher.Remesh(snapshot.Source.Vertices, snapshot.Source.Triangles, options, cancellation.Token, progress), cancellation.Token)
            ' A cancellation that lands after Remesh returns still skips Apply, so no geometry is
            ' added.
            cancellation.Token.ThrowIfCancellationRequested()
            ' The returned geometry value is handed to the refresh callback supplied by the
            ' caller.
            Dim geometry = MeshRemeshingOperations.Apply(_project, snapshot, work, outputName, T("Title"))
            _refresh(geometry)
            _progress.Value = 100
            _status.Text = T("Finished", work.Before.Faces, work.After.Faces,
                             work.Before.MeanQuality, work.After.MeanQuality, work.Before.MinAngle, work.After.MinAngle,
                             work.SampledDeviation,
                             work.After.Area)
            If work.Before.Volume.HasValue Then
                ' Relative change in percent, for example a volume of 100 before and 102 after
                ' gives 2.
                _status.Text += Environment.NewLine + T("VolumeResult", work.Before.Volume.Value, work.After.Volume.Value,
                                                         100 * (work.After.Volume.Value - work.Before.Volume.Value) / work.Before.Volume.Value)
            Else
                _status.Text += Environment.NewLine + T("OpenResult")
            End If
            If work.SmoothingLimited Then _status.Text += Environment.NewLine + T("Limited")
            ' Set only after the result has been applied and reported; Complete receives it in
            ' Finally.
            startedWork = True
        Catch ex As OperationCanceledException
            canceled = True
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' Known message keys are shown as their own localized text; any other message is
            ' wrapped in the generic failure text.
            _status.Text = If({"InvalidParameters", "EmptySource", "NeedsCleanup", "TooComplex", "UnsafeResult", "DeviationLimit", "VolumeLimit", "SourceChanged", "InvalidGeometry"}.Contains(ex.Message), T(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            If Not remember Then _status.Text += Environment.NewLine + T("MemorySaveFailed")
            ' Cleared before UpdateControls so the inputs re-enable and Close returns to closing;
            ' Complete is called last with the run's outcome.
            _cancellation = Nothing
            cancellation.Dispose()
            UpdateControls()
            _backgroundCalculation.Complete(startedWork, canceled)
        End Try
    End Function
End Class
