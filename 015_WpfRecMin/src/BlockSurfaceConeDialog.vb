' Lets the user pick a block group and a terrain group, enter a slope angle, and run the block
' cone generation in the background, adding any non-empty result to the project. The constructor
' builds the form, and RefreshSources fills both combo boxes. Project-change events bump a
' revision counter and refresh the lists while idle. Generate snapshots the blocks and terrain on
' the UI thread and runs the computation with Task.Run. It then checks that nothing it read has
' changed before calling AddResult. A non-Nothing _cancellation marks a run in progress, and
' closing the window during a run cancels it and defers the close until the run's Finally block.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Threading
Imports System.Windows.Threading
Imports MelviLor
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Geometry
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class BlockSurfaceConeDialog
    Inherits ParameterWindow
    Private ReadOnly _modelColor As ModelColorButton
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
Private ReadOnly _preferences As BlockSurfaceConePreferences
    Private ReadOnly _ore As New ComboBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _terrain As New ComboBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _angle As New TextBox With {.Text = "45", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _includeOre As New CheckBox With {.IsChecked = False,
        .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _gridInfo As New TextBlock With {.TextWrapping = TextWrapping.Wrap,
        .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap,
        .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 12}
    Private ReadOnly _start As New Button With {.MinWidth = 120, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    ''' <summary>
    ''' Non-Nothing only while Generate is running; SourcesChanged, Generate, the Closing handler
    ''' and DeactivateProject all treat it as the busy flag.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Cleared by DeactivateProject; once False, generation is refused, progress updates are
    ''' dropped and SetBusy leaves the inputs disabled.
    ''' </summary>
    Private _active As Boolean = True
    ''' <summary>
    ''' Set when a close was attempted during a run, so the Finally block of Generate can finish
    ''' closing afterwards.
    ''' </summary>
    Private _closeRequested As Boolean
    ''' <summary>
    ''' Incremented on every project modification, even during a run, so Generate can compare it
    ''' with the value it captured at the start.
    ''' </summary>
    Private _revision As Integer
    Private _lastResult As BlockConeResult

    ''' <summary>
    ''' Reset to Nothing at the start of each run and assigned only after the source checks pass, so
    ''' it never holds a result from stale inputs.
    ''' </summary>
    Public Property LastResult As BlockConeResult
        Get
            Return _lastResult
        End Get
        Private Set(value As BlockConeResult)
            _lastResult = value
        End Set
    End Property

''' <summary>
''' Looks up a key in the "BlockSurfaceCone" section and formats it with args.
''' </summary>
Public Shared Function T(key As String, ParamArray args() As Object) As String
    Return LocalizationService.T("BlockSurfaceCone", key, args)
End Function

    Public Sub New(project As ProyectoGeom, sourceIndex As Integer, refresh As Action(Of Integer),
        Optional preferences As BlockSurfaceConePreferences = Nothing)
        _project = project
        _refresh = refresh
        ' Without supplied preferences, a default instance built from Nothing is used, so later
        ' GetAngle and SaveAngle calls need no null checks.
        _preferences = If(preferences, New BlockSurfaceConePreferences(Nothing))
        ' Formatted in the current culture because Generate parses the text back with
        ' CurrentCulture.
        _angle.Text = _preferences.GetAngle().ToString("G", CultureInfo.CurrentCulture)
        Localize(Me, TitleProperty, "BlockSurfaceCone", "Title")
        Width = 580
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Local brush resources that the labels and texts bind to with SetResourceReference, so
        ' replacing a resource recolours them all.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Dim root As New StackPanel With {.Margin = New Thickness(18)}
        ' Each row adds a localized label followed by its input control, in the order ore,
        ' terrain, angle.
        For Each row In {Tuple.Create("Ore", CType(_ore, Control)), Tuple.Create("Terrain", CType(_terrain, Control)),
            Tuple.Create("Angle", CType(_angle, Control))}
            Dim label = Localized(New TextBlock With {.Text = T(row.Item1)}, TextBlock.TextProperty,
            "BlockSurfaceCone", row.Item1)
            label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            root.Children.Add(label)
            root.Children.Add(row.Item2)
            row.Item2.Foreground = Brushes.Black
            row.Item2.Background = Brushes.White
        Next
        root.Children.Add(_gridInfo)
        Localize(_includeOre, ContentControl.ContentProperty, "BlockSurfaceCone", "IncludeOre")
        Localize(_includeOre, ToolTipProperty, "BlockSurfaceCone", "IncludeOreHint")
        _includeOre.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        root.Children.Add(_includeOre)
        Dim hint = Localized(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap},
            TextBlock.TextProperty, "BlockSurfaceCone", "Hint")
        For Each item In {hint, _gridInfo, _status}
            item.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Next
        root.Children.Add(hint)
        root.Children.Add(_status)
        root.Children.Add(_progress)
        _modelColor = ModelColorButton.AddTo(root,
            ModelColors, System.Drawing.Color.Gray.ToArgb(), "Model")
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_start, ContentControl.ContentProperty, "BlockSurfaceCone", "Start")
        Localize(_close, ContentControl.ContentProperty, "BlockSurfaceCone", "Close")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        root.Children.Add(buttons)
        ' At least 400 pixels high, otherwise the work area minus 80. For example, a 1040-pixel
        ' work area gives 960, and the ScrollViewer handles content taller than that.
        MaxHeight = Math.Max(400, SystemParameters.WorkArea.Height - 80)
        Dim scroll As New ScrollViewer With {.Content = root, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroll
        ' Attached before RefreshSources so the initial ore selection already fills the grid text.
        AddHandler _ore.SelectionChanged, Sub() UpdateGridInfo()
        RefreshSources(sourceIndex)
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf Generate
        AddHandler _close.Click, Sub() Close()
        AddHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' Unsubscribes on close so the project's event no longer holds a reference to this window.
        AddHandler Closed, Sub() RemoveHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' During a run the close is cancelled and the token is signalled instead. Generate's
        ' Finally clears _cancellation and calls Close again, and this handler then returns early.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation Is Nothing Then Return
                                _closeRequested = True
                                _cancellation.Cancel()
                                Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "Canceling")
                                e.Cancel = True
                            End Sub
    End Sub

    ''' <summary>
    ''' The revision bumps even while busy so a running Generate detects the change. The list
    ''' refresh is skipped then, because Generate's Finally refreshes anyway.
    ''' </summary>
    Private Sub SourcesChanged()
        _revision += 1
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        Dim current = TryCast(_ore.SelectedItem, Choice)
        ' Keeps the current ore group selected by index, or passes -1 so RefreshSources falls back
        ' to the first entry.
        RefreshSources(If(current Is Nothing, -1, current.Index))
    End Sub

    ''' <summary>
    ''' Rebuilds both lists from the project's current sources. The start button is enabled only
    ''' when each list has at least one entry.
    ''' </summary>
    Private Sub RefreshSources(index As Integer)
        Dim terrain = TryCast(_terrain.SelectedItem, Choice)
        Dim choices = BlockSurfaceConeOperations.Sources(_project).
            Select(Function(i) New Choice With {
                  .Index = i,
                  .Name = _project.Bloques.Groups(i).Name & " (" & _project.Bloques.Groups(i).Count.ToString("N0") & ")"}).ToList()
        _ore.ItemsSource = choices
        _ore.SelectedItem = If(choices.FirstOrDefault(Function(c) c.Index = index), choices.FirstOrDefault())
        Dim references = SurfaceEnvelopeOperations.Sources(_project).
            Select(Function(r) New Choice With {
                  .Reference = r,
                  .Name = _project.GetGroup(r.Tipo, r.GroupIndex).Name & " — " &
                  T(If(r.Tipo = TipoEntidad.Superficie, "Surface", "Triangles"))}).ToList()
        _terrain.ItemsSource = references
        ' Terrain choice priority: the previously selected reference if it still exists, then the
        ' first source in the project's selection, then the first source, or Nothing when the list
        ' is empty.
        _terrain.SelectedItem = If(If(terrain Is Nothing, Nothing,
            references.FirstOrDefault(Function(c) c.Reference.Equals(terrain.Reference))),
            If(references.FirstOrDefault(Function(c) _project.SelectedEntities.Contains(c.Reference)), references.FirstOrDefault()))
        _start.IsEnabled = choices.Count > 0 AndAlso references.Count > 0
        If choices.Count = 0 OrElse references.Count = 0 Then
            Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "NeedSources")
        End If
    End Sub

    ''' <summary>
    ''' Shows the block sizes of the first block in the selected group as the grid description.
    ''' </summary>
    Private Sub UpdateGridInfo()
        Dim choice = TryCast(_ore.SelectedItem, Choice)
        If choice Is Nothing Then
            _gridInfo.Text = ""
            Return
        End If
        Dim sample = _project.Bloques.GetBlocksOfGroup(choice.Index).First()
        Localize(_gridInfo, TextBlock.TextProperty, "BlockSurfaceCone", "Grid", sample.SizeX, sample.SizeY, sample.SizeZ)
    End Sub

    ''' <summary>
    ''' Marks the dialog inactive and asks to close. If a run is active, the Closing handler cancels
    ''' the close, so the window is hidden until the run ends.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub
    ''' <summary>
    ''' The close button doubles as the cancel button while busy, because clicking it calls Close,
    ''' which goes through the cancel path of the Closing handler.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        For Each control As Control In {_ore, _terrain, _angle, _includeOre, _start, _modelColor}
            control.IsEnabled = Not busy AndAlso _active
        Next : Localize(_close, ContentControl.ContentProperty, "BlockSurfaceCone", If(busy, "Cancel", "Close"))
    End Sub

    ''' <summary>
    ''' Compares position, size, grid indices and active flag, which is what Generate uses to tell
    ''' whether the ore blocks were edited during the run.
    ''' </summary>
    Private Shared Function SameGeometry(a As BlockEntity, b As BlockEntity) As Boolean
        Return a.Center.Equals(b.Center) AndAlso a.SizeX = b.SizeX AndAlso a.SizeY = b.SizeY AndAlso a.SizeZ = b.SizeZ AndAlso
            a.Idx = b.Idx AndAlso a.Idy = b.Idy AndAlso a.Idz = b.Idz AndAlso a.Active = b.Active
    End Function

    Private Async Sub Generate(sender As Object, e As RoutedEventArgs)
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim ore = TryCast(_ore.SelectedItem, Choice)
        Dim terrain = TryCast(_terrain.SelectedItem, Choice)
        If ore Is Nothing OrElse terrain Is Nothing Then
            Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "NeedSources")
            Return
        End If
        Dim angle As Double
        ' The angle must parse in the current culture, be finite and lie strictly between 0 and
        ' 90. For example, "45" passes while "0" and "90" fall to InvalidAngle.
        If Not Double.TryParse(_angle.Text, NumberStyles.Float, CultureInfo.CurrentCulture, angle) OrElse
            Not IsFinite(angle) OrElse angle <= 0 OrElse angle >= 90 Then
            Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "InvalidAngle")
            Return
        End If
        ' Failing to store the angle for IO or access reasons does not stop the run.
        Try
            _preferences.SaveAngle(angle)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
        ' Inputs, the group objects and the revision are captured before the first Await, so UI
        ' edits made during the run do not reach it.
        Dim cancellation As New CancellationTokenSource()
        Dim includeOre As Boolean? = _includeOre.IsChecked
        Dim group = _project.Bloques.Groups(ore.Index)
        Dim terrainGroup = _project.GetGroup(terrain.Reference.Tipo, terrain.Reference.GroupIndex)
        Dim revision = _revision
        _cancellation = cancellation
        LastResult = Nothing
        SetBusy(True)
        _progress.IsIndeterminate = True
        Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "PreparingTerrain")
        Dim terrainProgress As New Progress(Of TriangulationProgress)(
            Sub(update)
                ' Drops updates from an older run, a deactivated dialog or a cancelled token.
                ' Progress marshals them to the UI thread, so they can arrive after the run has
                ' moved on.
                If _cancellation IsNot cancellation OrElse Not _active OrElse cancellation.IsCancellationRequested Then Return
                _progress.IsIndeterminate = update.Total <= 0
                ' Percentage of processed work; for example, 30 of 120 gives 25.
                If update.Total > 0 Then _progress.Value = 100 * update.Processed / update.Total
                Dim stage = LocalizationService.T("TriangulationStatus", update.Stage)
                _status.Text = If(update.Total > 0, T("TerrainProgress", stage, update.Processed, update.Total), T("TerrainStage", stage))
            End Sub)
        Dim progress As New Progress(Of BlockConeProgress)(
            Sub(update)
                If _cancellation IsNot cancellation OrElse Not _active OrElse cancellation.IsCancellationRequested Then Return
                _progress.IsIndeterminate = False
                ' A total of zero is shown as complete.
                _progress.Value = If(update.Total = 0, 100, 100 * update.Processed / update.Total)
                Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "Progress",
                    T(update.Stage), update.Processed, update.Total, update.Blocks)
            End Sub)
        Try
            Dim snapshot As BlockEntity() = Nothing
            Dim captureTerrain As Func(Of ProjectionFace()) = Nothing
            Dim result As BlockConeResult = Nothing
            Dim contributions As Integer
            ' Yields at background priority so the busy state and indeterminate bar render before
            ' the synchronous snapshot and capture calls.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            cancellation.Token.ThrowIfCancellationRequested()
            snapshot = BlockSurfaceConeOperations.Snapshot(_project, ore.Index, includeOre.Value)
            ' Capture returns a function; the terrain faces are built when it is invoked inside
            ' Task.Run, off the UI thread.
            captureTerrain = SurfaceEnvelopeOperations.Capture(_project, terrain.Reference, True,
                Nothing, cancellation.Token, terrainProgress)
            result = Await Task.Run(Function() BlockSurfaceCone.Generate(snapshot, captureTerrain.Invoke(), angle, cancellation.Token, progress), cancellation.Token)
            cancellation.Token.ThrowIfCancellationRequested()
            ' A deactivated dialog or disposed project counts as cancellation, so nothing is
            ' added.
            If Not _active OrElse _project.IsDisposed Then Throw New OperationCanceledException()
            ' Any project change, a removed or replaced ore group, or a terrain group that is
            ' unavailable, replaced or hidden discards the result. The "SourceChanged" key is
            ' reported by the ArgumentException handler.
            If revision <> _revision OrElse Not BlockSurfaceConeOperations.Sources(_project).Contains(ore.Index) OrElse
                Not ReferenceEquals(_project.Bloques.Groups(ore.Index), group) OrElse
                Not SurfaceEnvelopeOperations.Available(_project, terrain.Reference) OrElse
                Not ReferenceEquals(_project.GetGroup(terrain.Reference.Tipo, terrain.Reference.GroupIndex), terrainGroup) OrElse
                Not terrainGroup.Visible Then
                Throw New ArgumentException("SourceChanged")
            End If
            Dim current = BlockSurfaceConeOperations.Snapshot(_project, ore.Index, False)
            ' Compares a fresh snapshot with the one used for the run element by element, so a
            ' differing count, order or any block's geometry discards the result.
            If current.Length <> snapshot.Length OrElse Not current.Zip(snapshot, Function(a, b) SameGeometry(a, b)).All(Function(same) same) Then
                Throw New ArgumentException("SourceChanged")
            End If
            LastResult = result
            ' Counts active ore blocks only when they are to be included, so it also tells the
            ' name and status which variant was produced.
            contributions = If(includeOre, snapshot.Count(Function(b) b.Active), 0)
            ' Adds a node only when there is something to add. The name carries the group name and
            ' angle and is tagged incomplete when terrain columns were missing.
            If result.Blocks.Count > 0 OrElse contributions > 0 Then
                Dim name = T(If(includeOre, "CompleteNodeName", "NodeName"), group.Name, angle)
                If result.MissingTerrainColumns > 0 Then name &= " — " & T("Incomplete")
                Dim index =
                    BlockSurfaceConeOperations.AddResult(_project, group, result, name, T("Title"),
                        _modelColor.SelectedColorArgb, If(includeOre, snapshot, Nothing))
                _refresh(index)
            End If
            ' The status lists block count and volume, or an empty message, then the seed counts,
            ' with optional ore-inclusion and coverage lines.
            _status.Text =
                If(result.Blocks.Count = 0, T("EmptyResult"), T("Finished", result.Blocks.Count, result.Volume)) &
                Environment.NewLine & T("Seeds", result.OreBlocks, result.ColumnSeeds)
            If contributions > 0 Then _status.Text &= Environment.NewLine & T("IncludedOre", contributions, result.Blocks.Count + contributions)
            If result.MissingTerrainColumns > 0 OrElse result.OreWithoutTerrain > 0 OrElse result.OreAboveTerrain > 0 Then _status.Text &= Environment.NewLine & T("Coverage", result.MissingTerrainColumns, result.OreWithoutTerrain, result.OreAboveTerrain)
        Catch ex As OperationCanceledException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "Canceled")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            ' ArgumentException messages are used as localization keys. If the lookup gives back
            ' the message unchanged, it is wrapped in the generic Failed text.
            Dim message = T(ex.Message)
            _status.Text = If(message = ex.Message, T("Failed", ex.Message), message)
            ' Geometry-related failures also get a hint about cleaning up the input geometry.
            If {"VerticalFaces", "InvalidGeometry", "InvalidTerrain", "OverlappingTerrain"}.Contains(ex.Message) Then _status.Text &= Environment.NewLine & T("GeometryCleanupHint")
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "BlockSurfaceCone", "Failed", ex.Message)
        Finally
            ' _cancellation is cleared first so the Closing handler lets a deferred close through
            ' and SourcesChanged refreshes again.
            _cancellation = Nothing
            cancellation.Dispose()
            _progress.IsIndeterminate = False
            If _active AndAlso Not _project.IsDisposed Then
                SetBusy(False)
                ' Refreshes the lists to pick up any changes skipped during the run, keeping the
                ' same ore group selected.
                RefreshSources(ore.Index)
                ' Queued so the status is scrolled into view after layout has updated for its new
                ' text.
                Dispatcher.BeginInvoke(
                    New Action(Sub() _status.BringIntoView()))
            End If
            If _closeRequested Then Close()
        End Try
    End Sub

    ''' <summary>
    ''' One item type serves both combo boxes: ore entries set Index and terrain entries set
    ''' Reference, each with a display Name.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Index As Integer
        Public Property Reference As EntityRef
    End Class
End Class
