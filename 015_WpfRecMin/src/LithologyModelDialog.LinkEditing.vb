' Lets the user add, resize, remove and draw implicit-model links, each joining points on two
' lithology intervals picked in the 3D preview. Adding takes two clicks: the first stores a
' pending interval and fraction, the second builds the link, which is then validated, checked for
' duplicates and contradictions, and passed through ConfirmImplicitLinks before it is stored.
' Ctrl+wheel over a link's local ellipsoid rescales that link's range. Each accepted edit sets
' _linksEdited, calls RefreshImplicitLinks and ParametersChanged, and edits are refused while
' _cancellation is set. Links are drawn both as 3D ellipsoids and as 2D overlay lines.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports MelviLor
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Returns True when the wheel event is consumed. It acts only with Control held, in implicit
    ''' mode, with ellipsoid mode 1 and a nonzero delta, and picks the link whose ellipsoid the
    ''' mouse ray hits.
    ''' </summary>
    Private Function HandleImplicitLinkRangeWheel(mouse As Point, delta As Integer, [control] As Boolean) As Boolean
        If Not [control] OrElse Not _implicitMode OrElse _ellipsoidMode.SelectedIndex <> 1 OrElse delta = 0 Then Return False
        Dim origin = New Point3D, direction = New Vector3D
        If Not ModelPreviewNavigation.TryRay(_camera, _viewport, mouse, origin, direction) Then Return False
        Dim selected = -1, selectedDistance = Double.PositiveInfinity
        Try
            Dim modelParameters = ReadOptions(False)
            For index = 0 To _intervalLinks.Count - 1
                ' A link whose ellipsoid cannot be built is skipped, so the links after it can still be picked.
                Dim ellipsoid As GarmeRen.EllipsoidDefinition
                Try
                    ellipsoid = ImplicitLocalEllipsoids.FromLink(_intervalLinks(index), modelParameters, "").Definition
                Catch ex As ArgumentException
                    Continue For
                End Try
                ' Ray origin relative to the ellipsoid centre; the radii are divided by _scale so
                ' they match the scene-space ray.
                Dim originLocal = origin - ToScene(New GarmeRen.Point3D(ellipsoid.X, ellipsoid.Y, ellipsoid.Z))
                Dim axes = ellipsoid.Axes(), radii = {ellipsoid.RadiusA / _scale, ellipsoid.RadiusB / _scale, ellipsoid.RadiusC / _scale}
                ' Builds a t² + b t + c = 0 for the ray in radius-normalised axis coordinates,
                ' where the ellipsoid becomes the unit sphere, hence c starts at -1. Example:
                ' origin 3 radii out along an axis with direction -1 gives a=1, b=-6, c=8, so t=2
                ' or 4, and the near hit is at 2.
                Dim a = 0.0, b = 0.0, c = -1.0
                For axis = 0 To 2
                    Dim axisVector = New Vector3D(axes(axis).X, axes(axis).Y, axes(axis).Z)
                    Dim originCoordinate = Vector3D.DotProduct(originLocal, axisVector) / radii(axis)
                    Dim directionCoordinate = Vector3D.DotProduct(direction, axisVector) / radii(axis)
                    a += directionCoordinate * directionCoordinate
                    b += 2.0 * originCoordinate * directionCoordinate
                    c += originCoordinate * originCoordinate
                Next
                Dim discriminant = b * b - 4.0 * a * c
                ' Skipped when the ray misses or when even the far root is negative, meaning the
                ' ellipsoid lies wholly behind the ray start.
                If a <= 0 OrElse discriminant < 0 OrElse (-b + Math.Sqrt(discriminant)) / (2 * a) < 0 Then Continue For
                ' A negative near root means the ray starts inside the ellipsoid, so the distance
                ' is clamped to 0.
                Dim distance = Math.Max(0, (-b - Math.Sqrt(discriminant)) / (2 * a))
                ' A hit on the link already selected in the list wins at once, even if another
                ' ellipsoid is nearer.
                If index = _linkList.SelectedIndex Then
                    selected = index : Exit For
                ElseIf distance < selectedDistance Then
                    selectedDistance = distance : selected = index
                End If
            Next
            If selected < 0 Then Return False
            ' While a computation is running, the event is consumed but nothing changes.
            If _cancellation IsNot Nothing Then Return True
            ' Each 120-unit wheel notch multiplies the range by 1.1, with the notch count clamped
            ' to ±40. Example: delta 240 gives range × 1.21, and delta -120 gives range ÷ 1.1.
            Dim range = EffectiveLinkRange(_intervalLinks(selected)) * Math.Exp(Clamp(delta / 120.0, -40.0, 40.0) * Math.Log(1.1))
            ' FromLink is called on the updated link only so an invalid range throws before any
            ' state is changed. The catch below still consumes the event.
            Dim updated = _intervalLinks(selected).WithLocalRange(range) : ImplicitLocalEllipsoids.FromLink(updated, modelParameters, "") : _linksEdited = True : _intervalLinks(selected) = updated : RefreshImplicitLinks(selected) : ParametersChanged()
            Return True
        Catch ex As ArgumentException : Return True : End Try
    End Function

    ''' <summary>
    ''' Removes all links or only the selected one, doing nothing when nothing is selected. Any
    ''' pending first pick is dropped either way.
    ''' </summary>
    Private Sub RemoveImplicitLink(all As Boolean)
        If _cancellation IsNot Nothing Then Return
        If all Then _intervalLinks.Clear() Else If _linkList.SelectedIndex < 0 Then Return Else _intervalLinks.RemoveAt(_linkList.SelectedIndex)
        _linksEdited = True : _firstLinkInterval = Nothing : RefreshImplicitLinks(-1) : ParametersChanged()
    End Sub

    ''' <summary>
    ''' Finds the interval whose projected segment passes nearest the mouse, within 14 pixels, which
    ''' is compared squared as 196. Returns Nothing with fraction 0 when none qualifies.
    ''' </summary>
    Private Function PickImplicitInterval(mouse As Point) As (LithologySegment, Double)
        Dim hit As LithologySegment = Nothing, hitFraction = 0.0, bestDistance = 14.0 * 14.0, bestDepth = Double.PositiveInfinity
        For Each segment In SelectedPreviewIntervals()
            Dim a = Project(ToScene(segment.A)), b = Project(ToScene(segment.B))
            If Not a.HasValue OrElse Not b.HasValue Then Continue For
            Dim direction = b.Value - a.Value, length = direction.LengthSquared
            If length < 0.000001 Then Continue For
            ' The fraction is clamped to 0.02–0.98, so the picked point never sits on an interval
            ' end. Example: a=(0,0), b=(100,0), mouse (50,5) gives fraction 0.5 and squared
            ' distance 25.
            Dim fraction = Clamp(Vector.Multiply(mouse - a.Value, direction) / length, 0.02, 0.98), distance = (mouse - (a.Value + fraction * direction)).LengthSquared
            Dim depth = Vector3D.DotProduct(ToScene(ImplicitIntervalLinks.At(segment.A, segment.B, fraction)) - _camera.Position, _camera.LookDirection)
            ' Distances within 0.01 count as ties, and those are broken by the smaller depth along
            ' the camera look direction.
            If distance >= bestDistance - 0.01 AndAlso (Math.Abs(distance - bestDistance) > 0.01 OrElse depth >= bestDepth) Then Continue For
            hit = segment : hitFraction = fraction : bestDistance = distance : bestDepth = depth
        Next
        Return (hit, hitFraction)
    End Function

    ''' <summary>
    ''' The thickness is fixed at zero; UpdateLocalEllipsoidSettings keeps the thickness editor
    ''' disabled.
    ''' </summary>
    Private Function ReadLinkThickness() As Double
        Return 0.0
    End Function

    ''' <summary>
    ''' Returns True when the click was consumed. It acts only in implicit mode with control action
    ''' 4.
    ''' </summary>
    Private Function AddImplicitLinkAtScreen(mouse As Point) As Boolean
        If Not _implicitMode OrElse _controlAction.SelectedIndex <> 4 Then Return False
        If _cancellation IsNot Nothing Then Return True
        ' Outside advanced mode, ellipsoid mode is forced to 1, which DrawImplicitLinks needs
        ' before it shows link ellipsoids.
        If Not _advancedMode Then _ellipsoidMode.SelectedIndex = 1
        SwitchImplicitCategory()
        ' An empty category key stops the pick and shows the one-category hint.
        If _manualCategoryKey.Length = 0 Then Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitOneCategory") : Return True
        Dim picked = PickImplicitInterval(mouse)
        If picked.Item1 Is Nothing Then Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitLinkPickInterval") : Return True
        ' The first click only records the interval and fraction. The second click goes on to
        ' build the link.
        If _firstLinkInterval Is Nothing Then
            _firstLinkInterval = picked.Item1 : _firstLinkFraction = picked.Item2 : Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitLinkPickSecond") : DrawHandles() : Return True
        End If
        Try
            ' The new link's local range starts from the current range setting.
            Dim link = New ImplicitIntervalLink(_firstLinkInterval, _firstLinkFraction, picked.Item1, picked.Item2, ReadLinkThickness()) With {.LocalRange = ReadOptions(False).Range}
            ImplicitIntervalLinks.Validate(link)
            ' Duplicates are checked before contact resolution and contradictions after it. Both
            ' report the same message key.
            If _intervalLinks.Any(Function(existing) ImplicitIntervalLinks.Same(existing, link)) Then Throw New ArgumentException("ImplicitDuplicateLink")
            Dim category = link.First.Category, observations = LithologyModelOperations.CaptureImplicit(_project, SelectedHoles(), FieldName(), category)
            link = ImplicitIntervalLinks.ResolveContacts({link}, observations)(0)
            If _intervalLinks.Any(Function(existing) ImplicitIntervalLinks.Contradict(existing, link)) Then Throw New ArgumentException("ImplicitDuplicateLink")
            ' The conflict check covers the whole set with the new link appended, not the new link
            ' alone.
            Dim existingWithConflict = _intervalLinks.Append(link).ToArray()
            ' If the user declines, the pending first pick is kept and the link is not stored.
            If Not ConfirmImplicitLinks(existingWithConflict, observations, category) Then Return True
            _linksEdited = True : _intervalLinks.Add(link) : _firstLinkInterval = Nothing : RefreshImplicitLinks(_intervalLinks.Count - 1) : ParametersChanged() : Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitLinkAdded")
        Catch ex As ArgumentException
            ' The exception message is used as the localization key. The first pick stays pending,
            ' so another second interval can be tried.
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
        End Try
        DrawHandles() : Return True
    End Function

    ''' <summary>
    ''' Returns whether the given link set may be kept, and leaves the total conflict count in
    ''' _linkConflictCount. In advanced mode the links are correlated first, and any conflict
    ''' rejects the set without asking. Otherwise the warning is shown at most once per
    ''' _linkWarningShown, and later conflicts pass silently.
    ''' </summary>
    Private Function ConfirmImplicitLinks(links As ImplicitIntervalLink(), observations As LithologySegment(), category As String) As Boolean
        _linkConflictCount = 0
        If links.Length = 0 Then Return True
        Dim settings = ReadOptions(False), normalizedLinks = ImplicitIntervalLinks.ResolveContacts(links, observations)
        If _advancedMode Then AdvancedImplicitLinks.Correlate(AdvancedImplicitLinks.Constraints(observations, category, settings, _manualControls, CancellationToken.None), normalizedLinks, settings, CancellationToken.None)
        Dim advancedConflicts = If(_advancedMode, AdvancedImplicitLinks.Conflicts(normalizedLinks, observations, category, settings), ImplicitIntervalLinks.Conflicts(normalizedLinks, observations, category, settings, CancellationToken.None))
        ' A manual non-contact control conflicts when its Interior kind disagrees with whether the
        ' category after the first NUL in _manualCategoryKey equals this category, ignoring case.
        ' With no NUL, IndexOf gives -1 and the whole key is compared.
        Dim manualConflicts = If(_advancedMode, Array.Empty(Of ImplicitControl)(), _manualControls.Where(Function(control) control.Kind <> ImplicitControlKind.Contact AndAlso (control.Kind = ImplicitControlKind.Interior) <> String.Equals(_manualCategoryKey.Substring(_manualCategoryKey.IndexOf(ChrW(0)) + 1), category, StringComparison.OrdinalIgnoreCase)).ToArray())
        _linkConflictCount = advancedConflicts.Length + manualConflicts.Length
        If _advancedMode AndAlso _linkConflictCount > 0 Then Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitAdvancedLinkConflict") : Return False
        If _linkConflictCount = 0 OrElse _linkWarningShown Then Return True
        ' Names at most 12 distinct boreholes, using the key when the name is blank.
        Dim conflicts = String.Join(", ", advancedConflicts.
            Select(Function(x) If(String.IsNullOrWhiteSpace(x.Borehole), x.BoreholeKey, x.Borehole)).
            Distinct().Take(12))
        If manualConflicts.Length > 0 Then conflicts += If(conflicts.Length > 0, "; ", "") & T("ImplicitManualConflicts", manualConflicts.Length)
        Dim message = T("ImplicitLinkConflict", conflicts)
        _linkWarningShown = True
        ' The injected _confirmLinkContradictions callback replaces the message box when set. The
        ' box defaults to No.
        Dim accepted = If(_confirmLinkContradictions Is Nothing, MessageBox.Show(Me, message, T("ImplicitLinks"), MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes, _confirmLinkContradictions(message))
        If Not accepted Then Localize(_status, TextBlock.TextProperty, "LithologyModel", "Canceled")
        Return accepted
    End Function

    ''' <summary>
    ''' Local-ellipsoid inputs are drawn faint green and link ellipsoids cyan, with the selected
    ''' link in a stronger yellow. A link whose ellipsoid cannot be built is skipped.
    ''' </summary>
    Private Sub DrawImplicitLinks(scene As Model3DGroup)
        If _implicitMode AndAlso _ellipsoidMode.SelectedIndex = 1 Then
            Try
                If _ellipsoidMode.SelectedIndex = 1 Then
                    For Each ellipsoid In CaptureLocalEllipsoidInputs() : DrawLocalEllipsoid(scene, ellipsoid.Definition, Color.FromArgb(25, 100, 220, 100)) : Next
                    For index = 0 To _intervalLinks.Count - 1
                        Try
                            DrawLocalEllipsoid(scene, ImplicitLocalEllipsoids.FromLink(_intervalLinks(index), ReadOptions(False), "").Definition, If(index = _linkList.SelectedIndex, Color.FromArgb(55, 255, 220, 0), Color.FromArgb(35, 0, 220, 255)))
                        Catch ex As ArgumentException
                        End Try
                    Next
                End If
            Catch ex As ArgumentException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each link is drawn as a black under-stroke with a dashed coloured line on top and a 1-based
    ''' number at its midpoint. A link is skipped if either end does not project.
    ''' </summary>
    Private Sub DrawImplicitLinkHandles()
        If Not _implicitMode OrElse (Not _advancedMode AndAlso _ellipsoidMode.SelectedIndex <> 1) Then Return
        DrawAdvancedContactGuides()
        For index = 0 To _intervalLinks.Count - 1
            Dim link = _intervalLinks(index), a = Project(ToScene(link.Start)), b = Project(ToScene(link.End))
            If a.HasValue AndAlso b.HasValue Then
                Dim selected = index = _linkList.SelectedIndex
                _overlay.Children.Add(New Line() With {.X1 = a.Value.X, .Y1 = a.Value.Y, .X2 = b.Value.X, .Y2 = b.Value.Y, .Stroke = Brushes.Black, .StrokeThickness = If(selected, 6, 4), .Opacity = 0.8})
                _overlay.Children.Add(New Line() With {.X1 = a.Value.X, .Y1 = a.Value.Y, .X2 = b.Value.X, .Y2 = b.Value.Y, .Stroke = If(selected, Brushes.Yellow, Brushes.DeepSkyBlue), .StrokeThickness = If(selected, 4, 2), .StrokeDashArray = New DoubleCollection({3.0, 2.0})})
                Dim number As New TextBlock() With {.Text = (index + 1).ToString(), .Foreground = Brushes.White, .Background = Brushes.Black}
                Canvas.SetLeft(number, (a.Value.X + b.Value.X) / 2) : Canvas.SetTop(number, (a.Value.Y + b.Value.Y) / 2) : _overlay.Children.Add(number)
            End If
        Next
        If _firstLinkInterval IsNot Nothing Then
            Dim first = Project(ToScene(ImplicitIntervalLinks.At(_firstLinkInterval.A, _firstLinkInterval.B, _firstLinkFraction)))
            ' A 12-pixel yellow dot, offset by 6 to centre it, marks the pending first pick.
            If first.HasValue Then Dim marker As New Ellipse() With {.Width = 12, .Height = 12, .Fill = Brushes.Yellow, .Stroke = Brushes.Black} : Canvas.SetLeft(marker, first.Value.X - 6) : Canvas.SetTop(marker, first.Value.Y - 6) : _overlay.Children.Add(marker)
        End If
    End Sub

    ''' <summary>
    ''' Indexes come from the group's position before filtering. The ellipsoid is cloned so adding
    ''' ZIncrement leaves the group's own ellipsoid unchanged, then it is checked again after the
    ''' shift.
    ''' </summary>
    Private Function VisibleLocalEllipsoids() As LocalEllipsoidChoice()
        Return _project.Triangulos.Groups.Select(Function(group, index) New LocalEllipsoidChoice With {.Index = index, .Group = group}).
            Where(Function(item) Not item.Group.Deleted AndAlso item.Group.Visible AndAlso item.Group.Count > 0 AndAlso item.Group.Ellipsoid IsNot Nothing AndAlso item.Group.Ellipsoid.IsValid).
            Select(Function(item)
                       Dim ellipsoid = item.Group.Ellipsoid.Clone()
                       ellipsoid.Z += item.Group.ZIncrement
                       Return New LocalEllipsoidChoice With {.Index = item.Index, .Group = item.Group, .Definition = ellipsoid}
                   End Function).
            Where(Function(item) item.Definition.IsValid).ToArray()
    End Function

    Private Shared Function LocalEllipsoidSignature(choices As IEnumerable(Of LocalEllipsoidChoice)) As String
        ' The identity hash of the group object makes the signature change when a group is
        ' replaced, even if its fields are equal.
        Return System.Text.Json.JsonSerializer.Serialize(choices.Select(Function(item) New With {.Index = item.Index, .Identity = System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(item.Group), .Name = item.Group.Name, .Definition = item.Definition}).ToArray())
    End Function

    Private Sub CreateLocalEllipsoidSettings(stored As LithologyModelParameters)
        Label(_settings, "ImplicitEllipsoidMode")
        For Each key In {"ImplicitOnlyGeneral", "ImplicitGeneralAndLocal"} : _ellipsoidMode.Items.Add(LocalizedChoice("LithologyModel", key)) : Next
        ' Item 0 is general-only and item 1 is general plus local, selected from
        ' UseLocalEllipsoids.
        _ellipsoidMode.SelectedIndex = If(stored.UseLocalEllipsoids, 1, 0) : _settings.Children.Add(_ellipsoidMode)
        Label(_localEllipsoidPanel, "ImplicitLocalEllipsoidHint")
        _localEllipsoidPanel.Children.Add(New ScrollViewer() With {.Content = _localEllipsoidChecks, .MaxHeight = 100, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Localize(_noLocalEllipsoids, TextBlock.TextProperty, "LithologyModel", "ImplicitNoLocalEllipsoids") : _noLocalEllipsoids.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush") : _localEllipsoidPanel.Children.Add(_noLocalEllipsoids) : _settings.Children.Add(_localEllipsoidPanel)
        ' The handler is attached after the initial selection so that setting it does not fire the
        ' handler; it is then run once directly.
        RefreshLocalEllipsoidChoices(False) : AddHandler _ellipsoidMode.SelectionChanged, AddressOf UpdateLocalEllipsoidSettings : UpdateLocalEllipsoidSettings()
    End Sub

    Private Sub UpdateLocalEllipsoidSettings()
        If Not _implicitMode Then Return
        Dim useLocal = _ellipsoidMode.SelectedIndex = 1
        _localEllipsoidPanel.Visibility = If(useLocal, Visibility.Visible, Visibility.Collapsed)
        _linkThickness.IsEnabled = False
        _linkList.IsEnabled = useLocal OrElse _advancedMode
        UpdateImplicitLinkRangeEditor()
        ' Leaving local mode outside advanced mode switches the control action away from link
        ' adding (4) to 0.
        If Not _advancedMode AndAlso Not useLocal AndAlso _controlAction.SelectedIndex = 4 Then _controlAction.SelectedIndex = 0
        Localize(_linkHint, TextBlock.TextProperty, "LithologyModel", If(_advancedMode, "ImplicitAdvancedLinkHint", If(useLocal, "ImplicitLocalLinkHint", "ImplicitGeneralOnlyLinkHint")))
        UpdateImplicitSamplingInputs()
    End Sub
End Class
