' Builds the lithology block-model dialog in one of three modes (classic, implicit, or advanced
' implicit) and wires every control to the rest of the partial class. The mode flags are set first
' because they decide the preferences file, the window title, the captions and which settings
' sections exist. The constructor then reads stored defaults once and uses them to seed the
' inputs. Each BeginWorkspaceSection call comes before the controls added to _settings for that
' section, and BuildModernWorkspace arranges the result with the scene panel and action buttons.
' Handlers are attached mostly after initial values are set, and _updating stays True until the
' first refresh and AutoBounds have run.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports RMFreeCore.Common

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Advanced-mode inputs are field initializers, so they are created for every dialog instance
    ''' whether or not the Advanced section is built.
    ''' </summary>
    Private _advancedSpacing As New TextBox() With {.Text = "0", .Foreground = Brushes.Black, .Background = Brushes.White,
                                                     .Margin = New Thickness(0, 3, 0, 6)}
    Private _advancedContactTolerance As New TextBox() With {.Text = "0", .Foreground = Brushes.Black, .Background = Brushes.White,
                                                              .Margin = New Thickness(0, 3, 0, 6)}
    Private _advancedRequireContinuity As New CheckBox() With {.IsChecked = True, .Margin = New Thickness(0, 5, 0, 5)}
    ''' <summary>
    ''' Keys are compared ignoring case, so category names that differ only in letter case share one
    ''' entry; the same holds for the other category-keyed dictionaries.
    ''' </summary>
    Private _categorySourceColors As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private _manualControls As New List(Of ImplicitControl)()
    Private _controlsByCategory As New Dictionary(Of String, List(Of ImplicitControl))(StringComparer.OrdinalIgnoreCase)
    Private _manualCategoryKey As String = ""
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, like _upperFaces, _samples and _traces.
    ''' </summary>
    Private _observations As ImplicitControl() = Array.Empty(Of ImplicitControl)()
    ''' <summary>
    ''' Three boxes, indexed 0 to 2.
    ''' </summary>
    Private _controlCoordinates As TextBox() = {New TextBox(), New TextBox(), New TextBox()}
    Private _controlList As New ListBox() With {.MaxHeight = 100, .Margin = New Thickness(0, 5, 0, 5),
                                                 .Foreground = Brushes.Black, .Background = Brushes.White}
    Private _controlAction As New ComboBox() With {.Foreground = Brushes.Black, .Background = Brushes.White,
                                                    .Margin = New Thickness(4), .MinWidth = 150}
    Private _regularization As New TextBox() With {.Text = "0.00001", .Foreground = Brushes.Black, .Background = Brushes.White,
                                                    .Margin = New Thickness(0, 3, 0, 6)}
    Private _regularizationCaption As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 5, 0, 2)}
    Private _showContacts As New CheckBox() With {.IsChecked = True, .Margin = New Thickness(5),
                                                   .VerticalAlignment = VerticalAlignment.Center}
    ''' <summary>
    ''' A HashSet, so links that compare equal under RememberedImplicitLink's equality are stored
    ''' once.
    ''' </summary>
    Private _consumedLinkMemory As New HashSet(Of RememberedImplicitLink)()
    Private _linkToNode As New MenuItem()
    Private _intervalLinks As New List(Of ImplicitIntervalLink)()
    Private _linksByCategory As New Dictionary(Of String, List(Of ImplicitIntervalLink))(StringComparer.OrdinalIgnoreCase)
    Private _linkList As New ListBox() With {.MaxHeight = 115, .Margin = New Thickness(0, 5, 0, 5)}
    Private _linkThickness As New TextBox() With {.Text = "0", .Margin = New Thickness(2), .Padding = New Thickness(3)}
    Private _linkRange As New TextBox() With {.Margin = New Thickness(2), .Padding = New Thickness(3)}
    Private _linkHint As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 4)}
    Private _linkCategory As String = ""
    Private _ellipsoidMode As New ComboBox() With {.Margin = New Thickness(0, 3, 0, 5)}
    Private _localEllipsoidChecks As New StackPanel()
    Private _localEllipsoidPanel As New StackPanel()
    Private _noLocalEllipsoids As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
    Private _localEllipsoidSignature As String = ""
    Private _viewport As New Viewport3D()
    Private _overlay As New Canvas() With {.IsHitTestVisible = False}
    ''' <summary>
    ''' Geometry nearer than 0.001 or farther than 1000 along the view direction is clipped; the
    ''' starting _distance of 3.3 lies well inside that range.
    ''' </summary>
    Private _camera As New OrthographicCamera() With {.NearPlaneDistance = 0.001, .FarPlaneDistance = 1000}
    Private _cut As New ComboBox() With {.Foreground = Brushes.Black, .Background = Brushes.White,
                                          .MinWidth = 125, .Margin = New Thickness(3)}
    ''' <summary>
    ''' Position is a fraction from 0 to 1 starting at the middle; one small step is 1/1000 of the
    ''' range and one large step is 1/100.
    ''' </summary>
    Private _position As New Slider() With {.Minimum = 0, .Maximum = 1, .Value = 0.5, .SmallChange = 0.001, .LargeChange = 0.01,
                                             .MinWidth = 170, .Margin = New Thickness(6),
                                             .VerticalAlignment = VerticalAlignment.Center}
    Private _ellipsoid As New CheckBox() With {.IsChecked = True, .Margin = New Thickness(6),
                                                .VerticalAlignment = VerticalAlignment.Center}
    ''' <summary>
    ''' Both radio buttons share the group name "EllipsoidEdit", so checking one unchecks the other;
    ''' size editing is the default.
    ''' </summary>
    Private _rotateMode As New RadioButton() With {.GroupName = "EllipsoidEdit", .Margin = New Thickness(6),
                                                    .VerticalAlignment = VerticalAlignment.Center}
    Private _sizeMode As New RadioButton() With {.GroupName = "EllipsoidEdit", .IsChecked = True, .Margin = New Thickness(6),
                                                  .VerticalAlignment = VerticalAlignment.Center}
    Private _viewStatus As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(6)}
    ''' <summary>
    ''' Initial view state; the constructor does not change these values before DrawScene runs.
    ''' </summary>
    Private _scale As Double = 1
    Private _yaw As Double = -0.8
    Private _pitch As Double = 0.5
    Private _distance As Double = 3.3
    Private _cameraTarget As New Point3D()
    Private _headlight As New DirectionalLight(Colors.White, New Vector3D(-1, 1, -2))
    ''' <summary>
    ''' -1 lies outside the handle indices 0 to 2, so it cannot be mistaken for a real axis;
    ''' _rotationAxis and _hoverRing start at the same value.
    ''' </summary>
    Private _dragAxis As Integer = -1
    ''' <summary>
    ''' A VB array declared with upper bound 2 has three elements (indices 0, 1 and 2), each Nothing
    ''' until a point is assigned.
    ''' </summary>
    Private _handlePoints(2) As Point?
    Private _ringPaths As New List(Of List(Of RingPoint))()
    Private _rotationAxis As Integer = -1
    Private _hoverRing As Integer = -1
    Private _samplingMode As New ComboBox() With {.Foreground = Brushes.Black, .Background = Brushes.White,
                                                   .Margin = New Thickness(0, 3, 0, 6)}
    Private _samplingDetail As New ComboBox() With {.Foreground = Brushes.Black, .Background = Brushes.White,
                                                     .Margin = New Thickness(0, 3, 0, 6)}
    ''' <summary>
    ''' Uses the default case-sensitive string comparer, unlike the category dictionaries above.
    ''' </summary>
    Private _inputs As New Dictionary(Of String, TextBox)()
    ''' <summary>
    ''' Replaced by the stored AverageDensity in the constructor, even in implicit mode where the
    ''' density input is never shown.
    ''' </summary>
    Private _storedDensity As Double = 1
    Private _holes As New StackPanel()
    Private _categories As New StackPanel()
    Private _field As New ComboBox() With {.Margin = New Thickness(0, 4, 0, 8), .Foreground = Brushes.Black,
                                            .Background = Brushes.White}
    Private _upperLimit As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 8),
                                                 .Foreground = Brushes.Black, .Background = Brushes.White}
    Private _upperLimitMode As New ComboBox() With {.Margin = New Thickness(0, 4, 0, 8)}
    Private _upperFaces As GalvaRo.Lines.ProjectionFace() = Array.Empty(Of GalvaRo.Lines.ProjectionFace)()
    Private _anisotropy As New CheckBox() With {.Margin = New Thickness(0, 8, 0, 6)}
    Private _method As New ComboBox() With {.Margin = New Thickness(0, 4, 0, 8), .Foreground = Brushes.Black,
                                             .Background = Brushes.White}
    Private _votePanel As New StackPanel()
    Private _anisotropyPanel As New StackPanel()
    Private _settings As New Grid()
    Private _name As New TextBox() With {.Foreground = Brushes.Black, .Background = Brushes.White}
    Private _preview As New Button() With {.Margin = New Thickness(3), .Padding = New Thickness(8)}
    Private _generate As New Button() With {.Margin = New Thickness(3), .Padding = New Thickness(8)}
    Private _close As New Button() With {.Margin = New Thickness(3), .Padding = New Thickness(8)}
    Private _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 6)}
    Private _progress As New ProgressBar() With {.Height = 10}
    Private _memory As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 7, 0, 4)}
    Private _samples As LithologySegment() = Array.Empty(Of LithologySegment)()
    Private _traces As GarmeRen.LineSegment() = Array.Empty(Of GarmeRen.LineSegment)()
    Private _active As Boolean = True
    ''' <summary>
    ''' Stays True while the constructor fills controls and runs the first RefreshCategories and
    ''' AutoBounds; it is cleared only after those calls.
    ''' </summary>
    Private _updating As Boolean = True
    ''' <summary>
    ''' ReadOnly fixes these references, though the tab control and both dictionaries can still
    ''' change their contents.
    ''' </summary>
    Private ReadOnly _workspaceTabs As New TabControl()
    Private ReadOnly _workspacePages As New Dictionary(Of String, TabItem)()
    Private ReadOnly _workspaceSections As New Dictionary(Of String, List(Of UIElement))()

    ''' <summary>
    ''' advancedModel implies implicitModel; the window title, default name and preferences file are
    ''' chosen with advanced taking priority over implicit.
    ''' </summary>
    Public Sub New(project As MelviLor.ProyectoGeom, selectedGroups As IEnumerable(Of Integer),
                   refresh As Action(Of Integer), Optional preferences As LithologyModelPreferences = Nothing,
                   Optional implicitModel As Boolean = False, Optional advancedModel As Boolean = False)
        _project = project
        _refresh = refresh
        ' Example: implicitModel False with advancedModel True gives _implicitMode True and
        ' _advancedMode True.
        _implicitMode = implicitModel OrElse advancedModel
        _advancedMode = advancedModel
        ' The parameter is overwritten so that its later uses agree with _implicitMode.
        implicitModel = _implicitMode
        ' A caller-supplied object wins. Otherwise classic mode gets preferences built with
        ' Nothing, and the implicit modes each get their own JSON file under
        ' RecMinPaths.AppDrawPath, so implicit and advanced settings are stored apart.
        _preferences = If(preferences,
            If(Not implicitModel,
               New LithologyModelPreferences(Nothing),
               New LithologyModelPreferences(IO.Path.Combine(RecMinPaths.AppDrawPath,
                                                             If(_advancedMode,
                                                                "AdvancedImplicitLithologyPreferences.json",
                                                                "ImplicitLithologyPreferences.json")))))
        If implicitModel Then
            ' Separate registries for advanced and plain implicit dialogs, each keyed by project.
            ' Removing before adding lets a newer dialog replace the entry for the same project.
            ' The WeakReference means the registry does not keep the window alive.
            Dim dialogs = If(_advancedMode, AdvancedLinkDialogs, LinkDialogs)
            dialogs.Remove(project)
            dialogs.Add(project, New WeakReference(Of LithologyModelDialog)(Me))
        End If
        Localize(Me, TitleProperty, "LithologyModel", If(_advancedMode, "ImplicitAdvancedTitle", If(_implicitMode, "ImplicitTitle", "Title")))
        Width = 1170
        Height = 820
        MinWidth = 940
        MinHeight = 640
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' Brushes are placed in the window's own resources and bound by reference, so every
        ' element that references these keys follows any later replacement of the resource.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        BeginWorkspaceSection("Output")
        Label(_settings, "Name")
        _settings.Children.Add(_name)
        _name.Text = T(If(_advancedMode, "ImplicitAdvancedDefaultName", If(_implicitMode, "ImplicitDefaultName", "DefaultName")))
        ' Defaults are read once here and seed every input built below.
        Dim defaults = _preferences.Read()
        _storedDensity = defaults.AverageDensity
        BeginWorkspaceSection("Classification")
        ' The density input exists only in classic mode; _storedDensity above keeps the stored
        ' value in every mode.
        If Not _implicitMode Then
            Label(_settings, "AverageDensity")
            _settings.Children.Add(NumberInput("AverageDensity", defaults.AverageDensity))
        End If
        AddClassificationControls(defaults)
        BeginWorkspaceSection("Source")

        Label(_settings, If(_advancedMode, "ImplicitAdvancedHint", If(_implicitMode, "ImplicitHint", "Hint")))
        Label(_settings, "Boreholes")
        Dim choicesPanel As New WrapPanel()
        ' Builds the All and None buttons in one loop; the flag is copied into a local so each
        ' click handler keeps its own value.
        For Each selected In {True, False}
            Dim rowSelected = selected
            Dim button = Localized(New Button() With {.Content = T(If(rowSelected, "All", "None")),
                                                      .Margin = New Thickness(2),
                                                      .Padding = New Thickness(6, 2, 6, 2)}, ContentControl.ContentProperty, "LithologyModel", If(rowSelected, "All", "None"))
            AddHandler button.Click, Sub() SetHoleCheckBoxes(rowSelected)
            choicesPanel.Children.Add(button)
        Next
        _settings.Children.Add(choicesPanel)
        _settings.Children.Add(
            New ScrollViewer() With {.Content = _holes, .MaxHeight = 230, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        ' The callback rebuilds the category list before ParametersChanged runs whenever the
        ' borehole choices change.
        _holeChoices = New SondeoModelChoices(project, _holes, selectedGroups, Function(sondeo) sondeo.Id,
                                              Sub()
                                                  RefreshCategories()
                                                  ParametersChanged()
                                              End Sub)
        ' Fills _holes; if it stays empty, the end of the constructor disables Preview and
        ' Generate.
        _holeChoices.Refresh()
        Label(_settings, "Field")
        _settings.Children.Add(_field)
        ' The two built-in fields carry tags starting with "@". The loop below adds non-numeric
        ' assay fields from groups that are not deleted, visible and active, with blank names
        ' skipped, duplicates removed ignoring case, and the rest sorted.
        _field.Items.Add(Localized(New ComboBoxItem() With {.Content = T("Lithologies"), .Tag = "@lithology"}, ContentControl.ContentProperty, "LithologyModel", "Lithologies"))
        _field.Items.Add(Localized(New ComboBoxItem() With {.Content = T("Zones"), .Tag = "@zones"}, ContentControl.ContentProperty, "LithologyModel", "Zones"))
        For Each field In project.Sondeos.Groups.
                              Where(Function(g) Not g.Deleted AndAlso g.Visible AndAlso g.Active).
                              SelectMany(Function(g) g.AssayFields).
                              Where(Function(f) Not f.IsNumeric).
                              Select(Function(f) f.Name).
                              Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
                              Distinct(StringComparer.OrdinalIgnoreCase).
                              OrderBy(Function(s) s)
            _field.Items.Add(New ComboBoxItem() With {.Content = field, .Tag = field})
        Next
        ' The index is restored before the handler is attached, so restoring the saved field does
        ' not call SelectImplicitFieldValues.
        _field.SelectedIndex = RestoreImplicitField(defaults)
        AddHandler _field.SelectionChanged, Sub() SelectImplicitFieldValues()
        Label(_settings, "Categories")
        _settings.Children.Add(
            New ScrollViewer() With {.Content = _categories, .MaxHeight = 175, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Label(_settings, If(_implicitMode, "ImplicitCategoryHint", "CategoryHint"))

        If _implicitMode Then
            BeginWorkspaceSection("Sampling")
            CreateImplicitSamplingSettings(defaults)
            ' In advanced mode the Advanced section is placed between Sampling and
            ' LocalEllipsoids.
            If _advancedMode Then
                BeginWorkspaceSection("Advanced")
                CreateAdvancedSettings(defaults)
            End If
            BeginWorkspaceSection("LocalEllipsoids")
            CreateLocalEllipsoidSettings(defaults)
            CreateImplicitSettings()
        End If

        BeginWorkspaceSection("Limits")
        Label(_settings, "UpperLimit")
        _settings.Children.Add(_upperLimit)
        Label(_settings, If(_implicitMode, "ImplicitUpperHint", "UpperLimitHint"))
        ' Must run before the mode combo below reads _upperLimit.SelectedItem.
        RefreshUpperChoices()
        If Not _implicitMode Then
            Label(_settings, "UpperLimitMode")
            _upperLimitMode.Items.Add(Localized(
                New ComboBoxItem() With {.Content = T("UpperLimitCentroid")}, ContentControl.ContentProperty,
                "LithologyModel", "UpperLimitCentroid"))
            _upperLimitMode.Items.Add(Localized(
                New ComboBoxItem() With {.Content = T("UpperLimitEntireBlock")}, ContentControl.ContentProperty,
                "LithologyModel", "UpperLimitEntireBlock"))
            ' The stored mode is converted straight to an index, so the enum's numeric values must
            ' follow the item order: 0 for centroid, 1 for entire block.
            _upperLimitMode.SelectedIndex = CInt(defaults.UpperLimitMode)
            Dim limit = TryCast(_upperLimit.SelectedItem, UpperLimitChoice)
            ' If nothing is selected, limit?.Reference is Nothing, so the mode combo stays
            ' disabled as well as when the choice has no reference.
            _upperLimitMode.IsEnabled = limit?.Reference IsNot Nothing
            Localize(_upperLimitMode, ToolTipProperty, "LithologyModel", "UpperLimitModeHint")
            _settings.Children.Add(_upperLimitMode)
            AddHandler _upperLimitMode.SelectionChanged, Sub() UpdateLimitVisualization()
        End If
        ' Attached after the initial choices are filled, so the first fill does not call
        ' UpdateLimitVisualization.
        AddHandler _upperLimit.SelectionChanged, Sub() UpdateLimitVisualization()

        BeginWorkspaceSection("Extent")
        Dim autoBoundsButton = Localized(New Button() With {.Content = T("AutoBounds"),
                                                            .Padding = New Thickness(6),
                                                            .Margin = New Thickness(0, 8, 0, 4)}, ContentControl.ContentProperty,
                                         "LithologyModel", "AutoBounds")
        AddHandler autoBoundsButton.Click, Sub() AutoBounds()
        _settings.Children.Add(autoBoundsButton)
        ' A stored regularization is used only if it is finite and between 1e-9 and 0.1; otherwise
        ' the field keeps "0.00001". Example: a stored 0.5 is ignored. Values are formatted with
        ' the current culture.
        If _implicitMode AndAlso IsFinite(defaults.RbfRegularization) AndAlso
           defaults.RbfRegularization >= 0.000000001R AndAlso defaults.RbfRegularization <= 0.1R Then
            _regularization.Text = defaults.RbfRegularization.ToString("G", CultureInfo.CurrentCulture)
        End If

        ' Column 0 has a fixed width of 22 for the axis letter, and three star columns hold
        ' Minimum, Maximum and block size. Row 0 holds captions, and rows 1 to 3 hold X, Y and Z.
        Dim extent As New Grid()
        For column = 0 To 3
            extent.ColumnDefinitions.Add(
                New ColumnDefinition() With {.Width = If(column = 0, New GridLength(22), New GridLength(1, GridUnitType.Star))})
        Next
        extent.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        For column = 0 To 2
            Dim captions = {"Minimum", "Maximum", "BlockSize"}
            Dim caption = New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                                                .Text = T(If(_implicitMode AndAlso column = 2, "ImplicitStep",
                                                             captions(column))), .Margin = New Thickness(3)}
            Dim localizedCaption = Localized(caption, TextBlock.TextProperty, "LithologyModel",
                                             If(_implicitMode AndAlso column = 2, "ImplicitStep",
                                                captions(column)))
            localizedCaption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            Grid.SetColumn(localizedCaption, column + 1)
            extent.Children.Add(localizedCaption)
        Next
        For row = 0 To 2
            extent.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Dim axis = {"X", "Y", "Z"}(row)
            Dim axisCaption = New TextBlock() With {.Text = axis, .VerticalAlignment = VerticalAlignment.Center}
            axisCaption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            Grid.SetRow(axisCaption, row + 1)
            extent.Children.Add(axisCaption)
            For column = 0 To 2
                ' Example: row 2 and column 0 give "MinZ". The value is read by reflection, so
                ' each of the nine names must exist as a Double-convertible property of
                ' LithologyModelParameters.
                Dim name = {"Min", "Max", "Size"}(column) & axis
                Dim input = NumberInput(name, CDbl(GetType(LithologyModelParameters).GetProperty(name).GetValue(defaults)))
                Grid.SetRow(input, row + 1)
                Grid.SetColumn(input, column + 1)
                extent.Children.Add(input)
            Next
        Next
        _settings.Children.Add(extent)
        BeginWorkspaceSection("Anisotropy")

        Label(_settings, "Range")
        _settings.Children.Add(NumberInput("Range", defaults.Range))
        Localize(_anisotropy, ContentControl.ContentProperty, "LithologyModel", "Anisotropic")
        _anisotropy.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _settings.Children.Add(_anisotropy)
        _settings.Children.Add(_anisotropyPanel)
        ' The six anisotropy values are read by reflection in the same way, so each name must also
        ' be a property of LithologyModelParameters.
        For Each name As String In {"RatioA", "RatioB", "RatioC", "Azimuth", "Dip", "Roll"}
            Dim rowPanel As New DockPanel()
            Dim caption = New TextBlock() With {.Text = T(name), .TextWrapping = TextWrapping.Wrap,
                                                .Width = 150, .VerticalAlignment = VerticalAlignment.Center}
            Dim localizedCaption = Localized(caption, TextBlock.TextProperty, "LithologyModel", name)
            localizedCaption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            rowPanel.Children.Add(localizedCaption)
            rowPanel.Children.Add(NumberInput(name, CDbl(GetType(LithologyModelParameters).GetProperty(name).GetValue(defaults))))
            _anisotropyPanel.Children.Add(rowPanel)
        Next
        ' The initial enabled state is set directly because the Checked and Unchecked handlers are
        ' attached only after it.
        _anisotropy.IsChecked = defaults.Anisotropic
        _anisotropyPanel.IsEnabled = defaults.Anisotropic
        AddHandler _anisotropy.Checked, Sub() _anisotropyPanel.IsEnabled = True
        AddHandler _anisotropy.Unchecked, Sub() _anisotropyPanel.IsEnabled = False

        Label(_settings, "OrientationHint")
        Label(_settings, If(_implicitMode, "ImplicitBoundaryHint", "UnknownHint"))
        _memory.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")

        Dim actions As New WrapPanel()
        Localize(_preview, ContentControl.ContentProperty, "LithologyModel", "Preview")
        Localize(_generate, ContentControl.ContentProperty, "LithologyModel",
                 If(_implicitMode, "ImplicitGenerate", "Generate"))
        Localize(_close, ContentControl.ContentProperty, "LithologyModel", "Close")

        For Each button In {_preview, _generate, _close}
            actions.Children.Add(button)
        Next
        ModelingHelpDialog.Attach(Me, actions, If(_implicitMode, "Implicit", "Lithology"))
        ' The cancel callback uses ?. so that pressing cancel while no run is in progress does
        ' nothing.
        _backgroundCalculation = BackgroundCalculation.Attach(Me, project, If(_advancedMode, "AdvancedImplicit", If(_implicitMode, "Implicit", "Lithology")),
                                                              actions, _status, _progress,
                                                              Sub() _cancellation?.Cancel())
        ' Called after all sections are filled, so the workspace sees every control added above.
        BuildModernWorkspace(CreateScenePanel(), actions)

        ' Preview runs with False and Generate with True; both are async event handlers that await
        ' RunAsync.
        AddHandler _preview.Click, Async Sub() Await RunAsync(False)
        AddHandler _generate.Click, Async Sub() Await RunAsync(True)
        AddHandler _close.Click, AddressOf CancelOrClose
        ' Any project change rebuilds the upper-limit choices, for example so that newly added
        ' surfaces can appear.
        AddHandler _project.ProyectoModificado, AddressOf RefreshUpperChoices
        AddHandler Closed, AddressOf FinishClosed
        ' Remembered links are saved on every close attempt, and the flag records that this
        ' happened. While _cancellation is set, closing is cancelled and the window is only
        ' hidden, so the object and its running work stay alive.
        AddHandler Closing, Sub(sender, args)
                                SaveRememberedImplicitLinks()
                                _linksSavedBeforeClosing = True
                                If _cancellation IsNot Nothing Then
                                    args.Cancel = True
                                    Hide()
                                End If
                            End Sub
        ' Runs while _updating is still True, then clears it so that later edits are handled
        ' normally.
        RefreshCategories()
        AutoBounds()
        _updating = False
        If _implicitMode Then _linkThickness.Text = "0"
        UpdateImplicitSamplingInputs()
        DrawScene()
        ' With no boreholes listed, Preview and Generate are disabled and the status text explains
        ' why.
        If _holes.Children.Count = 0 Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "NoBoreholes")
            _preview.IsEnabled = False
            _generate.IsEnabled = False
        End If
    End Sub
End Class
