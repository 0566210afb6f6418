' Builds a scrollable, localized Quick Start help window whose text comes from the "QuickStart"
' localization section and whose icons come from ToolbarIconLoader. The constructor sets window
' size, icon and theme brushes, then calls RebuildContent, which throws away the whole visual tree
' and builds it again. It runs again on each AppearanceChanged event and each localization
' refresh, and keeps the vertical scroll position across rebuilds. The helper methods create
' headings, paragraphs, icon rows and width-adapting tile panels from the window's current
' Foreground, FontFamily, FontSize and _darkMode, so RebuildContent sets those before calling
' them. A shared predicate decides whether the dialog opens at startup, and a link in the button
' bar opens the release notes as a modal child.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports RMFreeCore.Localization

Public Class QuickStartDialog
    Inherits ParameterWindow

    ''' <summary>Bump whenever the Quick Start content gains a page that should be shown to users again, even if they have already dismissed the Welcome screen.</summary>
    Public Const ImportantRevision As Integer = 1

    ''' <summary>
    ''' Starts as the constructor argument, but each rebuild overwrites it with
    ''' GeometryColorPicker.IsDark(Me); IconParagraph and the release notes link read it, so it must
    ''' be current before icons are built.
    ''' </summary>
    Private _darkMode As Boolean

    ''' <summary>
    ''' True when the Welcome screen was never shown or the stored revision is older; with
    ''' ImportantRevision = 1, (True, 0) gives True and (True, 1) gives False.
    ''' </summary>
    Public Shared Function ShouldShowOnStartup(welcomeShown As Boolean, revisionSeen As Integer) As Boolean
        Return (Not welcomeShown) OrElse (revisionSeen < ImportantRevision)
    End Function

    ''' <summary>
    ''' Every key is looked up inside the "QuickStart" section; being Shared, other code can use it
    ''' without an instance.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return LocalizationService.T("QuickStart", key)
    End Function

    Public Sub New(Optional darkMode As Boolean = False)
        _darkMode = darkMode

        Title = T("Title")
        Width = 740
        Height = 740
        MinWidth = 360
        MinHeight = 320
        ' Caps the size at the work area minus a 48 px margin but never below the minimum; a 1366
        ' px wide work area gives 1318, a 300 px one gives 360.
        MaxWidth = Math.Max(360, SystemParameters.WorkArea.Width - 48)
        MaxHeight = Math.Max(320, SystemParameters.WorkArea.Height - 48)
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ShowInTaskbar = False
        ResizeMode = ResizeMode.CanResize
        Icon = New BitmapImage(New Uri("pack://application:,,,/WpfRecMin;component/Images/RecMinX.ico", UriKind.Absolute))
        FontFamily = New FontFamily("Segoe UI")
        FontSize = 14.0

        ' AppForegroundBrush must exist before RebuildContent, which binds Foreground to it by
        ' resource reference; the background is recomputed from IsDark on each rebuild instead of
        ' read from here.
        Resources("AppBackgroundBrush") = New SolidColorBrush(If(darkMode,
            Color.FromRgb(&H20, &H22, &H25), Color.FromRgb(&HFA, &HFB, &HFC)))
        Resources("AppForegroundBrush") = New SolidColorBrush(If(darkMode,
            Color.FromRgb(&HEC, &HEF, &HF2), Color.FromRgb(&H1E, &H2B, &H37)))

        ' The first build happens before the handler is attached, so each later AppearanceChanged
        ' event triggers exactly one full rebuild.
        RebuildContent()

        AddHandler AppearanceChanged, Sub() RebuildContent()
    End Sub

    ''' <summary>
    ''' Rebuilding is how new language strings appear, since every text is read through T only while
    ''' the tree is built.
    ''' </summary>
    Protected Overrides Sub RefreshLocalizedContent()
        RebuildContent()
    End Sub

    Private Sub RebuildContent()
        ' On the first call Content is not a DockPanel, so the saved offset is 0.
        Dim existingRoot = TryCast(Content, DockPanel)
        Dim previousScroller As ScrollViewer = If(existingRoot Is Nothing,
            Nothing, existingRoot.Children.OfType(Of ScrollViewer)().FirstOrDefault())
        Dim scrollOffset As Double = If(previousScroller Is Nothing, 0.0, previousScroller.VerticalOffset)

        ' Dark mode is re-detected from the window itself, so a theme change after construction
        ' replaces the constructor's choice.
        Dim darkMode = GeometryColorPicker.IsDark(Me)
        _darkMode = darkMode
        Title = T("Title")
        ' Child elements copy Foreground when they are created, so they pick up a changed brush
        ' only on the next rebuild.
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Background = New SolidColorBrush(If(darkMode,
            Color.FromRgb(&H20, &H22, &H25), Color.FromRgb(&HFA, &HFB, &HFC)))

        Dim root As New DockPanel() With {.Margin = New Thickness(26, 22, 26, 20)}
        ' Sets inherited text properties on the root so elements without explicit values, such as
        ' the button caption, still match the window.
        TextElement.SetForeground(root, Foreground)
        TextElement.SetFontFamily(root, FontFamily)
        TextElement.SetFontSize(root, FontSize)

        ' The button bar is docked at the bottom and added before the scroller, because the root
        ' DockPanel lets its last child fill the remaining space.
        Dim buttonBar As New DockPanel() With {
            .Margin = New Thickness(0, 16, 0, 0),
            .LastChildFill = True
        }

        ' IsDefault and IsCancel are both set, so Enter and Escape each trigger the close handler.
        Dim closeButton As New Button() With {
            .Content = T("Close"),
            .IsDefault = True,
            .IsCancel = True,
            .MinWidth = 100,
            .Padding = New Thickness(16, 7, 16, 7),
            .Margin = New Thickness(16, 0, 0, 0),
            .Foreground = Foreground,
            .Background = New SolidColorBrush(If(darkMode,
                Color.FromRgb(&H37, &H3B, &H40), Colors.White)),
            .BorderBrush = New SolidColorBrush(If(darkMode,
                Color.FromRgb(&H64, &H6B, &H73), Color.FromRgb(&HB0, &HB9, &HC2)))
        }
        AddHandler closeButton.Click, AddressOf OnClose
        ' Close sits on the right; reopenPanel, added last, fills the space to its left.
        DockPanel.SetDock(closeButton, Dock.Right)
        buttonBar.Children.Add(closeButton)

        Dim reopenPanel As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center}
        reopenPanel.Children.Add(New TextBlock() With {
            .Text = T("Reopen"),
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = Foreground,
            .FontFamily = FontFamily,
            .FontSize = 12.0
        })
        ' The link caption is taken from the release notes dialog's own localization, so both
        ' windows show the same title.
        Dim releaseNotesLink As New Hyperlink(New Run(ReleaseNotesDialog.T("Title"))) With {
            .Name = "ReleaseNotesLink",
            .Foreground = New SolidColorBrush(If(darkMode,
                Color.FromRgb(&H70, &HCB, &HFF), Color.FromRgb(&H00, &H5E, &H92)))
        }
        AddHandler releaseNotesLink.Click, AddressOf OnReleaseNotesLinkClick
        Dim releaseNotesText As New TextBlock() With {
            .FontSize = 12.0,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 5, 0, 0)
        }
        releaseNotesText.Inlines.Add(releaseNotesLink)
        reopenPanel.Children.Add(releaseNotesText)
        buttonBar.Children.Add(reopenPanel)
        DockPanel.SetDock(buttonBar, Dock.Bottom)
        root.Children.Add(buttonBar)

        Dim stack As New StackPanel() With {.Margin = New Thickness(0, 0, 12, 0)}

        ' The wordmark keeps a white backing in both themes.
        Dim brandLogo As New Image() With {
            .Name = "BrandLogo",
            .Height = 120,
            .Stretch = System.Windows.Media.Stretch.Uniform,
            .Source = New BitmapImage(New Uri("pack://application:,,,/WpfRecMin;component/Images/RecMinX-wordmark.png", UriKind.Absolute))
        }
        RenderOptions.SetBitmapScalingMode(brandLogo, BitmapScalingMode.HighQuality)
        AutomationProperties.SetName(brandLogo, "RecMin X")
        stack.Children.Add(New Border() With {
            .Background = Brushes.White,
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(12),
            .Margin = New Thickness(0, 0, 0, 18),
            .Child = brandLogo
        })
        stack.Children.Add(New TextBlock() With {
            .Text = T("Heading"),
            .FontSize = 26.0,
            .Foreground = Foreground,
            .FontFamily = FontFamily,
            .FontWeight = FontWeights.SemiBold,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 10)
        })

        AddParagraph(stack, "Intro")
        AddHeading(stack, "ProjectsTitle")
        AddParagraph(stack, "Projects")
        AddHeading(stack, "DocumentsTitle")
        AddParagraph(stack, "DocumentsIntro")
        ' Each pair holds a localization key stem and an icon name; the bold label is read from
        ' the stem plus "Label".
        For Each item In New (Item1 As String, Item2 As String)() {
            ("NewDocument", "new"), ("OpenDocument", "open_rmrx"),
            ("SaveDocument", "rmrx_save"), ("SaveAsDocument", "totsave")}
            stack.Children.Add(IconParagraph(item.Item2, T(item.Item1 & "Label"), T(item.Item1)))
        Next
        AddParagraph(stack, "SceneSaving")
        AddParagraph(stack, "DocumentTabs")
        AddParagraph(stack, "DocumentExample")
        AddHeading(stack, "OpenTitle")
        AddParagraph(stack, "OpenIcons")
        For Each item In New (Item1 As String, Item2 As String)() {
            ("Open", "open_new_project"), ("Add", "open_add_project"), ("Window", "open_view_project")}
            stack.Children.Add(IconParagraph(item.Item2, T(item.Item1 & "Label"), T(item.Item1)))
        Next
        AddHeading(stack, "FormatsTitle")
        AddParagraph(stack, "FormatsIntro")
        Dim formatTiles As WrapPanel = TilePanel()
        ' Format keys carry a "Format." prefix; the "SHP" icon name makes IconParagraph draw a
        ' text tile instead of loading an image.
        For Each format As (Item1 As String, Item2 As String) In New (Item1 As String, Item2 As String)() {
            ("Project", "open_rmrx"), ("Scene", "totopen"), ("Drillholes", "sonopen"),
            ("Blocks", "blkopen"), ("Layers", "capa"), ("Triangles", "t3open"),
            ("Surfaces", "supopen"), ("Lines", "linopen"), ("DatabaseLines", "openlinf"),
            ("Points", "ptsopen"), ("Notes", "notaopen"), ("Shape", "SHP"),
            ("Dxf", "opendxf"), ("Raster", "ima_a")}
            Dim tile = IconParagraph(format.Item2, T("Format." & format.Item1 & "Label"), T("Format." & format.Item1))
            ' 300 is only the starting width; the tile panel's SizeChanged handler narrows tiles
            ' when the panel is smaller.
            tile.Width = 300
            tile.Margin = New Thickness(0, 0, 16, 8)
            formatTiles.Children.Add(tile)
        Next
        stack.Children.Add(formatTiles)
        AddHeading(stack, "DatabasesTitle")
        AddParagraph(stack, "Databases")
        AddHeading(stack, "Mouse3DTitle")
        AddParagraph(stack, "Mouse3DIntro")
        ' Each action becomes a bold label run followed by its description, like an icon row
        ' without the icon.
        For Each action In New String() {"Zoom", "Rotate", "Pan", "ZoomDrag", "Select", "Area", "Frame", "Context", "Modes"}
            Dim paragraph As TextBlock = ParagraphBlock()
            paragraph.Inlines.Add(New Run(T("Mouse3D." & action & "Label") & " ") With {.FontWeight = FontWeights.SemiBold})
            paragraph.Inlines.Add(New Run(T("Mouse3D." & action)))
            stack.Children.Add(paragraph)
        Next
        AddHeading(stack, "EditingTitle")
        AddParagraph(stack, "EditingScope")
        Dim editTiles As WrapPanel = TilePanel()
        For Each elementType In New (Item1 As String, Item2 As String)() {
            ("Vertex", "element_vertex"), ("Edge", "element_edge"),
            ("ContinuousLine", "element_continuousline"), ("Face", "element_face")}
            Dim tile = IconParagraph(elementType.Item2, T("Edit." & elementType.Item1 & "Label"), T("Edit." & elementType.Item1))
            tile.Width = 300
            tile.Margin = New Thickness(0, 0, 16, 8)
            editTiles.Children.Add(tile)
        Next
        stack.Children.Add(editTiles)
        AddParagraph(stack, "EditingSelection")
        stack.Children.Add(IconParagraph("element_move", T("MoveLabel"), T("Move")))
        AddParagraph(stack, "InsertVertex")
        stack.Children.Add(IconParagraph("element_delete", T("DeleteLabel"), T("Delete")))
        AddParagraph(stack, "EditingFinish")
        AddHeading(stack, "ToolsTitle")
        AddParagraph(stack, "Tools")
        AddHeading(stack, "TreeMenuTitle")
        AddParagraph(stack, "TreeMenu")
        AddParagraph(stack, "TreeSections")
        AddParagraph(stack, "TreeTexture")

        ' Horizontal scrolling is disabled so the content gets the viewport's width, which lets
        ' paragraphs wrap and lets the tile panels shrink their tiles.
        Dim scroller As New ScrollViewer() With {
            .Content = stack,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        }
        root.Children.Add(scroller)

        Content = root

        ' Restores the position read from the previous scroller so a theme or language change does
        ' not jump back to the top.
        scroller.ScrollToVerticalOffset(scrollOffset)
    End Sub

    ''' <summary>
    ''' On each resize, every tile gets a width of min(300, panel width − 16), never below 0: a 250
    ''' px panel gives 234 px tiles, a 700 px panel gives 300 px tiles, two per row with their 16 px
    ''' right margins.
    ''' </summary>
    Private Shared Function TilePanel() As WrapPanel
        Dim panel As New WrapPanel()
        AddHandler panel.SizeChanged,
            Sub(sender, args)
                Dim cellWidth As Double = Math.Min(300, Math.Max(0, args.NewSize.Width - 16))
                For Each child As FrameworkElement In panel.Children
                    ' Assigns only when the width differs, which avoids a needless layout pass on
                    ' each child.
                    If child.Width <> cellWidth Then child.Width = cellWidth
                Next
            End Sub
        Return panel
    End Function

    ''' <summary>
    ''' Builds a row with a 32 px icon docked left and a wrapping bold-label-plus-description text
    ''' filling the rest.
    ''' </summary>
    Private Function IconParagraph(iconName As String, label As String, description As String) As DockPanel
        Dim row As New DockPanel() With {
            .Margin = New Thickness(0, 0, 0, 10),
            .LastChildFill = True
        }

        Dim icon As FrameworkElement
        ' "SHP" is the only name drawn as a bordered text tile; every other name goes through
        ' ToolbarIconLoader at size 32 with the current dark flag.
        If iconName = "SHP" Then
            Dim tile As New Border() With {
                .Width = 32,
                .Height = 32,
                .CornerRadius = New CornerRadius(3),
                .BorderThickness = New Thickness(1),
                .BorderBrush = Foreground,
                .Child = New TextBlock() With {
                    .Text = "SHP",
                    .FontSize = 11,
                    .FontWeight = FontWeights.Bold,
                    .Foreground = Foreground,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .HorizontalAlignment = HorizontalAlignment.Center
                }
            }
            icon = tile
        Else
            icon = New Image() With {
                .Width = 32,
                .Height = 32,
                .Stretch = System.Windows.Media.Stretch.Uniform,
                .Source = ToolbarIconLoader.Load(ToolbarIconLoader.ResolvePath(iconName, 32, _darkMode), _darkMode)
            }
        End If
        icon.Margin = New Thickness(0, 2, 12, 0)
        icon.VerticalAlignment = VerticalAlignment.Top
        ' The label doubles as tooltip and automation name, so the icon is identified even without
        ' an image.
        icon.ToolTip = label
        AutomationProperties.SetName(icon, label)
        DockPanel.SetDock(icon, Dock.Left)
        row.Children.Add(icon)

        Dim text As TextBlock = ParagraphBlock()
        ' The row already carries the bottom spacing, so the paragraph's own margin is cleared.
        text.Margin = New Thickness(0)
        text.Inlines.Add(New Run(label & " ") With {.FontWeight = FontWeights.SemiBold})
        text.Inlines.Add(New Run(description))
        row.Children.Add(text)
        Return row
    End Function

    ''' <summary>
    ''' Copies the window's font and foreground at call time, which is why RebuildContent sets them
    ''' before building any text.
    ''' </summary>
    Private Function ParagraphBlock() As TextBlock
        Return New TextBlock() With {
            .Foreground = Foreground,
            .FontFamily = FontFamily,
            .FontSize = FontSize,
            .TextWrapping = TextWrapping.Wrap,
            .LineHeight = 21.0,
            .Margin = New Thickness(0, 0, 0, 10)
        }
    End Function

    ''' <summary>
    ''' Resolves key through T and appends a standard wrapped paragraph.
    ''' </summary>
    Private Sub AddParagraph(panel As StackPanel, key As String)
        Dim text As TextBlock = ParagraphBlock()
        text.Text = T(key)
        panel.Children.Add(text)
    End Sub

    ''' <summary>
    ''' Headings add 10 px above and 8 px below to separate sections.
    ''' </summary>
    Private Sub AddHeading(panel As StackPanel, key As String)
        panel.Children.Add(New TextBlock() With {
            .Text = T(key),
            .FontSize = 17.0,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = Foreground,
            .FontFamily = FontFamily,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 10, 0, 8)
        })
    End Sub


    Private Sub OnClose(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Opens the release notes modally, owned by this window and using the same dark mode flag.
    ''' </summary>
    Private Sub OnReleaseNotesLinkClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New ReleaseNotesDialog(_darkMode) With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

End Class
