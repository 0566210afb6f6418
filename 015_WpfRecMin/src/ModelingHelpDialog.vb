' Builds a modeling help window whose content comes entirely from localized strings in the
' ModelingHelp table. Attach adds a Help button and an F1 handler to a dialog; both open one help
' window per Attach call, or bring the open one to the front. Rebuild recreates the whole layout
' each time the guide, language or appearance changes: command buttons, a guide picker, a topic
' list and a FlowDocumentReader. It fills _headings so that ScrollToTopic can find the heading to
' show. SaveGuide writes the same guide as plain text built by GuideText.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports RMFreeCore.Localization

''' <summary>Localized modeling guide assembled from the ModelingHelp strings.</summary>
Public Class ModelingHelpDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' The order here sets the order of the guide picker, and the constructor accepts only these
    ''' IDs; each ID also needs a case in Topics, or Topics throws.
    ''' </summary>
    Public Shared ReadOnly GuideIds() As String = {"Implicit", "Lithology", "Sections", "RoofBase", "Taubin", "Remeshing", "EconomicBoxes"}
    Private _guide As String
    ''' <summary>
    ''' Every list in Topics contains "Concept", so the reset to this topic after a guide change
    ''' always finds an index in the topic list.
    ''' </summary>
    Private _topic As String = "Concept"
    Private _reader As FlowDocumentReader
    Private _host As DockPanel
    ''' <summary>
    ''' Filled again by every Rebuild, with topic name as key and that topic's heading paragraph as
    ''' value; ScrollToTopic reads it to find the scroll target.
    ''' </summary>
    Private ReadOnly _headings As New Dictionary(Of String, Paragraph)

    ''' <summary>Reports one localized modeling-help string.</summary>
    ''' <param name="key">String key inside the ModelingHelp resource table.</param>
    ''' <param name="args">Format arguments inserted into the localized string.</param>
    ''' <returns>The current language string.</returns>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("ModelingHelp", key, args)
    End Function

    ''' <summary>Reports the ordered help topics for one modeling guide.</summary>
    ''' <param name="guide">Guide identifier.</param>
    ''' <returns>Topic names in document order.</returns>
    Public Shared Function Topics(guide As String) As String()
        ' The order of each array is the order of the sidebar entries, the document headings and
        ' the saved text; an unknown guide throws.
        Select Case guide
            Case "EconomicBoxes" : Return {"Concept", "Parameters", "Output", "Problems"}
            Case "Implicit" : Return {"Choose", "Concept", "Prepare", "Parameters", "Controls", "Placement", "Workflow", "Problems"}
            Case "Lithology" : Return {"Choose", "Concept", "Prepare", "Parameters", "Anisotropy", "Workflow", "Results", "Problems"}
            Case "Sections" : Return {"Choose", "Concept", "Prepare", "Ends", "Guides", "Upper", "Workflow", "Problems"}
            Case "RoofBase" : Return {"Choose", "Concept", "Prepare", "Parameters", "Guides", "Output", "Workflow", "Problems"}
            Case "Taubin" : Return {"Concept", "Source", "Parameters", "Constraints", "Output", "Workflow", "Problems"}
            Case "Remeshing" : Return {"Concept", "Source", "Size", "Limits", "Protection", "Smoothing", "Output", "Workflow", "Problems"}
            Case Else : Throw New ArgumentException("guide")
        End Select
    End Function

    ''' <summary>Resolves a topic of a guide to its localized key prefix.</summary>
    Public Shared Function TopicKey(guide As String, topic As String) As String
        ' "Choose" is shared by all guides, so ("Implicit","Choose") gives "Choose" while
        ' ("Implicit","Workflow") gives "Implicit.Workflow"; the caller appends ".Title" or
        ' ".Body".
        Return If(topic = "Choose", "Choose", guide & "." & topic)
    End Function

    ''' <summary>Formats the whole guide as ordered plain text for saving.</summary>
    Public Shared Function GuideText(guide As String) As String
        Dim text As New StringBuilder(T(guide & ".Title"))
        For Each topic In Topics(guide)
            Dim key = TopicKey(guide, topic)
            ' Each topic adds a blank line, its title, another blank line and its body, so the
            ' file reads title, gap, heading, gap, body, repeated for each topic.
            text.AppendLine().AppendLine().AppendLine(T(key & ".Title")).AppendLine().Append(T(key & ".Body"))
        Next
        Return text.ToString()
    End Function

    ''' <summary>Adds a native Help button to a dialog command row.</summary>
    ''' <param name="owner">Dialog that owns the help window and supplies its theme.</param>
    ''' <param name="buttons">Stable command panel used by the dialog.</param>
    ''' <param name="guide">Guide opened from this dialog.</param>
    Public Shared Sub Attach(owner As ParameterWindow, buttons As Panel, guide As String)
        Dim help = New Button() With {.Name = "ModelingHelpButton", .Padding = New Thickness(9, 6, 9, 6), .Margin = New Thickness(3)}
        Localize(help, ContentProperty, "ModelingHelp", "Help")
        ' The closure holds this variable, so each attached button and F1 handler share one
        ' window; the Closed handler clears it so the next request creates a new one.
        Dim dialog As ModelingHelpDialog = Nothing
        Dim openHelp As Action = Sub()
                                     If dialog IsNot Nothing Then
                                         dialog.Activate()
                                         Return
                                     End If

                                     dialog = New ModelingHelpDialog(guide, GeometryColorPicker.IsDark(owner)) With {.Owner = owner}
                                     AddHandler dialog.Closed, Sub() dialog = Nothing
                                     dialog.Show()
                                 End Sub
        AddHandler help.Click, Sub() openHelp()
        ' F1 anywhere in the owner opens help; marking it handled keeps other handlers in the
        ' owner from acting on the same key press.
        AddHandler owner.PreviewKeyDown, Sub(sender, e)
                                             If e.Key = Input.Key.F1 Then
                                                 e.Handled = True
                                                 openHelp()
                                             End If
                                         End Sub
        buttons.Children.Add(help)
    End Sub

    Public Sub New(guide As String, Optional darkMode As Boolean = False)
        ' Validation comes first, so an unknown guide fails before any window state is set.
        If Not GuideIds.Contains(guide) Then Throw New ArgumentException("guide")
        _guide = guide
        Width = 1040 : Height = 780
        MinWidth = 720 : MinHeight = 480
        ' The window is kept 40 pixels inside the work area, but never below the minimum size,
        ' even on small screens.
        MaxWidth = Math.Max(720, SystemParameters.WorkArea.Width - 40)
        MaxHeight = Math.Max(480, SystemParameters.WorkArea.Height - 40)
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' Both brushes go into the window resources before Rebuild, because Rebuild reads them
        ' with FindResource.
        Resources("AppBackgroundBrush") = New SolidColorBrush(If(darkMode, Color.FromRgb(32, 34, 37), Color.FromRgb(250, 251, 252)))
        Resources("AppForegroundBrush") = New SolidColorBrush(If(darkMode, Color.FromRgb(236, 239, 242), Color.FromRgb(30, 43, 55)))
        Rebuild()
        AddHandler AppearanceChanged, Sub() Rebuild()
    End Sub

    Protected Overrides Sub RefreshLocalizedContent()
        Rebuild()
    End Sub

    Private Sub Rebuild()
        ' Returns while no guide is set, so a refresh that arrives before the constructor assigns
        ' _guide does nothing.
        If _guide Is Nothing Then Return
        Title = T("Title")
        Dim foregroundBrush = CType(FindResource("AppForegroundBrush"), Brush)
        Dim backgroundBrush = CType(FindResource("AppBackgroundBrush"), Brush)
        Background = backgroundBrush : Foreground = foregroundBrush
        ' The host panel is created once and then emptied on later rebuilds, so the old controls
        ' and their handlers are discarded with it.
        If _host Is Nothing Then
            _host = New DockPanel With {.Margin = New Thickness(16)} : Content = _host
        Else
            _host.Children.Clear()
        End If

        Dim commands As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
        Dim save = New Button() With {.Name = "ModelHelpSave", .Content = T("Save"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        Dim cancel = New Button() With {.Content = T("Close"), .IsCancel = True, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        AddHandler save.Click, AddressOf SaveGuide
        AddHandler cancel.Click, Sub() Close()
        commands.Children.Add(save) : commands.Children.Add(cancel)
        ' DockPanel gives its last child the space that is left. The command row and the sidebar
        ' are therefore added before the reader, so the reader fills the rest.
        DockPanel.SetDock(commands, Dock.Bottom)
        _host.Children.Add(commands)

        Dim contents As New DockPanel With {.Width = 235, .Margin = New Thickness(0, 0, 14, 0)}
        Dim guides = New ComboBox() With {.Name = "ModelHelpGuides", .Foreground = Brushes.Black, .Background = Brushes.White, .Margin = New Thickness(0, 0, 0, 10)}
        For Each item In GuideIds
            guides.Items.Add(New ComboBoxItem() With {.Content = T(item & ".Title"), .Tag = item})
        Next
        ' The index is set before the SelectionChanged handler is attached, so this selection does
        ' not start another Rebuild.
        guides.SelectedIndex = Array.IndexOf(GuideIds, _guide) : guides.ToolTip = T(_guide & ".Title")
        DockPanel.SetDock(guides, Dock.Top)
        contents.Children.Add(guides)

        Dim topicList As New ListBox() With {.Name = "ModelHelpTopics", .Background = backgroundBrush, .Foreground = foregroundBrush, .BorderThickness = New Thickness(0)}
        For Each topic In Topics(_guide)
            topicList.Items.Add(New ListBoxItem() With {.Tag = topic, .Padding = New Thickness(8), .Content = New TextBlock() With {.Text = T(TopicKey(_guide, topic) & ".Title"), .TextWrapping = TextWrapping.Wrap}})
        Next
        contents.Children.Add(topicList) : DockPanel.SetDock(contents, Dock.Left) : _host.Children.Add(contents)

        _reader = New FlowDocumentReader() With {.Name = "ModelHelpReader", .ViewingMode = FlowDocumentReaderViewingMode.Scroll, .IsPageViewEnabled = False, .IsTwoPageViewEnabled = False, .IsFindEnabled = True, .IsPrintEnabled = True, .Background = backgroundBrush, .Foreground = foregroundBrush, .MinZoom = 80, .MaxZoom = 180}
        ' The very large column width keeps the flow document in one column across the whole
        ' viewer.
        Dim document As New FlowDocument With {.Background = backgroundBrush, .Foreground = foregroundBrush, .FontFamily = New FontFamily("Segoe UI"), .FontSize = 15, .LineHeight = 23, .PagePadding = New Thickness(22), .ColumnWidth = 10000}
        document.Blocks.Add(New Paragraph(New Run(T(_guide & ".Title"))) With {.FontSize = 26, .FontWeight = FontWeights.SemiBold})
        _headings.Clear()
        For Each topic In Topics(_guide)
            Dim key = TopicKey(_guide, topic)
            Dim heading = New Paragraph(New Run(T(key & ".Title"))) With {.FontSize = 20, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 22, 0, 8)}
            _headings.Add(topic, heading) : document.Blocks.Add(heading)
            ' Paragraphs in a body are split on blank lines, and empty pieces are dropped;
            ' "A\n\nB" gives two paragraphs.
            For Each bodyText In T(key & ".Body").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                document.Blocks.Add(New Paragraph(New Run(bodyText)) With {.Margin = New Thickness(0, 0, 0, 12)})
            Next
        Next
        _reader.Document = document : _host.Children.Add(_reader)
        AddHandler guides.SelectionChanged, Sub()
                                                ' Picking another guide starts again at its Concept
                                                ' topic and rebuilds the whole window, which also
                                                ' replaces this combo box.
                                                _guide = CStr(CType(guides.SelectedItem, ComboBoxItem).Tag) : _topic = "Concept" : Rebuild()
                                            End Sub
        AddHandler topicList.SelectionChanged, Sub()
                                                   Dim item = TryCast(topicList.SelectedItem, ListBoxItem)
                                                   If item IsNot Nothing Then _topic = CStr(item.Tag) : ScrollToTopic()
                                               End Sub
        ' This raises the topic handler that is already attached. At that moment the reader is
        ' usually not loaded, so the scroll is dropped; the Loaded handler below runs it again.
        topicList.SelectedIndex = Array.IndexOf(Topics(_guide), _topic)
        AddHandler _reader.Loaded, Sub() ScrollToTopic()
    End Sub

    Private Sub ScrollToTopic()
        ' The reader and topic are copied now. When the queued work runs, it gives up if a rebuild
        ' or another selection has replaced them in the meantime.
        Dim reader = _reader, topic = _topic
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, CType(Sub()
                                                                          If Not ReferenceEquals(reader, _reader) OrElse Not reader.IsLoaded OrElse topic <> _topic Then Return

                                                                          ' Forcing layout makes sure the viewer's visual tree
                                                                          ' and text positions exist before they are searched
                                                                          ' and measured.
                                                                          reader.UpdateLayout()
                                                                          Dim viewer = DocumentScroll(reader)
                                                                          If viewer Is Nothing Then Return

                                                                          ' Scrolling to the top first makes the character
                                                                          ' rectangle equal to the heading's distance from the
                                                                          ' start of the document. Subtracting the page
                                                                          ' padding leaves the heading that far below the top
                                                                          ' edge, and the result is clamped at zero.
                                                                          viewer.ScrollToTop()
                                                                          reader.UpdateLayout()
                                                                          Dim rectangle = _headings(topic).ContentStart.GetCharacterRect(LogicalDirection.Forward)
                                                                          If Not rectangle.IsEmpty Then viewer.ScrollToVerticalOffset(Math.Max(0, rectangle.Top - reader.Document.PagePadding.Top))
                                                                      End Sub, Action))
    End Sub

    ''' <summary>
    ''' Searches depth-first for the first ScrollViewer that has something to scroll; a viewer with
    ''' ScrollableHeight 0 is skipped and its children are searched. It returns Nothing when the
    ''' whole document fits, and then no scroll happens.
    ''' </summary>
    Private Shared Function DocumentScroll(root As DependencyObject) As ScrollViewer
        Dim scroll = TryCast(root, ScrollViewer)
        If scroll IsNot Nothing AndAlso scroll.ScrollableHeight > 0 Then Return scroll
        For index = 0 To VisualTreeHelper.GetChildrenCount(root) - 1
            Dim child = DocumentScroll(VisualTreeHelper.GetChild(root, index))
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

    Private Sub SaveGuide(sender As Object, e As RoutedEventArgs)
        ' Characters that are not allowed in file names are replaced, so a "/" in the localized
        ' title becomes "_" in the suggested name.
        Dim fileName = T(_guide & ".Title")
        For Each item In IO.Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(item, "_"c)
        Next
        Dim dialog As New Microsoft.Win32.SaveFileDialog() With {.Title = T("Save"), .Filter = T("TextFilter"), .DefaultExt = ".txt", .FileName = "RecMin-" & fileName & ".txt"}
        If Not dialog.ShowDialog(Me) Then Return
        Try
            ' UTF8Encoding(True) writes a byte order mark at the start of the file.
            IO.File.WriteAllText(dialog.FileName, GuideText(_guide), New UTF8Encoding(True))
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' Only I/O and access errors are reported to the user; any other exception is passed
            ' on to the caller.
            MessageBox.Show(Me, T("SaveFailed", ex.Message), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
