' Builds a block model that fills the volume enclosed by one visible triangulation group chosen by
' the user. The constructor lays out the source list, seven numeric fields seeded from saved
' preferences or project defaults, a colour button and progress controls, and subscribes to
' project events to keep the source list current. Starting a fill parses and validates the fields,
' copies the chosen mesh under the project's geometry lock, creates an empty block group and runs
' VolumeBlockFiller.Generate on a worker thread, reporting progress back to the window. On success
' the blocks are appended and a command is registered with the project; after cancellation or any
' failure the Finally block removes the new group again. While _cancellation is set a run is in
' progress: refreshes and new starts are ignored, and closing only requests cancellation and
' defers the close until the run ends.
Imports WpfRecMin
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.Localization
Imports GarmeRen

Namespace Global.WpfQuavaRex
Partial Public Class FillVolumeBlocksDialog
  Inherits ParameterWindow

  ''' <summary>
  ''' Looks up a string in the "FillVolumeBlocks" localization section, passing args through for
  ''' formatting.
  ''' </summary>
  Public Shared Function T(key As String, ParamArray args() As Object) As String
    Return LocalizationService.T("FillVolumeBlocks", key, args)
  End Function

  ''' <summary>
  ''' Entry shown in the source combo box (DisplayMemberPath is "Name"); GroupIndex points into
  ''' _project.Triangulos.Groups, not into the combo's item list.
  ''' </summary>
  Public Class TriangleChoice
    Public Property Name As String
    Public Property GroupIndex As Integer
  End Class

  Private ReadOnly _modelColor As ModelColorButton
  Private ReadOnly _project As ProyectoGeom
  Private ReadOnly _source As New ComboBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 10)}
  Private ReadOnly _preferences As VolumeBlockPreferences
  Private ReadOnly _refresh As Action(Of Integer)
  ''' <summary>
  ''' Holds the seven text boxes in label order: SizeX, SizeY, SizeZ, OriginX, OriginY, OriginZ,
  ''' AverageDensity. TryReadInput and both readers of these values rely on index 6 being the
  ''' density.
  ''' </summary>
  Private ReadOnly _inputs As New List(Of TextBox)
  Private ReadOnly _start As New Button With {.MinWidth = 180, .Margin = New Thickness(4), .Padding = New Thickness(8)}
  Private ReadOnly _cancel As New Button With {.MinWidth = 90, .Margin = New Thickness(4), .Padding = New Thickness(8)}
  Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 6)}
  Private ReadOnly _progress As New ProgressBar With {.Height = 18, .Minimum = 0, .Maximum = 100}

  ''' <summary>
  ''' Non-Nothing only while a fill runs; StartFill, RefreshSources, SourceSelectionChanged and the
  ''' Closing handler all use it as the "run in progress" flag.
  ''' </summary>
  Private _cancellation As CancellationTokenSource
  ''' <summary>
  ''' Set when the window is closed during a run, so StartFill's Finally closes it once the run has
  ''' unwound.
  ''' </summary>
  Private _closeRequested As Boolean
  ''' <summary>
  ''' Cleared by DeactivateProject; afterwards the dialog ignores project events, and when a run
  ''' finishes it leaves its inputs disabled.
  ''' </summary>
  Private _projectActive As Boolean = True

  Public Sub New(project As ProyectoGeom, sourceIndex As Integer,
                 refresh As Action(Of Integer), Optional preferences As VolumeBlockPreferences = Nothing)
    _project = project
    _refresh = refresh
    _preferences = If(preferences, New VolumeBlockPreferences(Nothing))
    Localize(Me, TitleProperty, "FillVolumeBlocks", "Title")
    Width = 530 : SizeToContent = SizeToContent.Height : ResizeMode = ResizeMode.NoResize
    WindowStartupLocation = WindowStartupLocation.CenterOwner : ShowInTaskbar = False
    Resources("AppBackgroundBrush") = Brushes.White : Resources("AppForegroundBrush") = Brushes.Black
    SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
    SetResourceReference(ForegroundProperty, "AppForegroundBrush")
    Dim layout As New StackPanel With {.Margin = New Thickness(18)}
    layout.Children.Add(Localized(New TextBlock With {.Text = T("Triangulation"), .TextWrapping = TextWrapping.Wrap}, TextBlock.TextProperty, "FillVolumeBlocks", "Triangulation"))
    _source.Foreground = Brushes.Black : _source.Background = Brushes.White
    Dim sources = AvailableSources()
    _source.ItemsSource = sources
    ' Preselects the group the caller asked for; if that group is deleted or hidden, falls back to
    ' the first listed group, or to nothing when the list is empty.
    _source.SelectedItem = If(sources.FirstOrDefault(Function(c) c.GroupIndex = sourceIndex),
      sources.FirstOrDefault())
    layout.Children.Add(_source)
    layout.Children.Add(Localized(New TextBlock With {
      .Text = T("Hint"),
      .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 12)},
      TextBlock.TextProperty, "FillVolumeBlocks", "Hint"))

    Dim form As New Grid()
    form.ColumnDefinitions.Add(New ColumnDefinition())
    form.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(170)})
    Dim labels = New String() {"SizeX", "SizeY", "SizeZ", "OriginX", "OriginY", "OriginZ", "AverageDensity"}
    ' Saved sizes win over the project's default block sizes; either way, any size that is NaN,
    ' infinite, zero or negative is replaced by 1 before it is shown.
    Dim sizes = If(_preferences.GetSizes(),
      {project.Bloques.DefaultSizeX, project.Bloques.DefaultSizeY, project.Bloques.DefaultSizeZ})
    For i = 0 To 2
      If Double.IsNaN(sizes(i)) OrElse Double.IsInfinity(sizes(i)) OrElse sizes(i) <= 0 Then sizes(i) = 1
    Next
    Dim origin = _preferences.GetOrigin()
    ' Without a saved origin the start value comes from the rounded-down minimum corner of every
    ' non-deleted group in the project.
    Dim startOrigin = If(origin.HasValue, origin.Value, FillVolumeBlocksDialog.InitialOrigin(project))
    Dim values = {sizes(0), sizes(1), sizes(2), startOrigin.X, startOrigin.Y, startOrigin.Z,
      _preferences.GetDensity()}
    For i = 0 To labels.Length - 1
      form.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
      Dim label = ParameterWindow.Localized(New TextBlock With {.Text = T(labels(i)), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 4, 8, 4)}, TextBlock.TextProperty, "FillVolumeBlocks", labels(i))
      label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
      ' Values are shown with "R" in the current culture so they round-trip through the
      ' current-culture parse in TryReadInput.
      Dim input As New TextBox With {.Text = values(i).ToString("R", Globalization.CultureInfo.CurrentCulture),
                                     .Foreground = Brushes.Black, .Background = Brushes.White,
                                     .Margin = New Thickness(0, 4, 0, 4), .Padding = New Thickness(5)}
      Grid.SetRow(label, i) : Grid.SetRow(input, i) : Grid.SetColumn(input, 1)
      form.Children.Add(label) : form.Children.Add(input) : _inputs.Add(input)
    Next
    ' Each field saves all parameters when it loses focus, so edits persist even if no fill is
    ' started.
    For Each input As UIElement In _inputs
      AddHandler input.LostKeyboardFocus,
        AddressOf FillVolumeBlocksDialog_LostInputFocus
    Next
    layout.Children.Add(form)
    _modelColor = ModelColorButton.AddTo(layout, ModelColors, project.Bloques.DefaultColor, "Model")
    layout.Children.Add(_status)
    layout.Children.Add(_progress)
    Dim commands As New StackPanel With {.Orientation = Orientation.Horizontal,
      .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
    Localize(_start, ContentProperty, "FillVolumeBlocks", "Start")
    Localize(_cancel, ContentProperty, "FillVolumeBlocks", "Close")
    commands.Children.Add(_start)
    commands.Children.Add(_cancel)
    layout.Children.Add(commands)
    Content = layout
    ' With no usable triangulation the start button stays disabled and the status explains why.
    _start.IsEnabled = sources.Count > 0
    If sources.Count = 0 Then Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "NoTriangulations")
    SetPrimaryAction(_start)
    AddHandler _start.Click, AddressOf StartFill
    AddHandler _cancel.Click, AddressOf FillVolumeBlocksDialog_Cancel
    ' These project subscriptions are removed in the Closed handler so the project stops calling
    ' into a closed dialog.
    AddHandler _project.ProyectoModificado, AddressOf RefreshSources
    AddHandler _project.SelectionChanged, AddressOf SourceSelectionChanged
    AddHandler Closed, AddressOf FillVolumeBlocksDialog_Closed
    AddHandler Closing, AddressOf FillVolumeBlocksDialog_Closing
  End Sub

  ''' <summary>
  ''' Lists only groups that are neither deleted nor hidden, keeping each group's original index so
  ''' gaps in the group list do not shift the mapping.
  ''' </summary>
  Private Function AvailableSources() As List(Of TriangleChoice)
    Return Enumerable.Range(0, _project.Triangulos.Groups.Count) _
      .Where(Function(i) Not _project.Triangulos.Groups(i).Deleted AndAlso
             _project.Triangulos.Groups(i).Visible) _
      .Select(Function(i) New TriangleChoice() With {.Name = _project.Triangulos.Groups(i).Name,
                                                     .GroupIndex = i}) _
      .ToList()
  End Function

  ''' <summary>
  ''' Rebuilds the list after project changes and keeps the previous choice by GroupIndex when it
  ''' still exists, else selects the first entry. Skipped during a run so the chosen source cannot
  ''' change under it; StartFill calls it again once the run ends.
  ''' </summary>
  Private Sub RefreshSources()
    If _cancellation IsNot Nothing OrElse Not _projectActive OrElse _project.IsDisposed Then
      Return
    End If
    Dim old = TryCast(_source.SelectedItem, TriangleChoice)
    Dim sources = AvailableSources()
    _source.ItemsSource = sources
    _source.SelectedItem = If(sources.FirstOrDefault(Function(c) old IsNot Nothing AndAlso c.GroupIndex = old.GroupIndex),
      sources.FirstOrDefault())
    _start.IsEnabled = sources.Count > 0
  End Sub

  ''' <summary>
  ''' Follows the project selection: when a triangulation group is selected elsewhere, the combo box
  ''' switches to it if that group is listed.
  ''' </summary>
  Private Sub SourceSelectionChanged(sender As Object, e As ProyectoGeom.SelectionChangedEventArgs)
    If _cancellation IsNot Nothing OrElse Not _projectActive OrElse _project.IsDisposed Then
      Return
    End If
    Dim selectedGroup = _project.SelectedEntities _
      .FirstOrDefault(Function(r) r.Tipo = TipoEntidad.Triangulo)
    ' The Tipo and Contains checks confirm that a triangulation entry was actually found before
    ' its GroupIndex is used.
    If selectedGroup.Tipo = TipoEntidad.Triangulo AndAlso
        _project.SelectedEntities.Contains(selectedGroup) Then
      Dim selected = _source.Items.OfType(Of TriangleChoice)().FirstOrDefault(
        Function(c) c.GroupIndex = selectedGroup.GroupIndex)
      If selected IsNot Nothing Then _source.SelectedItem = selected
    End If
  End Sub

  ''' <summary>
  ''' Close triggers the Closing handler; when a run is active that handler cancels it and vetoes
  ''' the close, so the window is hidden instead and closes itself from StartFill's Finally.
  ''' </summary>
  Public Sub DeactivateProject()
    _projectActive = False
    Close()
    If _cancellation IsNot Nothing Then Hide()
  End Sub

  ''' <summary>
  ''' Takes the smallest finite X, Y and Z over the bounding boxes of every non-deleted group in
  ''' every collection, reading under SyncGeom. Boxes whose third item is false are skipped, and an
  ''' axis with no finite value stays infinite, which RoundOrigin turns into 0.
  ''' </summary>
  Public Shared Function InitialOrigin(project As ProyectoGeom) As Point3D
    Dim min As New Point3D(Double.PositiveInfinity, Double.PositiveInfinity, Double.PositiveInfinity)
    SyncLock project.SyncGeom
      For Each entry In project.GetAllGroupCollections()
        For i = 0 To entry.Value.Groups.Count - 1
          If entry.Value.Groups(i).Deleted Then Continue For
          Dim bounds = project.GetGroupBoundingBox(entry.Key, i)
          If bounds.Item3 Then
            If IsFinite(bounds.Item1.X) Then min.X = Math.Min(min.X, bounds.Item1.X)
            If IsFinite(bounds.Item1.Y) Then min.Y = Math.Min(min.Y, bounds.Item1.Y)
            If IsFinite(bounds.Item1.Z) Then min.Z = Math.Min(min.Z, bounds.Item1.Z)
          End If
        Next
      Next
    End SyncLock
    Return New Point3D(RoundOrigin(min.X), RoundOrigin(min.Y), RoundOrigin(min.Z))
  End Function

  ''' <summary>
  ''' Rounds down to a multiple of 100, so the origin lies at or below every mesh. Example: -237.5 /
  ''' 100 = -2.375, floored to -3, giving -300; 1234 gives 1200.
  ''' </summary>
  Private Shared Function RoundOrigin(value As Double) As Double
    If Not IsFinite(value) Then Return 0
    Return Math.Floor(value / 100.0) * 100.0
  End Function

  ''' <summary>
  ''' Parses with the current culture first. Only the density field (index 6) gets a second attempt
  ''' with commas turned into dots under the invariant culture, so "2,7" in a culture that does not
  ''' use the comma as decimal separator still reads as 2.7.
  ''' </summary>
  Private Function TryReadInput(index As Integer, ByRef value As Double) As Boolean
    If Double.TryParse(_inputs(index).Text, Globalization.NumberStyles.Float,
        Globalization.CultureInfo.CurrentCulture, value) Then
      Return True
    End If
    Return index = 6 AndAlso Double.TryParse(
      _inputs(index).Text.Replace(",", "."),
      Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
  End Function

  ''' <summary>
  ''' Saves nothing unless all seven fields parse, so preferences never mix new and stale values;
  ''' the values are not validated here.
  ''' </summary>
  Private Sub RememberParameters()
    Dim values(6) As Double
    For i = 0 To values.Length - 1
      If Not TryReadInput(i, values(i)) Then Return
    Next
    Try
      _preferences.SaveParameters(New VolumeBlockParameters() With {
        .SizeX = values(0), .SizeY = values(1), .SizeZ = values(2),
        .Origin = New Point3D(values(3), values(4), values(5)), .AverageDensity = values(6)})
    Catch ex As Exception When TypeOf ex Is IO.IOException OrElse
        TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
      ' Persisting convenience values must never block generating blocks.
    End Try
  End Sub

  ''' <summary>
  ''' Copies the group's mesh into compact local lists so the worker thread never touches project
  ''' geometry. Vertex indices are renumbered in first-use order: triangles (10,42,7) and (42,7,99)
  ''' become vertices [p10,p42,p7,p99] and triangles (0,1,2) and (1,2,3).
  ''' </summary>
  Private Sub Snapshot(sourceIndex As Integer, vertices As List(Of Point3D),
                       triangles As List(Of (Integer, Integer, Integer)))
    If sourceIndex < 0 OrElse sourceIndex >= _project.Triangulos.Groups.Count OrElse
       _project.Triangulos.Groups(sourceIndex).Deleted OrElse
       Not _project.Triangulos.Groups(sourceIndex).Visible Then
      ' The "InvalidMesh" message doubles as a localization key; StartFill shows ex.Message
      ' through Localize.
      Throw New ArgumentException("InvalidMesh")
    End If
    Dim map As New Dictionary(Of Integer, Integer)()
    Dim mapVertex As Func(Of Integer, Integer) =
      Function(vertexIndex As Integer) As Integer
        If vertexIndex < 0 OrElse vertexIndex >= _project.Triangulos.Vertices.Count Then
          Throw New ArgumentException("InvalidMesh")
        End If
        Dim mapped As Integer
        If Not map.TryGetValue(vertexIndex, mapped) Then
          mapped = vertices.Count
          map.Add(vertexIndex, mapped)
          vertices.Add(_project.Triangulos.Vertices(vertexIndex).Position)
        End If
        Return mapped
      End Function
    ' Triangles and vertex positions are read under SyncGeom so the copy is consistent with
    ' concurrent geometry edits.
    SyncLock _project.SyncGeom
      For Each triangle In _project.Triangulos.GetTrianglesOfGroup(sourceIndex)
        triangles.Add((mapVertex(triangle.V0), mapVertex(triangle.V1), mapVertex(triangle.V2)))
      Next
    End SyncLock
  End Sub

  ''' <summary>
  ''' Async Sub because it is a click handler; every exception is caught inside, and the Finally
  ''' block always restores the controls.
  ''' </summary>
  Private Async Sub StartFill(sender As Object, e As RoutedEventArgs)
    If _cancellation IsNot Nothing OrElse Not _projectActive OrElse _project.IsDisposed Then
      Return
    End If
    _progress.Value = 0 : _progress.IsIndeterminate = False
    Dim index = TryCast(_source.SelectedItem, TriangleChoice)
    If index Is Nothing Then
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "SelectTriangle")
      Return
    End If
    Dim values(6) As Double
    For i = 0 To values.Length - 1
      If Not TryReadInput(i, values(i)) Then
        Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "InvalidNumber")
        _inputs(i).Focus()
        Return
      End If
    Next
    Dim parameters As New VolumeBlockParameters() With {
      .SizeX = values(0), .SizeY = values(1), .SizeZ = values(2),
      .Origin = New Point3D(values(3), values(4), values(5)), .AverageDensity = values(6)}
    Dim vertices As New List(Of Point3D), triangles As New List(Of (Integer, Integer, Integer))
    Try
      ' Validation or snapshot errors are reported before any project state changes, so no
      ' rollback is needed on this path.
      parameters.Validate() : Snapshot(index.GroupIndex, vertices, triangles)
      If triangles.Count = 0 Then Throw New ArgumentException("InvalidMesh")
    Catch ex As ArgumentException
      _progress.Value = 0 : _progress.IsIndeterminate = False
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", ex.Message)
      Return
    End Try

    ' The source is kept in a local as well as the field; progress callbacks compare the two so
    ' late reports from a finished run are ignored.
    Dim cancellation As New CancellationTokenSource()
    _cancellation = cancellation
    _progress.Value = 0
    RememberParameters()
    _source.IsEnabled = False : _modelColor.IsEnabled = False : _start.IsEnabled = False
    Localize(_cancel, ContentControl.ContentProperty, "FillVolumeBlocks", "Cancel")
    For Each input As TextBox In _inputs : input.IsEnabled = False : Next
    Dim blocks = _project.Bloques
    ' The selection is captured now so a rollback can restore it after the new group has been
    ' selected.
    Dim selectedEntities = _project.SelectedEntities.ToArray()
    Dim groupIndex As Integer = -1, startIndex As Integer = -1, count As Integer = 0
    Dim committed As Boolean = False
    ' Progress(Of T) created on the UI thread posts its callbacks back to that thread. Example:
    ' 250 of 1000 processed shows 25%; a Total of 0 shows 100%.
    Dim progress As New Progress(Of BlockFillProgress)(
      Sub(update)
        If _cancellation Is cancellation Then
          _progress.Value = If(update.Total = 0,
            100, 100.0 * update.Processed / update.Total)
          Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "Progress",
            update.Accepted, update.Processed, update.Total)
        End If
      End Sub)
    Try
      ' The empty group is created, drawn and selected before generation so the user sees it
      ' during the run; groupIndex >= 0 from here on tells Finally there is something to roll
      ' back.
      groupIndex = blocks.AddGroup(T("NodeName", _project.Triangulos.Groups(index.GroupIndex).Name),
        parameters.Origin, 1)
      blocks.Groups(groupIndex).ColorArgb = _modelColor.SelectedColorArgb
      blocks.Groups(groupIndex).Fields.Add(BlockMass.WeightField(0, parameters.AverageDensity))
      _project.EnsureDrawItem(TipoEntidad.Bloque, groupIndex)
      _project.SetSelection({New EntityRef() With {.Tipo = TipoEntidad.Bloque, .GroupIndex = groupIndex}})
      _project.NotifyProyectoModificado()
      _refresh(groupIndex)
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "Generating")
      Dim result = Await Task.Run(
        Function() VolumeBlockFiller.Generate(vertices, triangles, parameters,
          cancellation.Token, progress), cancellation.Token)
      ' A cancel requested after Generate returned, or a project deactivated meanwhile, is turned
      ' into cancellation so nothing is committed.
      cancellation.Token.ThrowIfCancellationRequested()
      If Not _projectActive OrElse _project.IsDisposed Then Throw New OperationCanceledException()
      ' Stamps every generated block with the new group's index and colour.
      For i = 0 To result.Blocks.Count - 1
        Dim block = result.Blocks(i)
        block.GroupIndex = groupIndex
        block.ColorArgb = blocks.Groups(groupIndex).ColorArgb
        result.Blocks(i) = block
      Next
      ' New blocks are appended at the end and the group records its range; with 500 existing
      ' blocks and 120 generated, StartIndex is 500 and Count is 120. count is set before commit
      ' so Finally can remove the range if a later step throws.
      startIndex = blocks.Blocks.Count
      blocks.Blocks.AddRange(result.Blocks)
      count = result.Blocks.Count
      blocks.Groups(groupIndex).StartIndex = startIndex
      blocks.Groups(groupIndex).Count = result.Blocks.Count
      _project.RegistrarComandoEjecutado(New AddEntitiesCommand(_project,
        New IEntityGroup() {blocks.Groups(groupIndex)}, T("Command")))
      ' From here the group is owned by the registered command and Finally no longer removes it.
      committed = True
      _project.NotifyProyectoModificado()
      _refresh(groupIndex)
      _progress.Value = 100
      Dim axes = New String() {"X", "Y", "Z"}
      ' result.Axis indexes the X/Y/Z names, so it is expected to be 0, 1 or 2.
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "Finished",
        result.Blocks.Count, axes(result.Axis), result.OpenColumns)
    Catch ex As OperationCanceledException
      _progress.Value = 0 : _progress.IsIndeterminate = False
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "Canceled")
    Catch ex As ArgumentException
      _progress.Value = 0 : _progress.IsIndeterminate = False
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", ex.Message)
    Catch ex As Exception
      _progress.Value = 0 : _progress.IsIndeterminate = False
      Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "Failed", ex.Message)
    Finally
      ' Rollback for any uncommitted run: removes added blocks and the draw item, then drops the
      ' group if it is still last, else only marks it deleted so later groups keep their indices.
      If Not committed AndAlso groupIndex >= 0 AndAlso Not _project.IsDisposed Then
        If count > 0 Then blocks.Blocks.RemoveRange(startIndex, count)
        _project.RemoveDrawItem(TipoEntidad.Bloque, groupIndex)
        If blocks.Groups.Count = groupIndex + 1 Then
          blocks.Groups.RemoveAt(groupIndex)
        Else
          blocks.Groups(groupIndex).Deleted = True
        End If
        ' The earlier selection comes back only if the new group is still the sole selection, so a
        ' selection the user changed during the run is kept.
        If _project.SelectedEntities.Count = 1 AndAlso
           _project.SelectedEntities.Contains(New EntityRef() With {
             .Tipo = TipoEntidad.Bloque, .GroupIndex = groupIndex}) Then
          _project.SetSelection(selectedEntities)
        End If
        _project.NotifyProyectoModificado()
        _refresh(-1)
      End If
      ' _cancellation must be cleared before RefreshSources, whose guard would otherwise skip the
      ' refresh of changes ignored during the run.
      _cancellation = Nothing : cancellation.Dispose() : RefreshSources()
      Localize(_cancel, ContentControl.ContentProperty, "FillVolumeBlocks", "Close")
      _start.IsEnabled = _projectActive AndAlso Not _project.IsDisposed AndAlso
        _source.Items.Count > 0
      _source.IsEnabled = _projectActive : _modelColor.IsEnabled = _projectActive
      For Each input As TextBox In _inputs : input.IsEnabled = _projectActive : Next
      ' Completes a close that the Closing handler deferred; _cancellation is Nothing now, so this
      ' close goes through.
      If _closeRequested Then Close()
    End Try
  End Sub

  Private Sub FillVolumeBlocksDialog_LostInputFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
    RememberParameters()
  End Sub

  Private Sub FillVolumeBlocksDialog_Cancel(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub

  Private Sub FillVolumeBlocksDialog_Closed(sender As Object, e As EventArgs)
    RemoveHandler _project.ProyectoModificado, AddressOf RefreshSources
    RemoveHandler _project.SelectionChanged, AddressOf SourceSelectionChanged
  End Sub

  ''' <summary>
  ''' Saves the fields on every close attempt. During a run it vetoes the close, requests
  ''' cancellation and lets StartFill's Finally close the window once the run has unwound.
  ''' </summary>
  Private Sub FillVolumeBlocksDialog_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
    RememberParameters()
    If _cancellation Is Nothing Then Return
    _closeRequested = True : _cancellation.Cancel()
    Localize(_status, TextBlock.TextProperty, "FillVolumeBlocks", "Canceling")
    e.Cancel = True
  End Sub
End Class
End Namespace
