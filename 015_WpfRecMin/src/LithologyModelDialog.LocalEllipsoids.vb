' Keeps the list of local ellipsoid checkboxes, tracks which groups the user has checked and hands
' them on as model inputs. It also restores and saves the implicit source field preference and
' builds the 3D scene panel that renders ellipsoid meshes and handles view, slider and mouse
' input. RefreshLocalEllipsoidChoices rebuilds the checkboxes only when the visible choices
' change, and CaptureLocalEllipsoidInputs reads the checked ones back. BeginEllipsoidDrag sets
' _drag, _dragAxis and _rotationAxis, and the scene's MouseUp handler clears them. Size and
' rotation drags depend on _handleCenter, _handlePoints and _ringPaths being filled by DrawHandles
' beforehand.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Runtime.InteropServices
Imports System.Windows.Controls
Imports MelviLor
Imports RMFreeCore
Imports GarmeRen
Imports GalvaRo
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Returns True only when the checkbox list was rebuilt. If the signature of the visible
    ''' choices matches the stored one, the existing boxes and their states are left untouched. When
    ''' they are rebuilt, each group keeps its earlier check state, and groups not seen before start
    ''' checked.
    ''' </summary>
    Private Function RefreshLocalEllipsoidChoices(Optional invalidate As Boolean = False) As Boolean
        If Not _implicitMode OrElse _project.IsDisposed Then Return False
        Dim choices = VisibleLocalEllipsoids()
        Dim signature = LocalEllipsoidSignature(choices)
        If signature = _localEllipsoidSignature Then Return False
        ' The old boxes are captured before Clear so that their IsChecked values can be carried
        ' over to the new boxes.
        Dim previous = _localEllipsoidChecks.Children.OfType(Of CheckBox).ToArray()
        _localEllipsoidSignature = signature
        _localEllipsoidChecks.Children.Clear()
        For Each element In choices
            ' Boxes are matched by the group name in their Tag, ignoring case. A group the user
            ' unchecked stays unchecked even when some other change altered the signature.
            Dim oldCheck = previous.FirstOrDefault(
                Function(c) TypeOf c.Tag Is LocalEllipsoidChoice AndAlso
                            String.Equals(DirectCast(c.Tag, LocalEllipsoidChoice).Group.Name,
                                          element.Group.Name, StringComparison.OrdinalIgnoreCase))
            Dim check As New CheckBox With {
                .Content = element.Group.Name,
                .ContentTemplate = SondeoModelChoices.WrappedCaption,
                .HorizontalContentAlignment = HorizontalAlignment.Stretch,
                .Tag = element,
                .IsChecked = If(oldCheck Is Nothing, True, oldCheck.IsChecked),
                .Margin = New Thickness(0, 2, 0, 2)
            }
            check.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            ' Toggling any box raises a parameter change, so the checked set feeds into the next
            ' model run.
            AddHandler check.Click, Sub() ParametersChanged()
            _localEllipsoidChecks.Children.Add(check)
        Next
        _noLocalEllipsoids.Visibility = If(choices.Length = 0, Visibility.Visible, Visibility.Collapsed)
        ' Callers that pass False get the rebuilt list without a parameter change. Even with True,
        ' the change is raised only when ellipsoid mode index 1 is selected.
        If invalidate AndAlso _ellipsoidMode.SelectedIndex = 1 Then ParametersChanged()
        Return True
    End Function

    ''' <summary>
    ''' Builds one input per checked box, in display order, from its group name and the Clone() of
    ''' its definition, with the flag set to False.
    ''' </summary>
    Private Function CaptureLocalEllipsoidInputs() As ImplicitLocalEllipsoid()
        Return _localEllipsoidChecks.Children.OfType(Of CheckBox).
        Where(Function(c) c.IsChecked).
        Select(
            Function(c)
                Dim element = DirectCast(c.Tag, LocalEllipsoidChoice)
                Return New ImplicitLocalEllipsoid(element.Group.Name, element.Definition.Clone(), False)
            End Function).ToArray()
    End Function

    Private Function RestoreImplicitField(stored As LithologyModelParameters) As Integer
        If Not _implicitMode Then Return 0
        Dim sourceField = If(stored.ImplicitSourceField, "@lithology")
        If sourceField = "@zones" AndAlso
           Not SelectedHoles().Any(Function(hole) hole.Zonas.Count > 0) Then Return 0
        For index As Integer = 0 To _field.Items.Count - 1
            If String.Equals(CStr(DirectCast(_field.Items(index), ComboBoxItem).Tag),
                             sourceField, StringComparison.OrdinalIgnoreCase) Then Return index
        Next
        Return 0
    End Function

    Private Sub RememberImplicitField()
        ' Only user-driven changes are saved. Nothing is written while inactive, during an
        ' _updating pass, or with no selection.
        If Not _implicitMode OrElse Not _active OrElse _updating OrElse _field.SelectedIndex < 0 Then Return
        Try
            ' Reads the saved parameters, changes only the source field and saves them back, so
            ' the other stored values are kept.
            Dim parameters = _preferences.Read()
            parameters.ImplicitSourceField = FieldName()
            _preferences.Save(parameters)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            _status.Text &= Environment.NewLine & T("PreferencesFailed")
        End Try
    End Sub

    Private Sub DrawLocalEllipsoid(scene As Model3DGroup, definition As EllipsoidDefinition,
                                   tint As Color)
        ' Item1 holds the vertices and Item2 the faces. Each face's V0, V1 and V2 index into
        ' Item1, so positions must be added in vertex order for the indices to line up.
        Dim mesh = definition.Mesh(0, 0)
        Dim meshGeometry As New MeshGeometry3D()
        For Each vertex In mesh.Item1
            meshGeometry.Positions.Add(ToScene(vertex.Position))
        Next
        For Each face In mesh.Item2
            meshGeometry.TriangleIndices.Add(face.V0)
            meshGeometry.TriangleIndices.Add(face.V1)
            meshGeometry.TriangleIndices.Add(face.V2)
        Next
        Dim surface As New DiffuseMaterial(New SolidColorBrush(tint))
        ' The same material is set as BackMaterial, so triangles stay visible from either side
        ' whatever their winding.
        scene.Children.Add(New GeometryModel3D(meshGeometry, surface) With {.BackMaterial = surface})
    End Sub

    ''' <summary>
    ''' Builds a three-row grid. The top row holds view controls in a scroll limited to 160 px, the
    ''' middle row stretches for the viewport with its overlay, and the bottom row holds status and
    ''' hints in a scroll limited to 100 px.
    ''' </summary>
    Private Function CreateScenePanel() As FrameworkElement
        Dim sceneGrid As New Grid()
        sceneGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        sceneGrid.RowDefinitions.Add(New RowDefinition())
        sceneGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim viewControls As New WrapPanel()
        ' Index 0 of _cut is the 3D view and indices 1 to 3 are the cut planes;
        ' AdjustPlanePosition treats any index above 0 as a cut.
        For Each axis In {"View3D", "CutX", "CutY", "CutZ"}
            _cut.Items.Add(LocalizedChoice("LithologyModel", axis))
        Next
        _cut.SelectedIndex = 0
        Localize(_ellipsoid, ContentControl.ContentProperty, "LithologyModel", "Ellipsoid")
        Localize(_rotateMode, ContentControl.ContentProperty, "LithologyModel", "RotateMode")
        Localize(_sizeMode, ContentControl.ContentProperty, "LithologyModel", "SizeMode")
        For Each [option] In {_rotateMode, _sizeMode}
            [option].SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            AddHandler [option].Checked, Sub() UpdateViewControls()
        Next
        For Each [option] In {_ellipsoid}
            [option].SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            AddHandler [option].Click, Sub() UpdateEllipsoid()
        Next
        For Each element As UIElement In {_cut, _position, _ellipsoid, _rotateMode, _sizeMode}
            viewControls.Children.Add(element)
        Next
        ' The contacts checkbox and the control-action element are added only in implicit mode.
        If _implicitMode Then
            Localize(_showContacts, ContentControl.ContentProperty, "LithologyModel", "ImplicitShowContacts")
            _showContacts.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            AddHandler _showContacts.Click, Sub() ContourStateChanged()
            viewControls.Children.Add(_controlAction)
            viewControls.Children.Add(_showContacts)
        End If
        ' The slider starts disabled, and AdjustPlanePosition ignores wheel input until it is
        ' enabled.
        _position.IsEnabled = False
        AddHandler _cut.SelectionChanged, Sub() PlaneChanged()
        AddHandler _position.ValueChanged, Sub() PlanePositionChanged()
        Localize(_position, FrameworkElement.ToolTipProperty, "LithologyModel", "PlaneWheelHint")
        AddHandler _position.PreviewMouseWheel,
            Sub(sender, e) e.Handled = AdjustPlanePosition(e.Delta, Keyboard.Modifiers)
        Dim controlsScroll = WorkspaceScroll(viewControls)
        controlsScroll.MaxHeight = 160
        sceneGrid.Children.Add(controlsScroll)
        Dim graphic As New Grid()
        graphic.Children.Add(_viewport)
        graphic.Children.Add(_overlay)
        _viewport.Camera = _camera
        Dim graphicBorder = New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(31, 38, 48)),
            .Child = graphic,
            .ClipToBounds = True
        }
        BindModelPreview(graphicBorder, AddressOf DrawScene)
        Grid.SetRow(graphicBorder, 1)
        sceneGrid.Children.Add(graphicBorder)
        Dim status As New StackPanel()
        _viewStatus.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        status.Children.Add(_viewStatus)
        Label(status, "PlaneWheelHint")
        Label(status, If(_implicitMode, "ImplicitGraphicHint", "GraphicHint"))
        Dim statusScroll = WorkspaceScroll(status)
        statusScroll.MaxHeight = 100
        Grid.SetRow(statusScroll, 2)
        sceneGrid.Children.Add(statusScroll)
        ' Handle positions are screen projections, so they are redrawn whenever the graphic area
        ' is resized.
        AddHandler graphicBorder.SizeChanged, Sub() DrawHandles()
        AddHandler graphicBorder.MouseDown,
            Sub(s, e)
                If e.ChangedButton <> MouseButton.Left Then Return
                ' Without Ctrl, a click places a control point or a link end when that tool is chosen.
                If (Keyboard.Modifiers And ModifierKeys.Control) = 0 AndAlso
                   (AddImplicitControlAtScreen(e.GetPosition(_viewport)) OrElse AddImplicitLinkAtScreen(e.GetPosition(_viewport))) Then
                    e.Handled = True
                    Return
                End If
                ' With Ctrl held, a left drag rotates the view. Without Ctrl, it starts a size or
                ' rotation drag only when a handle or ring is under the cursor, and the mouse is
                ' captured only when a drag began.
                If BeginEllipsoidDrag(e.GetPosition(_viewport), ((Keyboard.Modifiers And ModifierKeys.Control) <> 0)) Then
                    graphicBorder.CaptureMouse()
                    e.Handled = True
                End If
            End Sub
        AddHandler graphicBorder.MouseMove, Sub(s, e) DragEllipsoid(e.GetPosition(_viewport))
        AddHandler graphicBorder.MouseUp,
            Sub(s, e)
                If e.ChangedButton <> MouseButton.Left Then Return
                ' Releasing the left button resets all three drag fields that BeginEllipsoidDrag
                ' sets.
                _drag = Nothing
                _dragAxis = -1
                _rotationAxis = -1
                graphicBorder.ReleaseMouseCapture()
            End Sub
        ' On lost capture only _drag is cleared; the axis fields keep their values until the next
        ' drag start resets them.
        AddHandler graphicBorder.LostMouseCapture, Sub() _drag = Nothing
        AddHandler graphicBorder.MouseWheel,
            Sub(s, e)
                ' A wheel over an implicit link's range takes priority. Otherwise the camera zooms
                ' toward the cursor, then the camera and handles are refreshed.
                If HandleImplicitLinkRangeWheel(e.GetPosition(_viewport), e.Delta,
                                                (Keyboard.Modifiers And ModifierKeys.Control) <> 0) Then
                    e.Handled = True
                    Return
                End If
                ModelPreviewNavigation.Zoom(_camera, _viewport, e.GetPosition(_viewport), e.Delta,
                                            _cameraTarget, _distance)
                UpdateCamera()
                DrawHandles()
                e.Handled = True
            End Sub

        ' Sets up the camera once before the panel is returned.
        UpdateCamera()
        Return sceneGrid
    End Function

    ''' <summary>
    ''' One wheel notch (delta 120) moves the slider by a fraction of its range: 0.001 normally,
    ''' 0.01 with Shift, and 0.0001 with Ctrl, which wins over Shift. For example, a 0 to 500 range
    ''' with Shift moves 120/120 × 0.01 × 500 = 5, and the result is clamped to the range. Returns
    ''' False in the 3D view, while the slider is disabled, or for a zero delta.
    ''' </summary>
    Private Function AdjustPlanePosition(delta As Integer, modifiers As ModifierKeys) As Boolean
        If Not _position.IsEnabled OrElse _cut.SelectedIndex <= 0 OrElse delta = 0 Then Return False
        Dim ratio = If((modifiers And ModifierKeys.Control) <> 0, 0.0001,
                       If((modifiers And ModifierKeys.Shift) <> 0, 0.01, 0.001))
        _position.Value = Clamp(_position.Value + delta / 120.0 * ratio *
                                     (_position.Maximum - _position.Minimum),
                                     _position.Minimum, _position.Maximum)
        Return True
    End Function

    ''' <summary>
    ''' Finds the ring polyline segment nearest the mouse in screen space, accepting only points
    ''' within 12 px (144 squared). Returns axis -1 when nothing is that close. The 3D position is
    ''' interpolated with the same factor as the screen point.
    ''' </summary>
    Private Function HitRotationRing(mouse As Point) As (Axis As Integer, Position As Media3D.Point3D)
        Dim best = 12.0 * 12.0
        Dim bestAxis = -1
        Dim bestPosition As New Media3D.Point3D()
        For axis = 0 To _ringPaths.Count - 1
            Dim ringPath = _ringPaths(axis)
            For index = 1 To ringPath.Count - 1
                Dim first = ringPath(index - 1)
                Dim second = ringPath(index)
                Dim segment = second.Screen - first.Screen
                ' Degenerate segments with near-zero screen length are skipped to avoid dividing
                ' by zero.
                If segment.LengthSquared < 0.000001 Then Continue For
                ' The factor places the perpendicular foot on the segment, clamped to 0..1 so
                ' points beyond an end use that endpoint. For example, with the segment
                ' (0,0)-(10,0) and the mouse at (4,3), the factor is 0.4 and the squared distance
                ' is 9.
                Dim factor = Clamp(Vector.Multiply(mouse - first.Screen, segment) /
                                        segment.LengthSquared, 0.0, 1.0)
                Dim distance = (mouse - (first.Screen + factor * segment)).LengthSquared
                If distance < best Then
                    best = distance
                    bestAxis = axis
                    bestPosition = first.Position + factor * (second.Position - first.Position)
                End If
            Next
        Next
        Return (bestAxis, bestPosition)
    End Function

    ''' <summary>
    ''' Intersects the camera ray under the mouse with the plane through the scene origin that has
    ''' the given normal, and returns the unit vector from the origin to the hit. Returns Nothing
    ''' when the viewport has no size, no ray is available, the ray is nearly parallel (|dot| &lt;
    ''' 0.02), the hit lies behind the camera, or the hit sits at the origin.
    ''' </summary>
    Private Function PlaneVector(mouse As Point, normal As Vector3D) As Vector3D?
        If _viewport.ActualWidth <= 0.0 OrElse _viewport.ActualHeight <= 0.0 Then Return Nothing
        Dim origin As Media3D.Point3D
        Dim direction As Vector3D
        If Not ModelPreviewNavigation.TryRay(_camera, _viewport, mouse, origin, direction) Then Return Nothing
        Dim denominator = Vector3D.DotProduct(direction, normal)
        If Math.Abs(denominator) < 0.02 Then Return Nothing
        Dim start As New Vector3D(origin.X, origin.Y, origin.Z)
        Dim distance = -Vector3D.DotProduct(start, normal) / denominator
        If distance <= 0.0 Then Return Nothing
        Dim crossing = start + distance * direction
        If crossing.Length < 0.000001 Then Return Nothing
        crossing.Normalize()
        Return crossing
    End Function

    Private Function BeginEllipsoidDrag(mouse As Point, rotateView As Boolean) As Boolean
        ' No drag can start while _cancellation is set.
        If _cancellation IsNot Nothing Then Return False
        _drag = Nothing
        _dragAxis = -1
        _rotationAxis = -1
        _rotateView = rotateView
        ' A view-rotation drag only records the start point.
        If rotateView Then
            _drag = mouse
            Return True
        End If
        ' Handle drags need both the anisotropy and ellipsoid checkboxes on, plus a handle center
        ' from DrawHandles.
        If Not _anisotropy.IsChecked OrElse Not _ellipsoid.IsChecked OrElse
           Not _handleCenter.HasValue Then Return False
        Try
            Dim parameters = ReadOptions(False)
            ' Size mode picks the nearest of the three axis handles within 16 px. It records the
            ' starting radii, that handle's screen length and the mouse's distance from the center
            ' as the baseline for scaling.
            If _sizeMode.IsChecked = True Then
                Dim best = 16.0 * 16.0
                For axis = 0 To 2
                    If Not _handlePoints(axis).HasValue Then Continue For
                    Dim distance = (_handlePoints(axis).Value - mouse).LengthSquared
                    If distance < best Then
                        best = distance
                        _dragAxis = axis
                    End If
                Next
                If _dragAxis < 0 Then Return False
                _dragRadii = parameters.Radii()
                _dragLength = (_handlePoints(_dragAxis).Value - _handleCenter.Value).Length
                _dragStartDistance = (mouse - _handleCenter.Value).Length
            Else
                ' Rotation mode starts from the ring hit. The start vector comes from the plane
                ' crossing, or from the ring point itself when the plane is seen edge-on.
                Dim hit = HitRotationRing(mouse)
                If hit.Axis < 0 Then Return False
                _rotationAxis = hit.Axis
                _rotationAxes = parameters.Axes()
                Dim axisVector = _rotationAxes(hit.Axis)
                _rotationNormal = New Vector3D(axisVector.X, axisVector.Y, axisVector.Z)
                Dim plane = PlaneVector(mouse, _rotationNormal)
                _rotationUsePlane = plane.HasValue
                _rotationStart = If(plane, New Vector3D(hit.Position.X, hit.Position.Y, hit.Position.Z))
                _rotationStart.Normalize()
                Dim tangent3D = Vector3D.CrossProduct(_rotationNormal,
                                                     New Vector3D(hit.Position.X, hit.Position.Y, hit.Position.Z))
                ' Finds the on-screen tangent by projecting a 0.01 step along normal × position
                ' and dividing by 0.01. If either projection fails, it falls back to (1,0).
                Dim first = Project(hit.Position + 0.01 * tangent3D)
                Dim second = Project(hit.Position)
                _rotationTangent = If(first.HasValue AndAlso second.HasValue,
                                      (first.Value - second.Value) / 0.01, New Vector(1.0, 0.0))
            End If
            _drag = mouse
            DrawHandles()
            Return True
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

End Class
