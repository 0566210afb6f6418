' Builds the shared base window for parameter dialogs: it themes itself and its child controls
' from resource brushes, lays out workspace, import and processing dialogs, and keeps localized
' text current. The constructor merges the base styles, may switch to the RecMin style, and
' applies the theme. On Loaded it applies the theme again and wraps the content in a captioned
' card. ApplyParameterTheme fills the brush resources, then ThemeChildren walks the logical tree
' and points controls at those keys through dynamic references, so later brush changes repaint
' without another walk. Culture changes re-run registered refresh actions until the window closes.
' Maximizing is blocked both by coercing WindowState and by a native message hook.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports RMFreeCore.Localization
Imports System.Windows.Media
Imports System.Runtime.InteropServices
Imports System.Windows.Interop

Public Class ParameterWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Raised at the end of each SetPreviewBackground call; BindModelPreview subscribes redraw
    ''' callbacks to it.
    ''' </summary>
    Public Event AppearanceChanged()
    ''' <summary>
    ''' Inherited attached flag. A surface set to True, and its descendants through inheritance, is
    ''' skipped by ThemeChildren, so preview areas keep their own colours.
    ''' </summary>
    Private Shared ReadOnly PreviewSurfaceProperty As DependencyProperty = DependencyProperty.RegisterAttached("PreviewSurface", GetType(Boolean), GetType(ParameterWindow), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.Inherits))
    Private _modelColors As ModelColorPreferences
    Public ReadOnly Property ModelColors As ModelColorPreferences
        Get
            ' Created lazily on first read and keyed by the runtime type's name, so each derived
            ' dialog gets its own preferences.
            If _modelColors Is Nothing Then _modelColors = New ModelColorPreferences(MyBase.GetType().Name, Nothing)
            Return _modelColors
        End Get
    End Property
    Public Sub New()
        ' The window language starts from the current culture; ParameterCultureChanged updates it
        ' later.
        Language = XmlLanguage.GetLanguage(LocalizationService.CurrentCulture)
        AddHandler LocalizationService.CultureChanged, AddressOf ParameterCultureChanged
        Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("/WpfRecMin;component/ParameterDialogStyles.xaml", UriKind.Relative)})

        ' Default light brushes so the keys exist even without an owner; ApplyParameterTheme
        ' replaces them with the owner's brushes when it can find them.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        ' Dialog types on the deferred list, or deriving from one, keep the plain style here and
        ' may opt in later through PrepareImportWorkspace or ProcessingWorkspace.
        If UsesGeneralDialogStyle(MyBase.GetType()) Then UseRecMinDialogStyle()


        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        ApplyParameterTheme()
        ' The theme is applied again on Loaded because an owner assigned after construction can
        ' supply different brushes. The frame is wrapped only once the content is in place.
        AddHandler Loaded, Sub(sender, e)
                               ApplyParameterTheme()
                               PrepareGeneralDialogFrame()
                           End Sub

    End Sub
    ''' <summary>
    ''' Sets every theme brush from the owner's colours and a dark or light flag, then re-points
    ''' child controls at them. It runs from the constructor, from Loaded and from
    ''' UseRecMinDialogStyle, and it creates fresh brushes on every call.
    ''' </summary>
    Public Sub ApplyParameterTheme()
        ' DYNAMIC LOCAL COLORS
        If Owner IsNot Nothing Then
            Dim ownerKeys = {"AppBackgroundBrush", "AppForegroundBrush"}
            For Each key In ownerKeys
                ' TryFindResource searches the owner's tree and the application resources, so a
                ' brush defined at either level is copied into this window's dictionary.
                Dim brush = Owner.TryFindResource(key)
                If brush IsNot Nothing Then Resources(key) = brush
            Next
        End If

        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")


        ' Every pair below is chosen by this one flag, so the entries stay consistent as one dark
        ' or light set.
        Dim darkTheme = GeometryColorPicker.IsDark(Me)
        Resources("ParameterInputBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(45, 45, 48), Colors.White))
        Resources("ParameterButtonBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(51, 51, 55), Color.FromRgb(245, 245, 245)))
        Resources("ParameterBorderBrush") = New SolidColorBrush(If(darkTheme, Colors.DimGray, Colors.DarkGray))
        Resources("ParameterHoverBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(69, 69, 74), Color.FromRgb(220, 235, 248)))
        ' These aliases copy the current brush objects. A later override of ParameterInputBrush or
        ' ParameterBorderBrush by the RecMin palette does not change them.
        Resources("MenuBackgroundBrush") = Resources("ParameterInputBrush")
        Resources("ToolbarBorderBrush") = Resources("ParameterBorderBrush")
        Resources("MenuHoverBackgroundBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(38, 79, 120), Color.FromRgb(214, 236, 250)))
        Resources("MenuHoverForegroundBrush") = If(darkTheme, Brushes.White, Brushes.Black)
        Resources("MenuHoverBorderBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(77, 120, 160), Color.FromRgb(0, 122, 204)))
        Resources("MenuDisabledForegroundBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(154, 154, 154), Color.FromRgb(112, 112, 112)))
        Resources("ParameterAccentBrush") = New SolidColorBrush(If(darkTheme, Color.FromRgb(86, 166, 230), Color.FromRgb(0, 102, 184)))

        ' Runs after the base assignments so its values overwrite the input, border, button, hover
        ' and accent keys.
        If _recMinDialogStyle Then ApplyRecMinDialogPalette(darkTheme)
        Dim mainOwner = TryCast(Me.Owner, MainWindow)
        ' A MainWindow owner supplies its current preview background colour; any other owner, or
        ' none, falls back to the saved setting.
        SetPreviewBackground(If(mainOwner Is Nothing, My.Settings.View3DBackgroundArgb, mainOwner.ModelPreviewBackgroundArgb))

        ' Runs last so the controls pick up the brushes that were just set.
        ThemeChildren(Me)
    End Sub
    ''' <summary>
    ''' Alpha is dropped because only R, G and B are copied into the brush. Luma weights decide dark
    ''' versus light. For example, RGB 30,60,90 gives 8.97 + 35.22 + 10.26 = 54.45, which is below
    ''' 128, so the text uses WhiteSmoke. RGB 200,200,200 gives 200, so the text is Black.
    ''' </summary>
    Public Sub SetPreviewBackground(argb As Integer)
        Dim backgroundColor = System.Drawing.Color.FromArgb(argb)
        Dim darkBackground = backgroundColor.R * 0.299 + backgroundColor.G * 0.587 + backgroundColor.B * 0.114 < 128
        Resources("ModelPreviewBackgroundBrush") = New SolidColorBrush(Color.FromRgb(backgroundColor.R, backgroundColor.G, backgroundColor.B))
        Resources("ModelPreviewTextBrush") = If(darkBackground, Brushes.WhiteSmoke, Brushes.Black)
        Resources("ModelPreviewMutedBrush") = If(darkBackground, Brushes.LightGray, Brushes.DimGray)
        Resources("ModelPreviewAccentBrush") = If(darkBackground, Brushes.Gold, Brushes.DarkOrange)
        Resources("ModelPreviewSecondaryBrush") = If(darkBackground, Brushes.Cyan, Brushes.RoyalBlue)
        Resources("ModelPreviewPositiveBrush") = If(darkBackground, Brushes.Lime, Brushes.DarkGreen)
        RaiseEvent AppearanceChanged()
    End Sub
    ''' <summary>
    ''' The key is the middle part of the resource name: Background, Text, Muted, Accent, Secondary
    ''' or Positive. For example, "Accent" reads ModelPreviewAccentBrush. SetPreviewBackground has
    ''' already run in the constructor, so these entries exist.
    ''' </summary>
    Protected Function PreviewBrush(key As String) As SolidColorBrush
        Return DirectCast(Resources("ModelPreview" & key & "Brush"), SolidColorBrush)
    End Function
    ''' <summary>
    ''' Marks the surface as a preview so theming skips it, binds its background to the preview
    ''' colour, and calls redraw on every AppearanceChanged so drawn content follows background
    ''' changes.
    ''' </summary>
    Protected Sub BindModelPreview(surface As Border, redraw As Action)
        surface.SetValue(PreviewSurfaceProperty, True)
        surface.SetResourceReference(Border.BackgroundProperty, "ModelPreviewBackgroundBrush")
        AddHandler AppearanceChanged, Sub() redraw()
    End Sub
    Protected Sub PreserveControlColors(surface As FrameworkElement)
        surface.SetValue(PreviewSurfaceProperty, True)
    End Sub
    ''' <summary>
    ''' Class handler shared by every DataGrid in the process. Only grids hosted in a
    ''' ParameterWindow are themed, and a grid loaded after the window's own theming pass still gets
    ''' themed.
    ''' </summary>
    Private Shared Sub ThemeLoadedGrid(sender As Object, e As RoutedEventArgs)
        Dim dataGrid = TryCast(sender, DataGrid)
        If dataGrid IsNot Nothing AndAlso TypeOf Window.GetWindow(dataGrid) Is ParameterWindow Then ThemeChildren(dataGrid)
    End Sub
    ''' <summary>
    ''' Recursive pass over the logical tree. The order of type tests matters: DataGrid and the
    ''' input controls come before the general Control case, and Window is excluded because its own
    ''' brushes are set directly.
    ''' </summary>
    Private Shared Sub ThemeChildren(item As DependencyObject)
        If CBool(item.GetValue(PreviewSurfaceProperty)) Then Return
        Dim view = TryCast(item, FrameworkElement)


        If TypeOf item Is DataGrid Then
            view.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
            view.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            view.SetResourceReference(Control.BorderBrushProperty, "ParameterBorderBrush")
            view.SetResourceReference(DataGrid.RowBackgroundProperty, "ParameterInputBrush")
            ' Check box columns get the shared display and edit styles only when those resources
            ' resolve; otherwise the column keeps its current style.
            For Each column In DirectCast(item, DataGrid).Columns.OfType(Of DataGridCheckBoxColumn)()
                Dim display = TryCast(view.TryFindResource("ParameterGridCheckBoxDisplayStyle"), Style)
                Dim edit = TryCast(view.TryFindResource("ParameterGridCheckBoxEditStyle"), Style)
                If display IsNot Nothing Then column.ElementStyle = display
                If edit IsNot Nothing Then column.EditingElementStyle = edit
            Next


        ElseIf TypeOf item Is TextBox OrElse TypeOf item Is PasswordBox OrElse TypeOf item Is ComboBox OrElse TypeOf item Is ListBox Then
            view.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
            view.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            view.SetResourceReference(Control.BorderBrushProperty, "ParameterBorderBrush")
        ElseIf TypeOf item Is ProgressBar Then
            view.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
            view.SetResourceReference(Control.ForegroundProperty, "ParameterAccentBrush")
            view.SetResourceReference(Control.BorderBrushProperty, "ParameterBorderBrush")
        ElseIf TypeOf item Is TextBlock Then
            view.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        ElseIf TypeOf item Is Control AndAlso TypeOf item IsNot Window Then
            view.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        End If


        ' Children are copied to an array before recursing, so the tree being walked is not
        ' enumerated live while it is changed.
        For Each child In LogicalTreeHelper.GetChildren(item).OfType(Of DependencyObject)().ToArray() : ThemeChildren(child) : Next
    End Sub
    ''' <summary>
    ''' A heading gets 16-point semibold text with a 12-unit bottom gap; a body caption gets
    ''' 13-point text with an 8-unit gap. The text is bound to the translation for the section and
    ''' key.
    ''' </summary>
    Protected Function WorkspaceCaption(key As String, Optional heading As Boolean = False, Optional section As String = "BlockWorkspace") As TextBlock
        Dim text = New TextBlock With {
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, If(heading, 12, 8)),
            .FontSize = If(heading, 16, 13),
            .FontWeight = If(heading, FontWeights.SemiBold, FontWeights.Normal)}
        Localize(text, TextBlock.TextProperty, section, key)
        Return text
    End Function
    ''' <summary>
    ''' Stacks a localized semibold label above the given input as one field with a 12-unit bottom
    ''' gap.
    ''' </summary>
    Protected Function WorkspaceField(section As String, key As String, input As UIElement) As StackPanel
        Dim fieldPanel = New StackPanel With {.Margin = New Thickness(0, 0, 0, 12)}
        Dim label = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 6)}
        Localize(label, TextBlock.TextProperty, section, key)
        fieldPanel.Children.Add(label)
        fieldPanel.Children.Add(input)
        Return fieldPanel
    End Function
    ''' <summary>
    ''' The title is docked at the top, so the body, added last, fills the rest of the DockPanel
    ''' inside the card border.
    ''' </summary>
    Protected Function WorkspaceCard(key As String, body As UIElement, Optional section As String = "BlockWorkspace") As Border
        Dim cardPanel = New DockPanel()
        Dim cardTitle = WorkspaceCaption(key, True, section)
        DockPanel.SetDock(cardTitle, Dock.Top)
        cardPanel.Children.Add(cardTitle)
        cardPanel.Children.Add(body)
        Return DialogCard(cardPanel)
    End Function
    Protected Shared Function WorkspaceScroll(body As UIElement) As ScrollViewer
        Dim scroll = New ScrollViewer() With {
        .Content = body,
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
        .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
        .Padding = New Thickness(0, 0, 6, 0)}
        Return scroll
    End Function
    ''' <summary>
    ''' Header at the top, footer at the bottom, body last so it takes the remaining space. The
    ''' large title is bound to the window's Title, so it follows later title changes.
    ''' </summary>
    Protected Function WorkspaceShell(subtitle As String, body As UIElement, footer As UIElement, Optional section As String = "BlockWorkspace") As DockPanel
        Dim shellPanel = New DockPanel() With {.Margin = New Thickness(22)}
        Dim header = New StackPanel With {.Margin = New Thickness(0, 0, 0, 18)}
        Dim titleText = New TextBlock With {.FontSize = 24, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap}
        titleText.SetBinding(TextBlock.TextProperty, New Binding("Title") With {.Source = Me})
        header.Children.Add(titleText)
        header.Children.Add(WorkspaceCaption(subtitle, False, section))
        DockPanel.SetDock(header, Dock.Top)
        shellPanel.Children.Add(header)
        DockPanel.SetDock(footer, Dock.Bottom)
        shellPanel.Children.Add(footer)
        shellPanel.Children.Add(body)
        Return shellPanel
    End Function
    ''' <summary>
    ''' Has no effect unless the RecMin style is active. The style resource is looked up
    ''' dynamically.
    ''' </summary>
    Protected Sub SetPrimaryAction(button As Button)
        If _recMinDialogStyle Then button.SetResourceReference(FrameworkElement.StyleProperty, "DialogPrimaryButtonStyle")
    End Sub


    ''' <summary>
    ''' Dialog type names, matched exactly and case-sensitively, that are not switched to the RecMin
    ''' style automatically in the constructor.
    ''' </summary>
    Private Shared ReadOnly DeferredDialogTypes As New HashSet(Of String)(StringComparer.Ordinal) From {
        "BenchedSurfaceDialog", "BlockDatabaseDialog", "BlockInformationDialog", "BlockInterpolationDialog",
        "BlockTableImportDialog", "BlockReportDialog", "CapaDialog", "DepositsDialog", "FreeDepositsDialog",
        "LineDatabaseDialog", "LithologyModelDialog", "PitOptimizationDialog", "SondeoCatalogDialog",
        "SondeoSampleControlDialog", "SondeoSearchWindow", "SondeoOverlapWindow", "SondeoTableImportDialog"}

    ''' <summary>
    ''' Dialog type names that keep their own layout. PrepareGeneralDialogFrame checks only the
    ''' concrete type's name against this set, not its base classes.
    ''' </summary>
    Private Shared ReadOnly ExistingPresentationTypes As New HashSet(Of String)(StringComparer.Ordinal) From {
        "MeshRemeshingDialog", "TaubinSmoothingDialog", "EntityTransformDialog", "BlockInformationDialog",
        "BlockDatabaseDialog", "BlockInterpolationDialog", "LithologyModelDialog", "RoofBaseModelDialog",
        "BenchedSurfaceDialog", "SondeoTableImportDialog", "BlockTableImportDialog", "AboutDialog",
        "LineOffsetDialog", "QuickStartDialog", "ReleaseNotesDialog", "GpuMonitorWindow", "MemoryMonitorWindow",
        "GradeTonnageDialog", "SondeoSearchWindow", "SondeoOverlapWindow", "BlockReportDialog",
        "LineDatabaseDialog", "CapaDialog", "PitOptimizationDialog", "PitResultWindow",
        "TriangulationStatusWindow", "SurfaceBoundaryProgressWindow", "BlockCsvExportWindow"}

    ''' <summary>
    ''' Set once the frame step has run, so a later Loaded does not wrap the content a second time.
    ''' </summary>
    Private _generalFramePrepared As Boolean
    ''' <summary>
    ''' Walks up from the given type to ParameterWindow. It returns False as soon as any class on
    ''' the way has a deferred name, so a subclass of a deferred dialog is deferred too. A type
    ''' outside this hierarchy walks to Nothing and returns True.
    ''' </summary>
    Friend Shared Function UsesGeneralDialogStyle(dialogType As Type) As Boolean
        Dim current = dialogType
        While current IsNot Nothing AndAlso current IsNot GetType(ParameterWindow)
            If DeferredDialogTypes.Contains(current.Name) Then Return False
            current = current.BaseType
        End While
        Return True
    End Function
    Private Sub PrepareGeneralDialogFrame()
        If _generalFramePrepared OrElse Not _recMinDialogStyle OrElse ExistingPresentationTypes.Contains(MyBase.GetType().Name) Then Return
        ' The flag is set before the content check, so a window with no FrameworkElement content
        ' is not tried again.
        _generalFramePrepared = True
        Dim originalContent = TryCast(Content, FrameworkElement)
        If originalContent Is Nothing Then Return
        ' The old content is detached first because an element cannot have two logical parents; it
        ' is re-added inside the new card below.
        Content = Nothing
        Dim layout = New DockPanel With {.Margin = New Thickness(18)}
        Dim captionText = New TextBlock With {.FontSize = 22, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap}
        captionText.SetBinding(TextBlock.TextProperty, New Binding("Title") With {.Source = Me})
        Dim caption = New Border With {.Child = captionText, .BorderThickness = New Thickness(3, 0, 0, 0), .Padding = New Thickness(12, 2, 0, 2), .Margin = New Thickness(0, 0, 0, 16)}
        caption.SetResourceReference(Border.BorderBrushProperty, "ParameterAccentBrush")
        DockPanel.SetDock(caption, Dock.Top)
        layout.Children.Add(caption)
        Dim cardContent As UIElement = originalContent
        Dim existingHeader = TryCast(originalContent, Panel)?.Children.OfType(Of TextBlock)().FirstOrDefault()
        ' Collapses the first TextBlock of the old panel when its text equals the Title, because
        ' the new caption already shows the title.
        If existingHeader IsNot Nothing AndAlso existingHeader.Text = Title Then existingHeader.Visibility = Visibility.Collapsed
        ' Only StackPanel and WrapPanel roots get a vertical scroller; other panels keep their own
        ' sizing.
        If TypeOf originalContent Is StackPanel OrElse TypeOf originalContent Is WrapPanel Then cardContent = New ScrollViewer With {.Content = originalContent, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        layout.Children.Add(DialogCard(cardContent, 0))
        ' The sizes grow to make room for the caption and margin, capped at the work area. For
        ' example, with a 1040-unit work area and no earlier limit, MaxHeight becomes 1004 and a
        ' MinHeight of 400 becomes 492. Height is grown only under manual sizing, because content
        ' sizing sets it otherwise.
        MaxHeight = Math.Min(MaxHeight, Math.Max(300, SystemParameters.WorkArea.Height - 36)) : If MinHeight > 0 Then MinHeight = Math.Min(MinHeight + 92, MaxHeight)
        If MinWidth > 0 Then MinWidth = Math.Min(MinWidth + 36, SystemParameters.WorkArea.Width - 36)
        If Not Double.IsNaN(Height) AndAlso SizeToContent = SizeToContent.Manual Then Height = Math.Min(Height + 92, MaxHeight)
        If Not Double.IsNaN(Width) Then Width = Math.Min(Width + 36, SystemParameters.WorkArea.Width - 36)
        Content = layout
    End Sub

    ''' <summary>
    ''' Switches to the RecMin style and sizes the window to fit the work area. For example, a 1280
    ''' by 720 work area gives Width 1244, Height 684 and MinHeight 684, instead of 1320, 880 and
    ''' 700.
    ''' </summary>
    Protected Sub PrepareImportWorkspace()
        UseRecMinDialogStyle()
        FontSize = 13
        Width = Math.Min(1320, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(880, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(1000, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(700, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        ResizeMode = ResizeMode.CanResize
    End Sub
    Protected Function ImportCard(key As String, body As UIElement) As Border
        Return WorkspaceCard(key, body, "ImportWorkspace")
    End Function
    ''' <summary>
    ''' Splits width by star ratio. For example, 0.35 gives columns of 0.35 and 0.65. The fraction
    ''' is expected between 0 and 1, and left must be a FrameworkElement because its margin is set
    ''' through a cast.
    ''' </summary>
    Protected Function ImportColumns(left As UIElement, right As UIElement, Optional fraction As Double = 0.35) As Grid
        Dim columnsGrid = New Grid()
        columnsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(fraction, GridUnitType.Star)})
        columnsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1 - fraction, GridUnitType.Star)})
        DirectCast(left, FrameworkElement).Margin = New Thickness(0, 0, 12, 0)
        columnsGrid.Children.Add(left)
        Grid.SetColumn(right, 1)
        columnsGrid.Children.Add(right)
        Return columnsGrid
    End Function
    ''' <summary>
    ''' Rebuilds the window as a workspace shell: the tabs become the body and the status, progress
    ''' and buttons move into the footer. Call it after PrepareImportWorkspace so that
    ''' DialogCanvasBrush exists.
    ''' </summary>
    Protected Sub FinishImportWorkspace(intro As String, tabs As TabControl, status As TextBlock, progress As ProgressBar, buttons As FrameworkElement)
        For Each item In {CType(tabs, FrameworkElement), status, progress, buttons}
            ' Each element is removed from its current Panel parent before it is reused, because
            ' an element cannot have two parents.
            TryCast(item.Parent, Panel)?.Children.Remove(item)
        Next
        tabs.SetResourceReference(BackgroundProperty, "DialogCanvasBrush")
        For Each tab As TabItem In tabs.Items.OfType(Of TabItem)()
            tab.Padding = New Thickness(18, 10, 18, 10)
        Next
        Dim footer = New StackPanel With {.Margin = New Thickness(0, 14, 0, 0)}
        status.Margin = New Thickness(0, 0, 0, 8)
        status.TextWrapping = TextWrapping.Wrap
        Dim statusScroll = WorkspaceScroll(status)
        statusScroll.MaxHeight = 70
        footer.Children.Add(statusScroll)
        progress.Height = 6
        progress.Margin = New Thickness(0, 0, 0, 12)
        footer.Children.Add(progress)
        footer.Children.Add(buttons)
        Content = WorkspaceShell(intro, tabs, footer, "ImportWorkspace")
        ' Runs after the new content is set, so check boxes anywhere in the rebuilt tree get the
        ' wrapping template.
        WrapImportCheckboxes(Me)
    End Sub
    ''' <summary>
    ''' Turns a multi-column field grid into one column with one Auto row per child, in child order.
    ''' For example, four children go to rows 0 to 3 of column 0, and their earlier positions are
    ''' lost.
    ''' </summary>
    Protected Shared Sub StackImportFields(grid As Grid)
        grid.ColumnDefinitions.Clear()
        grid.ColumnDefinitions.Add(New ColumnDefinition())
        grid.RowDefinitions.Clear()
        For index = 0 To grid.Children.Count - 1
            grid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            System.Windows.Controls.Grid.SetColumn(grid.Children(index), 0)
            System.Windows.Controls.Grid.SetRow(grid.Children(index), index)
        Next
    End Sub
    ''' <summary>
    ''' Only check boxes whose content is a plain string get the template. The empty binding shows
    ''' that string, wrapped at 260 units. Recursion covers the whole logical subtree.
    ''' </summary>
    Private Shared Sub WrapImportCheckboxes(parent As DependencyObject)
        If TypeOf parent Is CheckBox AndAlso TypeOf CType(parent, CheckBox).Content Is String Then
            Dim text = New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New Binding())
            text.SetValue(TextBlock.TextWrappingProperty, TextWrapping.Wrap)
            text.SetValue(FrameworkElement.MaxWidthProperty, 260.0R)
            CType(parent, CheckBox).ContentTemplate = New DataTemplate With {.VisualTree = text}
        End If
        For Each child In LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject)()
            WrapImportCheckboxes(child)
        Next
    End Sub
    ''' <summary>
    ''' Exactly one of the two buttons carries the primary style: Import when it is enabled,
    ''' otherwise Next. The other button's local style is cleared even when the RecMin style is off.
    ''' </summary>
    Protected Sub HighlightImportAction(nextButton As Button, importButton As Button)
        If importButton.IsEnabled Then
            nextButton.ClearValue(FrameworkElement.StyleProperty)
            SetPrimaryAction(importButton)
        Else
            importButton.ClearValue(FrameworkElement.StyleProperty)
            SetPrimaryAction(nextButton)
        End If
    End Sub


    ''' <summary>
    ''' Binds to the Culture property of the translation source, so any culture change re-runs the
    ''' converter, which resolves the section and key with the arguments.
    ''' </summary>
    Protected Friend Shared Sub Localize(target As DependencyObject, propertyName As DependencyProperty, section As String, key As String, ParamArray args() As Object)
        BindingOperations.SetBinding(target, propertyName, New Binding("Culture") With {.Source = TranslationSource.Instance, .Mode = BindingMode.OneWay, .Converter = New TranslationConverter(section, key, args)})
    End Sub
    ''' <summary>
    ''' Returns the same target so controls can be built and localized in one expression.
    ''' </summary>
    Protected Shared Function Localized(Of T As DependencyObject)(target As T, propertyName As DependencyProperty, section As String, key As String, ParamArray args() As Object) As T
        Localize(target, propertyName, section, key, args) : Return target
    End Function
    Protected Shared Function LocalizedChoice(section As String, key As String, ParamArray args() As Object) As ComboBoxItem
        Return Localized(New ComboBoxItem(), ContentProperty, section, key, args)
    End Function
    Private ReadOnly _localizedControls As New List(Of Action)
    Private _localizationClosed As Boolean
    ''' <summary>
    ''' Registers a refresh action and runs it once at once; ParameterCultureChanged runs it again
    ''' on each culture change.
    ''' </summary>
    Protected Friend Sub Localize(refresh As Action)
        _localizedControls.Add(refresh) : refresh()
    End Sub
    ''' <summary>
    ''' A call from another thread is re-posted to the dispatcher. The closed flag also stops posts
    ''' that arrive after the window has closed.
    ''' </summary>
    Private Sub ParameterCultureChanged(sender As Object, e As EventArgs)
        If _localizationClosed Then Return
        If Not Dispatcher.CheckAccess() Then Dispatcher.BeginInvoke(New Action(Sub() ParameterCultureChanged(sender, e))) : Return
        Language = XmlLanguage.GetLanguage(LocalizationService.CurrentCulture)
        For Each refresh In _localizedControls : refresh() : Next
        RefreshLocalizedContent()
    End Sub
    ''' <summary>
    ''' Hook for subclasses to rebuild text that is not covered by bindings or refresh actions; it
    ''' runs after the registered actions.
    ''' </summary>
    Protected Overridable Sub RefreshLocalizedContent()
    End Sub
    ''' <summary>
    ''' Rebuilds a processing dialog: status, progress and actions are expected to be direct
    ''' children of options, and they move into a footer under the scrolling options card. The sizes
    ''' are clamped to the work area 36 units short on each axis.
    ''' </summary>
    Protected Sub ProcessingWorkspace(options As Panel, status As TextBlock, progress As ProgressBar, actions As Panel)


        UseRecMinDialogStyle()
        Content = Nothing
        Width = Math.Min(820, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(780, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(620, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(500, SystemParameters.WorkArea.Height - 36)
        MaxWidth = SystemParameters.WorkArea.Width - 36
        MaxHeight = SystemParameters.WorkArea.Height - 36
        SizeToContent = SizeToContent.Manual
        ResizeMode = ResizeMode.CanResize
        options.Children.Remove(status)
        options.Children.Remove(progress)
        options.Children.Remove(actions)
        options.Margin = New Thickness(0)
        Dim footer = New StackPanel With {.Margin = New Thickness(0, 12, 0, 0)}
        Dim statusScroll = WorkspaceScroll(status)
        statusScroll.MaxHeight = 64
        footer.Children.Add(statusScroll)
        footer.Children.Add(progress)
        footer.Children.Add(actions)
        Dim layout = New DockPanel() With {.Margin = New Thickness(20)}
        ' The title is copied as text, not bound, so a later Title change does not show here.
        Dim titleText = New TextBlock() With {.Text = Me.Title, .FontSize = 24, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 14)}
        DockPanel.SetDock(titleText, Dock.Top)
        layout.Children.Add(titleText)
        DockPanel.SetDock(footer, Dock.Bottom)
        layout.Children.Add(footer)
        layout.Children.Add(WorkspaceScroll(DialogCard(options, 16)))
        Content = layout
        ' Only direct check box children of options get the wrapping template, and only when they
        ' have string content and no template yet.
        For Each checkBox In options.Children.OfType(Of CheckBox)()
            If TypeOf checkBox.Content Is String AndAlso checkBox.ContentTemplate Is Nothing Then checkBox.ContentTemplate = SondeoModelChoices.WrappedCaption
            checkBox.HorizontalContentAlignment = HorizontalAlignment.Stretch
        Next
    End Sub

    ''' <summary>
    ''' True once the RecMin dictionary and palette are active; it is never reset.
    ''' </summary>
    Private _recMinDialogStyle As Boolean
    ''' <summary>
    ''' Idempotent. The second dictionary is merged after the base one, so its styles win where both
    ''' define the same key. ApplyParameterTheme then adds the palette.
    ''' </summary>
    Protected Sub UseRecMinDialogStyle()
        If _recMinDialogStyle Then Return

        _recMinDialogStyle = True
        Resources.MergedDictionaries.Add(New ResourceDictionary With {
            .Source = New Uri("/WpfRecMin;component/RecMinDialogStyles.xaml", UriKind.Relative)})
        FontFamily = New FontFamily("Segoe UI")
        ApplyParameterTheme()
    End Sub
    ''' <summary>
    ''' Overrides the base brushes with the RecMin colours; the accent is the same in dark and
    ''' light. The tree keys alias these brushes, and the window background moves from
    ''' AppBackgroundBrush to the canvas brush.
    ''' </summary>
    Private Sub ApplyRecMinDialogPalette(dark As Boolean)
        Dim brush = Function(hex As String) New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString(hex), Color))

        Resources("DialogCanvasBrush") = brush(If(dark, "#1F1F1F", "#F5F3EF"))
        Resources("DialogCardBrush") = brush(If(dark, "#292929", "#FFFFFF"))
        Resources("ParameterInputBrush") = brush(If(dark, "#343434", "#FAF9F7"))
        Resources("ParameterBorderBrush") = brush(If(dark, "#575951", "#D4D2CC"))
        Resources("ParameterButtonBrush") = Resources("DialogCardBrush")
        Resources("ParameterHoverBrush") = brush(If(dark, "#494133", "#FFF0DB"))
        Resources("ParameterAccentBrush") = brush("#FF8C00")
        Resources("TreeInputBrush") = Resources("ParameterInputBrush")
        Resources("TreeBorderBrush") = Resources("ParameterBorderBrush")
        Resources("TreeHoverBrush") = Resources("ParameterHoverBrush")

        SetResourceReference(BackgroundProperty, "DialogCanvasBrush")
    End Sub
    ''' <summary>
    ''' Rounded card whose fill and border follow the theme keys dynamically, so it recolours on
    ''' each theme pass.
    ''' </summary>
    Protected Function DialogCard(content As UIElement, Optional padding As Double = 18) As Border
        Dim card = New Border() With {.Child = content, .Padding = New Thickness(padding), .CornerRadius = New CornerRadius(8), .BorderThickness = New Thickness(1)}
        card.SetResourceReference(Border.BackgroundProperty, "DialogCardBrush")
        card.SetResourceReference(Border.BorderBrushProperty, "ParameterBorderBrush")
        Return card
    End Function
#Region "Standard Use Code"
    <DllImport("user32.dll", EntryPoint:="GetWindowLongW")>
    Private Shared Function GetWindowLong(hwnd As IntPtr, index As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowLongW")>
    Private Shared Function SetWindowLong(hwnd As IntPtr, index As Integer, value As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(hwnd As IntPtr, after As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, flags As UInteger) As Boolean
    End Function
    ''' <summary>
    ''' Runs once per process: it registers the DataGrid Loaded handler for all grids and installs
    ''' the WindowState coercion for this type.
    ''' </summary>
    Shared Sub New()
        EventManager.RegisterClassHandler(GetType(DataGrid), FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf ThemeLoadedGrid))
        WindowStateProperty.OverrideMetadata(GetType(ParameterWindow), New FrameworkPropertyMetadata(WindowState.Normal, Nothing, AddressOf CoerceWindowState))
    End Sub
    ''' <summary>
    ''' Any request for Maximized is turned into Normal; all other states pass through.
    ''' </summary>
    Private Shared Function CoerceWindowState(element As DependencyObject, value As Object) As Object
        If CType(value, WindowState) = WindowState.Maximized Then Return WindowState.Normal
        Return value
    End Function
    ''' <summary>
    ''' Runs once the native handle exists. It clamps the size limits to the work area minus 24,
    ''' with floors of 300 and 240, and keeps each minimum no larger than its maximum. For example,
    ''' a 1040-unit work area caps MaxHeight at 1016. It then clears one bit of the style value read
    ''' at index -16, re-applies the window position with fixed flags, and installs the message
    ''' hook.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        Dim area = SystemParameters.WorkArea
        MaxWidth = Math.Min(MaxWidth, Math.Max(300, area.Width - 24))
        MaxHeight = Math.Min(MaxHeight, Math.Max(240, area.Height - 24))
        MinWidth = Math.Min(MinWidth, MaxWidth)
        MinHeight = Math.Min(MinHeight, MaxHeight)
        If Not Double.IsNaN(Width) Then Width = Math.Min(Width, MaxWidth)
        If Not Double.IsNaN(Height) Then Height = Math.Min(Height, MaxHeight)
        Dim handle = New WindowInteropHelper(Me).Handle
        SetWindowLong(handle, -16, GetWindowLong(handle, -16) And Not &H10000)
        SetWindowPos(handle, IntPtr.Zero, 0, 0, 0, 0, 55UI)
        _source = HwndSource.FromHwnd(handle)
        _source?.AddHook(AddressOf WindowHook)
    End Sub
    Private _source As HwndSource
    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so two message and parameter pairs are tested. Matching
    ''' messages are marked handled, which skips their default processing. The return value is
    ''' always zero.
    ''' </summary>
    Private Function WindowHook(hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If message = &H112 AndAlso (wParam.ToInt64() And &HFFF0L) = &HF030L OrElse message = &HA3 AndAlso wParam.ToInt64() = 2L Then handled = True
        Return IntPtr.Zero
    End Function
    ''' <summary>
    ''' The flag is set first so dispatcher posts that are still queued exit early. Unsubscribing
    ''' from the shared CultureChanged event stops it from keeping this window alive. The hook is
    ''' removed before base cleanup.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        _localizationClosed = True
        RemoveHandler LocalizationService.CultureChanged, AddressOf ParameterCultureChanged
        _localizedControls.Clear()
        _source?.RemoveHook(AddressOf WindowHook)
        _source = Nothing
        MyBase.OnClosed(e)
    End Sub
#End Region
End Class
