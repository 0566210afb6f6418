' Turns the dialog's input controls into a LithologyModelParameters object and refreshes the
' memory hint and preview after each parameter change. It also handles leaving or deactivating the
' project while a background calculation may be running, and rearranges the settings into a tabbed
' workspace. Settings are first added as flat children of _settings. BeginWorkspaceSection marks
' where each named section starts, and CaptureWorkspaceSection records the elements added since
' then. BuildModernWorkspace must therefore run after every section is added; it moves those
' elements into cards, the cards into tab pages, and sets the tabs beside the scene with the
' status area below.
Imports System.Globalization
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalvaRo
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' With validate False the final consistency checks are skipped, so ParametersChanged can
    ''' estimate sizes for half-filled forms; parse and range errors still throw ArgumentException
    ''' with a message key.
    ''' </summary>
    Private Function ReadOptions(Optional validate As Boolean = True) As LithologyModelParameters
        Dim options As New LithologyModelParameters With {
            .Anisotropic = CBool(_anisotropy.IsChecked),
            .AverageDensity = _storedDensity
        }
        If _implicitMode Then
            ' Math.Max(0, ...) maps an unselected combo box (SelectedIndex -1) to the first enum
            ' value.
            options.ImplicitSampling = CType(Math.Max(0, _samplingMode.SelectedIndex), ImplicitSamplingMode)
            options.ImplicitDetail = CType(Math.Max(0, _samplingDetail.SelectedIndex), ImplicitDetailLevel)
            options.UseLocalEllipsoids = _ellipsoidMode.SelectedIndex = 1
            options.ImplicitSourceField = FieldName()
        End If
        options.Method = If(Not _implicitMode AndAlso _method.SelectedIndex = 1, LithologyModelMethod.WeightedVote, LithologyModelMethod.NearestSample)
        For Each item In _inputs
            ' With adaptive sampling the inputs whose keys start with "Size" are not read, because
            ' their values are replaced by the computed spacing below.
            If options.ImplicitSampling <> ImplicitSamplingMode.Adaptive OrElse Not item.Key.StartsWith("Size", StringComparison.Ordinal) Then
                Dim value As Double
                Dim parsed = Double.TryParse(item.Value.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value)
                ' Only density gets a second try with commas turned into dots under the invariant
                ' culture, so "2,65" becomes 2.65 even where the current culture rejects it.
                If Not parsed AndAlso item.Key = "AverageDensity" Then
                    parsed = Double.TryParse(item.Value.Text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value)
                End If
                If Not parsed OrElse Not IsFinite(value) Then
                    Throw New ArgumentException(If(item.Key = "AverageDensity", "InvalidDensity", "InvalidParameters"))
                End If
                ' Each input key must name a property of LithologyModelParameters. Integer
                ' properties take whole numbers from 1 to 256: "12" gives 12, while "12.5" or "0"
                ' throws.
                Dim prop = GetType(LithologyModelParameters).GetProperty(item.Key)
                If prop.PropertyType Is GetType(Integer) Then
                    If value <> Math.Truncate(value) OrElse value < 1 OrElse value > 256 Then
                        Throw New ArgumentException("InvalidParameters")
                    End If
                    prop.SetValue(options, CInt(value))
                Else
                    prop.SetValue(options, value)
                End If
            End If
        Next
        ' The spacing is computed from the options filled by the loop above, so this step must
        ' come after it; all three cell sizes get the same value.
        If options.ImplicitSampling = ImplicitSamplingMode.Adaptive Then
            Dim spacing = ImplicitLithology.AdaptiveControlSpacing(options)
            options.SizeX = spacing
            options.SizeY = spacing
            options.SizeZ = spacing
        End If
        ' Included categories are the Tag strings of the checked boxes in _categories.
        options.IncludedCategories = _categories.Children.OfType(Of CheckBox)().Where(Function(c) CBool(c.IsChecked)).Select(Function(c) CStr(c.Tag)).ToArray()
        If _advancedMode Then options.AdvancedControlSpacing = ReadAdvancedSpacing()
        If _advancedMode Then options.AdvancedContactTolerance = ReadAdvancedContactTolerance()
        Dim choice = TryCast(_upperLimit.SelectedItem, UpperLimitChoice)
        ' The name is empty when nothing is chosen or the choice has no Reference value.
        options.UpperSurfaceName = If(choice IsNot Nothing AndAlso choice.Reference.HasValue, choice.Name, "")
        ' Implicit mode always uses upper-limit mode 0, whatever _upperLimitMode shows.
        options.UpperLimitMode = CType(If(_implicitMode, 0, _upperLimitMode.SelectedIndex), LithologyUpperLimitMode)
        If validate Then
            If _implicitMode AndAlso options.UseLocalEllipsoids AndAlso _invalidLinkRange Then
                Throw New ArgumentException("ImplicitInvalidLinkRange")
            End If
            ' The grid dimensions are computed and thrown away, so any exception Grid raises for
            ' the current extent and sizes comes up here, before the category checks.
            options.Grid()
            If options.IncludedCategories.Length = 0 Then Throw New ArgumentException("NoCategories")
            If _implicitMode AndAlso options.IncludedCategories.Length <> 1 Then Throw New ArgumentException("ImplicitOneCategory")
        End If
        Return options
    End Function

    Private Sub ParametersChanged()
        ' Ignored while controls are being filled in code or while a background run is in
        ' progress.
        If _updating OrElse _cancellation IsNot Nothing Then Return
        ' Cached results are dropped so a stale preview is not reused after any change.
        _result = Nothing
        _implicitResult = Nothing
        UpdateImplicitSamplingInputs()
        Try
            Dim options = ReadOptions(False)
            Dim dimensions = options.Grid()
            ' The first factor is widened to Long before multiplying, so 2000 × 2000 × 1000 =
            ' 4,000,000,000 cells does not overflow Integer.
            Dim cells = CLng(dimensions.Item1) * dimensions.Item2 * dimensions.Item3
            Dim budget = LithologyModelMemory.BudgetBytes()
            If _implicitMode AndAlso options.ImplicitSampling = ImplicitSamplingMode.Adaptive Then
                ' 1073741824 is 2^30, so the byte budget is shown in GiB.
                Localize(_memory, TextBlock.TextProperty, "LithologyModel", "ImplicitAdaptiveMemory", budget / 1073741824.0)
            Else
                Localize(_memory, TextBlock.TextProperty, "LithologyModel", If(_implicitMode, "ImplicitMemoryHint", "MemoryHint"), cells, LithologyModelMemory.BlockCapacity(budget), budget / 1073741824.0)
            End If
        Catch ex As ArgumentException
            ' Invalid input only blanks the memory hint; the status and scene below are still
            ' refreshed.
            _memory.Text = ""
        End Try
        Localize(_status, TextBlock.TextProperty, "LithologyModel", "PreviewPending")
        DrawScene()
    End Sub

    Public Sub LeaveProject()
        ' While a run is active, leaving is passed to _backgroundCalculation instead of
        ' deactivating at once.
        If _cancellation IsNot Nothing Then _backgroundCalculation.LeaveProject() Else DeactivateProject()
    End Sub

    Public Sub DeactivateProject()
        _active = False
        ' During a run the window is hidden rather than closed, with _closingRequested set for
        ' later handling; otherwise it closes at once.
        If _cancellation IsNot Nothing Then
            _closingRequested = True
            _backgroundCalculation.Cancel()
            If IsVisible Then Hide()
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' The previous section is captured first. The start index is the current child count, so the
    ''' new section covers only elements added after this call.
    ''' </summary>
    Private Sub BeginWorkspaceSection(key As String)
        CaptureWorkspaceSection()
        _workspaceSectionKey = key
        _workspaceSectionStart = _settings.Children.Count
    End Sub

    Private Sub CaptureWorkspaceSection()
        If _workspaceSectionKey Is Nothing Then Return
        If Not _workspaceSections.ContainsKey(_workspaceSectionKey) Then
            _workspaceSections.Add(_workspaceSectionKey, New List(Of UIElement))
        End If
        ' AddRange appends, so beginning the same key twice gathers both groups of elements. They
        ' stay children of _settings until BuildModernWorkspace clears it.
        _workspaceSections(_workspaceSectionKey).AddRange(_settings.Children.Cast(Of UIElement).Skip(_workspaceSectionStart))
    End Sub

    Private Function SectionCard(key As String) As Border
        Dim elements As List(Of UIElement) = Nothing
        ' Unknown or empty sections return Nothing, and AddWorkspacePage skips them, so a page can
        ' list sections that never produce a card.
        If Not _workspaceSections.TryGetValue(key, elements) OrElse elements.Count = 0 Then Return Nothing
        Dim body As New StackPanel
        Dim heading = TryCast(elements(0), TextBlock)
        ' A leading TextBlock that repeats the localized section title is hidden, because the card
        ' already shows that title.
        If heading IsNot Nothing AndAlso heading.Text = LocalizationService.T(WorkspaceSection, key) Then heading.Visibility = Visibility.Collapsed
        For Each element In elements
            body.Children.Add(element)
        Next
        Dim card = WorkspaceCard(key, body, WorkspaceSection)
        card.Margin = New Thickness(0, 0, 0, 12)
        Return card
    End Function

    Private Sub AddWorkspacePage(key As String, ParamArray sections As String())
        Dim tab As New StackPanel
        For Each section In sections
            Dim card = SectionCard(section)
            If card Is Nothing Then Continue For
            tab.Children.Add(card)
        Next
        Dim scroll = WorkspaceScroll(tab)
        scroll.Margin = New Thickness(0, 12, 0, 0)
        Dim page As New TabItem With {
            .Content = scroll,
            .Padding = New Thickness(10, 9, 10, 9)
        }
        Localize(page, HeaderedContentControl.HeaderProperty, WorkspaceSection, key)
        _workspaceTabs.Items.Add(page)
        ' Dictionary.Add throws on a duplicate key, so each page key can be added only once.
        _workspacePages.Add(key, page)
    End Sub

    Private Sub BuildModernWorkspace(scene As FrameworkElement, actions As WrapPanel)
        ' The last open section is captured before _settings is cleared. Clearing frees the
        ' elements so they can be placed into cards, since a WPF element can have only one parent.
        CaptureWorkspaceSection()
        _workspaceSectionKey = Nothing
        _settings.Children.Clear()
        UseRecMinDialogStyle()
        FontSize = 13
        Dim screen = SystemParameters.WorkArea
        Dim preferredWidth As Double = 1340
        If _advancedMode OrElse Not _implicitMode Then preferredWidth = 1220
        ' Sizes are capped at the work area minus 36 px: on a 1024-px-wide screen Width becomes
        ' 988 instead of 1220.
        Width = Math.Min(preferredWidth, screen.Width - 36)
        Height = Math.Min(If(_advancedMode, 960, If(_implicitMode, 900, 820)), screen.Height - 36)
        MinWidth = Math.Min(If(_advancedMode, 1160, If(_implicitMode, 1000, 980)), screen.Width - 36)
        MinHeight = Math.Min(If(_advancedMode, 850, If(_implicitMode, 700, 620)), screen.Height - 36)
        MaxHeight = screen.Height - 36
        ResizeMode = ResizeMode.CanResize
        MaxWidth = screen.Width - 36
        _workspaceTabs.SetResourceReference(Control.BackgroundProperty, "DialogCanvasBrush")

        AddWorkspacePage("SourceTab", "Source")
        AddWorkspacePage("CalculationTab", "Classification", "Extent", "Sampling", "Regularization", "Advanced")
        AddWorkspacePage("EllipsoidsTab", "Anisotropy", "LocalEllipsoids")
        If _implicitMode Then
            AddWorkspacePage("ControlsTab", "Controls")
            AddWorkspacePage("LinksTab", "Links")
            _controlList.MaxHeight = 200
            _linkList.MaxHeight = 200
            ' The control-action handler is wired only in implicit mode, together with the pages
            ' that hold it.
            AddHandler _controlAction.SelectionChanged, Sub() ImplicitControlActionChanged()
        End If
        AddWorkspacePage("OutputTab", "Output", "Limits")
        ' After the pages are built, _settings holds only the tab control.
        _settings.Children.Add(_workspaceTabs)

        Dim study As New Grid()
        ' Settings and scene split the width 45/55, each with a minimum width.
        study.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.45, GridUnitType.Star), .MinWidth = 370})
        study.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.55, GridUnitType.Star), .MinWidth = 420})
        _settings.Margin = New Thickness(0, 0, 16, 0)
        study.Children.Add(_settings)
        Dim sceneCard = DialogCard(scene, 12)
        Grid.SetColumn(sceneCard, 1)
        study.Children.Add(sceneCard)

        Dim bottom As New StackPanel With {.Margin = New Thickness(0, 14, 0, 0)}
        _memory.FontSize = 12
        _memory.Margin = New Thickness(0, 0, 0, 4)
        Dim memoryScroll = WorkspaceScroll(_memory)
        memoryScroll.MaxHeight = 34
        bottom.Children.Add(memoryScroll)
        _status.Margin = New Thickness(0, 0, 0, 8)
        Dim statusScroll = WorkspaceScroll(_status)
        statusScroll.MaxHeight = 60
        bottom.Children.Add(statusScroll)
        _progress.Height = 6
        _progress.Margin = New Thickness(0, 0, 0, 10)
        bottom.Children.Add(_progress)
        actions.HorizontalAlignment = HorizontalAlignment.Right
        For Each button In actions.Children.OfType(Of Button)()
            button.Padding = New Thickness(14, 8, 14, 8)
            button.Margin = New Thickness(6, 0, 0, 4)
            button.MinHeight = 36
        Next
        SetPrimaryAction(_generate)
        bottom.Children.Add(actions)

        ' The intro key prefers advanced, then implicit, then block mode.
        Content = WorkspaceShell(If(_advancedMode, "AdvancedIntro", If(_implicitMode, "ImplicitIntro", "BlockIntro")), study, bottom, WorkspaceSection)
    End Sub

End Class
