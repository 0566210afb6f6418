' A WPF dialog where the user picks two surface sources from the project, grid cell sizes, a
' minimum height and a mesh side, then computes the volume between the two surfaces on a
' background task. The constructor builds the controls, fills both combo boxes from one shared
' list of surface sources and wires the events. CalculateVolume validates the input, captures both
' surfaces on the UI thread and runs SurfaceGridVolume.Calculate through Task.Run. It then shows
' the result, optionally adds a mesh and copies a report to the clipboard. The _cancellation field
' marks a run in progress: while it is set, a second start is ignored and closing the window turns
' into a cancel request.
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Surfaces
Imports GarmeRen
Imports RMFreeCore.Localization

Public Class SurfaceVolumeDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Pairs a display name with its entity reference; the combo boxes show Name through
    ''' DisplayMemberPath.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Reference As EntityRef
    End Class

    ''' <summary>
    ''' Looks up key in the SurfaceVolume section of LocalizationService, passing args through;
    ''' every label, status text, mesh name and report line in this dialog comes from it.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("SurfaceVolume", key, args)
    End Function

    Private ReadOnly _project As MelviLor.ProyectoGeom
    Private ReadOnly _preferences As SurfaceVolumePreferences
    ''' <summary>
    ''' Defaults to CalculationClipboard.TryCopy; its Boolean result goes to
    ''' CalculationClipboard.Feedback after a successful run.
    ''' </summary>
    Private ReadOnly _clipboardWriter As Func(Of String, Boolean)
    Private ReadOnly _upper As New ComboBox With {.DisplayMemberPath = NameOf(Choice.Name)}
    Private ReadOnly _lower As New ComboBox With {.DisplayMemberPath = NameOf(Choice.Name)}
    Private ReadOnly _sizeX As New TextBox With {.Text = "1"}
    Private ReadOnly _sizeY As New TextBox With {.Text = "1"}
    Private ReadOnly _minimumHeight As New TextBox()
    ''' <summary>
    ''' Items are added as None, Lower, Upper, and SelectedIndex is cast straight to
    ''' SurfaceVolumeMeshSide, so this order has to match that enum's numbering.
    ''' </summary>
    Private ReadOnly _meshSide As New ComboBox()
    ''' <summary>
    ''' Raised with the group index returned by SurfaceVolumeOperations.AddMesh, and only when that
    ''' index is zero or more.
    ''' </summary>
    Public Event MeshGenerated(groupIndex As Integer)
    Private ReadOnly _start As New Button With {.MinWidth = 120, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _resultText As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontSize = 15, .Margin = New Thickness(0, 8, 0, 12)}
    Private ReadOnly _progress As New ProgressBar With {.Minimum = 0, .Maximum = 100, .Height = 18}
    ''' <summary>
    ''' Not Nothing only while a calculation runs. It guards against a second start, turns closing
    ''' into cancellation and lets progress callbacks detect that their run is over.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set when the user closes during a run; the run's Finally block then closes the window.
    ''' </summary>
    Private _closeRequested As Boolean
    Public Property LastResult As SurfaceVolumeResult

    Public Sub New(project As MelviLor.ProyectoGeom, Optional preferences As SurfaceVolumePreferences = Nothing, Optional clipboardWriter As Func(Of String, Boolean) = Nothing)
        _project = project
        _clipboardWriter = If(clipboardWriter, AddressOf CalculationClipboard.TryCopy)
        _preferences = If(preferences, New SurfaceVolumePreferences(Nothing))
        Dim sizes = _preferences.GetSizes()
        _sizeX.Text = sizes.SizeX.ToString("G", CultureInfo.CurrentCulture)
        _sizeY.Text = sizes.SizeY.ToString("G", CultureInfo.CurrentCulture)
        _minimumHeight.Text = sizes.MinimumHeight.ToString("G", CultureInfo.CurrentCulture)
        For Each key In {"MeshNone", "MeshLower", "MeshUpper"}
            _meshSide.Items.Add(T(key))
        Next
        _meshSide.SelectedIndex = sizes.MeshSide
        Title = T("Title")
        Width = 590
        SizeToContent = SizeToContent.Height
        ' With SizeToContent.Height the window grows with its content up to the work area minus
        ' 40; beyond that the ScrollViewer below lets the panel scroll.
        MaxHeight = SystemParameters.WorkArea.Height - 40
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        ' The window's own resources are found before application-level ones, so these keys
        ' resolve to white and black here whatever the app theme sets.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")

        Dim panel As New StackPanel With {.Margin = New Thickness(18)}
        ' Each key serves both as the label text and, at the end of a run, as the caption in the
        ' clipboard report.
        For Each field In {("Upper", DirectCast(_upper, Control)), ("Lower", DirectCast(_lower, Control)), ("SizeX", DirectCast(_sizeX, Control)), ("SizeY", DirectCast(_sizeY, Control)), ("MinimumHeight", DirectCast(_minimumHeight, Control)), ("MeshSide", DirectCast(_meshSide, Control))}
            Dim label = New TextBlock With {.Text = T(field.Item1)}
            label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            field.Item2.Foreground = Brushes.Black
            field.Item2.Background = Brushes.White
            field.Item2.Margin = New Thickness(0, 4, 0, 12)
            field.Item2.Padding = New Thickness(5)
            panel.Children.Add(label)
            panel.Children.Add(field.Item2)
        Next

        _minimumHeight.ToolTip = T("ToleranceHint")
        Dim hint As New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap}
        For Each text As TextBlock In {hint, _status, _resultText}
            text.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Next
        panel.Children.Add(hint)
        panel.Children.Add(_resultText)
        panel.Children.Add(_status)
        panel.Children.Add(_progress)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        _start.Content = T("Start")
        _close.Content = T("Close")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        panel.Children.Add(buttons)
        Content = New ScrollViewer With {.Content = panel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}

        ' Both combo boxes share this list, so they hold the same Choice instances, which the
        ' ReferenceEquals check below relies on.
        Dim items = SurfaceEnvelopeOperations.Sources(project).Where(Function(r) r.Tipo = TipoEntidad.Superficie).Select(Function(r) New Choice With {.Name = project.GetGroup(r.Tipo, r.GroupIndex).Name, .Reference = r}).ToList()
        _upper.ItemsSource = items
        _lower.ItemsSource = items
        ' The first two project-selected sources become upper and lower. Example: items A, B, C
        ' with only C selected give upper C and lower A. With a single item, lower stays Nothing.
        Dim selected = items.Where(Function(c) project.SelectedEntities.Contains(c.Reference)).ToArray()
        _upper.SelectedItem = If(selected.Length > 0, selected(0), items.FirstOrDefault())
        _lower.SelectedItem = If(selected.Length > 1, selected(1), items.FirstOrDefault(Function(c) Not ReferenceEquals(c, _upper.SelectedItem)))
        ' SetBusy also keeps Start disabled while fewer than two sources exist.
        If items.Count < 2 Then
            _status.Text = T("NeedSources")
        End If
        SetBusy(False)
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf CalculateVolume
        AddHandler _close.Click, Sub() Close()
        AddHandler Closed, Sub() RememberGrid()
        ' While a run is active the close is cancelled and cancellation requested; once Finally
        ' clears _cancellation, its Close call passes through this handler.
        AddHandler Closing, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                If _cancellation IsNot Nothing Then
                                    _closeRequested = True
                                    _cancellation.Cancel()
                                    _status.Text = T("Canceling")
                                    e.Cancel = True
                                End If
                            End Sub
    End Sub

    ''' <summary>
    ''' Commas become dots before an invariant parse, so "2,5" and "2.5" both read as 2.5, while
    ''' "1,000.5" becomes "1.000.5" and fails. The parsed value must also pass IsFinite.
    ''' </summary>
    Private Shared Function ReadNumber(text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso IsFinite(value)
    End Function

    ''' <summary>
    ''' Saves only when all three numbers meet the same rules CalculateVolume enforces. IO and
    ''' access errors are swallowed, so a failed save never stops a run or the closing of the
    ''' window. It runs before each calculation and again on Closed.
    ''' </summary>
    Private Sub RememberGrid()
        Dim sizeX, sizeY, minimumHeight As Double
        If ReadNumber(_sizeX.Text, sizeX) AndAlso ReadNumber(_sizeY.Text, sizeY) AndAlso sizeX > 0 AndAlso sizeY > 0 AndAlso ReadNumber(_minimumHeight.Text, minimumHeight) AndAlso minimumHeight >= 0 Then
            Try
                _preferences.SaveOptions(sizeX, sizeY, minimumHeight, CType(_meshSide.SelectedIndex, SurfaceVolumeMeshSide))
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' While busy the close button reads Cancel; clicking it calls Close, which the Closing handler
    ''' turns into cancellation.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _upper.IsEnabled = Not busy
        _lower.IsEnabled = Not busy
        _sizeX.IsEnabled = Not busy
        _sizeY.IsEnabled = Not busy
        _minimumHeight.IsEnabled = Not busy
        _meshSide.IsEnabled = Not busy
        _start.IsEnabled = Not busy AndAlso _upper.Items.Count >= 2
        _close.Content = T(If(busy, "Cancel", "Close"))
        _progress.IsIndeterminate = busy
    End Sub

    Private Async Sub CalculateVolume(sender As Object, e As RoutedEventArgs)
        ' Ignores Start while a previous run is still in progress.
        If _cancellation IsNot Nothing Then Return
        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim upper = TryCast(_upper.SelectedItem, Choice)
        Dim lower = TryCast(_lower.SelectedItem, Choice)
        ' Choosing the same reference for both sides is rejected, as is a missing selection.
        If upper Is Nothing OrElse lower Is Nothing OrElse upper.Reference.Equals(lower.Reference) Then
            _status.Text = T("ChooseTwo")
            Return
        End If
        ' The sources are read again because the project may have changed since the dialog opened.
        Dim sources = SurfaceEnvelopeOperations.Sources(_project)
        If Not sources.Contains(upper.Reference) OrElse Not sources.Contains(lower.Reference) Then
            _status.Text = T("NeedSources")
            Return
        End If
        Dim sizeX, sizeY As Double
        If Not ReadNumber(_sizeX.Text, sizeX) OrElse Not ReadNumber(_sizeY.Text, sizeY) OrElse sizeX <= 0 OrElse sizeY <= 0 Then
            _status.Text = T("InvalidGrid")
            Return
        End If
        Dim minimumHeight As Double
        If Not ReadNumber(_minimumHeight.Text, minimumHeight) OrElse minimumHeight < 0 Then
            _status.Text = T("InvalidTolerance")
            Return
        End If
        Dim meshSide = CType(_meshSide.SelectedIndex, SurfaceVolumeMeshSide)
        RememberGrid()
        Dim cancellation As New CancellationTokenSource()
        ' Capture runs here on the UI thread and returns loaders; the loaders themselves are
        ' invoked inside Task.Run.
        Dim loadUpper, loadLower As Func(Of GalvaRo.Lines.ProjectionFace())
        Try
            loadUpper = SurfaceEnvelopeOperations.Capture(_project, upper.Reference, True, Nothing, cancellation.Token, Nothing)
            loadLower = SurfaceEnvelopeOperations.Capture(_project, lower.Reference, True, Nothing, cancellation.Token, Nothing)
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            cancellation.Dispose()
            _status.Text = T("Failed", ex.Message)
            Return
        End Try
        LastResult = Nothing
        _resultText.Text = ""
        _progress.Value = 0
        _cancellation = cancellation
        SetBusy(True)
        _status.Text = T("Calculating")
        Dim progress As New Progress(Of SurfaceVolumeProgress)(Sub(update)
                                                                   ' Progress(Of T) posts back to the UI thread, and
                                                                   ' updates from a run that is no longer current are
                                                                   ' dropped. Example: 250 of 1000 processed shows 25;
                                                                   ' a Total of 0 divides by 1 instead.
                                                                   If _cancellation IsNot cancellation Then Return
                                                                   _progress.IsIndeterminate = False
                                                                   _progress.Value = 100.0 * update.Processed / Math.Max(1L, update.Total)
                                                                   _status.Text = T("Progress", update.Processed, update.Total)
                                                               End Sub)
        Try
            ' Calculate and both loaders run on the thread pool, and the token is checked there as
            ' well.
            LastResult = Await Task.Run(Function() SurfaceGridVolume.Calculate(loadUpper(), loadLower(), sizeX, sizeY, cancellation.Token, progress, minimumHeight, meshSide), cancellation.Token)
            ' A cancel arriving after Calculate returned still discards the result.
            cancellation.Token.ThrowIfCancellationRequested()
            ' A mesh is added only for a chosen side with at least one triangle, named after the
            ' source on that side.
            If meshSide <> SurfaceVolumeMeshSide.None AndAlso LastResult.Triangles.Count > 0 Then
                Dim sourceName = If(meshSide = SurfaceVolumeMeshSide.Upper, upper.Name, lower.Name)
                Dim groupIndex = SurfaceVolumeOperations.AddMesh(_project, LastResult, T("MeshName", sourceName), T("MeshCommand"))
                If groupIndex >= 0 Then RaiseEvent MeshGenerated(groupIndex)
            End If
            _resultText.Text = T("Result", LastResult.Volume, LastResult.PositiveArea, LastResult.OverlapArea, LastResult.UpperSurfaceArea, LastResult.LowerSurfaceArea)
            _status.Text = T("Finished", LastResult.TotalCells, LastResult.PositiveCells, LastResult.NoDataCells, LastResult.NonPositiveCells)
            ' The report reuses the label keys and the two result texts, and the clipboard
            ' feedback is appended to the status.
            Dim report = CalculationClipboard.Report(T("Title"), {T("Upper") & ": " & upper.Name, T("Lower") & ": " & lower.Name, T("SizeX") & ": " & sizeX.ToString("G", CultureInfo.CurrentCulture), T("SizeY") & ": " & sizeY.ToString("G", CultureInfo.CurrentCulture), T("MinimumHeight") & ": " & minimumHeight.ToString("G", CultureInfo.CurrentCulture), T("MeshSide") & ": " & CStr(_meshSide.SelectedItem)}, _resultText.Text, _status.Text)
            _status.Text &= Environment.NewLine & CalculationClipboard.Feedback(_clipboardWriter(report))
            _progress.IsIndeterminate = False
            _progress.Value = 100
        Catch ex As OperationCanceledException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            LastResult = Nothing
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Dim known = {"InvalidGrid", "InvalidTolerance", "GridTooFine", "MeshTooDense", "EmptySource", "VerticalFaces", "InvalidGeometry"}
            _status.Text = If(known.Contains(ex.Message), T(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            _status.Text = T("Failed", ex.Message)
        Finally
            ' _cancellation is cleared before SetBusy and Close, so the controls re-enable and the
            ' Closing handler lets a pending close through.
            _cancellation = Nothing
            cancellation.Dispose()
            SetBusy(False)
            If _closeRequested Then Close()
        End Try
    End Sub
End Class
