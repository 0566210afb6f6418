' Collects benched-surface design settings in a WPF parameter window, checks them on every edit
' for a live preview, and hands a validated BenchedSurfaceParameters to its owner through
' DrawRequested. Control handlers feed UpdatePreview, which rebuilds the whole parameter set with
' ReadParameters. It then either draws the diagram or shows the first validation message and
' disables drawing; the shared _ready flag holds previews back while code fills controls. Block
' groups from the project given to SetBlockSources fill two selectors, one for per-block slope
' fields and one for ore blocks, and the Capture methods re-check those selections before reading
' block data. Rosettes and block slopes switch each other off, while templates, the last
' successful parameters and the triangle color go through BenchedSurfacePreferences. After a draw
' the window shrinks to a compact bar until ShowParameters or a non-blank session message restores
' the saved layout.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports GalvaRo.Earthworks.BenchedSurface
Imports RMFreeCore.Localization

Imports RMFreeForms
Imports GarmeRen

Public Class BenchedSurfaceDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Project whose block groups fill both the block-slope and ore selectors; Nothing until
    ''' SetBlockSources, and each use also checks IsDisposed.
    ''' </summary>
    Private _blockProject As MelviLor.ProyectoGeom
    ''' <summary>
    ''' Last settings loaded into the block-slope controls; SetBlockSources reloads them against a
    ''' new project, or uses fresh defaults on its first call.
    ''' </summary>
    Private _blockSettings As BenchedSurfaceParameters
    ''' <summary>
    ''' True while the window shows the compact bar set by ShowCompact; ShowParameters,
    ''' ShowSessionMessage and SetDiagnosticAvailable consult it.
    ''' </summary>
    Private _compact As Boolean
    ''' <summary>
    ''' Bounds, minimum size and workspace margin captured by ShowCompact just before shrinking, so
    ''' ShowParameters can put the full layout back.
    ''' </summary>
    Private _fullBounds As Rect
    Private _fullMinWidth As Double
    Private _fullMinHeight As Double
    Private _fullMargin As Thickness
    ''' <summary>
    ''' Last settings loaded into the ore controls, reused by SetBlockSources in the same way as
    ''' _blockSettings.
    ''' </summary>
    Private _oreSettings As BenchedSurfaceParameters

    ''' <summary>
    ''' Raised with the rosette overlay to show, or Nothing to clear it: from UpdateRosetteInfo,
    ''' once before the rosette editor opens, and for each GuideChanged from that editor.
    ''' </summary>
    Public Event RosetteGuideChanged(rosette As SlopeRosette)

    ''' <summary>
    ''' Each call rebuilds both group lists from the new project using the last loaded settings, so
    ''' a stored group name carries over when exactly one group matches it.
    ''' </summary>
    Public Sub SetBlockSources(project As MelviLor.ProyectoGeom)
        _blockProject = project
        LoadBlockSlopeSettings(If(_blockSettings, New BenchedSurfaceParameters))
        LoadOreSettings(If(_oreSettings, New BenchedSurfaceParameters))
    End Sub

    ''' <summary>
    ''' Rebuilds the group lists after the project's groups may have changed, taking a snapshot of
    ''' the current control state first so the check boxes, meaning and field survive the reload.
    ''' </summary>
    Public Sub RefreshBlockSources()
        Dim selected = TryCast(BlockSlopeNode.SelectedItem, BlockSlopeChoice)
        Dim settings As New BenchedSurfaceParameters With {
            .UseBlockSlopes = CBool(UseBlockSlopes.IsChecked),
            .BlockSlopeSourceName = If(selected?.Group.Name, ""),
            .BlockSlopeFieldName = If(TryCast(BlockSlopeField.SelectedItem, BlockFieldDef)?.Name, ""),
            .BlockSlopeAnglesIncludeBerm = BlockSlopeMeaning.SelectedIndex = 1,
            .BlockSlopeUseFallback = CBool(BlockSlopeFallback.IsChecked)
        }
        ' Passing the selected group object keeps the selection by reference, so a renamed group
        ' stays selected; a group that is no longer listed leaves the selector empty.
        LoadBlockSlopeSettings(settings, selected?.Group)
        RefreshOreSources()
    End Sub

    ''' <summary>
    ''' Fills the block-slope controls without a preview per change: _ready is cleared around the
    ''' updates and restored in Finally even if loading throws, and then the panel visibility and a
    ''' single preview follow.
    ''' </summary>
    Private Sub LoadBlockSlopeSettings(settings As BenchedSurfaceParameters,
                                       Optional preferred As BlockGroup = Nothing)
        _blockSettings = settings
        Dim wasReady = _ready
        _ready = False
        Try
            UseBlockSlopes.IsChecked = settings.UseBlockSlopes
            BlockSlopeMeaning.SelectedIndex = If(settings.BlockSlopeAnglesIncludeBerm, 1, 0)
            BlockSlopeFallback.IsChecked = settings.BlockSlopeUseFallback
            Dim choices As New List(Of BlockSlopeChoice)
            ' A missing or disposed project yields an empty list rather than an exception.
            If _blockProject IsNot Nothing AndAlso Not _blockProject.IsDisposed Then
                ' Index records the position in Groups, which ValidBlockSource later re-checks
                ' against the same list.
                For index = 0 To _blockProject.Bloques.Groups.Count - 1
                    Dim group = _blockProject.Bloques.Groups(index)
                    If Not group.Deleted AndAlso group.Count > 0 Then
                        choices.Add(New BlockSlopeChoice With {.Index = index, .Group = group})
                    End If
                Next
            End If
            BlockSlopeNode.ItemsSource = choices
            ' Without a preferred group, the stored name is matched ignoring case and used only
            ' when it is unique: if two groups are both named "Bench", nothing is selected and the
            ' user must choose.
            Dim available = choices.Where(Function(c)
                                              Return String.Equals(c.Group.Name, settings.BlockSlopeSourceName,
                                                                   StringComparison.OrdinalIgnoreCase)
                                          End Function).ToArray()
            BlockSlopeNode.SelectedItem =
                If(preferred Is Nothing,
                   If(available.Length = 1, available(0), Nothing),
                   choices.FirstOrDefault(Function(c) ReferenceEquals(c.Group, preferred)))
            ' The field list depends on the group selected just above, so it is loaded afterwards,
            ' and the stored field name is tried against the new list.
            LoadBlockSlopeFields(settings.BlockSlopeFieldName)
        Finally
            _ready = wasReady
        End Try
        UpdateBlockSlopePanel()
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Data types accepted as slope sources are Integer, Double and String; any other
    ''' BlockFieldType is left out of the field list and rejected in ReadBlockSlopeSettings and
    ''' CaptureBlockSlope.
    ''' </summary>
    Private Shared Function NumericSlopeField(field As BlockFieldDef) As Boolean
        Return field.DataType = BlockFieldType.Integer OrElse
            field.DataType = BlockFieldType.Double OrElse
            field.DataType = BlockFieldType.String
    End Function

    ''' <summary>
    ''' With no group selected the field list is empty; otherwise the first field whose name equals
    ''' preferred, ignoring case, is selected, or none.
    ''' </summary>
    Private Sub LoadBlockSlopeFields(preferred As String)
        Dim selected = TryCast(BlockSlopeNode.SelectedItem, BlockSlopeChoice)
        Dim fields = If(selected Is Nothing, New List(Of BlockFieldDef),
                        selected.Group.Fields.Where(AddressOf NumericSlopeField).ToList())
        BlockSlopeField.ItemsSource = fields
        BlockSlopeField.SelectedItem =
            fields.FirstOrDefault(Function(f)
                                      Return String.Equals(f.Name, preferred,
                                                           StringComparison.OrdinalIgnoreCase)
                                  End Function)
    End Sub

    ''' <summary>
    ''' Guarded against Nothing because it runs from control event handlers, which WPF can raise
    ''' during InitializeComponent before later-named elements exist.
    ''' </summary>
    Private Sub UpdateBlockSlopePanel()
        If BlockSlopePanel IsNot Nothing Then
            BlockSlopePanel.Visibility = If(UseBlockSlopes.IsChecked,
                                            Visibility.Visible,
                                            Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Shared handler for the block-slope options. The panel visibility follows even during
    ''' loading, while the preview and switching off the rosette wait for _ready.
    ''' </summary>
    Private Sub BlockSlopeSelectionChanged(sender As Object, e As RoutedEventArgs)
        UpdateBlockSlopePanel()
        If Not _ready Then Return
        ' Turning block slopes on turns the rosette off; RosetteSelectionChanged does the reverse,
        ' so user clicks never leave both checked.
        If ReferenceEquals(sender, UseBlockSlopes) AndAlso UseBlockSlopes.IsChecked Then
            UseRosette.IsChecked = False
        End If
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' When the group changes, the field list is rebuilt and the previous field name is kept if the
    ''' new group has a field with that name. _ready is dropped so the field selector's own handler
    ''' does not preview before the single call below.
    ''' </summary>
    Private Sub BlockSlopeNodeChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not _ready Then Return
        Dim field = TryCast(BlockSlopeField.SelectedItem, BlockFieldDef)?.Name
        Dim wasReady = _ready
        _ready = False
        LoadBlockSlopeFields(field)
        _ready = wasReady
        UpdatePreview()
    End Sub

    Private Sub BlockSlopeFieldChanged(sender As Object, e As SelectionChangedEventArgs)
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Copies the block-slope controls into result. The source name and index are written only when
    ''' a group is selected; otherwise result keeps the values it already had.
    ''' </summary>
    Private Sub ReadBlockSlopeSettings(result As BenchedSurfaceParameters)
        result.UseBlockSlopes = CBool(UseBlockSlopes.IsChecked)
        result.BlockSlopeAnglesIncludeBerm = BlockSlopeMeaning.SelectedIndex = 1
        result.BlockSlopeUseFallback = CBool(BlockSlopeFallback.IsChecked)
        Dim source = TryCast(BlockSlopeNode.SelectedItem, BlockSlopeChoice)
        Dim field = TryCast(BlockSlopeField.SelectedItem, BlockFieldDef)
        If source IsNot Nothing Then
            result.BlockSlopeSourceName = source.Group.Name
            result.BlockSlopeSourceIndex = source.Index
        End If
        result.BlockSlopeFieldName = If(field?.Name, "")
        ' Only checked while block slopes are on: the group must still be valid and hold a
        ' numeric-type field whose name matches the selected field exactly. Any failure throws the
        ' same localized ArgumentException, which UpdatePreview shows.
        If result.UseBlockSlopes Then
            If Not ValidBlockSource(source) OrElse field Is Nothing OrElse
               Not source.Group.Fields.Any(Function(f)
                                                Return f.Name = field.Name AndAlso
                                                       NumericSlopeField(f)
                                            End Function) Then
                Throw New ArgumentException(Text("BlockSlope.SelectSource"))
            End If
            ' Block slopes and a rosette never both reach the output, even if both boxes were
            ' checked.
            result.Rosette = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A choice is stale when the project is gone or disposed, when Groups has shifted so that
    ''' Index points at another object, or when the group was deleted after the list was built.
    ''' ReferenceEquals catches a shift that a range check alone would miss.
    ''' </summary>
    Private Function ValidBlockSource(choice As BlockSlopeChoice) As Boolean
        Return choice IsNot Nothing AndAlso _blockProject IsNot Nothing AndAlso
               Not _blockProject.IsDisposed AndAlso choice.Index >= 0 AndAlso
               choice.Index < _blockProject.Bloques.Groups.Count AndAlso
               ReferenceEquals(_blockProject.Bloques.Groups(choice.Index), choice.Group) AndAlso
               Not choice.Group.Deleted
    End Function

    ''' <summary>
    ''' Reads per-block slope values for a draw. The current selection must still be valid and match
    ''' the group index recorded in parameters, so a selection changed after ReadParameters throws
    ''' rather than using another group. The field is found again by name, ignoring case, and by
    ''' numeric type; its Index and the blocks whose GroupIndex equals the selection go to
    ''' BlockSlopeDesignField.Capture with the token.
    ''' </summary>
    Public Function CaptureBlockSlope(parameters As BenchedSurfaceParameters,
                                      token As System.Threading.CancellationToken) As BlockSlopeCell()
        Dim selected = TryCast(BlockSlopeNode.SelectedItem, BlockSlopeChoice)
        If Not ValidBlockSource(selected) OrElse parameters.BlockSlopeSourceIndex <> selected.Index Then _
            Throw New ArgumentException(Text("BlockSlope.SelectSource"))
        Dim field = selected.Group.Fields.FirstOrDefault(
            Function(f)
                Return String.Equals(f.Name, parameters.BlockSlopeFieldName,
                                     StringComparison.OrdinalIgnoreCase) AndAlso
                       NumericSlopeField(f)
            End Function)
        If field Is Nothing Then Throw New ArgumentException(Text("BlockSlope.SelectSource"))
        Return BlockSlopeDesignField.Capture(
            _blockProject.Bloques.Blocks.Where(
                Function(b) b.GroupIndex = selected.Index),
            field.Index, token)
    End Function

    ''' <summary>
    ''' Restores the layout saved by ShowCompact and does nothing when the window is already full.
    ''' The size is capped to the work area less 36 units, and the saved position is passed to Clamp
    ''' with the work-area edges minus the new size as limits.
    ''' </summary>
    Public Sub ShowParameters()
        If Not _compact Then Return
        _compact = False
        IntroPanel.Visibility = Visibility.Visible
        TemplateBar.Visibility = Visibility.Visible
        ParametersPanel.Visibility = Visibility.Visible
        ValidationHost.Visibility = Visibility.Visible
        ' The diagnostic button comes back only if SetDiagnosticAvailable last reported it as
        ' available.
        DiagnosticButton.Visibility = If(_diagnosticAvailable,
            Visibility.Visible, Visibility.Collapsed)
        ChangeParametersButton.Visibility = Visibility.Collapsed
        ' Row 2 gets its star height back so it fills the remaining space; compact mode sets it to
        ' Auto.
        WorkspaceRoot.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Star)
        SizeToContent = SizeToContent.Manual
        MinWidth = _fullMinWidth
        MinHeight = _fullMinHeight
        WorkspaceRoot.Margin = _fullMargin
        Width = Math.Min(_fullBounds.Width, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(_fullBounds.Height, SystemParameters.WorkArea.Height - 36)
        Left = Clamp(_fullBounds.Left, SystemParameters.WorkArea.Left,
            SystemParameters.WorkArea.Right - Width)
        Top = Clamp(_fullBounds.Top, SystemParameters.WorkArea.Top,
            SystemParameters.WorkArea.Bottom - Height)
        ResizeMode = ResizeMode.CanResize
    End Sub

    ''' <summary>
    ''' Shrinks the window to a bar showing only the change-parameters button, saving the full
    ''' layout first. A maximized window is returned to Normal before Left, Top and the actual size
    ''' are read. Example: on a 1920-wide work area the width becomes Min(660, 1884) = 660; on a
    ''' 600-wide one it becomes 564.
    ''' </summary>
    Private Sub ShowCompact()
        If _compact Then Return
        If WindowState <> WindowState.Normal Then WindowState = WindowState.Normal
        _fullBounds = New Rect(Left, Top, ActualWidth, ActualHeight)
        _fullMinWidth = MinWidth
        _fullMinHeight = MinHeight
        _fullMargin = WorkspaceRoot.Margin
        _compact = True
        IntroPanel.Visibility = Visibility.Collapsed
        TemplateBar.Visibility = Visibility.Collapsed
        ParametersPanel.Visibility = Visibility.Collapsed
        ValidationHost.Visibility = Visibility.Collapsed
        DiagnosticButton.Visibility = Visibility.Collapsed
        ChangeParametersButton.Visibility = Visibility.Visible
        WorkspaceRoot.RowDefinitions(2).Height = GridLength.Auto
        MinWidth = 0
        MinHeight = 0
        SizeToContent = SizeToContent.Manual
        WorkspaceRoot.Margin = New Thickness(12)
        ' CanMinimize blocks resizing while compact; ShowParameters restores CanResize.
        ResizeMode = ResizeMode.CanMinimize
        Width = Math.Min(660, SystemParameters.WorkArea.Width - 36)
        Height = 126
        Left = Clamp(Left, SystemParameters.WorkArea.Left,
            SystemParameters.WorkArea.Right - Width)
        Top = Clamp(Top, SystemParameters.WorkArea.Top,
            SystemParameters.WorkArea.Bottom - 130)
    End Sub

    Private Sub ChangeParameters_Click(sender As Object, e As RoutedEventArgs)
        ShowParameters()
    End Sub

    ''' <summary>
    ''' Same pattern as LoadBlockSlopeSettings for the ore selector: controls are filled with _ready
    ''' cleared, and each group carries its count of active blocks as DisplayCount.
    ''' </summary>
    Private Sub LoadOreSettings(settings As BenchedSurfaceParameters, Optional preferred As BlockGroup = Nothing)
        _oreSettings = settings
        Dim wasReady = _ready
        _ready = False
        Try
            IncludeOreBlocks.IsChecked = settings.IncludeOreBlocks
            OreDetailed.IsChecked = settings.IncludeOreIntermediateLevels
            ' OreDetail is clamped to the three combo entries: a stored value of 5 selects index
            ' 2, and a negative value selects 0.
            OreContourStyle.SelectedIndex = Math.Max(0, Math.Min(2, CInt(settings.OreDetail)))
            Dim choices As New List(Of BlockSlopeChoice)
            If _blockProject IsNot Nothing AndAlso Not _blockProject.IsDisposed Then
                For index = 0 To _blockProject.Bloques.Groups.Count - 1
                    Dim group = _blockProject.Bloques.Groups(index)
                    ' Only deleted or empty groups are skipped; a group whose blocks are all
                    ' inactive is still listed, with DisplayCount 0, and ReadOreSettings rejects
                    ' it.
                    If group.Deleted OrElse group.Count <= 0 Then Continue For
                    choices.Add(New BlockSlopeChoice With {
                        .Index = index,
                        .Group = group,
                        .DisplayCount = _blockProject.Bloques.GetBlocksOfGroup(index).
                            Where(Function(b) b.Active).Count()
                    })
                Next
            End If
            OreBlockNode.ItemsSource = choices

            Dim available = choices.Where(Function(c)
                                              Return c.Group.Name = settings.OreBlockSourceName
                                          End Function).ToArray()
            ' As for block slopes, a stored name selects a group only when exactly one listed
            ' group has it; otherwise the preferred group is matched by reference.
            OreBlockNode.SelectedItem =
                If(preferred Is Nothing,
                   If(available.Length = 1, available(0), Nothing),
                   choices.FirstOrDefault(Function(c) ReferenceEquals(c.Group, preferred)))
            ' The ore options can be edited only while ore blocks are included.
            OreBlockNode.IsEnabled = CBool(IncludeOreBlocks.IsChecked)
            OreDetailed.IsEnabled = CBool(IncludeOreBlocks.IsChecked)
            OreContourStyle.IsEnabled = CBool(IncludeOreBlocks.IsChecked)
        Finally
            _ready = wasReady
        End Try
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the current ore controls and reloads the list, keeping the selected
    ''' group by reference as RefreshBlockSources does.
    ''' </summary>
    Private Sub RefreshOreSources()
        Dim selected = TryCast(OreBlockNode.SelectedItem, BlockSlopeChoice)
        Dim settings As New BenchedSurfaceParameters With {
            .IncludeOreBlocks = CBool(IncludeOreBlocks.IsChecked),
            .IncludeOreIntermediateLevels = CBool(OreDetailed.IsChecked),
            .OreDetail = CType(Math.Max(0, OreContourStyle.SelectedIndex), OreEnvelopeDetail),
            .OreBlockSourceName = If(selected?.Group.Name, "")
        }
        LoadOreSettings(settings, selected?.Group)
    End Sub

    Private Sub OreSelectionChanged(sender As Object, e As RoutedEventArgs)
        ' Returns early when the event fires during InitializeComponent, before the ore controls
        ' exist.
        If OreBlockNode Is Nothing Then Return
        OreBlockNode.IsEnabled = CBool(IncludeOreBlocks.IsChecked)
        If OreDetailed IsNot Nothing Then OreDetailed.IsEnabled = CBool(IncludeOreBlocks.IsChecked)
        If OreContourStyle IsNot Nothing Then OreContourStyle.IsEnabled = CBool(IncludeOreBlocks.IsChecked)
        If _ready Then UpdatePreview()
    End Sub

    Private Sub OreNodeChanged(sender As Object, e As SelectionChangedEventArgs)
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Copies the ore controls into parameters; OreBlockSourceIndex is -1 when no group is chosen.
    ''' With ore included, the group must be valid, must hold at least one active block, and must
    ''' differ from the block-slope group when block slopes are on. Example: block slopes and ore
    ''' both from group index 3 throws the DifferentSource message.
    ''' </summary>
    Private Sub ReadOreSettings(parameters As BenchedSurfaceParameters)
        parameters.IncludeOreBlocks = CBool(IncludeOreBlocks.IsChecked)
        parameters.IncludeOreIntermediateLevels = CBool(OreDetailed.IsChecked)
        parameters.OreDetail = CType(Math.Max(0, OreContourStyle.SelectedIndex), OreEnvelopeDetail)
        Dim source = TryCast(OreBlockNode.SelectedItem, BlockSlopeChoice)
        parameters.OreBlockSourceName = If(source?.Group.Name, "")
        parameters.OreBlockSourceIndex = If(source?.Index, -1)
        If parameters.IncludeOreBlocks AndAlso Not ValidBlockSource(source) Then _
            Throw New ArgumentException(Text("Ore.SelectSource"))
        If parameters.IncludeOreBlocks AndAlso source.DisplayCount = 0 Then _
            Throw New ArgumentException(Text("Ore.NoActiveBlocks"))
        If parameters.IncludeOreBlocks AndAlso parameters.UseBlockSlopes AndAlso source.Index = parameters.BlockSlopeSourceIndex Then _
            Throw New ArgumentException(Text("Ore.DifferentSource"))
    End Sub

    ''' <summary>
    ''' Builds the ore envelope from the active blocks of the selected group, after checking that
    ''' the selection is still valid and matches the index recorded by ReadOreSettings.
    ''' </summary>
    Public Function CaptureOre(parameters As BenchedSurfaceParameters,
                               token As System.Threading.CancellationToken) As OreBlockEnvelope
        Dim source = TryCast(OreBlockNode.SelectedItem, BlockSlopeChoice)
        If Not ValidBlockSource(source) OrElse source.Index <> parameters.OreBlockSourceIndex Then _
            Throw New ArgumentException(Text("Ore.SelectSource"))
        Return New OreBlockEnvelope(
            _blockProject.Bloques.GetBlocksOfGroup(source.Index).
                Where(Function(block) block.Active), token)
    End Function

    ''' <summary>
    ''' List item for both group selectors. Index is the group's position in Groups when the list
    ''' was built; DisplayCount is set only for the ore list.
    ''' </summary>
    Private Class BlockSlopeChoice
        Public Property Index As Integer
        Public Property Group As BlockGroup
        Public Property DisplayCount As Integer?

        ''' <summary>
        ''' Display text: a group "Ore" with DisplayCount 1234 shows as "Ore (1,234)" under an
        ''' English culture, and without DisplayCount the group's own Count is shown.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return Group.Name & " (" &
                    If(DisplayCount, Group.Count).ToString("N0") & ")"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Overlay to show: a Clone of the stored rosette while UseRosette is checked, Nothing
    ''' otherwise, so listeners never receive the field itself.
    ''' </summary>
    Public ReadOnly Property ActiveRosetteGuide As SlopeRosette
        Get
            Return If(UseRosette.IsChecked, _rosette?.Clone(), Nothing)
        End Get
    End Property

    Private Sub DefineRosette_Click(sender As Object, e As RoutedEventArgs)
        ' Only raises RosetteOriginRequested, and only when not busy; no rosette is created here.
        If Not _busy Then RaiseEvent RosetteOriginRequested()
    End Sub

    ''' <summary>
    ''' With no rosette yet, this acts like DefineRosette_Click; otherwise it reopens the editor at
    ''' the existing origin.
    ''' </summary>
    Private Sub EditRosette_Click(sender As Object, e As RoutedEventArgs)
        If _rosette Is Nothing Then
            If Not _busy Then RaiseEvent RosetteOriginRequested()
        Else
            EditRosette(_rosette.OriginX, _rosette.OriginY)
        End If
    End Sub

    ''' <summary>
    ''' Opens the modal rosette editor at (x, y). Bench height must parse and be positive first.
    ''' Without a stored rosette, a one-sector draft is built from the current mean slope and bench
    ''' width, so a bad number there also aborts. The editor works on a draft copy, and _rosette
    ''' changes only on OK, as a clone of the editor's result.
    ''' </summary>
    Public Sub EditRosette(x As Double, y As Double)
        If _busy Then Return
        Try
            Dim benchHeight = ReadNumber(BenchHeightInput, Text("BenchHeight"))
            If benchHeight <= 0 Then Throw New ArgumentException(Text("Error.BenchHeight"))
            Dim draft = _rosette?.Clone()
            If draft Is Nothing Then
                draft = New SlopeRosette With {
                    .Sectors = New List(Of SlopeRosetteSector) From {
                        New SlopeRosetteSector With {
                            .MeanSlopeDegrees = ReadNumber(MeanSlope, Text("MeanSlope")),
                            .BenchWidth = ReadNumber(BenchWidthInput, Text("BenchWidth"))
                        }
                    }
                }
            End If
            draft.OriginX = x
            draft.OriginY = y
            Dim dialog As New SlopeRosetteDialog(draft, benchHeight, _preferences) With {.Owner = Me}
            ' Guide changes from the editor are forwarded as RosetteGuideChanged, and the draft is
            ' announced once before the editor shows, so the overlay matches from the start.
            Dim guides As SlopeRosetteDialog.GuideChangedEventHandler =
                Sub(r) RaiseEvent RosetteGuideChanged(r)
            AddHandler dialog.GuideChanged, guides
            RaiseEvent RosetteGuideChanged(draft)
            Try
                If dialog.ShowDialog() = True Then
                    _rosette = dialog.Rosette.Clone()
                    ' When _ready, checking UseRosette runs RosetteSelectionChanged, which turns
                    ' block slopes off.
                    UseRosette.IsChecked = True
                    UpdatePreview()
                End If
            Finally
                ' The handler is removed whatever the result, and UpdateRosetteInfo then raises
                ' RosetteGuideChanged with the active guide, which replaces the draft overlay
                ' after a Cancel.
                RemoveHandler dialog.GuideChanged, guides
                UpdateRosetteInfo()
            End Try
        Catch ex As ArgumentException
            ' Messages that start with "Rosette." are localization keys and get translated; any
            ' other message is shown as it is.
            ShowSessionMessage(If(ex.Message.StartsWith("Rosette."), Text(ex.Message), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Turning the rosette on clears UseBlockSlopes. That handler then sees the box unchecked, so
    ''' it does not clear the rosette in return.
    ''' </summary>
    Private Sub RosetteSelectionChanged(sender As Object, e As RoutedEventArgs)
        If Not _ready Then Return
        If UseRosette.IsChecked Then UseBlockSlopes.IsChecked = False
        UpdateRosetteInfo()
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Syncs the rosette controls and the overlay, returning early while the controls do not exist
    ''' yet. While a rosette is active, the mean slope and bench width boxes are disabled and show
    ''' its sector 0, which is also what ReadParameters uses.
    ''' </summary>
    Private Sub UpdateRosetteInfo()
        If RosetteInfo Is Nothing OrElse MeanSlope Is Nothing Then Return

        Dim active = UseRosette.IsChecked
        MeanSlope.IsEnabled = Not active
        BenchWidthInput.IsEnabled = Not active
        EditRosetteButton.IsEnabled = _rosette IsNot Nothing
        If active AndAlso _rosette IsNot Nothing Then
            ' _ready is cleared so the two text changes do not each trigger a preview through
            ' ParametersChanged.
            Dim wasReady = _ready
            _ready = False
            MeanSlope.Text = _rosette.Sectors(0).MeanSlopeDegrees.ToString(
                If(_numberCulture, CultureInfo.CurrentCulture))
            BenchWidthInput.Text = _rosette.Sectors(0).BenchWidth.ToString(
                If(_numberCulture, CultureInfo.CurrentCulture))
            _ready = wasReady
        End If
        ' The info text is the no-origin text when there is no rosette; otherwise the active or
        ' inactive format receives the name (or the unnamed text when it is blank), the origin
        ' coordinates and the sector count.
        RosetteInfo.Text =
            If(_rosette Is Nothing, Text("Rosette.NoOrigin"),
               Text(If(active, "Rosette.Info", "Rosette.Inactive"),
                    If(String.IsNullOrWhiteSpace(_rosette?.Name),
                       Text("Rosette.Unnamed"), _rosette?.Name),
                    _rosette?.OriginX, _rosette?.OriginY,
                    _rosette?.Sectors.Count))
        ' Raised on every call, so the overlay follows activation changes as well as edits.
        RaiseEvent RosetteGuideChanged(ActiveRosetteGuide)
    End Sub

    ''' <summary>
    ''' Sizes the window from the work area less 36 units. Example: a 1366 x 728 work area gives
    ''' 1240 x 692 with MinWidth 960 and MinHeight and MaxHeight 692; on large screens the fixed
    ''' 1240 x 880 applies.
    ''' </summary>
    Private Sub ApplyWorkspaceDesign()
        UseRecMinDialogStyle()
        FontSize = 13
        Width = Math.Min(1240, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(880, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(960, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(720, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        MaxWidth = SystemParameters.WorkArea.Width - 36

        ' One shared template for all check boxes: a TextBlock bound to the content itself (a
        ' Binding with no path) with wrapping turned on, so long labels wrap instead of widening
        ' the layout.
        Dim wrappedTemplate As New DataTemplate With {.VisualTree = _
            New FrameworkElementFactory(GetType(TextBlock))}
        wrappedTemplate.VisualTree.SetBinding(TextBlock.TextProperty, New Binding)
        wrappedTemplate.VisualTree.SetValue(TextBlock.TextWrappingProperty,
                                            TextWrapping.Wrap)

        ' The logical-tree walk also reaches check boxes nested in panels and group boxes, not
        ' only direct children.
        For Each checkBox In WorkspaceChildren(Me).OfType(Of CheckBox)()
            checkBox.ContentTemplate = wrappedTemplate
        Next
    End Sub

    ''' <summary>
    ''' Depth-first over the logical tree, each parent before its children; children that are not
    ''' DependencyObjects, such as plain strings, are skipped.
    ''' </summary>
    Private Shared Iterator Function WorkspaceChildren(parent As DependencyObject) _
        As IEnumerable(Of DependencyObject)
        For Each child In LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject)()
            Yield child
            For Each grandchild In WorkspaceChildren(child)
                Yield grandchild
            Next
        Next
    End Function

    ''' <summary>
    ''' Last parameters sent with DrawRequested; Draw_Click sets it through its backing field.
    ''' </summary>
    Public ReadOnly Property Parameters As BenchedSurfaceParameters
    ''' <summary>
    ''' Set by SetSessionState while the owner handles a request; most user actions return early
    ''' while it is true.
    ''' </summary>
    Private _busy As Boolean
    Private _canUndo As Boolean
    Private _diagnosticAvailable As Boolean
    Public Event DrawRequested(ByVal parameters As BenchedSurfaceParameters)
    Public Event UndoRequested()
    Public Event DiagnosticRequested()
    Public Event RosetteOriginRequested()
    Private _rosette As SlopeRosette

    Private Sub Diagnostic_Click(sender As Object, e As RoutedEventArgs)
        If Not _busy Then RaiseEvent DiagnosticRequested()
    End Sub

    ''' <summary>
    ''' Visibility also depends on compact mode, and enabling also requires that the session is not
    ''' busy.
    ''' </summary>
    Public Sub SetDiagnosticAvailable(available As Boolean)
        _diagnosticAvailable = available
        DiagnosticButton.Visibility =
            If(available AndAlso Not _compact,
               Visibility.Visible, Visibility.Collapsed)
        DiagnosticButton.IsEnabled = available AndAlso Not _busy
    End Sub

    ''' <summary>
    ''' Lets the owner lock parameter editing while busy. UpdatePreview at the end recomputes
    ''' DrawButton.IsEnabled, which is Not _busy when the input is valid.
    ''' </summary>
    Public Sub SetSessionState(busy As Boolean, canUndo As Boolean)
        _busy = busy
        DiagnosticButton.IsEnabled = Not busy
        _canUndo = canUndo
        ParametersPanel.IsEnabled = Not busy
        TemplateBar.IsEnabled = Not busy AndAlso _preferences IsNot Nothing
        UndoButton.IsEnabled = If(busy, False, canUndo)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Shows the message under the parameters and as the Draw button tooltip. A non-blank message
    ''' while compact and not busy reopens the full layout first, because the validation area is
    ''' hidden in compact mode.
    ''' </summary>
    Public Sub ShowSessionMessage(message As String)
        If _compact AndAlso Not _busy AndAlso Not String.IsNullOrWhiteSpace(message) Then _
            ShowParameters()
        ValidationMessage.Text = message
        DrawButton.ToolTip = message
    End Sub

    ''' <summary>
    ''' Baseline parameters: it supplies StartVertexIndex and TraversalDirection to every read, and
    ''' the road and cleanup fallback values while those options are off.
    ''' </summary>
    Private ReadOnly _initial As BenchedSurfaceParameters
    ''' <summary>
    ''' ARGB color of the generated triangles; the constructor replaces it from preferences or
    ''' _initial, and TriangleColor_Click changes it.
    ''' </summary>
    Private _triangleColorArgb As Integer = &HFFC8B080
    ''' <summary>
    ''' Nothing when the preferences store could not be created; template, color and last-parameter
    ''' actions then report failures instead of saving.
    ''' </summary>
    Private ReadOnly _preferences As BenchedSurfacePreferences
    ''' <summary>
    ''' Order matters here: the preview binding and styling come first, LoadParameters fills the
    ''' controls while _ready is still False, and only then does _ready let user edits preview.
    ''' ApplyLocalization runs after that, so it also performs the first preview.
    ''' </summary>
    Public Sub New(initial As BenchedSurfaceParameters, Optional preferences As BenchedSurfacePreferences = Nothing)
        InitializeComponent()
        BindModelPreview(DiagramPanel, Sub() If _ready Then UpdatePreview())
        ApplyWorkspaceDesign()
        Dim preferencesFailure = False
        ' A failure while constructing the default preferences is recorded and reported once the
        ' controls are ready, instead of escaping from the constructor.
        Try
            _preferences = If(preferences, New BenchedSurfacePreferences(Nothing))
        Catch
            preferencesFailure = True
        End Try
        ' The last saved parameters take priority over initial, but the start vertex and traversal
        ' direction always come from initial, so a stored preset never moves where generation
        ' starts.
        _initial = If(_preferences?.GetLastParameters(), initial)
        _initial.StartVertexIndex = initial.StartVertexIndex
        _initial.TraversalDirection = initial.TraversalDirection
        ' The saved triangle color overrides the one in _initial whenever preferences exist.
        _triangleColorArgb = If(_preferences Is Nothing,
                                _initial.TriangleColorArgb,
                                _preferences.GetTriangleColor())
        UpdateTriangleColorSwatch()
        LoadParameters(_initial)
        RefreshTemplates()
        _ready = True
        ApplyLocalization()
        TemplateBar.IsEnabled = _preferences IsNot Nothing
        If preferencesFailure Then ShowSessionMessage(Text("Templates.ReadFailed"))
        ' Localization follows culture changes, and the handler is removed on Closed so the
        ' service no longer references this window.
        AddHandler LocalizationService.CultureChanged, AddressOf OnCultureChanged
        AddHandler Closed, Sub() RemoveHandler LocalizationService.CultureChanged,
            AddressOf OnCultureChanged

        ' Escape closes the window from anywhere, because PreviewKeyDown sees the key before the
        ' focused control does.
        AddHandler PreviewKeyDown, Sub(sender, e)
                                       If e.Key <> Key.Escape Then Return
                                       e.Handled = True
                                       Close()
                                   End Sub

        ' Focus starts in the mean slope box with its text selected, ready for typing.
        AddHandler Loaded, Sub()
                               MeanSlope.Focus()
                               MeanSlope.SelectAll()
                           End Sub
    End Sub

    ''' <summary>
    ''' The swatch drops alpha and shows only R, G and B.
    ''' </summary>
    Private Sub UpdateTriangleColorSwatch()
        Dim c = System.Drawing.Color.FromArgb(_triangleColorArgb)
        TriangleColorSwatch.Background = New SolidColorBrush(Media.Color.FromRgb(c.R, c.G, c.B))
    End Sub

    ''' <summary>
    ''' Uses a Windows Forms color dialog. A NativeWindow wraps this window's handle to act as owner
    ''' and is released in Finally even if the dialog throws. Cancel returns before the swatch or
    ''' the stored color changes.
    ''' </summary>
    Private Sub TriangleColor_Click(sender As Object, e As RoutedEventArgs)
        If _busy Then Return
        Using dialog As New GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {
            .Color = System.Drawing.Color.FromArgb(_triangleColorArgb)
        }
            Dim owner As New Forms.NativeWindow()
            owner.AssignHandle(New WindowInteropHelper(Me).Handle)

            Try
                If dialog.ShowDialog(owner) <> Forms.DialogResult.OK Then Return
                _triangleColorArgb = dialog.Color.ToArgb()
            Finally
                owner.ReleaseHandle()
            End Try
        End Using
        UpdateTriangleColorSwatch()

        Try
            ' A missing preferences store is routed into the same Catch, so both cases show the
            ' save-failed message.
            If _preferences Is Nothing Then Throw New InvalidOperationException()
            _preferences.SaveTriangleColor(_triangleColorArgb)
        Catch
            ShowSessionMessage(Text("TriangleColor.SaveFailed"))
        End Try
    End Sub

    ''' <summary>
    ''' Resets every control from initial with previews held back, then refreshes the rosette info
    ''' and runs one preview if the window was ready. OpenTemplate_Click reuses it.
    ''' </summary>
    Private Sub LoadParameters(initial As BenchedSurfaceParameters)
        Dim wasReady = _ready
        _ready = False

        ' The rosette is cloned, so editing it leaves the template or preset object unchanged.
        _rosette = initial.Rosette?.Clone()
        LoadBlockSlopeSettings(initial)
        LoadOreSettings(initial)
        ' Checked only when a rosette exists; UpdateRosetteInfo then overwrites mean slope and
        ' bench width with its sector 0.
        UseRosette.IsChecked = _rosette IsNot Nothing
        ' Values are written in the current culture but read back by ReadNumber with commas turned
        ' into points, so both "2,5" and "2.5" come back as 2.5.
        MeanSlope.Text = initial.MeanSlopeDegrees.ToString(CultureInfo.CurrentCulture)
        BenchHeightInput.Text = initial.BenchHeight.ToString(CultureInfo.CurrentCulture)
        BenchWidthInput.Text = initial.BenchWidth.ToString(CultureInfo.CurrentCulture)
        BenchCountInput.Text = initial.BenchCount.ToString(CultureInfo.CurrentCulture)
        IntermediateInput.Text = initial.IntermediateLines.ToString(CultureInfo.CurrentCulture)
        QualityInput.Text = initial.Quality.ToString(CultureInfo.CurrentCulture)
        StraightIntersection.IsChecked =
            initial.SegmentIntersection = SegmentIntersectionMode.Straight
        CurvedIntersection.IsChecked =
            initial.SegmentIntersection = SegmentIntersectionMode.Curved
        BothIntersection.IsChecked =
            initial.SegmentIntersection = SegmentIntersectionMode.Both
        ' The quality box is disabled when straight intersections are chosen;
        ' IntersectionSelectionChanged keeps this in step afterwards.
        QualityInput.IsEnabled = Not StraightIntersection.IsChecked.GetValueOrDefault()
        LeftSide.IsChecked = initial.Side = GenerationSide.Left
        RightSide.IsChecked = initial.Side = GenerationSide.Right
        UpDirection.IsChecked = initial.VerticalDirection = VerticalDirection.Up
        DownDirection.IsChecked = initial.VerticalDirection = VerticalDirection.Down
        Connections.IsChecked = initial.IncludeVertexConnections
        GenerateT3.IsChecked = initial.GenerateT3
        RoadWidthInput.Text = initial.AccessRoadWidth.ToString(CultureInfo.CurrentCulture)
        RoadGradeInput.Text = initial.AccessRoadGradePercent.ToString(CultureInfo.CurrentCulture)
        RoadLeft.IsChecked = initial.AccessRoadSide = GenerationSide.Left
        RoadRight.IsChecked = initial.AccessRoadSide = GenerationSide.Right
        ImproveBenches.IsChecked = initial.ImproveBenches
        IncludeAccessRoad.IsChecked = initial.IncludeAccessRoad
        CleanCloseVertices.IsChecked = initial.CleanCloseVertices
        CleanInitialPolyline.IsChecked = initial.CleanInitialPolyline
        CleanupDistanceInput.Text = initial.VertexCleanupDistance.ToString(CultureInfo.CurrentCulture)
        CleanupAngleInput.Text = initial.VertexCleanupAngleDegrees.ToString(CultureInfo.CurrentCulture)

        _ready = wasReady
        UpdateRosetteInfo()
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Stores parameters as the next starting preset; a missing preferences store takes the same
    ''' failure path as a write error.
    ''' </summary>
    Public Sub RememberSuccessfulParameters(parameters As BenchedSurfaceParameters)
        Try
            If _preferences Is Nothing Then Throw New InvalidOperationException()
            _preferences.SaveLast(parameters)
        Catch
            ShowSessionMessage(Text("Templates.SaveLastFailed"))
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the template list. When selectedName is given, the template matching it (ignoring
    ''' case) is selected again; otherwise no selection is set.
    ''' </summary>
    Private Sub RefreshTemplates(Optional selectedName As String = Nothing)
        TemplateSelector.ItemsSource = _preferences?.GetTemplates()
        If selectedName Is Nothing Then Return
        TemplateSelector.SelectedItem =
            TemplateSelector.Items.Cast(Of BenchedSurfaceTemplate)().
            FirstOrDefault(Function(t)
                               Return String.Equals(t.Name, selectedName,
                                                    StringComparison.OrdinalIgnoreCase)
                           End Function)
    End Sub

    Private Sub TemplateSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Returns early when the event fires during InitializeComponent, before the buttons exist.
        If OpenTemplateButton Is Nothing Then Return
        Dim selected = TemplateSelector.SelectedItem IsNot Nothing
        OpenTemplateButton.IsEnabled = selected
        DeleteTemplateButton.IsEnabled = selected
    End Sub

    ''' <summary>
    ''' Parameters are read and validated before a name is asked for, so invalid input never reaches
    ''' storage, and an ArgumentException only re-runs UpdatePreview to show why. The name dialog
    ''' starts with the selected template's name. A name that matches an existing one, ignoring
    ''' case, needs confirmation with No as the default. Any other failure is reported as a write
    ''' error.
    ''' </summary>
    Private Sub SaveTemplate_Click(sender As Object, e As RoutedEventArgs)
        If _busy OrElse _preferences Is Nothing Then Return
        Try
            Dim parameters = ReadParameters()
            Dim action = TryCast(TemplateSelector.SelectedItem, BenchedSurfaceTemplate)
            Dim dialog As New BenchedSurfaceTemplateNameDialog(If(action?.Name, "")) With {.Owner = Me}
            If Not dialog.ShowDialog().GetValueOrDefault() Then Return
            Dim name = dialog.TemplateName

            If _preferences.GetTemplates().Any(Function(t)
                                                   Return String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)
                                               End Function) AndAlso
                   MessageBox.Show(Me, Text("Templates.ReplaceConfirm", name),
                                   Text("Templates.Header"), MessageBoxButton.YesNo,
                                   MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then _
                Return
            _preferences.SaveTemplate(name, parameters)
            RefreshTemplates(name)
            ShowSessionMessage(Text("Templates.Saved", name))
        Catch ex As ArgumentException
            UpdatePreview()
        Catch
            ShowSessionMessage(Text("Templates.WriteFailed"))
        End Try
    End Sub

    ''' <summary>
    ''' Loads the template into the controls only; the owner sees nothing until the next draw.
    ''' </summary>
    Private Sub OpenTemplate_Click(sender As Object, e As RoutedEventArgs)
        If _busy Then Return
        Dim selected = TryCast(TemplateSelector.SelectedItem, BenchedSurfaceTemplate)
        If selected IsNot Nothing Then LoadParameters(selected.Parameters)
    End Sub

    ''' <summary>
    ''' Deletion needs a selected template and a confirmed prompt; the list then reloads with
    ''' nothing selected.
    ''' </summary>
    Private Sub DeleteTemplate_Click(sender As Object, e As RoutedEventArgs)
        If _busy OrElse _preferences Is Nothing Then Return
        Dim selected = TryCast(TemplateSelector.SelectedItem, BenchedSurfaceTemplate)
        If selected Is Nothing OrElse
           MessageBox.Show(Me, Text("Templates.DeleteConfirm", selected.Name),
                           Text("Templates.Header"), MessageBoxButton.YesNo,
                           MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
        Try
            _preferences.DeleteTemplate(selected.Name)
            RefreshTemplates()
            ShowSessionMessage(Text("Templates.Deleted", selected.Name))
        Catch
            ShowSessionMessage(Text("Templates.WriteFailed"))
        End Try
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture after trimming and turning every comma into a point, so
    ''' "12,5" and "12.5" both give 12.5, while "1,234.5" becomes "1.234.5" and fails.
    ''' NumberStyles.Float allows a sign and an exponent but no group separators. NaN and infinity
    ''' text pass here, and ReadParameters rejects them with IsFinite.
    ''' </summary>
    Private Function ReadNumber(input As TextBox, label As String) As Double
        Dim value As Double
        If Not Double.TryParse(input.Text.Trim().Replace(",", "."),
                               NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               value) Then _
            Throw New ArgumentException(Text("Error.Number", label))
        Return value
    End Function

    ''' <summary>
    ''' Integer text is parsed with the current culture and must be at least minimum; for example, a
    ''' bench count of 0 fails against its minimum of 1.
    ''' </summary>
    Private Function ReadInteger(input As TextBox, label As String,
                                 minimum As Integer) As Integer
        Dim value As Integer
        If Not Integer.TryParse(input.Text, value) OrElse value < minimum Then _
            Throw New ArgumentException(Text("Error.Integer", label, minimum))
        Return value
    End Function

    ''' <summary>
    ''' With the road included, the value must parse as ReadNumber requires. With the road off,
    ''' unparsable, non-finite or non-positive text falls back quietly, so the hidden road fields
    ''' never block a preview.
    ''' </summary>
    Private Function ReadRoadNumber(input As TextBox, label As String,
                                    fallback As Double) As Double
        If IncludeAccessRoad.IsChecked Then Return ReadNumber(input, label)
        Dim value As Double
        Return If(Double.TryParse(input.Text.Trim().Replace(",", "."),
                  NumberStyles.Float,
                  CultureInfo.InvariantCulture,
                  value) AndAlso IsFinite(value) AndAlso value > 0,
                  value, fallback)
    End Function

    ''' <summary>
    ''' Builds parameters from the controls and validates them, throwing an ArgumentException with a
    ''' localized message at the first problem; UpdatePreview, Draw_Click and SaveTemplate_Click
    ''' depend on this. Initializers run in order, so a bad mean slope is reported before a bad
    ''' bench height.
    ''' </summary>
    Private Function ReadParameters() As BenchedSurfaceParameters
        Dim quality = ReadInteger(QualityInput, Text("Quality"), 0)
        ' Quality must lie between 0 and 100.
        If quality > 100 Then Throw New ArgumentException(Text("Error.Quality"))
        Dim parameters As New BenchedSurfaceParameters With {
            .Rosette = If(UseRosette.IsChecked, _rosette?.Clone(), Nothing),
            .MeanSlopeDegrees = ReadNumber(MeanSlope, Text("MeanSlope")),
            .BenchHeight = ReadNumber(BenchHeightInput, Text("BenchHeight")),
            .BenchWidth = ReadNumber(BenchWidthInput, Text("BenchWidth")),
            .BenchCount = ReadInteger(BenchCountInput, Text("BenchCount"), 1),
            .IntermediateLines = ReadInteger(IntermediateInput, Text("IntermediateLines"), 0),
            .Side = If(LeftSide.IsChecked, GenerationSide.Left, GenerationSide.Right),
            .VerticalDirection = If(UpDirection.IsChecked, VerticalDirection.Up, VerticalDirection.Down),
            .IncludeVertexConnections = CBool(Connections.IsChecked),
            .GenerateT3 = CBool(GenerateT3.IsChecked),
            .TriangleColorArgb = _triangleColorArgb,
            .StartVertexIndex = _initial.StartVertexIndex,
            .TraversalDirection = _initial.TraversalDirection,
            .Quality = quality,
            .SegmentIntersection =
                If(StraightIntersection.IsChecked, SegmentIntersectionMode.Straight,
                   If(BothIntersection.IsChecked, SegmentIntersectionMode.Both, SegmentIntersectionMode.Curved)),
            .IncludeAccessRoad = CBool(IncludeAccessRoad.IsChecked),
            .AccessRoadWidth = ReadRoadNumber(RoadWidthInput, Text("Road.Width"),
                                              _initial.AccessRoadWidth),
            .AccessRoadGradePercent = ReadRoadNumber(RoadGradeInput, Text("Road.Grade"),
                                                     _initial.AccessRoadGradePercent),
            .AccessRoadSide = If(RoadLeft.IsChecked, GenerationSide.Left, GenerationSide.Right),
            .ImproveBenches = CBool(ImproveBenches.IsChecked),
            .CleanCloseVertices = CBool(CleanCloseVertices.IsChecked),
            .CleanInitialPolyline = CBool(CleanInitialPolyline.IsChecked),
            .VertexCleanupDistance =
                If(CleanCloseVertices.IsChecked,
                   ReadNumber(CleanupDistanceInput, Text("Cleanup.Distance")),
                   _initial.VertexCleanupDistance),
            .VertexCleanupAngleDegrees =
                If(CleanCloseVertices.IsChecked,
                   ReadNumber(CleanupAngleInput, Text("Cleanup.Angle")),
                   _initial.VertexCleanupAngleDegrees)
        }
        ' Block slopes are read before ore, so BlockSlopeSourceIndex is set by the time
        ' ReadOreSettings compares the two groups.
        ReadBlockSlopeSettings(parameters)
        ReadOreSettings(parameters)

        If UseRosette.IsChecked AndAlso _rosette Is Nothing Then _
            Throw New ArgumentException(Text("Rosette.ChooseOrigin"))
        ' An active rosette's first sector replaces the typed mean slope and bench width before
        ' they are validated.
        If parameters.Rosette IsNot Nothing Then
            parameters.MeanSlopeDegrees = parameters.Rosette.Sectors(0).MeanSlopeDegrees
            parameters.BenchWidth = parameters.Rosette.Sectors(0).BenchWidth
        End If
        If Not IsFinite(parameters.VertexCleanupDistance) OrElse
           parameters.VertexCleanupDistance <= 0 Then _
            Throw New ArgumentException(Text("Error.Positive", Text("Cleanup.Distance")))
        ' The cleanup angle must lie in [0, 90).
        If Not IsFinite(parameters.VertexCleanupAngleDegrees) OrElse
           parameters.VertexCleanupAngleDegrees < 0 OrElse
           parameters.VertexCleanupAngleDegrees >= 90 Then _
            Throw New ArgumentException(Text("Error.CleanupAngle"))
        ' The mean slope must be strictly between 0 and 90 degrees, which keeps the tangent used
        ' below finite and positive.
        If Not IsFinite(parameters.MeanSlopeDegrees) OrElse
           parameters.MeanSlopeDegrees <= 0 OrElse parameters.MeanSlopeDegrees >= 90 Then _
            Throw New ArgumentException(Text("Error.MeanSlope"))
        If Not IsFinite(parameters.BenchHeight) OrElse parameters.BenchHeight <= 0 Then _
            Throw New ArgumentException(Text("Error.BenchHeight"))
        If Not IsFinite(parameters.BenchWidth) OrElse parameters.BenchWidth < 0 Then _
            Throw New ArgumentException(Text("Error.BenchWidth"))
        If parameters.IncludeAccessRoad Then
            If Not IsFinite(parameters.AccessRoadWidth) OrElse
               parameters.AccessRoadWidth <= 0 Then _
                Throw New ArgumentException(Text("Error.Positive", Text("Road.Width")))
            If Not IsFinite(parameters.AccessRoadGradePercent) OrElse
               parameters.AccessRoadGradePercent <= 0 Then _
                Throw New ArgumentException(Text("Error.Positive", Text("Road.Grade")))
        End If

        ' Horizontal run of one bench height at the mean slope: height 10 at 45 degrees gives 10 /
        ' tan 45 = 10. The bench width must leave a positive face run, so width 4 leaves 6 and
        ' passes, while width 10 leaves 0 and fails. The 1e-12 relative tolerance also rejects
        ' widths equal up to rounding. With block slopes on and no fallback, only finiteness is
        ' checked.
        Dim slopeAt90 = parameters.BenchHeight /
            Math.Tan(parameters.MeanSlopeDegrees * Math.PI / 180)
        If Not IsFinite(slopeAt90) OrElse
           ((Not parameters.UseBlockSlopes OrElse parameters.BlockSlopeUseFallback) AndAlso
            slopeAt90 - parameters.BenchWidth <= Math.Max(slopeAt90, parameters.BenchWidth) * 1.0E-12) Then _
            Throw New ArgumentException(Text("Error.FaceSpace"))

        ' Validate messages with these key prefixes are translated; any other ArgumentException
        ' passes through unchanged.
        Try
            parameters.Validate()
        Catch ex As ArgumentException When ex.Message.StartsWith("Rosette.") _
                                     OrElse ex.Message.StartsWith("BlockSlope.") _
                                     OrElse ex.Message.StartsWith("Ore.")
            Throw New ArgumentException(Text(ex.Message))
        End Try
        Return parameters
    End Function

    ''' <summary>
    ''' Every dialog string comes from the BenchedSurfaceDialog section, with the arguments passed
    ''' on to the localization service.
    ''' </summary>
    Public Shared Function Text(key As String, ParamArray arguments() As Object) As String
        Return LocalizationService.T("BenchedSurfaceDialog", key, arguments)
    End Function

    ''' <summary>
    ''' Turns an exception from drawing into a message, checking in order: ore reasons on geometry
    ''' exceptions, block-slope design errors with the failing block's position, messages with a
    ''' known key prefix, InvalidOperationException as an unavailable source, other
    ''' ArgumentExceptions as an invalid contour with the first line of their message, and a generic
    ''' text otherwise.
    ''' </summary>
    Public Shared Function ExplainError(ex As Exception) As String
        Dim oreError = TryCast(ex, BenchedSurfaceGeometryException)
        ' Only ore reasons are translated here; other geometry diagnostics fall through to the
        ' message checks.
        If oreError IsNot Nothing AndAlso oreError.Diagnostic.Reason.StartsWith("Ore.") Then _
            Return Text(oreError.Diagnostic.Reason)
        If TypeOf ex Is BlockSlopeDesignException Then
            Dim slopeException = DirectCast(ex, BlockSlopeDesignException)
            Return Text(slopeException.Message) & Environment.NewLine &
                   Text("BlockSlope.Position", slopeException.Position.X,
                        slopeException.Position.Y, slopeException.Position.Z)
        End If
        If ex.Message.StartsWith("BlockSlope.") Then Return Text(ex.Message)
        If ex.Message.StartsWith("Rosette.") Then Return Text(ex.Message)
        If ex.Message.StartsWith("Ore.") Then Return Text(ex.Message)
        ' Checked after the key prefixes, so an InvalidOperationException whose message has a
        ' known prefix still gets that key's text.
        If TypeOf ex Is InvalidOperationException Then Return Text("Error.SourceUnavailable")
        If TypeOf ex Is ArgumentException Then
            Dim detail = ex.Message.Split(New String() {Environment.NewLine},
                                          StringSplitOptions.None)(0)
            Return Text("Error.InvalidContour") & " " & detail
        End If
        Return Text("Error.Unexpected")
    End Function

    Private _projectName As String
    ''' <summary>
    ''' The title picks up the name through ApplyLocalization.
    ''' </summary>
    Public Sub SetProjectName(name As String)
        _projectName = name
        ApplyLocalization()
    End Sub

    ''' <summary>
    ''' Culture for displayed numbers, refreshed on each ApplyLocalization from the service's
    ''' current culture.
    ''' </summary>
    Private _numberCulture As CultureInfo
    ''' <summary>
    ''' False while the constructor or a load routine fills controls; each change handler checks it
    ''' before previewing, so programmatic updates never validate a half-filled form.
    ''' </summary>
    Private _ready As Boolean

    ''' <summary>
    ''' The culture change may arrive off the UI thread; in that case ApplyLocalization is queued on
    ''' this window's dispatcher.
    ''' </summary>
    Private Sub OnCultureChanged(sender As Object, e As EventArgs)
        If Dispatcher.CheckAccess() Then
            ApplyLocalization()
        Else
            Dispatcher.BeginInvoke(New Action(AddressOf ApplyLocalization))
        End If
    End Sub

    ''' <summary>
    ''' Reapplies all text: the title with or without the project name, every tagged control, the
    ''' rosette info and the color button's tooltip and automation name, then runs a preview so the
    ''' numbers use the new culture.
    ''' </summary>
    Public Sub ApplyLocalization()
        _numberCulture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)
        Title = If(String.IsNullOrEmpty(_projectName),
                Text("Title"),
                Text("Title.Project", _projectName))
        TranslateControls(Me)
        UpdateRosetteInfo()
        TriangleColorButton.ToolTip = Text("TriangleColor")
        AutomationProperties.SetName(TriangleColorButton, Text("TriangleColor"))
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' A string Tag on a FrameworkElement is a localization key, and TextBox keys become tooltips
    ''' so typed values stay untouched. GroupBox and TabItem are tested before ContentControl
    ''' because they derive from it and need their Header set, not their Content. Children are then
    ''' visited whether or not the node had a key.
    ''' </summary>
    Private Sub TranslateControls(node As DependencyObject)
        Dim element = TryCast(node, FrameworkElement)
        Dim key = TryCast(element?.Tag, String)
        If Not String.IsNullOrEmpty(key) Then
            If TypeOf node Is TextBlock Then
                DirectCast(node, TextBlock).Text = Text(key)
            ElseIf TypeOf node Is TextBox Then
                DirectCast(node, TextBox).ToolTip = Text(key)
            ElseIf TypeOf node Is GroupBox Then
                DirectCast(node, GroupBox).Header = Text(key)
            ElseIf TypeOf node Is TabItem Then
                DirectCast(node, TabItem).Header = Text(key)
            ElseIf TypeOf node Is ContentControl Then
                DirectCast(node, ContentControl).Content = Text(key)
            End If
        End If
        For Each child In LogicalTreeHelper.GetChildren(node)
            If TypeOf child Is DependencyObject Then TranslateControls(DirectCast(child, DependencyObject))
        Next
    End Sub

    ''' <summary>
    ''' BringIntoView is posted at Loaded priority so it runs after the newly visible panel has been
    ''' laid out; called at once, the panel would still have no size.
    ''' </summary>
    Private Sub RoadSelectionChanged(sender As Object, e As RoutedEventArgs)
        If AccessRoadPanel Is Nothing Then Return
        AccessRoadPanel.Visibility = If(IncludeAccessRoad.IsChecked,
                                        Visibility.Visible, Visibility.Collapsed)
        If _ready Then UpdatePreview()
        If _ready AndAlso IncludeAccessRoad.IsChecked Then
            Dispatcher.BeginInvoke(New Action(Sub() AccessRoadPanel.BringIntoView()),
                                   DispatcherPriority.Loaded)
        End If
    End Sub

    ''' <summary>
    ''' Any typed change revalidates through UpdatePreview once the window is ready.
    ''' </summary>
    Private Sub ParametersChanged(sender As Object, e As TextChangedEventArgs)
        If _ready Then UpdatePreview()
    End Sub

    Private Sub CleanupSelectionChanged(sender As Object, e As RoutedEventArgs)
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Returns early during InitializeComponent, and disables the quality box for straight
    ''' intersections.
    ''' </summary>
    Private Sub IntersectionSelectionChanged(sender As Object, e As RoutedEventArgs)
        If QualityInput Is Nothing OrElse StraightIntersection Is Nothing Then Return
        QualityInput.IsEnabled = Not StraightIntersection.IsChecked.GetValueOrDefault()
        If _ready Then UpdatePreview()
    End Sub

    ''' <summary>
    ''' Each edit revalidates everything through ReadParameters. On success the offsets, the curve
    ''' quality note and the diagram are refreshed, and Draw is enabled unless busy; with block
    ''' slopes a variable-value text replaces the three offsets. On an ArgumentException the outputs
    ''' become dashes, the diagram is cleared, Draw is disabled and only the first line of the
    ''' message is shown. Other exception types are not caught here.
    ''' </summary>
    Private Sub UpdatePreview()
        Try
            Dim parameters = ReadParameters()
            TotalOffset.Text = If(parameters.UseBlockSlopes,
                                  Text("BlockSlope.Variable"),
                                  FormatValue(parameters.TotalHorizontalOffset))
            FaceOffset.Text = If(parameters.UseBlockSlopes,
                                 Text("BlockSlope.Variable"),
                                 FormatValue(parameters.FaceHorizontalOffset))
            FaceAngle.Text = If(parameters.UseBlockSlopes,
                                Text("BlockSlope.Variable"),
                                FormatValue(parameters.FaceSlopeDegrees))
            CurveQualityInfo.Text = Text("CurveQualityInfo",
                FormatValue(PolylineOffsetEngine.MaximumCurveAngleDegrees(parameters.Quality)))
            DrawDiagram(parameters)
            ' While input is valid, a failed preferences store keeps its notice visible.
            ValidationMessage.Text = If(_preferences Is Nothing, Text("Templates.ReadFailed"), "")
            DrawButton.IsEnabled = Not _busy
        Catch ex As ArgumentException
            TotalOffset.Text = "—"
            FaceOffset.Text = "—"
            FaceAngle.Text = "—"
            Diagram.Children.Clear()
            CurveQualityInfo.Text = ""
            ValidationMessage.Text = ex.Message.Split(New String() {Environment.NewLine}, System.StringSplitOptions.None)(0)
            DrawButton.IsEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows up to two decimals in the display culture: 7.126 appears as 7.13 under an English
    ''' culture, and 3 appears as 3.
    ''' </summary>
    Private Function FormatValue(value As Double) As String
        Return value.ToString("0.##", _numberCulture)
    End Function

    ''' <summary>
    ''' Validated parameters are stored in Parameters before the window compacts and DrawRequested
    ''' fires. A validation failure keeps the full layout and re-runs UpdatePreview to show the
    ''' reason.
    ''' </summary>
    Private Sub Draw_Click(sender As Object, e As RoutedEventArgs)
        If _busy Then Return
        Try
            _Parameters = ReadParameters()
            ShowCompact()
            RaiseEvent DrawRequested(Parameters)
        Catch ex As ArgumentException
            UpdatePreview()
        End Try
    End Sub

    Private Sub Undo_Click(sender As Object, e As RoutedEventArgs)
        ' Undo is requested only when the owner last reported it possible and no session is busy.
        If _busy OrElse Not _canUndo Then Return
        RaiseEvent UndoRequested()
    End Sub

    Private Sub Finish_Click(sender As Object, e As RoutedEventArgs)
        ' Closing also unsubscribes the culture handler registered in the constructor.
        Close()
    End Sub
    ''' <summary>
    ''' With block slopes, the diagram is cleared and hidden and a summary naming the group and
    ''' field is shown instead; otherwise BenchedSurfaceDiagram draws the profile in the display
    ''' culture with the preview brushes.
    ''' </summary>
    Private Sub DrawDiagram(p As BenchedSurfaceParameters)
        DiagramDescription.Visibility = If(p.UseBlockSlopes,
                                           Visibility.Collapsed,
                                           Visibility.Visible)
        DiagramHeading.Text = Text(If(p.UseBlockSlopes,
                                      "BlockSlope.Header", "DiagramTitle"))
        Diagram.Visibility = If(p.UseBlockSlopes,
                                Visibility.Collapsed,
                                Visibility.Visible)
        BlockSlopeSummary.Visibility = If(p.UseBlockSlopes,
                                          Visibility.Visible,
                                          Visibility.Collapsed)
        If p.UseBlockSlopes Then
            Diagram.Children.Clear()
            BlockSlopeSummary.Text = Text("BlockSlope.Preview",
                                          p.BlockSlopeSourceName,
                                          p.BlockSlopeFieldName)
            Return
        End If

        BenchedSurfaceDiagram.Draw(
            Diagram, p, _numberCulture, PreviewBrush("Text"),
            PreviewBrush("Muted"), PreviewBrush("Positive"))
    End Sub
End Class
