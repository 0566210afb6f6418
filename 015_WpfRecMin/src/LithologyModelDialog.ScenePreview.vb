Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports Geo = GarmeRen

' The preview scene and the handlers the other pieces attach: the scene is centred on the model extent
' (_center) and scaled by its largest side (_scale), as the ellipsoid handles of DrawHandles assume.
Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

#Region "Scene"

    Private Function ToScene(p As Geo.Point3D) As Point3D
        Return New Point3D((p.X - _center.X) / _scale, (p.Y - _center.Y) / _scale, (p.Z - _center.Z) / _scale)
    End Function

    Private Function Project(p As Point3D) As Point?
        Return ModelPreviewNavigation.Project(_camera, _viewport, p)
    End Function

    Private Sub UpdateCamera()
        ModelPreviewNavigation.UpdateCamera(_camera, _cameraTarget, _yaw, _pitch, _distance, _headlight)
    End Sub

    Private Shared Function ColorOf(argb As Integer) As Color
        Dim c = System.Drawing.Color.FromArgb(argb)
        Return Color.FromArgb(c.A, c.R, c.G, c.B)
    End Function

    ''' <summary>The intervals of the checked categories, the ones a link can join.</summary>
    Private Function SelectedPreviewIntervals() As LithologySegment()
        Dim categories = _categories.Children.OfType(Of CheckBox)().Where(Function(c) CBool(c.IsChecked)).Select(Function(c) CStr(c.Tag)).ToArray()
        Return _samples.Where(Function(s) categories.Contains(s.Category, StringComparer.OrdinalIgnoreCase)).ToArray()
    End Function

    ''' <summary>
    ''' Draws the model extent, the drill-hole intervals and traces, the last result (blocks or implicit body),
    ''' the upper limit, the link and local ellipsoids and the search ellipsoid; with a cut chosen, only what
    ''' lies up to the cut plane is drawn.
    ''' </summary>
    Private Sub DrawScene()
        Dim options As LithologyModelParameters
        Try
            options = ReadOptions(False)
        Catch ex As ArgumentException
            Return
        End Try
        _center = New Geo.Point3D((options.MinX + options.MaxX) / 2, (options.MinY + options.MaxY) / 2, (options.MinZ + options.MaxZ) / 2)
        _scale = Math.Max(0.001, Math.Max(options.MaxX - options.MinX, Math.Max(options.MaxY - options.MinY, options.MaxZ - options.MinZ)))
        Dim cutAxis = _cut.SelectedIndex - 1
        Dim minimum = {options.MinX, options.MinY, options.MinZ}, maximum = {options.MaxX, options.MaxY, options.MaxZ}
        Dim coordinate = If(cutAxis < 0, 0.0, minimum(cutAxis) + _position.Value * (maximum(cutAxis) - minimum(cutAxis)))
        Dim kept = Function(p As Geo.Point3D) cutAxis < 0 OrElse {p.X, p.Y, p.Z}(cutAxis) <= coordinate

        Dim scene As New Model3DGroup()
        scene.Children.Add(New AmbientLight(Color.FromRgb(150, 150, 150)))
        scene.Children.Add(_headlight)
        Dim radius = 0.004
        ' The model extent as a wire box.
        Dim frame As New MeshGeometry3D()
        Dim corner = Function(i As Integer) New Geo.Point3D(If((i And 1) = 0, options.MinX, options.MaxX), If((i And 2) = 0, options.MinY, options.MaxY), If((i And 4) = 0, options.MinZ, options.MaxZ))
        For Each edge In {(0, 1), (2, 3), (4, 5), (6, 7), (0, 2), (1, 3), (4, 6), (5, 7), (0, 4), (1, 5), (2, 6), (3, 7)}
            AddRod(frame, ToScene(corner(edge.Item1)), ToScene(corner(edge.Item2)), radius / 2)
        Next
        AddEmissive(scene, frame, Color.FromRgb(120, 130, 140))
        ' Drill-hole traces in grey and the intervals in their category colours.
        Dim traces As New MeshGeometry3D()
        For Each trace In _traces.Where(Function(t) kept(t.StartPoint) AndAlso kept(t.EndPoint))
            AddRod(traces, ToScene(trace.StartPoint), ToScene(trace.EndPoint), radius / 2)
        Next
        AddEmissive(scene, traces, Color.FromRgb(170, 170, 170))
        For Each group In _samples.Where(Function(s) kept(s.A) AndAlso kept(s.B)).GroupBy(Function(s) s.ColorArgb)
            Dim mesh As New MeshGeometry3D()
            For Each sample In group
                AddRod(mesh, ToScene(sample.A), ToScene(sample.B), radius * 2)
            Next
            AddEmissive(scene, mesh, ColorOf(group.Key))
        Next
        ' Blocks of the last lithology model.
        If _result IsNot Nothing Then
            For Each group In _result.Blocks.Where(Function(b) kept(b.Center)).GroupBy(Function(b) b.ColorArgb)
                Dim mesh As New MeshGeometry3D()
                For Each block In group
                    AddBox(mesh, ToScene(block.Center), block.SizeX / _scale, block.SizeY / _scale, block.SizeZ / _scale)
                Next
                Dim material As New DiffuseMaterial(New SolidColorBrush(ColorOf(group.Key)))
                scene.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
            Next
        End If
        If _implicitMode Then DrawImplicitBody(scene, cutAxis, coordinate)
        ' The upper limit surface, translucent.
        If _upperFaces.Length > 0 Then
            Dim upper As New MeshGeometry3D()
            For Each face In _upperFaces
                Dim first = upper.Positions.Count
                upper.Positions.Add(ToScene(face.A))
                upper.Positions.Add(ToScene(face.B))
                upper.Positions.Add(ToScene(face.C))
                For Each index In {first, first + 1, first + 2}
                    upper.TriangleIndices.Add(index)
                Next
            Next
            AddEmissive(scene, upper, Color.FromArgb(60, 230, 200, 80))
        End If
        DrawImplicitLinks(scene)
        ' The search ellipsoid at the centre of the extent.
        If _ellipsoid.IsChecked.GetValueOrDefault(True) Then
            Dim radii = options.Radii()
            Dim search As New Geo.EllipsoidDefinition With {.X = _center.X, .Y = _center.Y, .Z = _center.Z, .RadiusA = radii(0), .RadiusB = radii(1), .RadiusC = radii(2),
                .Azimuth = options.Azimuth, .Dip = options.Dip, .Roll = options.Roll}
            If search.IsValid Then DrawLocalEllipsoid(scene, search, Color.FromArgb(45, 40, 160, 230))
        End If
        _viewport.Children.Clear()
        _viewport.Children.Add(New ModelVisual3D With {.Content = scene})
        _viewStatus.Text = If(cutAxis < 0, "", {"X", "Y", "Z"}(cutAxis) & " = " & coordinate.ToString("G8", CultureInfo.CurrentCulture))
        DrawHandles()
    End Sub

    Private Sub UpdateViewControls()
        _hoverRing = -1
        _rotationAxis = -1
        DrawHandles()
    End Sub

    Private Sub UpdateEllipsoid()
        DrawScene()
    End Sub

    Private Sub ContourStateChanged()
        DrawScene()
    End Sub

    ''' <summary>The position slider works only with a cut axis chosen (index 0 is the plain 3D view).</summary>
    Private Sub PlaneChanged()
        _position.IsEnabled = _cut.SelectedIndex > 0
        DrawScene()
    End Sub

    Private Sub PlanePositionChanged()
        DrawScene()
    End Sub

    ''' <summary>
    ''' Follows the mouse: orbits the view, resizes the search ellipsoid along the grabbed axis (the radius scales
    ''' with the distance from the centre) or turns it about the grabbed ring's axis, writing Range, ratios and
    ''' angles back to their boxes. Without a drag, the ring under the mouse is highlighted in rotate mode.
    ''' </summary>
    Private Sub DragEllipsoid(mouse As Point)
        If Not _drag.HasValue Then
            If _rotateMode.IsChecked = True Then
                Dim hover = HitRotationRing(mouse).Axis
                If hover <> _hoverRing Then _hoverRing = hover : DrawHandles()
            End If
            Return
        End If
        If _rotateView Then
            ModelPreviewNavigation.Orbit(_yaw, _pitch, mouse.X - _drag.Value.X, mouse.Y - _drag.Value.Y, 0.01)
            _drag = mouse
            UpdateCamera()
            DrawHandles()
            Return
        End If
        If _dragAxis >= 0 AndAlso _handleCenter.HasValue AndAlso _dragStartDistance >= 2 Then
            Dim radii = CType(_dragRadii.Clone(), Double())
            radii(_dragAxis) *= Clamp((mouse - _handleCenter.Value).Length / _dragStartDistance, 0.001, 1000)
            ' Radii are Range times each ratio over the largest ratio, so the radii themselves serve as ratios.
            WriteInputs({("Range", radii.Max()), ("RatioA", radii(0)), ("RatioB", radii(1)), ("RatioC", radii(2))})
        ElseIf _rotationAxis >= 0 AndAlso _rotationAxes IsNot Nothing Then
            Dim angle As Double
            Dim current = If(_rotationUsePlane, PlaneVector(mouse, _rotationNormal), Nothing)
            If current.HasValue Then
                angle = Math.Atan2(Vector3D.DotProduct(_rotationNormal, Vector3D.CrossProduct(_rotationStart, current.Value)), Vector3D.DotProduct(_rotationStart, current.Value))
            ElseIf _rotationTangent.LengthSquared > 0.000001 Then
                angle = Vector.Multiply(mouse - _drag.Value, _rotationTangent) / _rotationTangent.LengthSquared
            End If
            Dim matrix As New Matrix3D()
            matrix.Rotate(New Quaternion(_rotationNormal, angle * 180 / Math.PI))
            Dim axis0 = matrix.Transform(New Vector3D(_rotationAxes(0).X, _rotationAxes(0).Y, _rotationAxes(0).Z))
            Dim axis1 = matrix.Transform(New Vector3D(_rotationAxes(1).X, _rotationAxes(1).Y, _rotationAxes(1).Z))
            ' The turned first axis gives azimuth (clockwise from +Y) and dip; roll is the turned second axis
            ' within the roll-zero basis across the first one, as the ellipsoid dialog converts them.
            Dim dip = -Math.Asin(Clamp(axis0.Z, -1.0, 1.0)), azimuth = Math.Atan2(axis0.X, axis0.Y)
            Dim ux = New Vector3D(Math.Cos(azimuth), -Math.Sin(azimuth), 0)
            Dim uy = New Vector3D(-Math.Sin(azimuth) * Math.Sin(dip), -Math.Cos(azimuth) * Math.Sin(dip), -Math.Cos(dip))
            WriteInputs({("Azimuth", (azimuth * 180 / Math.PI + 360) Mod 360), ("Dip", dip * 180 / Math.PI),
                         ("Roll", Math.Atan2(Vector3D.DotProduct(axis1, uy), Vector3D.DotProduct(axis1, ux)) * 180 / Math.PI)})
        End If
    End Sub

    Private Sub WriteInputs(values As (Key As String, Value As Double)())
        _updating = True
        For Each item In values
            _inputs(item.Key).Text = item.Value.ToString("G12", CultureInfo.CurrentCulture)
        Next
        _updating = False
        ParametersChanged()
    End Sub

    Private Sub DisplayImplicitProgress(progress As ImplicitModelProgress)
        If _cancellation Is Nothing Then Return
        _progress.IsIndeterminate = False
        _progress.Value = progress.Percent
    End Sub

