' Provides a dialog that smooths one visible triangle group with TaubinMeshSmoother and adds the
' result to the project as a new group. The constructor builds the controls in code, restores the
' last parameters from a JSON preferences file and wires the event handlers. SmoothAsync reads the
' options on the UI thread, captures the source geometry and smooths it on worker threads, then
' applies the result back on the UI thread. The _cancellation field is the shared busy flag:
' UpdateControls, the Close button, the Closing handler and the progress callback all act on
' whether it is set. Parameters are saved before each run and again when the window closes.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports GalvaRo.Surfaces
Imports RMFreeCore.Localization

Public Class TaubinSmoothingDialog
    Inherits ParameterWindow

    Private ReadOnly _project As MelviLor.ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _source As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _sourceInfo As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _intensity As New Slider With {.Minimum = 1, .Maximum = 10, .Value = 3, .TickFrequency = 1, .IsSnapToTickEnabled = True}
    Private ReadOnly _intensityValue As New TextBlock
    Private ReadOnly _boundary As New CheckBox With {.IsChecked = True}
    Private ReadOnly _constraints As New CheckBox With {.IsChecked = True}
    Private ReadOnly _hideOriginal As New CheckBox With {.IsChecked = True}
    Private ReadOnly _name As New TextBox
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _progress As New ProgressBar With {.Minimum = 0, .Maximum = 100, .Height = 16, .Visibility = Visibility.Collapsed}
    Private ReadOnly _start As New Button With {.MinWidth = 145, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 100, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Set only while SmoothAsync is running, so a non-null value means the dialog is busy; it is
    ''' cleared in SmoothAsync's Finally block.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    Private ReadOnly _preferences As TriangulationProcessingPreferences
    Private ReadOnly _memory As TaubinSmoothingMemory
    Private ReadOnly _backgroundCalculation As BackgroundCalculation

    ''' <summary>
    ''' Looks up text in the "TaubinSmoothing" localization section and passes args through as
    ''' format arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("TaubinSmoothing", key, args)
    End Function

    Public Sub New(project As MelviLor.ProyectoGeom, index As Integer, refresh As Action(Of Integer), Optional preferencesPath As String = Nothing)
        _project = project
        _refresh = refresh
        _preferences = New TriangulationProcessingPreferences("TaubinSmoothingLastParameters.json", preferencesPath)
        _memory = _preferences.Read(Of TaubinSmoothingMemory)()
        Title = T("Title")
        Width = 580
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim form As New StackPanel With {.Margin = New Thickness(18)}
        With form.Children
            .Add(New TextBlock With {.Text = T("SourceLabel")})
            _source.Padding = New Thickness(5)
            _source.Margin = New Thickness(0, 4, 0, 0)
            form.Children.Add(_source)
            form.Children.Add(_sourceInfo)
            .Add(New TextBlock With {.Text = T("NodeName")})
            _name.Margin = New Thickness(0, 4, 0, 14)
            form.Children.Add(_name)
            .Add(New TextBlock With {.Text = T("Intensity")})
            Dim intensityPanel As New DockPanel With {.Margin = New Thickness(0, 6, 0, 14)}
            _intensityValue.MinWidth = 52
            _intensityValue.TextAlignment = TextAlignment.Right
            DockPanel.SetDock(_intensityValue, Dock.Right)
            intensityPanel.Children.Add(_intensityValue)
            intensityPanel.Children.Add(_intensity)
            form.Children.Add(intensityPanel)
        End With
        ' Keeps the level label in step with the slider; the next line sets the first text,
        ' because this handler runs only when the value changes.
        AddHandler _intensity.ValueChanged, Sub() _intensityValue.Text = T("Level", CInt(_intensity.Value))
        _intensityValue.Text = T("Level", CInt(_intensity.Value))

        ' Each tuple pairs a checkbox with its localization key, so all three get the same caption
        ' lookup and margin.
        For Each item In {(_boundary, "PreserveBoundary"), (_constraints, "PreserveConstraints"), (_hideOriginal, "HideOriginal")}
            item.Item1.Content = T(item.Item2)
            item.Item1.Margin = New Thickness(0, 4, 0, 6)
            form.Children.Add(item.Item1)
        Next

        With form.Children
            .Add(New TextBlock With {.Text = T("ConstraintHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 12)})
            .Add(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap})
            form.Children.Add(_status)
            form.Children.Add(_progress)
        End With
        Dim buttonPanel As New WrapPanel With {.HorizontalAlignment = Windows.HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        _start.Content = T("Create")
        buttonPanel.Children.Add(_start)
        buttonPanel.Children.Add(_close)
        form.Children.Add(buttonPanel)
        Content = form
        ModelingHelpDialog.Attach(Me, buttonPanel, "Taubin")
        ' Gives the shared background-calculation helper a cancel callback; the null-conditional
        ' call does nothing when no run is active.
        _backgroundCalculation = BackgroundCalculation.Attach(Me, project, "Taubin", buttonPanel,
                                                              _status, _progress, Sub() _cancellation?.Cancel())
        ProcessingWorkspace(form, _status, _progress, buttonPanel)

        ' Wired before RefreshSources so that the first selection already fills the output name
        ' and source info.
        AddHandler _source.SelectionChanged, Sub() FillNode()
        ' A remembered intensity outside the slider's 1..10 range falls back to 3; for example, a
        ' stored 0 becomes 3.
        _intensity.Value = If(_memory.Intensity >= 1 AndAlso _memory.Intensity <= 10, _memory.Intensity, 3)
        _boundary.IsChecked = _memory.PreserveBoundary
        _constraints.IsChecked = _memory.PreserveConstraints
        _hideOriginal.IsChecked = _memory.HideOriginal

        Dim choices = MeshRemeshingDialog.AvailableChoices(project)
        Dim selected = TriangulationProcessingPreferences.FindSource(project, choices, _memory.Source)
        ' If the remembered source is not found, the index passed by the caller is used instead,
        ' and RefreshSources falls back further to the first choice.
        RefreshSources(If(selected Is Nothing, index, selected.Index))
        ' The remembered output name replaces the default name from FillNode only when the
        ' remembered source was found.
        If selected IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_memory.OutputName) Then _name.Text = _memory.OutputName
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf Smooth
        ' While a run is active, this button cancels it through the helper; otherwise it closes
        ' the window.
        AddHandler _close.Click, Sub() If _cancellation IsNot Nothing Then _backgroundCalculation.Cancel() Else Close()
        AddHandler _name.TextChanged, Sub() UpdateControls()
        ' Closing during a run is refused and the window is only hidden, so the calculation keeps
        ' going and can still finish.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation IsNot Nothing Then
                                    e.Cancel = True
                                    Hide()
                                End If
                            End Sub
        AddHandler Closed, Sub() RememberParameters()
        UpdateControls()
    End Sub

    ''' <summary>
    ''' Returns whether saving succeeded. Source and output name are updated only when CaptureSource
    ''' returns a value, so an unusable selection keeps the previously stored ones.
    ''' </summary>
    Private Function RememberParameters() As Boolean
        _memory.Intensity = CInt(_intensity.Value)
        _memory.PreserveBoundary = _boundary.IsChecked
        _memory.PreserveConstraints = _constraints.IsChecked
        _memory.HideOriginal = _hideOriginal.IsChecked
        Dim source = TriangulationProcessingPreferences.CaptureSource(_project, SelectedIndex())
        If source IsNot Nothing Then
            _memory.Source = source
            _memory.OutputName = If(String.IsNullOrWhiteSpace(_name.Text), Nothing, _name.Text.Trim())
        End If
        Return _preferences.Save(_memory)
    End Function

    ''' <summary>
    ''' Rebuilds the list from the project, because Apply adds groups. It selects the choice with
    ''' the given index, otherwise the first one, or nothing when the list is empty.
    ''' </summary>
    Private Sub RefreshSources(index As Integer)
        Dim choices = MeshRemeshingDialog.AvailableChoices(_project)
        _source.ItemsSource = choices
        _source.SelectedItem = If(choices.FirstOrDefault(Function(c) c.Index = index), choices.FirstOrDefault())
    End Sub

    ''' <summary>
    ''' Returns -1 when nothing is selected, when the group cannot be smoothed, or when it is
    ''' hidden, so a hidden group cannot start a run.
    ''' </summary>
    Private Function SelectedIndex() As Integer
        Dim choice = TryCast(_source.SelectedItem, MeshIntersectionDialog.Choice)
        If choice Is Nothing OrElse Not MelviLor.TaubinSmoothingOperations.Available(_project, choice.Index) OrElse Not _project.Triangulos.Groups(choice.Index).Visible Then Return -1
        Return choice.Index
    End Function

    Private Sub UpdateControls()
        Dim busy = _cancellation IsNot Nothing
        For Each control As Control In {_source, _name, _intensity, _boundary, _constraints, _hideOriginal}
            control.IsEnabled = Not busy
        Next
        ' Start needs an idle dialog, a non-blank name and a usable source.
        _start.IsEnabled = Not busy AndAlso Not String.IsNullOrWhiteSpace(_name.Text) AndAlso SelectedIndex() >= 0
        _close.Content = T(If(busy, "Cancel", "Close"))
        _progress.Visibility = If(busy, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Runs on every selection change and overwrites any name the user typed with the default name
    ''' for the new source.
    ''' </summary>
    Private Sub FillNode()
        Dim choice = TryCast(_source.SelectedItem, MeshIntersectionDialog.Choice)
        _name.Text = If(choice Is Nothing, String.Empty, T("Name", choice.Name))
        _sourceInfo.Text = If(choice Is Nothing, T("EmptySource"), T("Source", choice.Name, _project.Triangulos.Groups(choice.Index).Count))
        UpdateControls()
    End Sub

    Private Async Function SmoothAsync() As Task
        ' Guards against re-entry from a second click while busy, and against starting without a
        ' source or name.
        If _cancellation IsNot Nothing OrElse SelectedIndex() < 0 OrElse String.IsNullOrWhiteSpace(_name.Text) Then Return
        If Not BackgroundCalculation.CanStart(_project) Then
            _status.Text = BackgroundCalculation.T("OtherRunning")
            Return
        End If
        ' Captured now so that the check after the yield can detect a selection change made in the
        ' meantime.
        Dim sourceIndex = SelectedIndex()
        Dim savedParameters = RememberParameters()
        Dim cancellation As New CancellationTokenSource
        ' Set before UpdateControls so that the inputs are disabled for the whole run.
        _cancellation = cancellation
        ' Control values are read here on the UI thread, because the worker tasks must not touch
        ' WPF controls.
        Dim options As New TaubinMeshSmoother.Options(CInt(_intensity.Value), _boundary.IsChecked,
                                                      _constraints.IsChecked)
        Dim outputName = _name.Text.Trim()
        Dim hideOriginal = _hideOriginal.IsChecked
        Dim completed = False
        Dim canceled = False
        _status.Text = T("Preparing")
        _progress.Value = 0
        _progress.IsIndeterminate = True
        UpdateControls()
        Try
            ' If Begin refuses, the Finally block still clears _cancellation and reports
            ' Complete(False, False).
            If Not _backgroundCalculation.Begin() Then Return
            ' Yields so that the "Preparing" status and the indeterminate bar are drawn before the
            ' heavy work starts.
            Await Dispatcher.Yield(Windows.Threading.DispatcherPriority.Background)
            ' If the group changed, was hidden or became unavailable during the yield, the run
            ' stops with the SourceChanged message.
            If SelectedIndex() <> sourceIndex Then Throw New ArgumentException("SourceChanged")
            Dim source = Await Task.Run(Function() MelviLor.TaubinSmoothingOperations.Capture(_project, sourceIndex, options.PreserveConstraints, cancellation.Token), cancellation.Token)
            ' Progress created on the UI thread posts its callbacks back to it; the identity check
            ' drops reports that arrive after this run has reset _cancellation.
            Dim progress As New Progress(Of Integer)(Sub(value)
                                                         If cancellation Is _cancellation Then
                                                             _progress.IsIndeterminate = False
                                                             _progress.Value = value
                                                             _status.Text = T("Progress", value)
                                                         End If
                                                     End Sub)
            Dim result = Await Task.Run(Function() TaubinMeshSmoother.Smooth(source.Source, options, cancellation.Token, progress), cancellation.Token)
            ' A cancel requested after Smooth has returned still prevents the result from being
            ' added to the project.
            cancellation.Token.ThrowIfCancellationRequested()
            ' Runs on the UI thread, adds the smoothed group and returns its index, which is
            ' passed to the refresh callback and then selected.
            Dim newIndex = MelviLor.TaubinSmoothingOperations.Apply(_project, source, result, outputName, T("Title"), hideOriginal)
            _refresh(newIndex)
            _progress.Value = 100
            _status.Text = T("Finished", result.Triangles.Length, result.MovedVertices, result.BoundaryEdges,
                             result.ConstraintEdges, result.PinnedVertices)
            If result.MovedVertices = 0 Then _status.Text += Environment.NewLine + T("NoMovement")
            If result.LimitedSteps > 0 Then _status.Text += Environment.NewLine + T("LimitedSteps", result.LimitedSteps)
            ' Reselecting the new group triggers FillNode, which proposes a fresh name based on
            ' it.
            RefreshSources(newIndex)
            completed = True
        Catch ex As OperationCanceledException
            canceled = True
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' Messages on this list are used directly as localization keys; any other message maps
            ' to "Failed", with the message as its argument.
            _status.Text = T(If(New String() {"EmptySource", "InvalidGeometry", "InvalidIntensity", "SourceChanged"}.Contains(ex.Message), ex.Message, "Failed"), ex.Message)
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            ' _cancellation is cleared before UpdateControls so that the inputs are enabled again,
            ' and the token source is disposed only after the workers are done with it.
            If Not savedParameters Then _status.Text += Environment.NewLine + T("MemorySaveFailed")
            _cancellation = Nothing
            cancellation.Dispose()
            UpdateControls()
            _backgroundCalculation.Complete(completed, canceled)
        End Try
    End Function

    ''' <summary>
    ''' Async Sub wrapper for the Click event; SmoothAsync catches every exception, so none escapes
    ''' from here.
    ''' </summary>
    Private Async Sub Smooth()
        Await SmoothAsync()
    End Sub
End Class
