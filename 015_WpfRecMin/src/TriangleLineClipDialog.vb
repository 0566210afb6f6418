' Builds a modal WPF dialog that clips a chosen triangle group against a prism volume made from a
' chosen closed line group, then applies the result to the project. The constructor lays out the
' controls and wires the handlers. ReloadChoices fills the two pickers, and UpdateControls enables
' or disables the controls. ClipAsync snapshots the geometry under the project lock and runs the
' calculation on a background task. _cancellation is the shared "running" flag read by all of
' these and by the Closing handler. After the await, the project revision and group identities are
' checked again before anything is written back.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class TriangleLineClipDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Looks up localized text in the "TriangleLineClip" section, formatting any args into it.
    ''' </summary>
    Public Shared Function T(ByVal key As String, ByVal ParamArray args() As Object) As String
        Return LocalizationService.T("TriangleLineClip", key, args)
    End Function

    ''' <summary>
    ''' Pairs a group's index in the project with its display name, which the combo boxes show
    ''' through DisplayMemberPath.
    ''' </summary>
    Public Class Choice
        Public Property Index As Integer
        Public Property Name As String
    End Class

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Receives the group index returned by TriangleLineClipOperations.Apply after a successful
    ''' clip.
    ''' </summary>
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _source As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _line As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _split As New CheckBox() With {.IsChecked = True}
    Private ReadOnly _keep As New ComboBox()
    Private ReadOnly _bothHint As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12), .Visibility = Visibility.Collapsed}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _progress As New ProgressBar() With {.Minimum = 0, .Maximum = 100, .Height = 16}
    Private ReadOnly _start As New Button() With {.MinWidth = 110, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button() With {.MinWidth = 100, .Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Set only while a clip is running, and cleared in ClipAsync's Finally block, so its presence
    ''' is what UpdateControls, the reentry guard and the Closing handler treat as "busy".
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Records that the user tried to close during a run, so the window closes itself once the run
    ''' unwinds.
    ''' </summary>
    Private _closeRequested As Boolean

    Public Sub New(ByVal project As ProyectoGeom, ByVal refresh As Action(Of Integer))
        _project = project
        _refresh = refresh
        Title = T("Title")
        Width = 590
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        Dim layout As New StackPanel() With {.Margin = New Thickness(18)}
        For Each item As (String, ComboBox) In New (String, ComboBox)() {("Source", _source), ("Line", _line)}
            layout.Children.Add(New TextBlock() With {.Text = T(item.Item1)})
            item.Item2.Margin = New Thickness(0, 4, 0, 12)
            layout.Children.Add(item.Item2)
        Next
        _split.Content = T("Split")
        _split.Margin = New Thickness(0, 4, 0, 12)
        layout.Children.Add(_split)
        layout.Children.Add(New TextBlock() With {.Text = T("Keep")})
        For Each item As String In New String() {"Inside", "Outside", "Both"}
            _keep.Items.Add(T(item))
        Next
        _keep.SelectedIndex = 0
        _keep.Margin = New Thickness(0, 4, 0, 12)
        layout.Children.Add(_keep)
        _bothHint.Text = T("BothHint")
        layout.Children.Add(_bothHint)
        ' Index 2 is "Both", the third item added above, so the hint appears only for that choice.
        AddHandler _keep.SelectionChanged, Sub() _bothHint.Visibility = If(_keep.SelectedIndex = 2, Visibility.Visible, Visibility.Collapsed)
        layout.Children.Add(New TextBlock() With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap})
        layout.Children.Add(_status)
        layout.Children.Add(_progress)

        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        _start.Content = T("Start")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        layout.Children.Add(buttons)
        Content = layout

        AddHandler _source.SelectionChanged, Sub() UpdateControls()
        AddHandler _line.SelectionChanged, Sub() UpdateControls()
        SetPrimaryAction(_start)
        AddHandler _start.Click, Async Sub() Await ClipAsync()
        AddHandler _close.Click, Sub() Close()
        ' Closing during a run cancels the token and vetoes this close. The Finally block in
        ' ClipAsync calls Close again after clearing _cancellation, and this handler then lets
        ' that second close through.
        AddHandler Closing, Sub(sender As Object, e As CancelEventArgs)
                                If _cancellation IsNot Nothing Then
                                    _closeRequested = True
                                    _cancellation.Cancel()
                                    _status.Text = T("Canceling")
                                    e.Cancel = True
                                End If
                            End Sub

        ' Negative preferences mean "no previous choice", so the initial selection comes from the
        ' project's selected entities.
        ReloadChoices(-1, -1)
    End Sub

    ''' <summary>
    ''' Offers only non-deleted, non-empty triangle groups and non-empty line groups that CanClip
    ''' accepts. Each picker selects an exact index match first. If the preference is negative, it
    ''' selects the first group that is in the project's selection. Otherwise it takes the first
    ''' item, or Nothing when the list is empty.
    ''' </summary>
    Private Sub ReloadChoices(ByVal preferSource As Integer, ByVal preferLine As Integer)
        Dim sources = Enumerable.Range(0, _project.Triangulos.Groups.Count) _
            .Where(Function(i) Not _project.Triangulos.Groups(i).Deleted AndAlso _project.Triangulos.Groups(i).Count > 0) _
            .Select(Function(i) New Choice() With {.Index = i, .Name = _project.Triangulos.Groups(i).Name}).ToList()
        Dim lines = Enumerable.Range(0, _project.Lineas.Groups.Count) _
            .Where(Function(i) ClosedLineClipOperations.CanClip(_project, i) AndAlso _project.Lineas.Groups(i).Count > 0) _
            .Select(Function(i) New Choice() With {.Index = i, .Name = _project.Lineas.Groups(i).Name}).ToList()
        _source.ItemsSource = sources
        _line.ItemsSource = lines
        ' For example, with preferSource = 3, group 3 is reselected if it is still listed. If it
        ' is no longer listed, nothing matches, because 3 is not negative, and the first source is
        ' chosen.
        _source.SelectedItem = If(sources.FirstOrDefault(Function(c) c.Index = preferSource OrElse (preferSource < 0 AndAlso _project.SelectedEntities.Contains(New EntityRef() With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = c.Index}))), sources.FirstOrDefault())
        _line.SelectedItem = If(lines.FirstOrDefault(Function(c) c.Index = preferLine OrElse (preferLine < 0 AndAlso _project.SelectedEntities.Contains(New EntityRef() With {.Tipo = TipoEntidad.Linea, .GroupIndex = c.Index}))), lines.FirstOrDefault())
        ' With an empty list Start stays disabled through UpdateControls, and this message
        ' explains why.
        If sources.Count = 0 OrElse lines.Count = 0 Then _status.Text = T("NeedSources")
        UpdateControls()
    End Sub

    Private Sub UpdateControls()
        Dim running As Boolean = _cancellation IsNot Nothing
        For Each c As Control In New Control() {_source, _line, _split, _keep}
            c.IsEnabled = Not running
        Next
        ' Start additionally needs both pickers to hold a selection.
        _start.IsEnabled = Not running AndAlso _source.SelectedItem IsNot Nothing AndAlso _line.SelectedItem IsNot Nothing
        _close.Content = T(If(running, "Cancel", "Close"))
        _progress.IsIndeterminate = running
        _progress.Visibility = If(running, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Async Function ClipAsync() As Task
        ' Blocks a second run, for example from the primary-action shortcut while a clip is in
        ' progress.
        If _cancellation IsNot Nothing Then Return
        Dim selectedSource As Choice = TryCast(_source.SelectedItem, Choice)
        Dim selectedLine As Choice = TryCast(_line.SelectedItem, Choice)
        If selectedSource Is Nothing OrElse selectedLine Is Nothing Then Return

        Dim cancellationSource As New CancellationTokenSource()
        _cancellation = cancellationSource
        ' UI values are read before the first await, so the background work uses the settings as
        ' they were when Start was pressed.
        Dim splitIntoContours As Boolean = _split.IsChecked.GetValueOrDefault()
        ' The Keep combo's item position is cast directly to the enum.
        Dim unselectedKeep As TriangleLineKeep = CType(_keep.SelectedIndex, TriangleLineKeep)
        _status.Text = T("Preparing")
        _progress.Value = 0
        UpdateControls()
        Try
            ' Yields at background priority so the "Preparing" text and progress bar render before
            ' the heavier work begins.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            ' Captured so that edits made while the calculation runs can be detected afterwards.
            Dim revision As Long = _project.GeometryRevision
            Dim sourceGroup As TriangleGroup = _project.Triangulos.Groups(selectedSource.Index)
            Dim lineGroup As LineGroup = _project.Lineas.Groups(selectedLine.Index)
            If sourceGroup.Deleted OrElse Not ClosedLineClipOperations.CanClip(_project, selectedLine.Index) Then
                ' The exception message doubles as the status text key, mapped in the catch block
                ' below.
                Throw New ArgumentException("SourceChanged")
            End If
            Dim triangles As Triangle()
            Dim vertices As List(Of TriVertex)
            Dim segments As List(Of LineSegment)
            ' Copies vertices, triangles and segments under the geometry lock, so the background
            ' task works on snapshots rather than on live project collections.
            SyncLock _project.SyncGeom
                vertices = _project.Triangulos.Vertices.ToList()
                triangles = _project.Triangulos.GetTrianglesOfGroup(selectedSource.Index).ToArray()
                segments = _project.Lineas.GetSegmentsOfGroup(selectedLine.Index).ToList()
            End SyncLock
            ' Progress(Of T) is created on the UI thread, so its callback runs there. The identity
            ' check drops late reports that arrive after this run has ended.
            Dim progress As New Progress(Of Integer)(Sub(count)
                                                         If _cancellation Is cancellationSource Then
                                                             _progress.IsIndeterminate = False
                                                             ' Math.Max avoids division by zero for an empty
                                                             ' group. For example, 50 of 200 triangles gives 25.
                                                             _progress.Value = 100 * count / Math.Max(1, triangles.Length)
                                                             _status.Text = T("Progress", count, triangles.Length)
                                                         End If
                                                     End Sub)
            ' Passing the token to Task.Run as well means a cancel before the task starts yields
            ' OperationCanceledException without running the body.
            Dim result As TriangleLineClipResult = Await Task.Run(Function()
                                                                      cancellationSource.Token.ThrowIfCancellationRequested()
                                                                      Dim volume As ModeloGeometria.Clipping.PrismClipVolume = ClosedLineClipOperations.CreateVolume(segments)
                                                                      Return TriangleLineClipOperations.Calculate(vertices, triangles, volume, splitIntoContours, cancellationSource.Token, progress)
                                                                  End Function, cancellationSource.Token)
            ' Cancellation requested after the calculation finished still skips applying the
            ' result.
            cancellationSource.Token.ThrowIfCancellationRequested()
            ' Rejects the result if the project was disposed or its geometry revision moved, or if
            ' either group slot now holds a different object, since the indexes would then point
            ' at other data.
            If _project.IsDisposed OrElse revision <> _project.GeometryRevision OrElse Not Object.ReferenceEquals(sourceGroup, _project.Triangulos.Groups(selectedSource.Index)) OrElse Not Object.ReferenceEquals(lineGroup, _project.Lineas.Groups(selectedLine.Index)) Then
                Throw New ArgumentException("SourceChanged")
            End If
            _status.Text = T("Adding")
            ' Apply writes the clipped triangles into the project, naming the outside part after
            ' the source group, and returns the group index handed to _refresh.
            Dim outputIndex As Integer = TriangleLineClipOperations.Apply(_project, selectedSource.Index, result, unselectedKeep, T("OutsideName", sourceGroup.Name), T("Title"))
            _refresh(outputIndex)
            _progress.Value = 100
            ' Rebuilds the pickers because Apply may have added groups, while keeping the same
            ' source and line selected.
            ReloadChoices(selectedSource.Index, selectedLine.Index)
            _status.Text = T("Finished", result.Inside.Count, result.Outside.Count)
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            ' Only ArgumentException messages from the known key list are shown as their own
            ' localized text. Every other error is reported as "Failed" with the raw exception
            ' message.
            Dim key As String = If(TypeOf ex Is ArgumentException, ex.Message, "Failed")
            If Not (New String() {"InvalidLine", "InvalidContour", "InvalidGeometry", "SourceChanged"}).Contains(key) Then key = "Failed"
            _status.Text = If(key = "Failed", T(key, ex.Message), T(key))
        Finally
            ' Clears the running state before UpdateControls, so the controls are re-enabled and a
            ' deferred Close is not vetoed again.
            _cancellation = Nothing
            cancellationSource.Dispose()
            UpdateControls()
            If _closeRequested Then Close()
        End Try
    End Function
End Class
