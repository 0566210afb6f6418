' Shows a dialog that builds an envelope mesh from one block group. The user picks a visible,
' non-empty group, which faces to cover, a color mode and optional smoothing. The constructor
' builds the controls and wires their handlers. Generate snapshots the group, then runs
' BlockEnvelopeGenerator and, if smoothing is on, BlockEnvelopeSmoother on worker tasks while
' reporting progress, and adds the result through BlockEnvelopeOperations.AddMesh. While a run is
' active _cancellation is not Nothing, which gates list refreshes, the color button and closing; a
' close attempted mid-run cancels the run and is finished by Generate's Finally block.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Blocks
Imports GarmeRen

Public Class BlockEnvelopeDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' One combo entry. Index is the group's position in _project.Bloques.Groups, not in the list,
    ''' so a selection can be found again after the list is rebuilt.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Index As Integer
    End Class

    ''' <summary>
    ''' Looks up a localized string in the "BlockEnvelope" section, formatting it with args; also
    ''' builds the node name and command text passed to AddMesh.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("BlockEnvelope", key, args)
    End Function

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Receives the index returned by AddMesh after a successful run.
    ''' </summary>
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _source As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _faces As New ComboBox() With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _blockColors As New CheckBox() With {.IsChecked = True, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _smooth As New CheckBox() With {.Margin = New Thickness(0, 12, 0, 6)}
    Private ReadOnly _smoothingOptions As New StackPanel() With {.IsEnabled = False}
    ''' <summary>
    ''' Snaps to whole values 1 to 10; Generate uses the value as the smoothing level only when
    ''' _smooth is checked, otherwise it passes 0.
    ''' </summary>
    Private ReadOnly _smoothingLevel As New Slider() With {.Minimum = 1, .Maximum = 10, .Value = 3, .TickFrequency = 1, .IsSnapToTickEnabled = True,
                                                           .TickPlacement = Primitives.TickPlacement.BottomRight}
    Private ReadOnly _smoothingLabel As New TextBlock()
    Private ReadOnly _preserveBoundary As New CheckBox() With {.IsChecked = True, .Margin = New Thickness(0, 6, 0, 0)}
    Private ReadOnly _color As New Button() With {.Width = 28, .Height = 28, .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _start As New Button() With {.MinWidth = 130, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _close As New Button() With {.MinWidth = 90, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _progress As New ProgressBar() With {.Height = 12, .Minimum = 0, .Maximum = 100}
    ''' <summary>
    ''' Fixed mesh color as ARGB; the constructor replaces the default with the stored "Model"
    ''' value, and it is saved again whenever the picker returns OK.
    ''' </summary>
    Private _argb As Integer = System.Drawing.Color.SandyBrown.ToArgb()
    ''' <summary>
    ''' Set only for the duration of a Generate run and cleared in its Finally block.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Cleared by DeactivateProject; once False, Generate neither starts nor adds its result, and
    ''' the controls stay disabled afterwards.
    ''' </summary>
    Private _active As Boolean = True
    ''' <summary>
    ''' Records a close that was vetoed during a run, so Generate's Finally can close the window
    ''' once cleanup is done.
    ''' </summary>
    Private _closingRequested As Boolean
    Public Sub New(project As ProyectoGeom, sourceIndex As Integer, refresh As Action(Of Integer))
        _project = project
        _refresh = refresh
        ' Stored settings override the defaults: the current color, and 1 (checked) for using
        ' source block colors.
        _argb = ModelColors.Read("Model", _argb)
        _blockColors.IsChecked = ModelColors.Read("UseSourceColors", 1) = 1
        Localize(Me, TitleProperty, "BlockEnvelope", "Title")
        Width = 520
        SizeToContent = SizeToContent.Height
        MaxHeight = Math.Max(420, SystemParameters.WorkArea.Height - 60)
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Local light brushes; the resource references below resolve to these, so the dialog keeps
        ' white-on-black colors whatever the app's theme provides.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        For Each item In New CheckBox() {_blockColors, _smooth, _preserveBoundary}
            item.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Next
        Dim root As New StackPanel() With {.Margin = New Thickness(18)}
        root.Children.Add(Localized(New TextBlock() With {.Text = T("Source")}, TextBlock.TextProperty, "BlockEnvelope", "Source"))
        root.Children.Add(_source)
        _source.Foreground = Brushes.Black
        _source.Background = Brushes.White
        _faces.Foreground = Brushes.Black
        _faces.Background = Brushes.White
        Localize(_color, ToolTipProperty, "BlockEnvelope", "FixedColor")
        root.Children.Add(Localized(New TextBlock() With {.Text = T("Faces")}, TextBlock.TextProperty, "BlockEnvelope", "Faces"))
        root.Children.Add(_faces)
        ' Order matters: Generate casts SelectedIndex to BlockEnvelopeFaces, index 4 shows the
        ' open-pit hint and index 0 disables the boundary option.
        For Each item In {"All", "Top", "Bottom", "ExceptTop", "OpenPit"}
            _faces.Items.Add(LocalizedChoice("BlockEnvelope", item))
        Next
        _faces.SelectedIndex = 0
        Dim openPitHint = Localized(New TextBlock() With {.Text = T("OpenPitHint"), .TextWrapping = TextWrapping.Wrap,
                              .Margin = New Thickness(0, 0, 0, 12), .Visibility = Visibility.Collapsed},
                              TextBlock.TextProperty, "BlockEnvelope", "OpenPitHint")
        root.Children.Add(openPitHint)
        AddHandler _faces.SelectionChanged, Sub() openPitHint.Visibility = If(_faces.SelectedIndex = 4, Visibility.Visible, Visibility.Collapsed)
        Localize(_blockColors, ContentProperty, "BlockEnvelope", "BlockColors")
        root.Children.Add(_blockColors)
        root.Children.Add(Localized(New TextBlock() With {.Text = T("FixedColor"), .Margin = New Thickness(0, 0, 0, 4)},
                         TextBlock.TextProperty, "BlockEnvelope", "FixedColor"))
        root.Children.Add(_color)
        Localize(_smooth, ContentProperty, "BlockEnvelope", "SmoothGeometry")
        root.Children.Add(_smooth)
        Localize(_smoothingLabel, TextBlock.TextProperty, "BlockEnvelope", "SmoothingLevel", 3)
        _smoothingOptions.Children.Add(_smoothingLabel)
        _smoothingOptions.Children.Add(_smoothingLevel)
        Localize(_preserveBoundary, ContentProperty, "BlockEnvelope", "PreserveBoundary")
        _smoothingOptions.Children.Add(_preserveBoundary)
        Localize(_preserveBoundary, ToolTipProperty, "BlockEnvelope", "PreserveBoundaryHint")
        ' Preserving the boundary is offered only when not all faces are chosen; set now and again
        ' on every selection change.
        _preserveBoundary.IsEnabled = _faces.SelectedIndex <> 0
        AddHandler _faces.SelectionChanged, Sub() _preserveBoundary.IsEnabled = _faces.SelectedIndex <> 0
        _smoothingOptions.Children.Add(Localized(New TextBlock() With {.Text = T("SmoothingHint"), .TextWrapping = TextWrapping.Wrap,
                                          .Margin = New Thickness(0, 6, 0, 0)},
                                          TextBlock.TextProperty, "BlockEnvelope", "SmoothingHint"))
        root.Children.Add(_smoothingOptions)
        ' The smoothing settings are editable only while smoothing is checked.
        AddHandler _smooth.Checked, Sub() _smoothingOptions.IsEnabled = True
        AddHandler _smooth.Unchecked, Sub() _smoothingOptions.IsEnabled = False
        ' Relabels with the snapped level, so moving the slider to 5 shows level 5.
        AddHandler _smoothingLevel.ValueChanged, Sub() Localize(_smoothingLabel, TextBlock.TextProperty, "BlockEnvelope",
                                                               "SmoothingLevel", CInt(_smoothingLevel.Value))
        root.Children.Add(Localized(New TextBlock() With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap,
                                    .Margin = New Thickness(0, 12, 0, 0)}, TextBlock.TextProperty, "BlockEnvelope", "Hint"))
        root.Children.Add(_status)
        root.Children.Add(_progress)
        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_start, ContentProperty, "BlockEnvelope", "Start")
        Localize(_close, ContentProperty, "BlockEnvelope", "Close")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        root.Children.Add(buttons)
        Dim scroller As New ScrollViewer() With {.Content = root, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroller
        ' Fills the source list before UpdateColor runs; UpdateColor reads the block-colors
        ' checkbox to enable or disable the color button.
        RefreshSources(sourceIndex)
        UpdateColor()
        ' The fixed color only matters when source colors are off, so the button follows the
        ' checkbox; the choice is persisted as 1 or 0.
        AddHandler _blockColors.Click, Sub()
                                           _color.IsEnabled = Not _blockColors.IsChecked
                                           ModelColors.Save("UseSourceColors", If(_blockColors.IsChecked, 1, 0))
                                       End Sub
        AddHandler _color.Click, Sub()
                                     ' A cancelled picker leaves everything unchanged; on OK the
                                     ' color is stored, persisted and repainted.
                                     Using dialog = New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {.Color = System.Drawing.Color.FromArgb(_argb)}
                                         If GeometryColorPicker.Show(dialog, Me) <> System.Windows.Forms.DialogResult.OK Then Return
                                         _argb = dialog.Color.ToArgb()
                                         ModelColors.Save("Model", _argb)
                                         UpdateColor()
                                     End Using
                                 End Sub
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf Generate
        AddHandler _close.Click, Sub() Close()
        ' Rebuilds the list when the project changes; unsubscribed on Closed so later changes no
        ' longer reach this window.
        AddHandler _project.ProyectoModificado, AddressOf SourcesChanged
        AddHandler Closed, Sub() RemoveHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' During a run the close is vetoed and the run is cancelled; Generate's Finally then calls
        ' Close again, and since _cancellation is Nothing by then the close goes through.
        AddHandler Closing, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                If _cancellation IsNot Nothing Then
                                    _closingRequested = True
                                    _cancellation.Cancel()
                                    Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "Canceling")
                                    e.Cancel = True
                                End If
                            End Sub
    End Sub

    ''' <summary>
    ''' Converts the System.Drawing color to a WPF brush; the button is disabled during a run, and
    ''' otherwise enabled only when source colors are off.
    ''' </summary>
    Private Sub UpdateColor()
        Dim color = System.Drawing.Color.FromArgb(_argb)
        _color.Background = New SolidColorBrush(Media.Color.FromArgb(color.A, color.R, color.G, color.B))
        _color.IsEnabled = If(_cancellation IsNot Nothing, False, _blockColors.IsChecked = False)
    End Sub

    ''' <summary>
    ''' Skipped during a run, after deactivation or once the project is disposed; otherwise the list
    ''' is rebuilt and the previous group is reselected by its Index.
    ''' </summary>
    Private Sub SourcesChanged()
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        Dim selected = TryCast(_source.SelectedItem, Choice)
        RefreshSources(If(selected Is Nothing, -1, selected.Index))
    End Sub

    ''' <summary>
    ''' Lists groups that are not deleted, visible and non-empty, labelled with a formatted count
    ''' such as "Pit (12,345)". It selects the entry whose Index matches, or else the first; -1
    ''' matches nothing. With no entries Start is disabled and NoBlocks is shown.
    ''' </summary>
    Private Sub RefreshSources(index As Integer)
        Dim items = Enumerable.Range(0, _project.Bloques.Groups.Count) _
            .Where(Function(i) Not _project.Bloques.Groups(i).Deleted _
                   AndAlso _project.Bloques.Groups(i).Visible _
                   AndAlso _project.Bloques.Groups(i).Count > 0) _
            .Select(Function(i) New Choice With {.Index = i,
                                                 .Name = _project.Bloques.Groups(i).Name & " (" & _project.Bloques.Groups(i).Count.ToString("N0") & ")"}) _
            .ToList()
        _source.ItemsSource = items
        _source.SelectedItem = If(items.FirstOrDefault(Function(c) c.Index = index), items.FirstOrDefault())
        _start.IsEnabled = items.Count > 0
        If items.Count = 0 Then Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "NoBlocks")
    End Sub

    ''' <summary>
    ''' Close is vetoed if a run is active, so Hide takes the window off screen until cancellation
    ''' ends and Generate's Finally closes it.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub

    Private Async Sub Generate(sender As Object, e As RoutedEventArgs)
        Dim selected = TryCast(_source.SelectedItem, Choice)
        ' Ignores clicks with no selection, a run already active, or an inactive or disposed
        ' project.
        If selected Is Nothing OrElse _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim snapshot As List(Of GarmeRen.BlockEntity)
        Try
            ' Snapshots the group on the UI thread before any worker starts; an ArgumentException
            ' message is used as a localization key.
            snapshot = BlockEnvelopeOperations.Snapshot(_project, selected.Index)
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockEnvelope", ex.Message)
            Return
        End Try
        ' All control values are read here, before Task.Run, because the worker code must not
        ' touch WPF controls.
        Dim sourceName = _project.Bloques.Groups(selected.Index).Name
        Dim faces = CType(_faces.SelectedIndex, BlockEnvelopeFaces)
        ' Nothing means the generator keeps the source block colors; otherwise the stored ARGB is
        ' used.
        Dim fixedColor As Integer? = If(_blockColors.IsChecked = True, CType(Nothing, Integer?), _argb)
        Dim smoothingLevel = If(_smooth.IsChecked = True, CInt(_smoothingLevel.Value), 0)
        Dim preserveBoundary = _preserveBoundary.IsChecked
        ' A local copy lets the progress callbacks compare it with _cancellation and ignore
        ' reports that arrive after Finally has cleared the field.
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        _source.IsEnabled = False
        _faces.IsEnabled = False
        _blockColors.IsEnabled = False
        _color.IsEnabled = False
        _start.IsEnabled = False
        _smooth.IsEnabled = False
        _smoothingOptions.IsEnabled = False
        Localize(_close, ContentProperty, "BlockEnvelope", "Cancel")
        Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "Generating")
        _progress.Value = 0
        Try
            ' Splits the bar: without smoothing the generator covers 0 to 100; with smoothing it
            ' covers 0 to 65 and the smoother 65 to 100. A generator report of 50 shows 32.5, and
            ' a smoother report of 40 shows 65 + 14 = 79.
            Dim normalizationRange = If(smoothingLevel > 0, 0.65, 1.0)
            Dim progress = New Progress(Of Integer)(Sub(value)
                                                        If _cancellation Is cancellation Then _progress.Value = value * normalizationRange
                                                    End Sub)
            Dim result = Await Task.Run(Function() BlockEnvelopeGenerator.Generate(snapshot, faces, fixedColor, cancellation.Token, progress), cancellation.Token)
            If smoothingLevel > 0 Then
                Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "Smoothing")
                Dim smoothingProgress = New Progress(Of Integer)(Sub(value)
                                                                     If _cancellation Is cancellation Then _progress.Value = 65.0 + value * 0.35
                                                                 End Sub)
                result = Await Task.Run(Function() BlockEnvelopeSmoother.Smooth(result, smoothingLevel, preserveBoundary.Value, cancellation.Token, smoothingProgress), cancellation.Token)
            End If
            ' The project may change during the awaits, so cancellation, active state and the
            ' group's existence and visibility are checked again before anything is added.
            cancellation.Token.ThrowIfCancellationRequested()
            If Not _active OrElse _project.IsDisposed Then Throw New OperationCanceledException()
            If selected.Index >= _project.Bloques.Groups.Count OrElse _project.Bloques.Groups(selected.Index).Deleted OrElse Not _project.Bloques.Groups(selected.Index).Visible Then
                Throw New ArgumentException("InvalidSource")
            End If
            ' The mesh goes in on the UI thread; the returned index tells the caller which node to
            ' refresh.
            Dim index = BlockEnvelopeOperations.AddMesh(_project, result, T("NodeName", sourceName), T("Command"))
            _refresh(index)
            _progress.Value = 100
            ' Reports block, patch, triangle, vertex and duplicate-block counts from the result.
            Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "Finished", result.Blocks, result.Patches, result.Triangles.Count, result.Vertices.Count, result.DuplicateBlocks)
            If smoothingLevel > 0 Then _status.Text &= Environment.NewLine & T("SmoothingFinished", smoothingLevel)
        Catch ex As OperationCanceledException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "Canceled")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockEnvelope", ex.Message)
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockEnvelope", "Failed", ex.Message)
        Finally
            ' Clearing _cancellation first stops progress updates and lets SourcesChanged,
            ' UpdateColor and Closing act normally again. The Start button is re-enabled only
            ' through RefreshSources, so it stays off after deactivation.
            _cancellation = Nothing
            cancellation.Dispose()
            If _active AndAlso Not _project.IsDisposed Then RefreshSources(selected.Index)
            _source.IsEnabled = _active
            _faces.IsEnabled = _active
            _blockColors.IsEnabled = _active
            _smooth.IsEnabled = _active
            _smoothingOptions.IsEnabled = If(_active, _smooth.IsChecked, False)
            Localize(_close, ContentProperty, "BlockEnvelope", "Close")
            UpdateColor()
            ' Completes a close that the Closing handler vetoed during the run.
            If _closingRequested Then Close()
        End Try
    End Sub
End Class
