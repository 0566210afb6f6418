' Shows a WPF editor for one note's name, text, font, colours, outline, background and 3D
' position, and turns the edited fields into a NoteEntity and a name on save. The constructor
' builds and fills every control from the incoming entity. It then snapshots the starting
' appearance, so ReadCommonChanges can report only the fields the user has changed. That diff
' drives the apply-to-all button, which appears when several notes are being edited. Saving
' validates through ReadParameters, stores the outline and background choice in the appearance
' preferences, and only then sets DialogResult. Subclasses can call BuildNoteWorkspace to move the
' same controls into a tabbed layout.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Color = System.Drawing.Color
Imports GarmeRen
Imports MelviLor
Imports RMFreeForms

Public Class NoteDialog 'Add Note dialog
    Inherits ParameterWindow

    ''' <summary>Translates a key of the Notes section.</summary>
    Public Shared Function T(ByVal key As String, ParamArray args() As Object) As String
        ' Every key is looked up in the "Notes" section, and args fill any placeholders in the
        ' translated text, as with the note count in "ApplyAll".
        Return RMFreeCore.Localization.LocalizationService.T("Notes", key, args)
    End Function

    Private ReadOnly _name As New TextBox()
    ''' <summary>
    ''' Protected so subclasses can reach it; BuildNoteWorkspace later clears the fixed height so
    ''' the box can stretch.
    ''' </summary>
    Protected ReadOnly _text As New TextBox() With {.AcceptsReturn = True, .AcceptsTab = True, .Height = 125, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
    Protected ReadOnly EditorPanel As New StackPanel() With {.Margin = New Thickness(14)}
    Protected ReadOnly SaveNoteButton As Button
    Private ReadOnly _font As New ComboBox() With {.IsTextSearchEnabled = True, .MaxDropDownHeight = 260}
    Private ReadOnly _size As New TextBox()
    Private ReadOnly _bold As New CheckBox()
    Private ReadOnly _italic As New CheckBox()
    Private ReadOnly _outline As New ComboBox()
    Private ReadOnly _transparent As New CheckBox()
    Private ReadOnly _background As New Button() With {.Height = 28, .Width = 55, .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _preferences As NoteAppearancePreferences
    ''' <summary>
    ''' Holds the opaque background colour even while Transparent is checked; transparency is
    ''' applied only when an appearance is built, where it becomes 0.
    ''' </summary>
    Private _backgroundArgb As Integer
    Private ReadOnly _coordinates As New List(Of TextBox)()
    Private ReadOnly _originalCoordinates() As Double
    Private ReadOnly _originalCoordinateText() As String
    Private ReadOnly _colour As New Button() With {.Height = 28, .Width = 55, .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _error As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
    ''' <summary>
    ''' Foreground colour as a full ARGB value, alpha included, which UpdateColour passes unchanged
    ''' to the swatch.
    ''' </summary>
    Private _argb As Integer
    Private ReadOnly _applyAll As New Button() With {.IsEnabled = False, .Margin = New Thickness(0, 10, 0, 0), .Padding = New Thickness(12, 6, 12, 6)}
    Private ReadOnly _noteCount As Integer
    ''' <summary>
    ''' These snapshot fields are filled at the end of the constructor and are the baseline that
    ''' ReadCommonChanges compares against.
    ''' </summary>
    Private _initialAppearance As NoteEntity
    Private _initialName As String
    Private _initialBackground As Integer
    Private _initialTransparent As Boolean
    ''' <summary>
    ''' Stays False while the constructor runs, so UpdateApplyAll calls made during setup see no
    ''' changes instead of comparing against an empty snapshot.
    ''' </summary>
    Private _appearanceReady As Boolean
    Private _applyToAll As Boolean

    ''' <summary>
    ''' True only when the dialog was closed by the apply-all button rather than by Save.
    ''' </summary>
    Public ReadOnly Property ApplyToAll() As Boolean
        Get
            Return _applyToAll
        End Get
    End Property

    Public Property Note As NoteEntity

    Public Property NoteName As String

    Public Sub New(ByVal name As String, ByVal value As NoteEntity, Optional ByVal preferences As NoteAppearancePreferences = Nothing, Optional ByVal coordinateFormat As String = "G17", Optional ByVal noteCount As Integer = 1)

        Call MyBase.New()

        ' Clamped so a count of zero or less acts as a single note, which keeps the apply-all
        ' button hidden.
        _noteCount = Math.Max(1, noteCount)
        _preferences = If(preferences, New NoteAppearancePreferences(Nothing))
        ' An empty or whitespace note text is treated as a new note and gets the "Add" title; any
        ' other text gets "Edit".
        Title = T(If(String.IsNullOrWhiteSpace(value.Text), "Add", "Edit"))
        Width = 430
        SizeToContent = SizeToContent.Height
        Dim workArea = SystemParameters.WorkArea
        ' Keeps the window 40 units shorter than the work area, so tall content scrolls inside the
        ' ScrollViewer instead of running off screen.
        MaxHeight = workArea.Height - 40
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' The brushes are set locally but bound through resource references, so a later change to
        ' these resources recolours every control that uses them.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Dim panel = EditorPanel
        Content = New ScrollViewer() With {.Content = panel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Dim currentFont = If(String.IsNullOrWhiteSpace(value.FontFamily), "Arial", value.FontFamily)

        ' The note's current font is added before de-duplication, so a family that is not
        ' installed still appears. This is also why the First call below always finds a match.
        Dim fontNames = Media.Fonts.SystemFontFamilies.Select(Function(f) f.Source).Concat(New String() {currentFont}).Distinct(StringComparer.CurrentCultureIgnoreCase).OrderBy(Function(f) f, StringComparer.CurrentCultureIgnoreCase).ToArray()
        _font.ItemsSource = fontNames
        _font.SelectedItem = fontNames.First(Function(f) String.Equals(f, currentFont, StringComparison.CurrentCultureIgnoreCase))
        _name.Text = name
        _text.Text = If(value.Text, "")
        ' A stored size of zero or less shows as 20; TryReadAppearance later accepts only 1 to
        ' 512.
        _size.Text = (If(value.FontSize > 0, value.FontSize, 20)).ToString(CultureInfo.CurrentCulture)
        _bold.Content = T("Bold")
        _bold.IsChecked = value.Bold
        _italic.Content = T("Italic")
        _italic.IsChecked = value.Italic

        For Each item In {("Name", CType(_name, Control)), ("Text", CType(_text, Control)), ("Font", CType(_font, Control)), ("Size", CType(_size, Control))}
            AddField(panel, item.Item1, item.Item2)
        Next

        Dim style = New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 8, 0, 8)}
        For Each control In {_bold, _italic}
            control.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
            control.Margin = New Thickness(0, 0, 20, 0)
            style.Children.Add(control)
        Next
        panel.Children.Add(style)
        _argb = value.ColorArgb
        UpdateColour()
        AddField(panel, "Colour", _colour)
        AddHandler _colour.Click, Sub() PickForegroundColour()

        For Each outline As NoteOutline In [Enum].GetValues(GetType(NoteOutline))
            ' Items follow enum order, so a list index and an enum value are used interchangeably
            ' here and in TryReadAppearance; this holds only if the values run 0, 1, 2 and so on.
            _outline.Items.Add(T("Outline" & CInt(outline)))
        Next
        _outline.SelectedIndex = CInt(value.Outline)
        AddField(panel, "Outline", _outline)
        Dim initialUsesTransparentBackground = Color.FromArgb(value.BackgroundArgb).A = 0
        ' A stored background with alpha 0 counts as transparent. In that case the swatch takes
        ' the preferred background instead, so unchecking Transparent gives a real colour.
        _backgroundArgb = If(initialUsesTransparentBackground, _preferences.Background(), value.BackgroundArgb)
        Dim initialBackground = Color.FromArgb(_backgroundArgb)
        _background.Background = New SolidColorBrush(Media.Color.FromRgb(initialBackground.R, initialBackground.G, initialBackground.B))
        AddField(panel, "Background", _background)
        _transparent.Content = T("Transparent")
        _transparent.IsChecked = Color.FromArgb(value.BackgroundArgb).A = 0
        _transparent.Margin = New Thickness(0, 6, 0, 6)
        _transparent.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(_transparent)

        Dim refreshBackgroundControl = Sub()
                                           ' Transparency and background are usable only when a
                                           ' later outline entry than the first is selected. The
                                           ' background button also needs Transparent to be
                                           ' unchecked.
                                           _transparent.IsEnabled = _outline.SelectedIndex > 0
                                           _background.IsEnabled = _outline.SelectedIndex > 0 AndAlso _transparent.IsChecked <> True
                                       End Sub
        AddHandler _outline.SelectionChanged, Sub() refreshBackgroundControl()
        AddHandler _transparent.Checked, Sub() refreshBackgroundControl()
        AddHandler _transparent.Unchecked, Sub() refreshBackgroundControl()
        refreshBackgroundControl()
        AddHandler _background.Click, Sub() PickBackgroundColour()

        Dim positions() As Double = {value.Position.X, value.Position.Y, value.Position.Z}
        Dim coordinateNames() As String = {"X", "Y", "Z"}
        _originalCoordinates = positions
        ' Each axis is formatted with coordinateFormat, and this text is kept so ReadParameters
        ' can tell which boxes the user left alone.
        _originalCoordinateText = positions.Select(Function(c) c.ToString(coordinateFormat, CultureInfo.CurrentCulture)).ToArray()
        For i As Integer = 0 To 2
            Dim box As New TextBox() With {.Text = _originalCoordinateText(i)}
            _coordinates.Add(box)
            AddField(panel, coordinateNames(i), box)
        Next

        _error.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(_error)
        _applyAll.Content = T("ApplyAll", _noteCount)
        _applyAll.ToolTip = T("ApplyAllHint")
        _applyAll.Visibility = If(_noteCount > 1, Visibility.Visible, Visibility.Collapsed)
        AddHandler _applyAll.Click, Sub() SaveEditor(True)
        panel.Children.Add(_applyAll)
        Dim commands As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        Dim save As New Button() With {.Content = T("Save"), .Padding = New Thickness(12, 5, 12, 5), .IsDefault = True}
        Dim cancel As New Button() With {.Content = T("Cancel"), .Padding = save.Padding, .Margin = New Thickness(8, 0, 0, 0), .IsCancel = True}
        SaveNoteButton = save
        AddHandler save.Click, Sub() SaveEditor(False)
        commands.Children.Add(save)
        commands.Children.Add(cancel)
        panel.Children.Add(commands)
        ' Give the text box keyboard focus so typing can begin immediately.
        AddHandler Loaded, Sub() _text.Focus()
        ' The snapshot is taken after the controls are filled but before the change handlers are
        ' attached, so setting up the controls never counts as a user edit.
        _initialName = ReadName()
        _initialBackground = _backgroundArgb
        _initialTransparent = _transparent.IsChecked
        ' If the stored size fails validation, for example 600, no appearance can be read and the
        ' incoming entity becomes the baseline.
        If Not TryReadAppearance(_initialAppearance) Then
            _initialAppearance = value
        End If
        _appearanceReady = True
        For Each box In {_name, _size}
            AddHandler box.TextChanged, Sub() UpdateApplyAll()
        Next
        AddHandler _font.SelectionChanged, Sub() UpdateApplyAll()
        AddHandler _outline.SelectionChanged, Sub() UpdateApplyAll()
        For Each control In {_bold, _italic, _transparent}
            AddHandler control.Checked, Sub() UpdateApplyAll()
            AddHandler control.Unchecked, Sub() UpdateApplyAll()
        Next
        ' Sets the initial enabled state of the apply-all button, now that the snapshot is ready.
        UpdateApplyAll()
    End Sub

    Private Sub SaveEditor(ByVal applyAll As Boolean)

        ' Apply-all does nothing when no common field differs from the snapshot; no message is
        ' shown in that case.
        If applyAll AndAlso Not ReadCommonChanges().HasChanges Then
            Exit Sub
        End If
        ' ReadParameters fills Note, which the preference save below reads, so the order of these
        ' steps matters.
        If Not CanSaveNote() OrElse Not ReadParameters() Then
            Exit Sub
        End If
        Try
            _preferences.Save(Note.Outline, _backgroundArgb, _transparent.IsChecked)
        Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            _error.Text = T("SavePreferencesFailed")
            Exit Sub
        End Try
        _applyToAll = applyAll
        ' Setting DialogResult closes a window that was shown as a modal dialog.
        DialogResult = True

    End Sub

    Private Function ReadName() As String

        If Not String.IsNullOrWhiteSpace(_name.Text) Then
            Return _name.Text.Trim()
        End If
        ' A blank name falls back to the localized "Title" text.
        Return T("Title")

    End Function

    Private Function TryReadAppearance(ByRef appearance As NoteEntity) As Boolean

        Dim size As Double
        ' The size must parse as a finite number from 1 to 512; "12,5" is read as 12.5.
        If Not Parse(_size.Text, size) OrElse size < 1 OrElse size > 512 Then
            Return False
        End If
        ' Text and Position are left unset here and filled in by ReadParameters. A missing font
        ' selection falls back to "Arial", and an index of -1 becomes outline 0.
        appearance = New NoteEntity With {.FontFamily = If(TryCast(_font.SelectedItem, String), "Arial"), .FontSize = size, .Bold = _bold.IsChecked, .Italic = _italic.IsChecked, .ColorArgb = _argb, .Outline = CType(Math.Max(0, _outline.SelectedIndex), NoteOutline), .BackgroundArgb = If(_transparent.IsChecked, 0, _backgroundArgb)}
        Return True

    End Function

    Public Function ReadCommonChanges() As NoteCommonChanges

        Dim changes As New NoteCommonChanges()
        Dim reference As NoteEntity = Nothing
        ' Returns an empty change set during construction or while the size text is invalid.
        If Not _appearanceReady OrElse Not TryReadAppearance(reference) Then
            Return changes
        End If
        If ReadName() <> _initialName Then changes.Name = ReadName()
        ' Font family names are compared without regard to case, so "arial" and "Arial" count as
        ' no change.
        If Not String.Equals(reference.FontFamily, _initialAppearance.FontFamily, StringComparison.OrdinalIgnoreCase) Then changes.FontFamily = reference.FontFamily
        If reference.FontSize <> _initialAppearance.FontSize Then changes.FontSize = reference.FontSize
        If reference.Bold <> _initialAppearance.Bold Then changes.Bold = reference.Bold
        If reference.Italic <> _initialAppearance.Italic Then changes.Italic = reference.Italic
        If reference.ColorArgb <> _initialAppearance.ColorArgb Then changes.ColorArgb = reference.ColorArgb
        If reference.Outline <> _initialAppearance.Outline Then changes.Outline = reference.Outline
        ' Only the RGB bits are compared, so values that differ only in alpha count as unchanged.
        If (_backgroundArgb And &HFFFFFF) <> (_initialBackground And &HFFFFFF) Then changes.BackgroundArgb = _backgroundArgb
        If _transparent.IsChecked <> _initialTransparent Then changes.Transparent = _transparent.IsChecked
        ' The fallback background is always filled, whether or not the background itself changed.
        changes.BackgroundFallback = _backgroundArgb
        Return changes

    End Function

    Private Sub UpdateApplyAll()

        ' The text box and colour handlers do not trigger this method; only name, size, font,
        ' outline, the check boxes and the two colour pickers do.
        _applyAll.IsEnabled = _noteCount > 1 AndAlso ReadCommonChanges().HasChanges

    End Sub

    ''' <summary>
    ''' A hook that subclasses can override to block saving; here it always allows it.
    ''' </summary>
    Protected Overridable Function CanSaveNote() As Boolean

        Return True

    End Function

    Private Sub AddField(ByVal panel As StackPanel, ByVal key As String, ByVal field As Control)

        Dim label As New TextBlock() With {.Text = T(key), .Margin = New Thickness(0, 5, 0, 3)}
        label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(label)
        ' Text boxes are forced to black on white, whatever the resource brushes say.
        If TypeOf field Is TextBox Then
            field.Foreground = Brushes.Black
            field.Background = Brushes.White
            field.Padding = New Thickness(4)
        End If
        panel.Children.Add(field)

    End Sub

    Private Sub UpdateColour()

        Dim colour As Color = Color.FromArgb(_argb)
        ' Unlike the background swatch, the foreground swatch keeps the colour's alpha.
        _colour.Background = New SolidColorBrush(Media.Color.FromArgb(colour.A, colour.R, colour.G, colour.B))
        UpdateApplyAll()

    End Sub

    ''' <summary>
    ''' On failure this method shows "Invalid" and leaves Note and NoteName unchanged. On success it
    ''' sets both.
    ''' </summary>
    Public Function ReadParameters() As Boolean
        Dim appearance As NoteEntity = Nothing
        Dim c(2) As Double
        If Not TryReadAppearance(appearance) OrElse String.IsNullOrWhiteSpace(_text.Text) Then
            _error.Text = T("Invalid")
            Return False
        End If
        For i As Integer = 0 To 2
            ' An untouched box reuses the exact original double. For example, with format "F2",
            ' 1.23456 displays as "1.23" but is kept as 1.23456 rather than being re-parsed.
            If _coordinates(i).Text = _originalCoordinateText(i) Then
                c(i) = _originalCoordinates(i)
            ElseIf Not Parse(_coordinates(i).Text, c(i)) Then
                _error.Text = T("Invalid")
                Return False
            End If
            ' This checks the reused original value as well, so a stored non-finite coordinate
            ' also blocks saving.
            If Not IsFinite(c(i)) Then
                _error.Text = T("Invalid")
                Return False
            End If
        Next
        NoteName = ReadName()
        appearance.Text = _text.Text
        appearance.Position = New Point3D(c(0), c(1), c(2))
        Note = appearance
        Return True

    End Function

    Private Shared Function Parse(ByVal text As String, ByRef value As Double) As Boolean

        ' Commas become points before parsing, so "1,5" and "1.5" both give 1.5. NaN and
        ' infinities are rejected.
        Return Double.TryParse(text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso IsFinite(value)

    End Function

    Protected ReadOnly Property NoteValidationMessage As TextBlock
        Get
            Return _error
        End Get
    End Property

    Protected Function BuildNoteWorkspace(ByVal section As String) As TabControl

        ' A WPF element can have only one parent, so each control is detached from its current
        ' panel before it is placed again. Controls whose parent is not a Panel are skipped.
        For Each field As FrameworkElement In {_name, _text, _font, _size, _bold, _italic, _outline, _transparent, _background, _colour, _error, _applyAll}.Concat(_coordinates)
            TryCast(field.Parent, Panel)?.Children.Remove(field)
        Next
        ' The _error block is removed here and not re-added below; subclasses can reach it through
        ' NoteValidationMessage.
        EditorPanel.Children.Clear()
        Dim tabs = New TabControl()
        tabs.SetResourceReference(Control.BackgroundProperty, "DialogCanvasBrush")
        Dim addTab As Action(Of String, FrameworkElement) = Sub(key, body)
                                                                body.Margin = New Thickness(0, 12, 0, 0)
                                                                Dim item As New TabItem() With {.Content = body, .Padding = New Thickness(12, 10, 12, 10)}
                                                                Localize(item, HeaderedContentControl.HeaderProperty, section, key)
                                                                tabs.Items.Add(item)
                                                            End Sub

        Dim editor As New DockPanel()
        Dim name = WorkspaceField("Notes", "Name", _name)
        DockPanel.SetDock(name, Dock.Top)
        editor.Children.Add(name)
        ' A NaN height lets the text box size itself. As the last child of the DockPanel, it takes
        ' the space left below the name field.
        _text.Height = Double.NaN
        _text.MinHeight = 120
        _text.Margin = New Thickness(0)
        _text.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        editor.Children.Add(_text)
        addTab("TextTab", WorkspaceCard("Editor", editor, section))

        Dim appearance As New StackPanel()
        Dim fontGrid As New Grid()
        fontGrid.ColumnDefinitions.Add(New ColumnDefinition())
        fontGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(120)})
        Dim font = WorkspaceField("Notes", "Font", _font)
        font.Margin = New Thickness(0, 0, 12, 8)
        fontGrid.Children.Add(font)
        Dim size = WorkspaceField("Notes", "Size", _size)
        size.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetColumn(size, 1)
        fontGrid.Children.Add(size)
        appearance.Children.Add(fontGrid)

        Dim style = New WrapPanel() With {.Margin = New Thickness(0, 0, 0, 12)}
        For Each control In {_bold, _italic}
            control.Margin = New Thickness(0, 0, 20, 0)
            style.Children.Add(control)
        Next
        appearance.Children.Add(style)
        For Each button In {_colour, _background}
            button.Height = 36
            button.Width = 70
            PreserveControlColors(button)
        Next
        Dim colourGrid As New Grid()
        colourGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(120)})
        colourGrid.ColumnDefinitions.Add(New ColumnDefinition())
        colourGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        colourGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim colour = WorkspaceField("Notes", "Colour", _colour)
        colour.Margin = New Thickness(0, 0, 12, 8)
        colourGrid.Children.Add(colour)
        Dim outline = WorkspaceField("Notes", "Outline", _outline)
        outline.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetColumn(outline, 1)
        colourGrid.Children.Add(outline)
        Dim background = WorkspaceField("Notes", "Background", _background)
        Grid.SetRow(background, 1)
        colourGrid.Children.Add(background)
        _transparent.Margin = New Thickness(0, 24, 0, 0)
        Grid.SetRow(_transparent, 1)
        Grid.SetColumn(_transparent, 1)
        colourGrid.Children.Add(_transparent)
        appearance.Children.Add(colourGrid)
        appearance.Children.Add(_applyAll)
        addTab("AppearanceTab", WorkspaceCard("AppearanceTab", WorkspaceScroll(appearance), section))

        Dim position As New StackPanel()
        position.Children.Add(WorkspaceCaption("PositionHint", False, section))
        Dim axes = New Grid()
        For i As Integer = 0 To 2
            axes.ColumnDefinitions.Add(New ColumnDefinition())
            Dim axisField = WorkspaceField("Notes", ({"X", "Y", "Z"})(i), _coordinates(i))
            ' Only the first two axis columns get a right gap of 12.
            axisField.Margin = New Thickness(0, 0, If(i < 2, 12, 0), 0)
            Grid.SetColumn(axisField, i)
            axes.Children.Add(axisField)
        Next
        position.Children.Add(axes)
        addTab("PositionTab", WorkspaceCard("PositionTab", WorkspaceScroll(position), section))
        Return tabs

    End Function

    Private Sub PickForegroundColour()

        Using dialog As New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me))
            dialog.Color = Color.FromArgb(_argb)
            ' Any result other than OK leaves the colour unchanged.
            If GeometryColorPicker.Show(dialog, Me) <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            _argb = dialog.Color.ToArgb()
            UpdateColour()
        End Using

    End Sub

    Private Sub PickBackgroundColour()

        Using dialog As New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me))
            dialog.Color = Color.FromArgb(_backgroundArgb)
            If GeometryColorPicker.Show(dialog, Me) <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            ' The alpha is forced to opaque, so transparency can come only from the check box,
            ' never from the picked colour.
            _backgroundArgb = dialog.Color.ToArgb() Or &HFF000000
            _background.Background = New SolidColorBrush(Media.Color.FromRgb(dialog.Color.R, dialog.Color.G, dialog.Color.B))
            UpdateApplyAll()
        End Using

    End Sub

End Class
