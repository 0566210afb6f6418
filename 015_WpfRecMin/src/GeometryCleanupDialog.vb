' Lets the user pick a geometry kind (surfaces, triangles, lines or points), choose source groups
' of that kind, set tolerances, and then analyze or apply a cleanup. Surfaces go through Clean's
' polyline path, while the other kinds go through CleanOtherTypes. Both paths capture a snapshot
' on the UI thread, compute on a worker through Task.Run, apply the result as an undoable command
' back on the UI thread, and report to the result box and clipboard. _cancellation is the shared
' busy flag: while it is set, reentry, undo and source reloads are blocked, and closing becomes a
' cancel request. Project and history events are subscribed in the constructor and removed on
' Closed.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GarmeRen
Imports GalvaRo.Surfaces
Imports GalvaRo.Cleanup
Imports RMFreeCore.Localization

Public Class GeometryCleanupDialog
    Inherits ParameterWindow
    ''' <summary>
    ''' Items are added in the order Surfaces, Triangles, Lines, Points, and that order must match
    ''' the arrays in CurrentKind and orderedKinds, because a selection index is mapped to a
    ''' TipoEntidad by position.
    ''' </summary>
    Private ReadOnly _kinds As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _angleLabel As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _gradeLabel As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _distanceLabel As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _toleranceHint As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)}
    Private ReadOnly _analyze As New Button With {.MinWidth = 100, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Checked by default; it is shown only for lines and is read only by CleanOtherTypes when
    ''' building CleanupOptions.
    ''' </summary>
    Private ReadOnly _closeEnds As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 3, 0, 8)}
    Private ReadOnly _closeHoles As New CheckBox With {.Margin = New Thickness(0, 3, 0, 8)}
    Private ReadOnly _mergeConflicts As New CheckBox With {.Margin = New Thickness(0, 3, 0, 8)}
    ''' <summary>
    ''' While checked, the diagnostic edges and points of the last non-surface run are drawn on the
    ''' project; toggling it shows or clears them without rerunning.
    ''' </summary>
    Private ReadOnly _showIssues As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 3, 0, 8)}
    ''' <summary>
    ''' Results of the last CleanOtherTypes run, read by ShowDiagnostics; it is emptied whenever the
    ''' kind changes so issues from one kind are not shown under another.
    ''' </summary>
    Private _diagnosticResults() As CleanupResult = {}
    ''' <summary>
    ''' Looks up a key in the "GeometryCleanup" localization section, formatting it with the given
    ''' arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("GeometryCleanup", key, args)
    End Function
    ''' <summary>
    ''' When isActive is omitted it always returns True; when clipboardWriter is omitted,
    ''' CalculationClipboard.TryCopy is used. The isActive check gates both starting a run and
    ''' applying its results.
    ''' </summary>
    Public Sub New(project As MelviLor.ProyectoGeom, refresh As Action, Optional isActive As Func(Of Boolean) = Nothing, Optional clipboardWriter As Func(Of String, Boolean) = Nothing)
        _project = project : _refresh = refresh
        _isActive = If(isActive, Function() True)
        _clipboardWriter = If(clipboardWriter, New Func(Of String, Boolean)(AddressOf CalculationClipboard.TryCopy))
        ' The max size keeps the window 48 pixels inside the work area, but never below 300 by
        ' 320.
        Localize(Me, TitleProperty, "GeometryCleanup", "Title") : Width = 640 : SizeToContent = SizeToContent.Height : MaxHeight = Math.Max(300, SystemParameters.WorkArea.Height - 48) : MaxWidth = Math.Max(320, SystemParameters.WorkArea.Width - 48) : WindowStartupLocation = WindowStartupLocation.CenterOwner : ShowInTaskbar = False : ResizeMode = ResizeMode.NoResize
        Dim panel = New StackPanel With {.Margin = New Thickness(18, 18, 18, 0)}
        panel.Children.Add(Localized(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}, TextBlock.TextProperty, "GeometryCleanup", "Hint"))
        panel.Children.Add(Localized(New TextBlock With {.Text = T("GeometryType")}, TextBlock.TextProperty, "GeometryCleanup", "GeometryType"))
        With _kinds.Items
            .Add(Localized(New ComboBoxItem With {.Content = T("Surfaces"), .IsSelected = True}, ContentControl.ContentProperty, "GeometryCleanup", "Surfaces"))
            For Each key In {"Triangles", "Lines", "Points"}
                .Add(Localized(New ComboBoxItem With {.Content = T(key)}, ContentControl.ContentProperty, "GeometryCleanup", key))
            Next
        End With
        panel.Children.Add(_kinds)
        Dim columns As New Grid
        columns.ColumnDefinitions.Add(New ColumnDefinition)
        columns.ColumnDefinitions.Add(New ColumnDefinition)
        Dim sourcesPanel As New StackPanel With {.Margin = New Thickness(0, 0, 18, 0)}
        Dim optionsPanel As New StackPanel
        Grid.SetColumn(optionsPanel, 1)
        columns.Children.Add(sourcesPanel)
        columns.Children.Add(optionsPanel)
        panel.Children.Add(columns)
        sourcesPanel.Children.Add(Localized(New TextBlock With {.Text = T("Sources"), .TextWrapping = TextWrapping.Wrap}, TextBlock.TextProperty, "GeometryCleanup", "Sources"))
        Localize(_selectAll, ContentControl.ContentProperty, "GeometryCleanup", "SelectAll")
        sourcesPanel.Children.Add(_selectAll)
        sourcesPanel.Children.Add(_sources)
        Localize(_gradeLabel, TextBlock.TextProperty, "GeometryCleanup", "Grade")
        optionsPanel.Children.Add(_gradeLabel)
        optionsPanel.Children.Add(_grade)
        ' The index of each grade (Exact 0, Gentle 1, Moderate 2, Strong 3) selects the preset
        ' values in the SelectionChanged handler below.
        For Each key In {"Exact", "Gentle", "Moderate", "Strong"}
            _grade.Items.Add(LocalizedChoice("GeometryCleanup", key))
        Next
        Localize(_distanceLabel, TextBlock.TextProperty, "GeometryCleanup", "Distance")
        optionsPanel.Children.Add(_distanceLabel)
        optionsPanel.Children.Add(_distance)
        Localize(_angleLabel, TextBlock.TextProperty, "GeometryCleanup", "Angle")
        optionsPanel.Children.Add(_angleLabel)
        optionsPanel.Children.Add(_angle)
        Localize(_toleranceHint, TextBlock.TextProperty, "GeometryCleanup", "ToleranceHint")
        optionsPanel.Children.Add(_toleranceHint)
        AddExtendedOptions(optionsPanel)
        panel.Children.Add(_result)
        Dim actions As New StackPanel With {.Margin = New Thickness(18, 0, 18, 18)}
        actions.Children.Add(_status)
        actions.Children.Add(_progress)
        Dim buttons As New Primitives.UniformGrid With {.Columns = 4}
        Localize(_undo, ContentControl.ContentProperty, "GeometryCleanup", "Undo")
        Localize(_start, ContentControl.ContentProperty, "GeometryCleanup", "Start")
        Localize(_close, ContentControl.ContentProperty, "GeometryCleanup", "Close")
        Localize(_analyze, ContentControl.ContentProperty, "GeometryCleanup", "Analyze")
        ' MinWidth 0 plus a wrapping, centered text template lets long localized labels break onto
        ' several lines inside the four equal UniformGrid columns instead of being clipped.
        For Each actionButton In {_undo, _analyze, _start, _close}
            actionButton.MinWidth = 0
            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New System.Windows.Data.Binding)
            text.SetValue(TextBlock.TextWrappingProperty, TextWrapping.Wrap)
            text.SetValue(TextBlock.TextAlignmentProperty, TextAlignment.Center)
            actionButton.ContentTemplate = New DataTemplate With {.VisualTree = text}
        Next
        buttons.Children.Add(_undo)
        buttons.Children.Add(_analyze)
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        actions.Children.Add(buttons)
        Dim root As New DockPanel
        DockPanel.SetDock(actions, Dock.Bottom)
        root.Children.Add(actions)
        ' Because actions is docked to the bottom first, the ScrollViewer takes the remaining
        ' space, so the buttons stay visible when the content exceeds MaxHeight.
        root.Children.Add(New ScrollViewer With {.Content = panel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Content = root
        ' At this point the kind selection is Surfaces (index 0, marked IsSelected), so this loads
        ' the surface groups.
        ReloadSources()
        AddHandler _grade.SelectionChanged, Sub()
                                                ' Presets are indexed by grade; for example,
                                                ' Moderate (2) sets distance 0.05 and angle 2.0.
                                                ' They are written in the current culture so Clean's
                                                ' TryParse with CurrentCulture reads them back.
                                                Dim distances = {0.0, 0.01, 0.05, 0.1}, angles = {0.5, 0.5, 2.0, 5.0}
                                                If _grade.SelectedIndex < 0 Then Return
                                                _distance.Text = distances(_grade.SelectedIndex).ToString(CultureInfo.CurrentCulture)
                                                _angle.Text = angles(_grade.SelectedIndex).ToString(CultureInfo.CurrentCulture)
                                            End Sub
        ' Set after the handler is attached so that it fires and fills the Gentle defaults,
        ' distance 0.01 and angle 0.5.
        _grade.SelectedIndex = 1
        AddHandler _selectAll.Click, Sub() _sources.SelectAll()
        ' Start and Analyze share Clean, which tells them apart by sender: only Start applies
        ' changes.
        AddHandler _start.Click, AddressOf Clean
        AddHandler _analyze.Click, AddressOf Clean
        ' A kind switch drops old diagnostics and results. Triangles force distance 0, while the
        ' other kinds keep the current text, and then the option visibility and source list are
        ' rebuilt for the new kind.
        AddHandler _kinds.SelectionChanged, Sub()
                                                _project.ClearCleanupDiagnostics(Me)
                                                _result.Clear()
                                                _status.Text = ""
                                                If CurrentKind = TipoEntidad.Triangulo Then
                                                    _distance.Text = "0"
                                                End If
                                                UpdateGeometryTypeOptions()
                                                ReloadSources()
                                            End Sub
        ' The start kind follows the first selected entity's type when that kind has a visible,
        ' undeleted group whose RangeOf second item is positive. Failing that, if no surface group
        ' qualifies, the first qualifying kind in order is chosen, or Surfaces if none qualifies.
        ' Changing SelectedIndex fires the handler above, which reloads the sources.
        Dim selectedKind = _project.SelectedEntities.FirstOrDefault.Tipo
        Dim orderedKinds As TipoEntidad() = {TipoEntidad.Superficie, TipoEntidad.Triangulo, TipoEntidad.Linea, TipoEntidad.Punto}
        If orderedKinds.Contains(selectedKind) AndAlso _project.GetGroups(selectedKind).Any(Function(g) g.Visible AndAlso Not g.Deleted AndAlso GeometryCleanupOperations.RangeOf(g).Item2 > 0) Then
            _kinds.SelectedIndex = Array.IndexOf(orderedKinds, selectedKind)
        ElseIf Not _project.Superficies.Groups.Any(Function(g) Not g.Deleted AndAlso g.Visible AndAlso GeometryCleanupOperations.RangeOf(g).Item2 > 0) Then
            _kinds.SelectedIndex = Array.FindIndex(orderedKinds, Function(kind) _project.GetGroups(kind).Any(Function(g) Not g.Deleted AndAlso g.Visible AndAlso GeometryCleanupOperations.RangeOf(g).Item2 > 0))
            If _kinds.SelectedIndex < 0 Then _kinds.SelectedIndex = 0
        End If
        ' Called explicitly because the kinds handler does not fire when the selection stays on
        ' Surfaces.
        UpdateGeometryTypeOptions()
        AddHandler _close.Click, Sub() Close()
        AddHandler _undo.Click, Sub()
                                    ' Undo runs only when idle and when this dialog's last command
                                    ' is the project's next undo, so it never undoes an edit made
                                    ' elsewhere. Clearing _lastCommand prevents a second undo from
                                    ' this button.
                                    If _cancellation Is Nothing AndAlso _project.CommandManager.IsNextUndo(_lastCommand) AndAlso _project.Undo() Then _lastCommand = Nothing : _refresh() : ReloadSources() : Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Undone") : SetBusy(False)
                                End Sub
        ' During a run, closing is turned into a cancellation; the run's Finally block sees
        ' _closeRequested and calls Close again, which then passes because _cancellation is
        ' Nothing by then.
        AddHandler Closing, Sub(sender As Object, e As CancelEventArgs)
                                If _cancellation Is Nothing Then Return
                                _closeRequested = True : _cancellation.Cancel() : e.Cancel = True
                            End Sub
        AddHandler _project.ProyectoModificado, AddressOf ProjectChanged
        AddHandler _project.CommandManager.HistoryChanged, AddressOf HistoryChanged
        ' Unsubscribing here stops the project from raising ProjectChanged and HistoryChanged on a
        ' closed window.
        AddHandler Closed, Sub()
                               _project.ClearCleanupDiagnostics(Me)
                               RemoveHandler _project.ProyectoModificado, AddressOf ProjectChanged
                               RemoveHandler _project.CommandManager.HistoryChanged, AddressOf HistoryChanged
                           End Sub
    End Sub
    ''' <summary>
    ''' If raised off the UI thread, it re-posts itself to the dispatcher and returns. Diagnostics
    ''' are cleared because they describe geometry that has changed. During a run the reload is
    ''' skipped, since the run's Finally reloads anyway.
    ''' </summary>
    Private Sub ProjectChanged()
        If Not Dispatcher.CheckAccess Then Dispatcher.BeginInvoke(New Action(AddressOf ProjectChanged)) : Return
        _project.ClearCleanupDiagnostics(Me)
        If _cancellation Is Nothing AndAlso Not _closeRequested AndAlso Not _project.IsDisposed Then ReloadSources()
    End Sub
    ''' <summary>
    ''' Recomputes undo availability whenever the command history changes, using the same rule as
    ''' SetBusy.
    ''' </summary>
    Private Sub HistoryChanged()
        If Not Dispatcher.CheckAccess Then Dispatcher.BeginInvoke(New Action(AddressOf HistoryChanged)) : Return
        _undo.IsEnabled = _cancellation Is Nothing AndAlso _project.CommandManager.IsNextUndo(_lastCommand)
    End Sub
    ''' <summary>
    ''' Extended selection allows several groups to be cleaned in one run; each row shows
    ''' Choice.Name.
    ''' </summary>
    Private ReadOnly _sources As New ListBox With {.SelectionMode = SelectionMode.Extended, .Height = 220, .DisplayMemberPath = NameOf(Choice.Name), .Margin = New Thickness(0, 5, 0, 12)}
    Private ReadOnly _grade As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _distance As New TextBox With {.Margin = New Thickness(0, 4, 0, 10), .Padding = New Thickness(5)}
    Private ReadOnly _angle As New TextBox With {.Margin = New Thickness(0, 4, 0, 10), .Padding = New Thickness(5)}
    Private ReadOnly _start As New Button With {.MinWidth = 110, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    Private ReadOnly _undo As New Button With {.MinWidth = 90, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4), .IsEnabled = False}
    Private ReadOnly _selectAll As New Button With {.Padding = New Thickness(8, 3, 8, 3), .HorizontalAlignment = HorizontalAlignment.Right}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _result As New TextBox With {.IsReadOnly = True, .TextWrapping = TextWrapping.Wrap, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .Height = 120, .Padding = New Thickness(8)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 12, .Margin = New Thickness(0, 8, 0, 4)}
    Private ReadOnly _project As MelviLor.ProyectoGeom
    Private ReadOnly _refresh As Action
    Private ReadOnly _isActive As Func(Of Boolean)
    Private ReadOnly _clipboardWriter As Func(Of String, Boolean)
    ''' <summary>
    ''' Set from just before SetBusy(True) until the run's Finally block; a non-Nothing value means
    ''' a run is in progress.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set only by the Closing handler and never reset, so once true the window closes as soon as
    ''' the current run ends.
    ''' </summary>
    Private _closeRequested As Boolean
    ''' <summary>
    ''' The command this dialog applied most recently; undo is offered only while it is the
    ''' project's next undo.
    ''' </summary>
    Private _lastCommand As IEditCommand

    ''' <summary>
    ''' Index is the group's position in the project's list at reload time and Group is the instance
    ''' itself; both are rechecked before a run to detect that the list changed.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Index As Integer
        Public Property Group As IEntityGroup
    End Class

    ''' <summary>
    ''' Distance must parse as a finite value of at least 0, and the angle must be finite and
    ''' between 0 and 15 degrees, so an angle of 20 is rejected as InvalidParameters. Calls made
    ''' while busy, after the project is disposed, or while inactive are ignored.
    ''' </summary>
    Private Async Sub Clean(sender As Object, e As RoutedEventArgs)
        If _cancellation IsNot Nothing OrElse _project.IsDisposed OrElse Not _isActive() Then Return

        Dim distance As Double, angleDegrees As Double
        If Not Double.TryParse(_distance.Text, NumberStyles.Float, CultureInfo.CurrentCulture, distance) OrElse Not IsFinite(distance) OrElse distance < 0 OrElse
           Not Double.TryParse(_angle.Text, NumberStyles.Float, CultureInfo.CurrentCulture, angleDegrees) OrElse Not IsFinite(angleDegrees) OrElse angleDegrees < 0 OrElse angleDegrees > 15 Then
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "InvalidParameters") : Return
        End If
        Dim apply = Not Object.ReferenceEquals(sender, _analyze)
        If CurrentKind <> TipoEntidad.Superficie Then
            Await CleanOtherTypes(apply, distance)
            Return
        End If
        Dim choices = _sources.SelectedItems.Cast(Of Choice).ToArray
        ' A choice is stale if its index is out of range, now points to a different group, or the
        ' group is hidden or deleted; the list is then rebuilt and the run abandoned.
        If choices.Any(Function(c) c.Index < 0 OrElse c.Index >= _project.Superficies.Groups.Count OrElse Not Object.ReferenceEquals(c.Group, _project.Superficies.Groups(c.Index)) OrElse Not c.Group.Visible OrElse c.Group.Deleted) Then ReloadSources() : Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "SourceChanged") : Return
        Dim selectedCandidates = choices.Select(Function(c) c.Index).ToArray
        If selectedCandidates.Length = 0 Then Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "ChooseSource") : Return
        Dim cancel As New CancellationTokenSource
        _cancellation = cancel : _result.Clear() : Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Working") : SetBusy(True)
        Try
            ' The snapshot is taken on the UI thread, so the worker lambda reads only snapshot
            ' segments and the captured tolerances, not the live project.
            Dim snapshots = SurfaceCleanupOperations.Capture(_project, selectedCandidates)
            Dim results = Await Task.Run(
                Function() snapshots.Select(Function(s) SurfacePolylineCleanup.Clean(s.Segments, distance, angleDegrees, cancel.Token)).ToArray, cancel.Token)
            ' After the await the code is back on the UI thread; cancellation, a close request,
            ' disposal or inactivity all abort the run here, before anything is applied.
            cancel.Token.ThrowIfCancellationRequested()
            If _closeRequested OrElse _project.IsDisposed OrElse Not _isActive() Then Throw New OperationCanceledException
            Dim lines As New List(Of String)
            For i = 0 To results.Length - 1
                Dim value = results(i)
                ' The last argument is the percent of segments removed; for example, 200 original
                ' and 150 remaining give 25.0. Zero original segments report 0 instead of dividing
                ' by zero.
                lines.Add(T("Result", snapshots(i).Group.Name, value.OriginalSegments, value.Segments.Length, value.OriginalVertices, value.RemainingVertices, value.Duplicates, value.ZeroLength, value.Chains, value.MaximumDeviation, If(value.OriginalSegments = 0, 0, 100.0 * (value.OriginalSegments - value.Segments.Length) / value.OriginalSegments)))
                If snapshots(i).NeedsRegrouping Then lines.Add(T("StorageRepaired", snapshots(i).Group.Name))
            Next
            Dim result = String.Join(Environment.NewLine + Environment.NewLine, lines)
            ' Apply may return Nothing when there is nothing to change, and that case is reported
            ' as Unchanged.
            Dim command = If(apply, SurfaceCleanupOperations.Apply(_project, snapshots, results, T("Title")), Nothing)
            If command IsNot Nothing Then _lastCommand = command
            _result.Text = result
            ' The clipboard report includes the parameters, formatted with CStr in the current
            ' culture, and Feedback turns the copy result into a status line.
            Dim copied = _clipboardWriter(CalculationClipboard.Report(T("Title"), {T("Distance") & ": " & CStr(distance), T("Angle") & ": " & CStr(angleDegrees)}, result, ""))
            _status.Text = T(If(apply, If(command Is Nothing, "Unchanged", "Finished"), "Analyzed")) & Environment.NewLine & CalculationClipboard.Feedback(copied)
            If apply Then _refresh()
        Catch ex As OperationCanceledException
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Canceled")
        Catch ex As SurfaceCleanupInvalidCoordinateException
            ' The surface name is resolved only while the index is still in range; otherwise the
            ' raw index is shown.
            Dim surfaceName = If(Not _project.IsDisposed AndAlso ex.GroupIndex >= 0 AndAlso ex.GroupIndex < _project.Superficies.Groups.Count, _project.Superficies.Groups(ex.GroupIndex).Name, ex.GroupIndex.ToString)
            ' G17 prints each double with enough digits to reproduce the stored value exactly.
            Dim coordinate = Function(p As GarmeRen.Point3D) String.Format("X={0:G17}; Y={1:G17}; Z={2:G17}", p.X, p.Y, p.Z)
            ' The segment index is shown one-based.
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "InvalidCoordinates", surfaceName, ex.SegmentIndex + 1, coordinate(ex.Start), coordinate(ex.End))
            _result.Text = _status.Text
        Catch ex As ArgumentException
            ' An exception message that equals one of these known keys is shown as that localized
            ' key; any other message is shown through the Failed text.
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", If({"SourceChanged", "InvalidGeometry", "InvalidParameters", "InvalidGroupLayout", "NumericRange"}.Contains(ex.Message), ex.Message, "Failed"), ex.Message)
        Catch ex As Exception
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Failed", ex.Message)
        Finally
            ' _cancellation is cleared before Close so that the Closing handler lets the window
            ' close, and before SetBusy so that undo can be enabled again.
            _cancellation = Nothing : cancel.Dispose()
            If _closeRequested OrElse _project.IsDisposed Then Close() Else ReloadSources() : SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Start and Analyze also require at least one source. While busy, the close button is
    ''' relabeled Cancel, and its Close call is turned into a cancellation by the Closing handler.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        For Each i In New Control() {_sources, _grade, _distance, _angle, _selectAll, _kinds, _closeEnds, _closeHoles, _mergeConflicts, _showIssues}
            i.IsEnabled = Not busy
        Next
        _start.IsEnabled = Not busy AndAlso _sources.Items.Count > 0
        _analyze.IsEnabled = Not busy AndAlso _sources.Items.Count > 0
        _undo.IsEnabled = Not busy AndAlso _project.CommandManager.IsNextUndo(_lastCommand)
        _progress.IsIndeterminate = busy
        Localize(_close, ContentControl.ContentProperty, "GeometryCleanup", If(busy, "Cancel", "Close"))
    End Sub

    ''' <summary>
    ''' Grade and angle apply only to surface polyline cleanup. For the other kinds the distance
    ''' field is labeled Proximity, and the hint and extra checkbox change with the kind.
    ''' </summary>
    Private Sub UpdateGeometryTypeOptions()
        Dim lineCleanup = CurrentKind = TipoEntidad.Superficie
        _grade.Visibility = If(lineCleanup, Visibility.Visible, Visibility.Collapsed)
        _gradeLabel.Visibility = _grade.Visibility
        Localize(_distanceLabel, TextBlock.TextProperty, "GeometryCleanup", If(lineCleanup, "Distance", "Proximity"))
        _angle.Visibility = If(lineCleanup, Visibility.Visible, Visibility.Collapsed)
        _angleLabel.Visibility = _angle.Visibility
        Localize(_toleranceHint, TextBlock.TextProperty, "GeometryCleanup", If(lineCleanup, "ToleranceHint", If(CurrentKind = TipoEntidad.Triangulo, "MeshRepairHint", "RepairHint")))
        _closeEnds.Visibility = If(CurrentKind = TipoEntidad.Linea, Visibility.Visible, Visibility.Collapsed)
        _closeHoles.Visibility = If(CurrentKind = TipoEntidad.Triangulo, Visibility.Visible, Visibility.Collapsed)
        _mergeConflicts.Visibility = If(CurrentKind = TipoEntidad.Punto, Visibility.Visible, Visibility.Collapsed)
        _showIssues.Visibility = If(lineCleanup, Visibility.Collapsed, Visibility.Visible)
        _diagnosticResults = {}
    End Sub

    Private Sub AddExtendedOptions(panel As StackPanel)
        ' Each tuple pairs a checkbox with the localization key of its wrapping label.
        For Each [option] In {(_closeEnds, "CloseNearbyEnds"), (_closeHoles, "CloseMeshHoles"), (_mergeConflicts, "MergePointConflicts"), (_showIssues, "ShowIssues")}
            Dim box = [option].Item1
            Dim text = New TextBlock With {.Text = T([option].Item2), .TextWrapping = TextWrapping.Wrap}
            box.Content = Localized(text, TextBlock.TextProperty, "GeometryCleanup", [option].Item2)
            panel.Children.Add([option].Item1)
        Next
        AddHandler _showIssues.Checked, Sub() ShowDiagnostics()
        AddHandler _showIssues.Unchecked, Sub() _project.ClearCleanupDiagnostics(Me)
    End Sub

    ''' <summary>
    ''' Selection is kept by group identity across reloads. Only on the first fill, when the list is
    ''' empty, is it seeded from the project's selected surface entities.
    ''' </summary>
    Private Sub ReloadSources()
        If _project.IsDisposed Then Return
        If CurrentKind <> TipoEntidad.Superficie Then ReloadOtherSources() : Return
        Dim previous = _sources.SelectedItems.Cast(Of Choice).Select(Function(c) c.Group).ToHashSet
        If _sources.Items.Count = 0 Then previous.UnionWith(_project.SelectedEntities.Where(Function(r) r.Tipo = TipoEntidad.Superficie AndAlso r.GroupIndex >= 0 AndAlso r.GroupIndex < _project.Superficies.Groups.Count).Select(Function(r) _project.Superficies.Groups(r.GroupIndex)))
        ' Only visible, undeleted groups with at least one element are listed, and Index keeps the
        ' group's position in the full list so Clean can recheck it.
        Dim choices = Enumerable.Range(0, _project.Superficies.Groups.Count).
            Where(Function(i) Not _project.Superficies.Groups(i).Deleted AndAlso _project.Superficies.Groups(i).Visible AndAlso _project.Superficies.Groups(i).Count > 0).
            Select(Function(i) New Choice With {.Index = i, .Group = _project.Superficies.Groups(i), .Name = T("SourceName", _project.Superficies.Groups(i).Name, _project.Superficies.Groups(i).Count)}).ToArray
        _sources.ItemsSource = choices
        For Each c In choices.Where(Function(item) previous.Contains(item.Group))
            _sources.SelectedItems.Add(c)
        Next
        ' If no previous selection survives, the first listed group is selected so that Start
        ' works right away.
        If _sources.SelectedItems.Count = 0 AndAlso choices.Length > 0 Then _sources.SelectedIndex = 0
        If choices.Length = 0 Then Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Empty")
        ' Refreshes button enablement against the new item count.
        SetBusy(False)
    End Sub

    ''' <summary>
    ''' A SelectedIndex of -1 is clamped to 0, so no selection reads as Surfaces.
    ''' </summary>
    Private ReadOnly Property CurrentKind As TipoEntidad
        Get
            Dim kinds = {TipoEntidad.Superficie, TipoEntidad.Triangulo, TipoEntidad.Linea, TipoEntidad.Punto}
            Return kinds(Math.Max(0, _kinds.SelectedIndex))
        End Get
    End Property

    ''' <summary>
    ''' Only the distance is used here; the grade and angle fields are hidden and ignored for these
    ''' kinds.
    ''' </summary>
    Private Async Function CleanOtherTypes(apply As Boolean, distance As Double) As Task
        Dim choices = _sources.SelectedItems.Cast(Of Choice).ToArray()
        If choices.Length = 0 Then Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "ChooseSource") : Return
        Dim kind = CurrentKind, groups = _project.GetGroups(kind).ToArray()
        ' The same stale-choice check as in Clean, made against the group list of the current
        ' kind.
        If choices.Any(Function(c) c.Index < 0 OrElse c.Index >= groups.Length OrElse Not Object.ReferenceEquals(c.Group, groups(c.Index)) OrElse c.Group.Deleted OrElse Not c.Group.Visible) Then
            ReloadSources() : Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "SourceChanged") : Return
        End If
        Dim options = New CleanupOptions(distance, CBool(_closeEnds.IsChecked), CBool(_closeHoles.IsChecked), CBool(_mergeConflicts.IsChecked))
        Dim cancel As New CancellationTokenSource
        ' Old diagnostics are cleared before the run so that they are not mixed with the new
        ' results.
        _cancellation = cancel : _result.Clear() : Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Working") : _project.ClearCleanupDiagnostics(Me) : SetBusy(True)
        Try
            Dim snapshot = GeometryCleanupOperations.Capture(_project, kind, choices.Select(Function(c) c.Index))
            Dim results = Await Task.Run(Function() GeometryCleanupOperations.Compute(snapshot, options, cancel.Token), cancel.Token)
            cancel.Token.ThrowIfCancellationRequested()
            If _closeRequested OrElse _project.IsDisposed OrElse Not _isActive() Then Throw New OperationCanceledException
            ' Unlike Clean, Apply runs before the report lines are built; its result decides
            ' Finished or Unchanged.
            Dim command = If(apply, GeometryCleanupOperations.Apply(_project, snapshot, results, T("Title")), Nothing)
            If command IsNot Nothing Then _lastCommand = command
            Dim lines As New List(Of String)
            If Not apply AndAlso kind = TipoEntidad.Triangulo Then lines.Add(T("MeshAnalysis"))
            For i = 0 To results.Length - 1
                Dim value = results(i)
                Dim groupName = snapshot.Nodes(i).Group.Name
                lines.Add(T("GeneralResult", groupName, value.Original, value.Remaining, value.Invalid, value.Degenerate, value.Duplicates, value.Welded))
                Select Case kind
                    Case TipoEntidad.Linea
                        lines.Add(T("LineResult", value.ClosedChains, value.OpenChains, value.Branches, T(If(value.ClosedLine, "IsClosed", "IsOpen")), value.ClosingEdges, value.Conflicts))
                    Case TipoEntidad.Punto
                        lines.Add(T("PointResult", value.Conflicts, value.RepeatedNumbers, value.InvalidValues))
                    Case Else
                        lines.Add(T("MeshResult", value.BoundaryEdges, value.NonManifoldEdges, value.Reoriented, value.OrientationConflicts, value.Intersections, value.Components, value.HolesFilled))
                        ' A missing Volume means the mesh is not a valid volume, and the reason
                        ' text key is built by prefixing VolumeFailure with "MeshReason.".
                        lines.Add(If(value.Volume IsNot Nothing, T("ValidVolume", value.Volume.GetValueOrDefault()), T("NotVolume", T("MeshReason." & value.VolumeFailure))))
                        If value.ClosureRejected Then lines.Add(T("ClosureRejected"))
                End Select
                If value.DiagnosticsLimited Then lines.Add(T("DiagnosticsLimited"))
            Next
            _result.Text = String.Join(Environment.NewLine, lines)
            If apply Then _refresh()
            ' The results are stored before ShowDiagnostics so that the checkbox can redraw them
            ' later without a rerun.
            _diagnosticResults = results
            ShowDiagnostics()
            Dim copied = _clipboardWriter(CalculationClipboard.Report(T("Title"), {T("Distance") & ": " & CStr(distance)}, _result.Text, ""))
            _status.Text = T(If(apply, If(command Is Nothing, "Unchanged", "Finished"), "Analyzed")) & Environment.NewLine & CalculationClipboard.Feedback(copied)
        Catch ex As OperationCanceledException
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Canceled")
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", If({"SourceChanged", "InvalidParameters", "NumericRange"}.Contains(ex.Message), ex.Message, "Failed"), ex.Message)
        Catch ex As Exception
            Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Failed", ex.Message)
        Finally
            _cancellation = Nothing : cancel.Dispose()
            If _closeRequested OrElse _project.IsDisposed Then Close() Else ReloadSources() : SetBusy(False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike ReloadSources, this merges the project's selected entities of the current kind on
    ''' every reload, not only on the first one.
    ''' </summary>
    Private Sub ReloadOtherSources()
        Dim kind = CurrentKind, groups = _project.GetGroups(kind).ToArray()
        Dim previous = _sources.SelectedItems.Cast(Of Choice).Select(Function(c) c.Group).ToHashSet
        previous.UnionWith(_project.SelectedEntities.Where(Function(r) r.Tipo = kind AndAlso r.GroupIndex >= 0 AndAlso r.GroupIndex < groups.Length).Select(Function(r) groups(r.GroupIndex)))
        ' Element counts per group index come from the segments, points or triangles of the kind;
        ' any kind other than lines and points falls back to triangles.
        Dim counts = If(kind = TipoEntidad.Linea,
            _project.Lineas.Segments.GroupBy(Function(s) s.GroupIndex).ToDictionary(Function(g) g.Key, Function(g) g.Count),
            If(kind = TipoEntidad.Punto,
            _project.Puntos.Points.GroupBy(Function(s) s.GroupIndex).ToDictionary(Function(g) g.Key, Function(g) g.Count),
            _project.Triangulos.Triangles.GroupBy(Function(s) s.GroupIndex).ToDictionary(Function(g) g.Key, Function(g) g.Count)))
        ' Groups with no elements have no dictionary entry, so GetValueOrDefault gives 0 and they
        ' are left out, which keeps counts(i) in the name lookup safe.
        Dim choices = Enumerable.Range(0, groups.Length).Where(Function(i) Not groups(i).Deleted AndAlso groups(i).Visible AndAlso counts.GetValueOrDefault(i) > 0).Select(Function(i) New Choice With {.Index = i, .Group = groups(i), .Name = T("SourceName", groups(i).Name, counts(i))}).ToArray
        _sources.ItemsSource = choices
        For Each c In choices.Where(Function(item) previous.Contains(item.Group))
            _sources.SelectedItems.Add(c)
        Next
        If _sources.SelectedItems.Count = 0 AndAlso choices.Length > 0 Then _sources.SelectedIndex = 0
        If choices.Length = 0 Then Localize(_status, TextBlock.TextProperty, "GeometryCleanup", "Empty")
        SetBusy(False)
    End Sub

    ''' <summary>
    ''' Edges and points are each capped at 10000 in result order; for example, three results with
    ''' 6000 edges each show only the first 10000 edges.
    ''' </summary>
    Private Sub ShowDiagnostics()
        If _showIssues.IsChecked <> True OrElse _project.IsDisposed Then Return
        _project.ShowCleanupDiagnostics(Me, _diagnosticResults.SelectMany(Function(r) r.DiagnosticEdges).Take(10000).ToArray, _diagnosticResults.SelectMany(Function(r) r.DiagnosticPoints).Take(10000).ToArray)
    End Sub
End Class