#End Region

#Region "Handlers"

    Private Sub InputChanged()
        ParametersChanged()
    End Sub

    Private Sub RegularizationTextChanged(sender As Object, e As TextChangedEventArgs)
        ParametersChanged()
    End Sub

    ''' <summary>The placement plane and the markers follow the chosen control action.</summary>
    Private Sub ControlActionSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _controlAction.SelectedIndex <> 4 Then _firstLinkInterval = Nothing
        DrawScene()
    End Sub

    ''' <summary>Shows the hint of the chosen action: picking link ends or placing point controls.</summary>
    Private Sub UpdateControlAction()
        If _controlAction.SelectedIndex = 4 Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitLinkPickFirst")
        ElseIf _controlAction.SelectedIndex > 0 Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitControlHint")
        End If
    End Sub

    Private Sub ImplicitControlActionChanged()
        SelectControlTab()
    End Sub

    ''' <summary>Without a cut, the typed Z places the control plane.</summary>
    Private Sub ControlCoordinateTextChanged(sender As Object, e As TextChangedEventArgs)
        If Not _updating Then DrawScene()
    End Sub

    Private Sub AddCoordinateClicked(sender As Object, e As RoutedEventArgs)
        Try
            AddImplicitControl(New Geo.Point3D(ReadControlNumber(_controlCoordinates(0).Text), ReadControlNumber(_controlCoordinates(1).Text), ReadControlNumber(_controlCoordinates(2).Text)))
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
        End Try
    End Sub

    Private Sub DeleteControlClicked(sender As Object, e As RoutedEventArgs)
        RemoveImplicitControl(False)
    End Sub

    Private Sub ClearControlsClicked(sender As Object, e As RoutedEventArgs)
        RemoveImplicitControl(True)
    End Sub

    Private Sub ControlListSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        DrawHandles()
    End Sub

    Private Sub UpdateMenu()
        _linkToNode.IsEnabled = CanConvertImplicitLink()
    End Sub

    ''' <summary>Starts the link tool: the next two picks on intervals join them.</summary>
    Private Sub JoinImplicitIntervals()
        If _cancellation IsNot Nothing Then Return
        _firstLinkInterval = Nothing
        _controlAction.SelectedIndex = 4
        Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitLinkPickFirst")
        DrawHandles()
    End Sub

    ''' <summary>The thickness box is read when a link is made; a value it cannot take is reported at once.</summary>
    Private Sub UpdateImplicitLink(apply As Boolean)
        Try
            ReadLinkThickness()
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
        End Try
    End Sub

    Private Sub SetHoleCheckBoxes(selected As Boolean)
        For Each check In _holes.Children.OfType(Of CheckBox)()
            check.IsChecked = selected
        Next
        RefreshCategories()
        ParametersChanged()
    End Sub

    ''' <summary>Another source field gives other categories; the choice is remembered for the next session.</summary>
    Private Sub SelectImplicitFieldValues()
        RememberImplicitField()
        RefreshCategories()
        ParametersChanged()
    End Sub

    ''' <summary>The chosen upper limit is drawn; its mode only applies to a surface.</summary>
    Private Sub UpdateLimitVisualization()
        Dim choice = TryCast(_upperLimit.SelectedItem, UpperLimitChoice)
        If Not _implicitMode Then _upperLimitMode.IsEnabled = choice?.Reference IsNot Nothing
        _upperFaces = Array.Empty(Of GalvaRo.Lines.ProjectionFace)()
        If choice?.Reference IsNot Nothing Then
            Try
                _upperFaces = MelviLor.LithologyModelOperations.CaptureUpperLimit(_project, choice.Reference.Value, CancellationToken.None).Prepare()
            Catch ex As ArgumentException
                Localize(_status, TextBlock.TextProperty, "LithologyModel", "InvalidUpperSurface")
            End Try
        End If
        ParametersChanged()
    End Sub

#End Region

End Class
