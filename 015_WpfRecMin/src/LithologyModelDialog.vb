' Builds the advanced and implicit settings panels of the lithology dialog and keeps the manual
' implicit control points for the category being edited. Control points live in _manualControls,
' which always belongs to _manualCategoryKey. SwitchImplicitCategory swaps the list in and out of
' _controlsByCategory whenever the checked category changes. Adding or removing a point refreshes
' the visible list and then calls ParametersChanged. In advanced mode, edits to spacing, tolerance
' or continuity redraw the contact guide lines on the overlay. ApplyModelColors recolours segments
' from the stored palette, using keys built by CategoryColorKey.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Shapes
Imports Media3D = System.Windows.Media.Media3D
Imports MelviLor
Imports GalvaRo
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Both tables are keyed by project. Because ConditionalWeakTable holds its keys weakly, an
    ''' entry does not keep its project alive. The WeakReference value also lets the dialog itself
    ''' be collected.
    ''' </summary>
    Private Shared ReadOnly LinkDialogs As New ConditionalWeakTable(Of ProyectoGeom, WeakReference(Of LithologyModelDialog))
    Private Shared ReadOnly AdvancedLinkDialogs As New ConditionalWeakTable(Of ProyectoGeom, WeakReference(Of LithologyModelDialog))

    Private _linkMemory As ImplicitLinkMemory
    Private _linksEdited As Boolean
    Private _linksSavedBeforeClosing As Boolean
    Private _invalidLinkRange As Boolean
    Private _linkWarningShown As Boolean
    Private _linkConflictCount As Integer
    Private _changingLink As Boolean
    Private _firstLinkInterval As LithologySegment
    Private _firstLinkFraction As Double
    Private _confirmLinkContradictions As Func(Of String, Boolean)
    Private _center As Point3D
    Private _drag As Point?
    Private _rotateView As Boolean
    Private _dragRadii() As Double
    Private _handleCenter As Point?
    Private _dragLength As Double
    Private _dragStartDistance As Double
    Private _rotationAxes() As Point3D
    Private _rotationNormal As Media3D.Vector3D
    Private _rotationStart As Media3D.Vector3D
    Private _rotationTangent As Vector
    Private _rotationUsePlane As Boolean

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _preferences As LithologyModelPreferences
    Private ReadOnly _implicitMode As Boolean
    Private ReadOnly _advancedMode As Boolean
    Private _implicitResult As ImplicitLithologyResult

    Private ReadOnly _holeChoices As SondeoModelChoices
    Private _activityRefreshPending As Boolean
    Private _result As LithologyModelResult
    ''' <summary>
    ''' A non-Nothing value marks a running calculation. AddImplicitControl and
    ''' RemoveImplicitControl refuse to edit controls while it is set.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    Private ReadOnly _backgroundCalculation As BackgroundCalculation
    Private _closingRequested As Boolean

    Private Const WorkspaceSection As String = "LithologyWorkspace"
    ''' <summary>
    ''' Marks the overlay lines drawn by DrawAdvancedContactGuides, so a redraw removes only those
    ''' lines and leaves the other overlay content alone.
    ''' </summary>
    Private Const AdvancedGuideTag As String = "AdvancedContactGuide"

    Private _workspaceSectionKey As String
    Private _workspaceSectionStart As Integer

    ''' <summary>
    ''' The values are written with G12 in the current culture, the same culture the Read functions
    ''' parse with, so they round-trip. Each keystroke or click on these inputs triggers a full
    ''' redraw of the guides.
    ''' </summary>
    Private Sub CreateAdvancedSettings(stored As LithologyModelParameters)
        Label(_settings, "ImplicitAdvancedSpacing")
        _advancedSpacing.Text = stored.AdvancedControlSpacing.ToString("G12", CultureInfo.CurrentCulture)
        _settings.Children.Add(_advancedSpacing)
        Label(_settings, "ImplicitAdvancedSpacingHint")
        Label(_settings, "ImplicitAdvancedContactTolerance")
        _advancedContactTolerance.Text = stored.AdvancedContactTolerance.ToString("G12", CultureInfo.CurrentCulture)
        _settings.Children.Add(_advancedContactTolerance)
        Label(_settings, "ImplicitAdvancedContactToleranceHint")
        Localize(_advancedRequireContinuity, ContentProperty, "LithologyModel", "ImplicitAdvancedRequireContinuity")
        _advancedRequireContinuity.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        _settings.Children.Add(_advancedRequireContinuity)
        Label(_settings, "ImplicitAdvancedContinuityHint")
        AddHandler _advancedSpacing.TextChanged, Sub() DrawAdvancedContactGuides()
        AddHandler _advancedContactTolerance.TextChanged, Sub() DrawAdvancedContactGuides()
        AddHandler _advancedRequireContinuity.Click, Sub() DrawAdvancedContactGuides()
    End Sub

    ''' <summary>
    ''' Zero is accepted. Negative, NaN, infinite or unparseable text throws ArgumentException with
    ''' the key "InvalidParameters". Parsing follows the current culture, so "1,5" reads as 1.5
    ''' under a comma-decimal culture.
    ''' </summary>
    Private Function ReadAdvancedSpacing() As Double
        Dim r As Double
        If Not Double.TryParse(_advancedSpacing.Text, NumberStyles.Float, CultureInfo.CurrentCulture, r) OrElse
           Not IsFinite(r) OrElse r < 0 Then
            Throw New ArgumentException("InvalidParameters")
        End If
        Return r
    End Function

    ''' <summary>
    ''' Applies the same rules as ReadAdvancedSpacing: zero is allowed, and negative or non-finite
    ''' input throws "InvalidParameters".
    ''' </summary>
    Private Function ReadAdvancedContactTolerance() As Double
        Dim r As Double
        If Not Double.TryParse(_advancedContactTolerance.Text, NumberStyles.Float, CultureInfo.CurrentCulture, r) OrElse
           Not IsFinite(r) OrElse r < 0 Then
            Throw New ArgumentException("InvalidParameters")
        End If
        Return r
    End Function

    ''' <summary>
    ''' Does nothing outside advanced mode. For each interval link, consecutive contact sections are
    ''' joined by one top line and one bottom line, so n sections give at most 2(n-1) lines.
    ''' </summary>
    Private Sub DrawAdvancedContactGuides()
        If Not _advancedMode Then Return
        ' ToArray takes a snapshot, so removing children does not change the collection while it
        ' is being enumerated.
        For Each oldGuide In _overlay.Children.OfType(Of Line)().Where(Function(x) AdvancedGuideTag.Equals(x.Tag)).ToArray()
            _overlay.Children.Remove(oldGuide)
        Next
        Try
            Dim options = ReadOptions(False)
            For Each l In _intervalLinks
                Dim sections = ImplicitIntervalLinks.ContactSections(l, options)
                For i = 1 To sections.Length - 1
                    ' The top chain is drawn in green and the bottom chain in orange-red.
                    For Each useTop In {True, False}
                        Dim a = Project(ToScene(If(useTop, sections(i - 1).Top, sections(i - 1).Bottom)))
                        Dim b = Project(ToScene(If(useTop, sections(i).Top, sections(i).Bottom)))
                        ' A segment is left out when either end point cannot be projected onto the
                        ' view.
                        If a IsNot Nothing AndAlso b IsNot Nothing Then
                            _overlay.Children.Add(New Line() With {
                                .X1 = a.Value.X, .Y1 = a.Value.Y, .X2 = b.Value.X, .Y2 = b.Value.Y, .Stroke = If(useTop, Brushes.LimeGreen, Brushes.OrangeRed), .StrokeThickness = 2, .IsHitTestVisible = False, .Tag = AdvancedGuideTag})
                        End If
                    Next
                Next
            Next
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Builds a key such as "Implicit/&lt;field&gt;/&lt;category&gt;/Source/000000FF" for a source
    ''' colour of 255. If the category has no entry in _categorySourceColors, TryGetValue leaves
    ''' source at 0, which gives "00000000". The mode prefix keeps implicit and block palettes
    ''' apart.
    ''' </summary>
    Private Function CategoryColorKey(category As String) As String
        Dim source As Integer
        _categorySourceColors.TryGetValue(category, source)
        Return (If(_implicitMode, "Implicit/", "Blocks/")) & FieldName() & "/" & category & "/Source/" & source.ToString("X8")
    End Function

    ''' <summary>
    ''' Reads the palette once and returns new segments, leaving the input unchanged. A segment
    ''' keeps its own ColorArgb when the palette has no entry for its key. All other fields are
    ''' copied through as they are.
    ''' </summary>
    Private Function ApplyModelColors(samples As IEnumerable(Of LithologySegment)) As LithologySegment()
        Dim palette = ModelColors.ReadPalette()
        Return samples.Select(Function(s)
                                  Dim argb As Integer
                                  If Not palette.TryGetValue(CategoryColorKey(s.Category), argb) Then argb = s.ColorArgb
                                  Return New LithologySegment(s.A, s.B, s.Category, argb, s.Borehole, s.BoreholeKey)
                              End Function).ToArray()
    End Function

    Private Sub CreateImplicitSettings()
        BeginWorkspaceSection("Regularization")
        Localize(_regularizationCaption, TextBlock.TextProperty, "LithologyModel", "ImplicitRegularization")
        _regularizationCaption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        _settings.Children.Add(_regularizationCaption)
        ' The default regularization is 0.00001, formatted in the current culture so the same
        ' culture can parse it back.
        _regularization.Text = (0.00001).ToString("G", CultureInfo.CurrentCulture)
        _settings.Children.Add(_regularization)
        AddHandler _regularization.TextChanged, AddressOf RegularizationTextChanged
        BeginWorkspaceSection("Controls")
        Label(_settings, "ImplicitControls")
        ' The order matters. Index 0 is explore, indexes 1 to 3 map to Interior, Exterior and
        ' Contact in AddImplicitControl, and index 4 joins intervals.
        For Each action In {"ImplicitExplore", "ImplicitInterior", "ImplicitExterior", "ImplicitContact", "ImplicitJoinIntervals"}
            Dim item = LocalizedChoice("LithologyModel", action)
            If action <> "ImplicitExplore" Then
                ' In advanced mode, the three point actions use "...AdvancedHint" tooltip keys,
                ' while joining intervals always uses its plain hint.
                Localize(item, ToolTipProperty, "LithologyModel", If(_advancedMode AndAlso action <> "ImplicitJoinIntervals", action & "AdvancedHint", action & "Hint"))
            End If
            _controlAction.Items.Add(item)
        Next
        _controlAction.SelectedIndex = 0
        AddHandler _controlAction.SelectionChanged, AddressOf ControlActionSelectionChanged
        Dim coordinates As New Grid()
        ' Column index equals axis index, so _controlCoordinates(0..2) line up with X, Y and Z.
        For axis = 0 To 2
            coordinates.ColumnDefinitions.Add(New ColumnDefinition())
            Dim column As New StackPanel()
            Dim caption As New TextBlock() With {.Text = (New String() {"X", "Y", "Z"})(axis)}
            caption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            column.Children.Add(caption)
            Dim box = _controlCoordinates(axis)
            box.Text = "0"
            box.Foreground = Brushes.Black
            box.Background = Brushes.White
            box.Margin = New Thickness(2)
            column.Children.Add(box)
            Grid.SetColumn(column, axis)
            coordinates.Children.Add(column)
            AddHandler box.TextChanged, AddressOf ControlCoordinateTextChanged
        Next
        _settings.Children.Add(coordinates)
        Dim addCoordinate = Localized(New Button() With {.Content = T("ImplicitAddCoordinate"), .Padding = New Thickness(5), .Margin = New Thickness(0, 3, 0, 3)}, ContentProperty, "LithologyModel", "ImplicitAddCoordinate")
        AddHandler addCoordinate.Click, AddressOf AddCoordinateClicked
        _settings.Children.Add(addCoordinate)
        _settings.Children.Add(_controlList)
        Dim buttons As New WrapPanel()
        Dim deleteControl = Localized(New Button() With {.Content = T("ImplicitDeleteControl"), .Padding = New Thickness(5), .Margin = New Thickness(2)}, ContentProperty, "LithologyModel", "ImplicitDeleteControl")
        Dim clearControls = Localized(New Button() With {.Content = T("ImplicitClearControls"), .Padding = New Thickness(5), .Margin = New Thickness(2)}, ContentProperty, "LithologyModel", "ImplicitClearControls")
        AddHandler deleteControl.Click, AddressOf DeleteControlClicked
        AddHandler clearControls.Click, AddressOf ClearControlsClicked
        buttons.Children.Add(deleteControl)
        buttons.Children.Add(clearControls)
        _settings.Children.Add(buttons)
        AddHandler _controlList.SelectionChanged, AddressOf ControlListSelectionChanged
        ' Pressing Delete in the list removes only the selected control. It is marked handled so
        ' the key goes no further.
        AddHandler _controlList.KeyDown, Sub(s, e)
                                             If e.Key = Key.Delete Then
                                                 RemoveImplicitControl(False)
                                                 e.Handled = True
                                             End If
                                         End Sub
        ' Escape anywhere in the window drops a half-made link and returns to explore mode.
        ' DrawHandles then redraws without the pending link start.
        AddHandler PreviewKeyDown, Sub(s, e)
                                       If e.Key = Key.Escape Then
                                           _firstLinkInterval = Nothing
                                           _controlAction.SelectedIndex = 0
                                           DrawHandles()
                                       End If
                                   End Sub
        Label(_settings, "ImplicitControlHint")
        CreateImplicitLinksSettings()
    End Sub

    ''' <summary>
    ''' Unlike the advanced readers, negative values are allowed here. Only unparseable or
    ''' non-finite text throws "InvalidImplicitControl".
    ''' </summary>
    Private Shared Function ReadControlNumber(text As String) As Double
        Dim r As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, r) OrElse
           Not IsFinite(r) Then
            Throw New ArgumentException("InvalidImplicitControl")
        End If
        Return r
    End Function

    ''' <summary>
    ''' Adds a point only when no calculation is running and the chosen action is 1 to 3. For
    ''' example, index 2 maps through the array at index 1 to Exterior.
    ''' </summary>
    Private Sub AddImplicitControl(position As Point3D)
        If _cancellation IsNot Nothing OrElse _controlAction.SelectedIndex <= 0 OrElse _controlAction.SelectedIndex > 3 Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitChooseControl")
            Return
        End If
        ' The category is synced first. If zero or several categories are checked, the key is
        ' empty and the point is refused.
        SwitchImplicitCategory()
        If _manualCategoryKey.Length = 0 Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitOneCategory")
            Return
        End If
        Dim kind = (New ImplicitControlKind() {ImplicitControlKind.Interior, ImplicitControlKind.Exterior, ImplicitControlKind.Contact})(_controlAction.SelectedIndex - 1)
        ' Positions are compared with Equals, so only an exact match counts as the same place. A
        ' match with the same kind reports a duplicate and a match with another kind reports a
        ' conflict; in both cases nothing is added.
        Dim existing = _manualControls.FirstOrDefault(Function(c) c.Position.Equals(position))
        If existing IsNot Nothing Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel", If(existing.Kind = kind, "ImplicitDuplicateControl", "ConflictingImplicitControls"))
            Return
        End If
        _manualControls.Add(New ImplicitControl(position, kind, "Manual", False, 1))
        RefreshImplicitControlList()
        ' Selects the new last entry so the point just added is highlighted.
        _controlList.SelectedIndex = _manualControls.Count - 1
        ParametersChanged()
    End Sub

    ''' <summary>
    ''' The key is the field name, a NUL separator and the category tag. It is set only when exactly
    ''' one category is checked, otherwise it is empty. When the key is unchanged, under a
    ''' case-insensitive comparison, nothing happens.
    ''' </summary>
    Private Sub SwitchImplicitCategory()
        If Not _implicitMode Then Return
        Dim checkedBoxes = _categories.Children.OfType(Of CheckBox)().Where(Function(c) CBool(c.IsChecked)).ToArray()
        Dim categoryKey = If(checkedBoxes.Length = 1, FieldName() & vbNullChar & CStr(checkedBoxes(0).Tag), "")
        If Not String.Equals(categoryKey, _manualCategoryKey, StringComparison.OrdinalIgnoreCase) Then
            If _manualCategoryKey.Length > 0 Then
                ' ToList stores a copy, so later edits to _manualControls do not change the saved
                ' set. An empty key is never stored.
                _controlsByCategory(_manualCategoryKey) = _manualControls.ToList()
            End If
            _manualControls.Clear()
            _manualCategoryKey = categoryKey
            ' Observations are cleared because they belonged to the previous category.
            _observations = Array.Empty(Of ImplicitControl)()
            If _controlsByCategory.ContainsKey(categoryKey) Then
                _manualControls.AddRange(_controlsByCategory(categoryKey))
            End If
            SwitchImplicitLinksCategory()
            RefreshImplicitControlList()
        End If
    End Sub

    ''' <summary>
    ''' Rows are numbered from 1 in the form "3 · Contact · x, y, z", using G8. Row indexes match
    ''' _manualControls indexes, and RemoveImplicitControl relies on that.
    ''' </summary>
    Private Sub RefreshImplicitControlList()
        _controlList.Items.Clear()
        For i = 0 To _manualControls.Count - 1
            Dim c = _manualControls(i)
            Dim kindKey = If(c.Kind = ImplicitControlKind.Interior, "ImplicitInterior", If(c.Kind = ImplicitControlKind.Exterior, "ImplicitExterior", "ImplicitContact"))
            _controlList.Items.Add((i + 1).ToString() & " · " & T(kindKey) & " · " &
                                   c.Position.X.ToString("G8", CultureInfo.CurrentCulture) & ", " &
                                   c.Position.Y.ToString("G8", CultureInfo.CurrentCulture) & ", " &
                                   c.Position.Z.ToString("G8", CultureInfo.CurrentCulture))
        Next
    End Sub

    ''' <summary>
    ''' Ignored while a calculation runs. For a single removal, nothing happens when no row is
    ''' selected. Otherwise the list is rebuilt and ParametersChanged is called.
    ''' </summary>
    Private Sub RemoveImplicitControl(all As Boolean)
        If _cancellation IsNot Nothing Then Return
        If all Then
            _manualControls.Clear()
        Else
            If _controlList.SelectedIndex < 0 Then Return
            _manualControls.RemoveAt(_controlList.SelectedIndex)
        End If
        RefreshImplicitControlList()
        ParametersChanged()
    End Sub

End Class
