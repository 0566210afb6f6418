' Rebuilds the dialog's upper-limit list, classification controls and category checkboxes from the
' project's holes and surfaces, and fills default model bounds from the captured samples.
' RefreshUpperChoices runs on the UI thread and drops cached results when the hole choices change.
' While a cancellation source exists, it cancels and redraws instead of rebuilding.
' RefreshCategories captures traces and segments for the checked active holes and the selected
' field, then creates one checkbox per category. NumberInput registers text boxes in the shared
' _inputs dictionary, which AutoBounds later rewrites by key while _updating is held true.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    Private Sub RefreshUpperChoices()
        ' Calls from other threads re-post this method through BeginInvoke and return, so controls
        ' are only touched on the dispatcher thread.
        If Not Me.Dispatcher.CheckAccess() Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshUpperChoices))
            Return
        End If
        ' Nothing happens once the dialog is inactive or the project is disposed.
        If Not _active OrElse _project.IsDisposed Then
            Return
        End If
        ' The pending flag stays set across calls, so a change reported here is still handled by a
        ' later call if this one is interrupted.
        If _holeChoices IsNot Nothing AndAlso _holeChoices.Refresh() Then
            _activityRefreshPending = True
        End If
        If _activityRefreshPending Then
            _result = Nothing
            _implicitResult = Nothing
            _samples = Array.Empty(Of LithologySegment)()
            _traces = Array.Empty(Of LineSegment)()
            ' While a computation is running it is cancelled and the scene redrawn, with the flag
            ' left set, so a later call with no cancellation source finishes the refresh.
            If _cancellation IsNot Nothing Then
                _cancellation.Cancel()
                DrawScene()
                Return
            End If
            _activityRefreshPending = False
            RefreshCategories()
            ParametersChanged()
            ' Preview and generate are enabled only when at least one hole checkbox exists.
            _preview.IsEnabled = _holes.Children.Count > 0
            _generate.IsEnabled = _preview.IsEnabled
        End If
        ' The upper-limit list is not rebuilt while a cancellation source is present.
        If _cancellation IsNot Nothing Then
            Return
        End If
        RefreshLocalEllipsoidChoices(True)
        Dim selected = TryCast(_upperLimit.SelectedItem, UpperLimitChoice)
        ' This first entry has no Reference and is the fallback selection.
        Dim choices As New List(Of UpperLimitChoice) From {
            New UpperLimitChoice With {.Name = T("NoUpperLimit")}
        }
        For Each item In SurfaceEnvelopeOperations.Sources(_project)
            choices.Add(New UpperLimitChoice With {
                .Name = T(If(item.Tipo = TipoEntidad.Superficie, "SurfaceChoice", "TriangleChoice"), _project.GetGroup(item.Tipo, item.GroupIndex).Name),
                .Reference = item,
                .Group = _project.GetGroup(item.Tipo, item.GroupIndex)
            })
        Next
        ' Matching is by Reference value. If the no-limit entry was selected, both References are
        ' empty, Nullable.Equals returns true, and the first entry matches.
        Dim current = choices.FirstOrDefault(Function(choice) selected IsNot Nothing AndAlso Nullable.Equals(choice.Reference, selected.Reference))
        ' A previously chosen source that is no longer listed is appended and kept selected rather
        ' than being replaced.
        If selected IsNot Nothing AndAlso selected.Reference.HasValue AndAlso current Is Nothing Then
            choices.Add(selected)
            current = selected
        End If
        _upperLimit.ItemsSource = choices
        _upperLimit.SelectedItem = If(current, choices(0))
    End Sub

    Private Sub AddClassificationControls(stored As LithologyModelParameters)
        If _implicitMode Then
            Return
        End If
        Label(_settings, "Method")
        _method.Items.Add(ParameterWindow.LocalizedChoice("LithologyModel", "NearestMethod"))
        _method.Items.Add(ParameterWindow.LocalizedChoice("LithologyModel", "VoteMethod"))
        ' SelectedIndex is taken from the numeric Method value, so the item order above must
        ' follow that order; index 1 is the vote method.
        _method.SelectedIndex = CInt(stored.Method)
        _settings.Children.Add(_method)
        ' Each value is read by reflection from the property of that name and converted to Double.
        ' The name doubles as the _inputs key, so renaming a property changes the key.
        For Each name As String In {NameOf(stored.Neighbours), NameOf(stored.MinimumNeighbours), NameOf(stored.VotePower)}
            Label(_votePanel, name)
            _votePanel.Children.Add(NumberInput(name, CDbl(GetType(LithologyModelParameters).GetProperty(name).GetValue(stored))))
        Next
        Label(_votePanel, "VoteHint")
        _settings.Children.Add(_votePanel)
        ' The vote settings are shown only for the second method.
        _votePanel.Visibility = If(_method.SelectedIndex = 1, Visibility.Visible, Visibility.Collapsed)
        AddHandler _method.SelectionChanged, Sub()
                                                 UpdateVotePanel()
                                             End Sub
    End Sub

    Private Shared Sub Label(panel As Panel, key As String)
        Dim caption = ParameterWindow.Localized(New TextBlock With {
            .Text = T(key), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 7, 0, 4)
        }, TextBlock.TextProperty, "LithologyModel", key)
        ' A resource reference rather than a fixed brush, so the text follows theme changes.
        caption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(caption)
    End Sub

    Private Function NumberInput(key As String, value As Double) As TextBox
        ' Values are written in G12 with the current culture, so they must be parsed back with the
        ' same culture.
        Dim textBox = New TextBox With {.Text = value.ToString("G12", CultureInfo.CurrentCulture), .Margin = New Thickness(2), .Padding = New Thickness(3), .MinWidth = 65}
        _inputs.Add(key, textBox)
        AddHandler textBox.TextChanged, Sub() InputChanged()
        Return textBox
    End Function

    ''' <summary>
    ''' Only checked boxes whose tagged hole is active count; each Tag must hold a Sondeo.
    ''' </summary>
    Private Function SelectedHoles() As Sondeo()
        Return _holes.Children.OfType(Of CheckBox)().Where(Function(check) CBool(check.IsChecked AndAlso DirectCast(check.Tag, Sondeo).Active)).Select(Function(check) DirectCast(check.Tag, Sondeo)).ToArray()
    End Function

    Private Function FieldName() As String
        Return CStr(DirectCast(_field.SelectedItem, ComboBoxItem).Tag)
    End Function

    Private Sub RefreshCategories()
        ' Skipped only while the window is still being built and no numeric input exists yet.
        ' Once the inputs exist it runs even with _updating set: the constructor calls it on
        ' purpose before it clears _updating.
        If _updating AndAlso _inputs.Count = 0 Then
            Return
        End If
        If _implicitMode Then
            _observations = Array.Empty(Of ImplicitControl)()
        End If
        ' Check states are remembered by tag, ignoring case, and restored after the list is
        ' rebuilt.
        Dim rememberedStates = _categories.Children.OfType(Of CheckBox)().ToDictionary(Function(check) CStr(check.Tag), Function(check) check.IsChecked, StringComparer.OrdinalIgnoreCase)
        _categories.Children.Clear()
        Try
            Dim holes = SelectedHoles()
            ' Traces are emptied first, so a failing capture leaves no stale traces behind.
            _traces = Array.Empty(Of LineSegment)()
            _traces = LithologyModelOperations.CaptureTraces(_project, holes)
            Dim raw = LithologyModelOperations.Capture(_project, holes, FieldName())
            ' The source colour of each category is that of its first raw segment, taken before
            ' model colours are applied.
            _categorySourceColors = raw.GroupBy(Function(segment) segment.Category, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First().ColorArgb, StringComparer.OrdinalIgnoreCase)
            _samples = ApplyModelColors(raw)
            ' Categories appear sorted by name; a category not seen before starts checked.
            For Each group In _samples.GroupBy(Function(segment) segment.Category, StringComparer.OrdinalIgnoreCase).OrderBy(Function(g) g.Key)
                Dim panel = New StackPanel With {.Orientation = Orientation.Horizontal}
                Dim colorButton = New ModelColorButton(ModelColors, CategoryColorKey(group.Key), group.First().ColorArgb)
                ' A colour change reapplies model colours to the current samples and reports the
                ' change.
                AddHandler colorButton.ColorChanged, Sub(argb As Integer)
                                                         _samples = ApplyModelColors(_samples)
                                                         ParametersChanged()
                                                     End Sub
                panel.Children.Add(colorButton)
                panel.Children.Add(New TextBlock With {.Text = group.Key, .VerticalAlignment = VerticalAlignment.Center})
                Dim check = New CheckBox With {.Content = panel, .HorizontalContentAlignment = HorizontalAlignment.Stretch, .Tag = group.Key, .IsChecked = If(rememberedStates.ContainsKey(group.Key), rememberedStates(group.Key), True), .Margin = New Thickness(0, 1, 0, 1), .VerticalContentAlignment = VerticalAlignment.Center}
                check.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
                AddHandler check.Click, Sub()
                                            Me.SwitchImplicitCategory()
                                        End Sub
                _categories.Children.Add(check)
            Next
            ' In implicit mode exactly one category stays checked: the remembered one, else the
            ' first checked one; if neither exists, none is checked.
            If _implicitMode Then
                Dim selected = RememberedImplicitCategory()
                If selected Is Nothing Then
                    selected = _categories.Children.OfType(Of CheckBox)().FirstOrDefault(Function(check) CBool(check.IsChecked))
                End If

                For Each check In _categories.Children.OfType(Of CheckBox)()
                    check.IsChecked = (check Is selected)
                Next
                SwitchImplicitCategory()
                RestoreRememberedImplicitLinks()
            End If
        Catch ex As ArgumentException
            _samples = Array.Empty(Of LithologySegment)()
            _traces = Array.Empty(Of LineSegment)()
            ParameterWindow.Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Sets each axis range to the extent of all segment endpoints plus padding; with no samples
    ''' the inputs are left unchanged.
    ''' </summary>
    Private Sub AutoBounds()
        If _samples.Length = 0 Then
            Return
        End If
        Dim points = _samples.SelectMany(Function(segment) {segment.A, segment.B}).ToArray()
        ' Held true across the text rewrites and cleared before the single ParametersChanged call
        ' at the end.
        _updating = True
        For Each axis In {"X", "Y", "Z"}
            Dim values = points.Select(Function(point) If(axis = "X", point.X, If(axis = "Y", point.Y, point.Z))).ToArray()
            Dim minimum = values.Min(), maximum = values.Max()
            Dim defaultSize = If(axis = "X", _project.Bloques.DefaultSizeX, If(axis = "Y", _project.Bloques.DefaultSizeY, _project.Bloques.DefaultSizeZ))
            ' A non-finite or non-positive default block size falls back to 10.
            If Not IsFinite(defaultSize) OrElse defaultSize <= 0 Then
                defaultSize = 10
            End If
            ' Padding is the larger of 10% of the extent and the default block size. For example,
            ' X from 100 to 300 with a size of 5 gives a padding of 20, so the bounds become 80
            ' and 320.
            Dim padding = Math.Max((maximum - minimum) * 0.1, defaultSize)
            _inputs("Min" & axis).Text = (minimum - padding).ToString("G12", CultureInfo.CurrentCulture)
            _inputs("Max" & axis).Text = (maximum + padding).ToString("G12", CultureInfo.CurrentCulture)
        Next
        If _implicitMode Then
            ' In implicit mode the control point defaults to the centroid of all endpoints.
            _controlCoordinates(0).Text = points.Average(Function(point) point.X).ToString("G12", CultureInfo.CurrentCulture)
            _controlCoordinates(1).Text = points.Average(Function(point) point.Y).ToString("G12", CultureInfo.CurrentCulture)
            _controlCoordinates(2).Text = points.Average(Function(point) point.Z).ToString("G12", CultureInfo.CurrentCulture)
        End If
        _updating = False
        ParametersChanged()
    End Sub

End Class
