' Runs boundary extraction over a set of surface segments in trials, so the user can pick a
' maximum value and a holes option, preview each result, step back to earlier trials and confirm
' the newest one. When the window loads, PrepareAsync builds a plan in the background and suggests
' a maximum. Each TestAsync call runs ExtractTrial on that plan and appends the inputs and result
' to a history list, which Result and HasWarnings read from its end. Both background operations
' share _busy, one cancellation source and progress reporting, and both finish through EndWork.
' EndWork refreshes the buttons and completes any close that was deferred while work ran.
Imports GalvaRo.Surfaces
Imports GarmeRen
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Globalization
Imports System.ComponentModel
Imports RMFreeCore.Localization

Public Class SurfaceBoundaryDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Keeps the inputs that produced a result, so Back can restore them and Confirm can check that
    ''' the current inputs still match.
    ''' </summary>
    Private Class Trial
        Public Maximum As Double
        Public Holes As Boolean
        Public Result As BoundaryTrialResult
    End Class

    ''' <summary>
    ''' Looks up localized text in the "SurfaceBoundary" section, passing the key and any format
    ''' arguments through.
    ''' </summary>
    Private Shared Function T(ByVal key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("SurfaceBoundary", key, args)
    End Function

    Private ReadOnly _segments As SurfaceSegment()
    Private ReadOnly _maximum As TextBox
    Private ReadOnly _holes As CheckBox
    Private ReadOnly _test As Button
    Private ReadOnly _back As Button
    Private ReadOnly _confirm As Button
    Private ReadOnly _cancel As Button
    Private ReadOnly _status As TextBlock
    Private ReadOnly _progress As ProgressBar
    Private ReadOnly _preview As SurfaceBoundaryPreview
    ''' <summary>
    ''' Stays Nothing until preparation succeeds; UpdateButtons keeps the maximum box, holes and
    ''' Test disabled while it is Nothing.
    ''' </summary>
    Private _plan As SurfaceBoundary.PreparedBoundary
    ''' <summary>
    ''' A new source is created for each operation, cancelled by the Closing handler, and disposed
    ''' and cleared in EndWork.
    ''' </summary>
    Private _cancellation As System.Threading.CancellationTokenSource
    Private _busy As Boolean
    ''' <summary>
    ''' Records a close requested during work, so that EndWork closes the window afterwards and
    ''' Report stops overwriting the "Canceling" text.
    ''' </summary>
    Private _closing As Boolean
    ''' <summary>
    ''' Trials in the order they were run, with the newest last; Back removes from the end.
    ''' </summary>
    Private ReadOnly _history As New List(Of Trial)

    ''' <summary>
    ''' Gives Nothing before any trial exists; otherwise gives the newest trial's paths, even if the
    ''' inputs have since been edited.
    ''' </summary>
    Public ReadOnly Property Result As List(Of Point3D())
        Get
            Return If(_history.Count = 0, Nothing, _history(_history.Count - 1).Result.Paths)
        End Get
    End Property

    Public ReadOnly Property HasWarnings As Boolean
        Get
            Return _history.Count > 0 AndAlso Not _history(_history.Count - 1).Result.IsComplete
        End Get
    End Property

    Public Sub New(ByVal segments As SurfaceSegment())
        _segments = segments
        _maximum = New TextBox With {.Width = 140, .Margin = New Thickness(8, 0, 12, 0)}
        _holes = New CheckBox()
        _test = New Button()
        _back = New Button()
        _confirm = New Button()
        _cancel = New Button()
        _status = New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
        _progress = New ProgressBar() With {.Height = 12, .Minimum = 0, .Maximum = 100}
        _preview = New SurfaceBoundaryPreview(segments, Nothing)
        Title = T("Menu")
        Width = 980
        Height = 700
        MinWidth = 720
        MinHeight = 500
        ResizeMode = ResizeMode.CanResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Dim root = New DockPanel() With {.Margin = New Thickness(16)}
        Dim controls = New StackPanel()
        DockPanel.SetDock(controls, Dock.Top)
        controls.Children.Add(New TextBlock() With {.Text = T("TrialHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)})
        Dim row = New StackPanel() With {.Orientation = Orientation.Horizontal}
        row.Children.Add(New TextBlock() With {.Text = T("MaximumInput"), .VerticalAlignment = VerticalAlignment.Center})
        row.Children.Add(_maximum)
        _holes.Content = T("IncludeHoles")
        row.Children.Add(_holes)
        controls.Children.Add(row)
        controls.Children.Add(_status)
        controls.Children.Add(_progress)
        root.Children.Add(controls)
        Dim buttons = New StackPanel()
        DockPanel.SetDock(buttons, Dock.Bottom)
        buttons.Children.Add(New TextBlock() With {.Text = T("PreviewLegend"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 4)})
        Dim commands = New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim fit = New Button() With {.Content = T("FitPreview")}
        _test.Content = T("Test")
        _back.Content = T("Back")
        _confirm.Content = T("Confirm")
        _cancel.Content = T("Cancel")
        For Each commandButton In {fit, _test, _back, _confirm, _cancel}
            commandButton.MinWidth = 90
            commandButton.Margin = New Thickness(4)
            commandButton.Padding = New Thickness(10, 6, 10, 6)
            commands.Children.Add(commandButton)
        Next
        buttons.Children.Add(commands)
        root.Children.Add(buttons)
        Dim previewBorder = New Border() With {.Child = _preview, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .Margin = New Thickness(0, 12, 0, 0)}
        BindModelPreview(previewBorder, Sub() _preview.InvalidateVisual())
        root.Children.Add(previewBorder)
        Content = root
        AddHandler fit.Click, Sub() _preview.Fit()
        ' Any exception is caught inside TestAsync, so this Async Sub handler does not let
        ' failures escape.
        AddHandler _test.Click, Async Sub() Await TestAsync()
        AddHandler _back.Click, AddressOf Back
        SetPrimaryAction(_confirm)
        ' Setting DialogResult closes a window shown with ShowDialog and reports True to the
        ' caller.
        AddHandler _confirm.Click, Sub() DialogResult = True
        AddHandler _cancel.Click, Sub() Close()
        AddHandler _maximum.TextChanged, Sub() UpdateButtons()
        AddHandler _holes.Checked, Sub() UpdateButtons()
        AddHandler _holes.Unchecked, Sub() UpdateButtons()
        ' Preparation starts only once the window is loaded, so its progress is shown in the
        ' visible window.
        AddHandler Loaded, Async Sub() Await PrepareAsync()
        ' While work runs, the close is refused and cancellation is requested; EndWork later calls
        ' Close again with _busy cleared, and this handler then lets it through.
        AddHandler Closing, Sub(sender As Object, e As CancelEventArgs)
                                If _busy Then
                                    e.Cancel = True
                                    _closing = True
                                    If _cancellation IsNot Nothing Then _cancellation.Cancel()
                                    _status.Text = T("Canceling")
                                End If
                            End Sub
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Trims the text, turns commas into dots and parses with the invariant culture, so "2,5" gives
    ''' 2.5 while "1,000.5" becomes "1.000.5" and fails. Values that fail IsFinite, and zero or
    ''' negative values, are also rejected.
    ''' </summary>
    Private Function ReadMaximum(ByRef value As Double) As Boolean
        Return Double.TryParse(_maximum.Text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso IsFinite(value) AndAlso value > 0
    End Function

    Private Sub UpdateButtons()
        Dim maximum As Double
        Dim maximumValid = ReadMaximum(maximum)
        Dim holes = _holes.IsChecked.GetValueOrDefault()
        _maximum.IsEnabled = Not _busy AndAlso _plan IsNot Nothing
        _holes.IsEnabled = _maximum.IsEnabled
        _test.IsEnabled = Not _busy AndAlso _plan IsNot Nothing AndAlso maximumValid
        _back.IsEnabled = Not _busy AndAlso _history.Count > 0
        ' Confirm needs a newest trial with at least one path, and inputs that still equal that
        ' trial's. For a trial run with 2.5, typing "2.50" keeps Confirm enabled, but "2.6" or
        ' toggling holes disables it until Test is run again.
        _confirm.IsEnabled = Not _busy AndAlso _history.Count > 0 AndAlso _history(_history.Count - 1).Result.Paths.Count > 0 AndAlso maximumValid AndAlso maximum = _history(_history.Count - 1).Maximum AndAlso holes = _history(_history.Count - 1).Holes
        _confirm.Content = T(If(HasWarnings, "ConfirmPartial", "Confirm"))
    End Sub

    ''' <summary>
    ''' The Progress object is created on the UI thread, so this runs there. Stage is used as a
    ''' localization key. A Total of zero or less switches the bar to indeterminate; otherwise, for
    ''' example, 30 of 120 sets the bar to 25.
    ''' </summary>
    Private Sub Report(ByVal update As BoundaryProgress)
        If _busy AndAlso Not _closing Then
            _status.Text = T(update.Stage)
            _progress.IsIndeterminate = update.Total <= 0
            If update.Total > 0 Then _progress.Value = 100.0 * update.Processed / update.Total
        End If
    End Sub

    ''' <summary>
    ''' Restores the inputs of the trial now on top. G17 round-trips the double, and ReadMaximum
    ''' accepts the comma decimal separator, so the exact comparison in UpdateButtons matches again.
    ''' With no trials left, the preview is cleared.
    ''' </summary>
    Private Sub Back()
        If _busy OrElse _history.Count = 0 Then Return
        _history.RemoveAt(_history.Count - 1)
        If _history.Count > 0 Then
            Dim previous = _history(_history.Count - 1)
            _maximum.Text = previous.Maximum.ToString("G17", CultureInfo.CurrentCulture)
            _holes.IsChecked = previous.Holes
            ShowTrial(previous)
        Else
            _preview.SetLoops(New List(Of Point3D())())
            _status.Text = T("NoTrial")
        End If
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' A complete result reports the path count, the total number of segments (points minus one per
    ''' path, so paths of 5 and 3 points give 6) and the maximum. A partial result reports its
    ''' counts followed by one localized line per warning key.
    ''' </summary>
    Private Sub ShowTrial(ByVal trial As Trial)
        Dim result = trial.Result
        _preview.SetTrial(result)
        _status.Text = If(result.IsComplete,
                          T("TrialResult", result.Paths.Count, result.Paths.Sum(Function(p) p.Length - 1), trial.Maximum),
                          T("PartialResult", result.Paths.Count, result.OpenCount, result.UncoveredCount) & Environment.NewLine & String.Join(Environment.NewLine, result.Warnings.Select(Function(key) T(key))))
    End Sub

    ''' <summary>
    ''' An ArgumentException's message is shown as a localization key only if it is one of the
    ''' listed keys; every other failure shows "Failed".
    ''' </summary>
    Private Sub ShowError(ByVal ex As Exception)
        If TypeOf ex Is OperationCanceledException Then
            _status.Text = T("Canceled")
        Else
            Dim key = If(TypeOf ex Is ArgumentException, ex.Message, "Failed")
            If Not {"EmptySource", "InvalidGeometry", "VerticalFaces", "NonManifold", "NoBoundary", "LimitTooSmall", "SubdivisionTooDense", "SegmentsNotCovered"}.Contains(key) Then key = "Failed"
            _status.Text = T(key)
        End If
    End Sub

    ''' <summary>
    ''' _busy is cleared before UpdateButtons and before Close, so that the buttons are re-enabled
    ''' and the Closing handler no longer refuses the close.
    ''' </summary>
    Private Sub EndWork()
        _busy = False
        _cancellation.Dispose()
        _cancellation = Nothing
        _progress.IsIndeterminate = False
        _progress.Visibility = Visibility.Collapsed
        UpdateButtons()
        If _closing Then Close()
    End Sub

    Private Async Function PrepareAsync() As Task
        _busy = True
        _cancellation = New System.Threading.CancellationTokenSource()
        _progress.Visibility = Visibility.Visible
        UpdateButtons()
        Dim progress As New Progress(Of BoundaryProgress)(AddressOf Report)
        Try
            ' _cancellation and _segments are read inside the background task; neither field is
            ' replaced until EndWork runs.
            Dim prepared As SurfaceBoundary.PreparedBoundary = Await Task.Run(Function() SurfaceBoundary.Prepare(_segments, _cancellation.Token, progress, 0))
            ' The plan is kept even if cancellation arrives right after it is built; in that case
            ' only the suggested maximum and the status text are skipped.
            _plan = prepared
            _cancellation.Token.ThrowIfCancellationRequested()
            ' Written in the current culture, which ReadMaximum accepts because a comma becomes a
            ' dot.
            _maximum.Text = _plan.SuggestedMaximum.ToString("G10", CultureInfo.CurrentCulture)
            _status.Text = T("Prepared", _plan.TriangleCount, _plan.SuggestedMaximum)
        Catch ex As Exception
            ShowError(ex)
        Finally
            EndWork()
        End Try
    End Function

    Private Async Function TestAsync() As Task
        Dim maximum As Double
        ' Returns without any message when busy, before a plan exists, or when the maximum is
        ' invalid; Test is disabled in those same cases.
        If _busy OrElse _plan Is Nothing OrElse Not ReadMaximum(maximum) Then Return
        ' The inputs are read here on the UI thread, so the background trial and the stored Trial
        ' both use these captured values.
        Dim holes = _holes.IsChecked.GetValueOrDefault()
        _busy = True
        _cancellation = New System.Threading.CancellationTokenSource()
        _progress.Visibility = Visibility.Visible
        UpdateButtons()
        Dim progress As New Progress(Of BoundaryProgress)(AddressOf Report)
        Try
            Dim tested = Await Task.Run(Function() _plan.ExtractTrial(maximum, holes, _cancellation.Token, progress))
            ' A trial that finished after cancellation was requested is thrown away instead of
            ' being added to the history.
            _cancellation.Token.ThrowIfCancellationRequested()
            _history.Add(New Trial() With {.Maximum = maximum, .Holes = holes, .Result = tested})
            ShowTrial(_history(_history.Count - 1))
        Catch ex As Exception
            ShowError(ex)
        Finally
            EndWork()
        End Try
    End Function
End Class
