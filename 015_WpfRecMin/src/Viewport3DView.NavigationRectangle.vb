' Draws the live measurement and dimension overlay over the 3D viewport, places a draggable
' results panel next to it, and adds per-triangle texture meshes. It also keeps camera clipping in
' step with the scene and runs a rectangle-zoom mode. The state in _measurement, _dimensionPending
' and _dimensionMode drives both UpdateMeasurementOverlay and UpdateMeasurementResults, and each
' turns 3D points into screen points with SectionProjection3D. Scene geometry is relative to
' _center, so world points are shifted by it going in and coming out. Rectangle zoom is armed by
' BeginZoomRectangle3D, fed by the preview mouse handlers on renderHost3D, and finished by
' FrameRectangle3D. Every camera change is followed by UpdateSceneClipping3D and InvalidateRender.
Imports System.IO
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GalvaRo.Annotations
Imports RMFreeCore.Localization
Imports GarmeRen
Imports CullMode = SharpDX.Direct3D11.CullMode
Imports IntCollection = HelixToolkit.IntCollection
Imports Vector2Collection = HelixToolkit.Vector2Collection
Imports Vector3Collection = HelixToolkit.Vector3Collection
Imports MeshGeometry3D = HelixToolkit.SharpDX.MeshGeometry3D
Imports WpfPoint = System.Windows.Point
Imports WpfShapes = System.Windows.Shapes

Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Rebuilds the whole overlay on each call. Because the canvas is cleared before the
    ''' IsMeasuring check, the markers disappear as soon as measuring stops.
    ''' </summary>
    Private Sub UpdateMeasurementOverlay()
        If measurementOverlay Is Nothing Then Return
        measurementOverlay.Children.Clear()
        If Not IsMeasuring Then Return

        ' Treats the background as dark when R+G+B is below 380, out of a maximum of 765. Black
        ' (0+0+0) gets Cyan and white (765) gets DarkCyan. UpdateMeasurementResults uses the same
        ' threshold, so the panel and the markers match.
        Dim stroke = If(CInt(viewport.BackgroundColor.R) + CInt(viewport.BackgroundColor.G) + CInt(viewport.BackgroundColor.B) < 380,
            DirectCast(Brushes.Cyan, Brush), DirectCast(Brushes.DarkCyan, Brush))
        ' Projects a point and skips it if either screen coordinate is not finite. The 8 px ring
        ' is centred by offsetting it 4 px, and the caption sits 6 px right and 18 px above the
        ' point.
        Dim addPoint As Action(Of Point3D, String) = Sub(p, label)
                                                         Dim screen = SectionProjection3D(p)
                                                         If Not IsFinite(screen.X) OrElse Not IsFinite(screen.Y) Then Return
                                                         Dim marker As New WpfShapes.Ellipse With {
                                                             .Width = 8,
                                                             .Height = 8,
                                                             .Stroke = stroke,
                                                             .StrokeThickness = 2
                                                         }
                                                         Canvas.SetLeft(marker, screen.X - 4)
                                                         Canvas.SetTop(marker, screen.Y - 4)
                                                         measurementOverlay.Children.Add(marker)
                                                         Dim caption As New TextBlock With {
                                                             .Text = label,
                                                             .Foreground = stroke,
                                                             .FontWeight = FontWeights.Bold
                                                         }
                                                         Canvas.SetLeft(caption, screen.X + 6)
                                                         Canvas.SetTop(caption, screen.Y - 18)
                                                         measurementOverlay.Children.Add(caption)
                                                     End Sub

        ' Labels: the fixed first point is A, and a pending dimension labels both of its ends. A
        ' snapped target becomes B once a first point exists; before the first click it is the
        ' hovered A.
        If _measurement.FirstPoint.HasValue Then addPoint(_measurement.FirstPoint.Value, "A")
        If _dimensionPending IsNot Nothing Then
            addPoint(_dimensionPending.A, "A")
            addPoint(_dimensionPending.B, "B")
        End If
        If _measurement.Target.HasValue Then addPoint(_measurement.Target.Value, If(_measurement.FirstPoint.HasValue, "B", "A"))
        If _measurement.FirstPoint.HasValue Then
            ' Draws the rubber-band line from the first point to the free preview point in plain
            ' measurement mode. In dimension mode the block below draws the dimension geometry
            ' instead.
            If _measurement.PreviewPoint.HasValue AndAlso Not _dimensionMode.HasValue Then
                Dim startScreen = SectionProjection3D(_measurement.FirstPoint.Value)
                Dim endScreen = SectionProjection3D(_measurement.PreviewPoint.Value)
                If IsFinite(startScreen.X) AndAlso IsFinite(startScreen.Y) AndAlso
               IsFinite(endScreen.X) AndAlso IsFinite(endScreen.Y) Then
                    ' La previsualización de medición se proyecta con la misma matriz de
                    ' sección y los mismos photo bounds que las entidades dibujadas; así no
                    ' desaparece al pasar la cámara sobre un raster ni al cambiar el fondo.
                    measurementOverlay.Children.Add(New WpfShapes.Line With {
                        .X1 = startScreen.X,
                        .Y1 = startScreen.Y,
                        .X2 = endScreen.X,
                        .Y2 = endScreen.Y,
                        .Stroke = stroke,
                        .StrokeThickness = 2
                    })
                End If
            End If
        End If

        If _dimensionMode.HasValue Then
            ' A pending dimension takes priority over the live preview. If DimensionPreview
            ' returns Nothing, no lines and no label are drawn.
            If If(_dimensionPending, _measurement.Preview) IsNot Nothing Then
                Dim preview = DimensionPreview(If(_dimensionPending, _measurement.Preview))
                If preview IsNot Nothing Then
                    ' Each segment is drawn only when both of its ends project to finite
                    ' coordinates, so one bad end drops that segment alone.
                    For Each segment In preview.Segments
                        Dim startScreen = SectionProjection3D(segment.StartPoint)
                        Dim endScreen = SectionProjection3D(segment.EndPoint)
                        If IsFinite(startScreen.X) AndAlso IsFinite(startScreen.Y) AndAlso
                           IsFinite(endScreen.X) AndAlso IsFinite(endScreen.Y) Then
                            measurementOverlay.Children.Add(New WpfShapes.Line With {
                                .X1 = startScreen.X, .Y1 = startScreen.Y,
                                .X2 = endScreen.X, .Y2 = endScreen.Y,
                                .Stroke = stroke, .StrokeThickness = 2
                            })
                        End If
                    Next
                    ' The label's top-left corner is placed at the projected label position, using
                    ' the note text from DimensionOperations.NoteFor.
                    Dim labelScreen = SectionProjection3D(preview.LabelPosition)
                    If IsFinite(labelScreen.X) AndAlso IsFinite(labelScreen.Y) Then
                        Dim labelText As New TextBlock With {
                        .Text = DimensionOperations.NoteFor(preview).Text,
                        .Foreground = stroke,
                        .FontFamily = New FontFamily("Arial"),
                        .FontSize = 16
                    }
                        Canvas.SetLeft(labelText, labelScreen.X)
                        Canvas.SetTop(labelText, labelScreen.Y)
                        measurementOverlay.Children.Add(labelText)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' True while the pointer is over the results panel, or while the header holds mouse capture
    ''' during a drag. The drag can move the pointer outside the panel.
    ''' </summary>
    Private Function MeasurementPanelHasMouse() As Boolean
        Return _measurementResults IsNot Nothing AndAlso (_measurementResults.IsMouseOver OrElse _measurementHeader.IsMouseCaptured)
    End Function

    ''' <summary>
    ''' Converts the mouse position into a 3D point where the camera ray meets the plane through the
    ''' anchor point, facing along the look direction. It returns Nothing when there is no anchor,
    ''' no projection camera, an empty viewport, or a degenerate result.
    ''' </summary>
    Private Function MeasurementFreePoint(mouse As WpfPoint) As Point3D?
        If Not _measurement.FirstPoint.HasValue AndAlso _dimensionPending Is Nothing Then Return Nothing
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing OrElse viewport.ActualWidth <= 0 OrElse viewport.ActualHeight <= 0 Then Return Nothing
        ' Combines the view and projection matrices in section space with Append, so view is
        ' applied first; inverting the result maps screen coordinates back into the relative
        ' scene.
        Dim matrix = SectionMatrix3D(camera.CreateViewMatrix())
        matrix.Append(SectionMatrix3D(camera.CreateProjectionMatrix(viewport.ActualWidth / viewport.ActualHeight)))
        If Not matrix.HasInverse Then Return Nothing
        matrix.Invert()
        ' Converts to normalized device coordinates, flipping Y because screen Y grows downward.
        ' With a width of 800, mouse.X 200 gives 2*200/800-1 = -0.5, and mouse.Y 0 gives y = 1.
        Dim x = 2.0 * mouse.X / viewport.ActualWidth - 1.0
        Dim y = 1.0 - 2.0 * mouse.Y / viewport.ActualHeight
        ' Unprojects the same screen point at depths 0 and 0.5 to get two points on the pick ray.
        ' A W near zero would blow up the perspective divide, so such a result is rejected.
        Dim nearPoint = matrix.Transform(New Media3D.Point4D(x, y, 0, 1))
        Dim farPoint = matrix.Transform(New Media3D.Point4D(x, y, 0.5, 1))
        If Math.Abs(nearPoint.W) < 0.000000000001 OrElse Math.Abs(farPoint.W) < 0.000000000001 Then Return Nothing
        ' Proyectar con el mismo W transforma la cámara real de WPF en un rayo en el
        ' sistema relativo usado por la escena. Evita calcular la vista manualmente y
        ' fija la distancia mediante la proyección del punto sobre ese rayo.
        Dim ox = nearPoint.X / nearPoint.W
        Dim oy = nearPoint.Y / nearPoint.W
        Dim oz = nearPoint.Z / nearPoint.W
        ' Ray direction from the near point toward the far point. It is not normalised, so
        ' distance is measured in units of this vector.
        Dim dx = farPoint.X / farPoint.W - ox
        Dim dy = farPoint.Y / farPoint.W - oy
        Dim dz = farPoint.Z / farPoint.W - oz
        Dim forward = camera.LookDirection
        ' Uses the pending dimension's A if there is one, otherwise the first point. The guard at
        ' the top ensures FirstPoint has a value in that case.
        Dim base = If(_dimensionPending IsNot Nothing, _dimensionPending.A, _measurement.FirstPoint.GetValueOrDefault())
        ' A zero dot product means the ray runs parallel to the plane, so there is no
        ' intersection.
        Dim denominator = dx * forward.X + dy * forward.Y + dz * forward.Z
        If Math.Abs(denominator) < 0.0000000001 Then Return Nothing
        ' Solves (o + t·d − (base − center))·forward = 0 for t. The base point is moved into the
        ' relative scene first. A negative t lies behind the near point and is rejected.
        Dim distance = ((base.X - _center.X - ox) * forward.X + (base.Y - _center.Y - oy) * forward.Y + (base.Z - _center.Z - oz) * forward.Z) / denominator
        If Not IsFinite(distance) OrElse distance < 0 Then Return Nothing
        ' Adds _center back so the caller gets a point in world coordinates.
        Return New Point3D(_center.X + ox + distance * dx, _center.Y + oy + distance * dy, _center.Z + oz + distance * dz)
    End Function

    ''' <summary>
    ''' Hides the panel and ends any header drag when there is nothing to show; otherwise it builds
    ''' the panel once, restyles it for the background, fills in its text and positions it.
    ''' </summary>
    Private Sub UpdateMeasurementResults()
        If measurementResultsOverlay Is Nothing Then Return
        Dim result = If(_dimensionPending, _measurement.Preview)
        If result Is Nothing OrElse Not IsMeasuring Then
            If _measurementResults IsNot Nothing Then _measurementResults.Visibility = Visibility.Collapsed
            _measurementHeader?.ReleaseMouseCapture()
            _measurementDrag = Nothing
            Return
        End If
        ' The panel and its drag handlers are created once. Later calls find _measurementResults
        ' set and skip this block, so handlers are never attached twice.
        If _measurementResults Is Nothing Then
            _measurementHeader = New TextBlock With {
            .Padding = New Thickness(10, 8, 10, 8),
            .Cursor = Cursors.SizeAll,
            .FontWeight = FontWeights.SemiBold
        }
            _measurementBody = New TextBlock With {
            .Padding = New Thickness(10, 8, 10, 10),
            .TextWrapping = TextWrapping.Wrap,
            .FontSize = 12
        }
            Dim panel As New DockPanel
            DockPanel.SetDock(_measurementHeader, Dock.Top)
            panel.Children.Add(_measurementHeader)
            panel.Children.Add(New ScrollViewer With {.Content = _measurementBody, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
            _measurementResults = New Border With {.Child = panel, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(4)}
            measurementResultsOverlay.Children.Add(_measurementResults)
            ' Stores where inside the panel the header was grabbed and captures the mouse, so
            ' moves keep arriving while the pointer leaves the header.
            AddHandler _measurementHeader.MouseLeftButtonDown, Sub(sender, e)
                                                                   _measurementDrag = e.GetPosition(_measurementResults)
                                                                   _measurementHeader.CaptureMouse()
                                                                   e.Handled = True
                                                               End Sub
            AddHandler _measurementHeader.MouseMove, Sub(sender, e)
                                                         If _measurementDrag.HasValue Then
                                                             Dim position = e.GetPosition(measurementResultsOverlay)
                                                             ' Keeps the panel inside the overlay. Math.Max(0, …)
                                                             ' stops the range from inverting when the overlay is
                                                             ' smaller than the panel. Example: overlay 800 wide,
                                                             ' panel 430, grab offset 20, pointer at 500 → 480,
                                                             ' clamped to 370.
                                                             Canvas.SetLeft(_measurementResults, Clamp(position.X - _measurementDrag.Value.X, 0,
                                                                                                            Math.Max(0, measurementResultsOverlay.ActualWidth - _measurementResults.Width)))
                                                             Canvas.SetTop(_measurementResults, Clamp(position.Y - _measurementDrag.Value.Y, 0,
                                                                                                           Math.Max(0, measurementResultsOverlay.ActualHeight - _measurementResults.Height)))
                                                             e.Handled = True
                                                         End If
                                                     End Sub
            AddHandler _measurementHeader.MouseLeftButtonUp, Sub(sender, e)
                                                                 _measurementDrag = Nothing
                                                                 _measurementHeader.ReleaseMouseCapture()
                                                                 e.Handled = True
                                                             End Sub
            ' Losing capture by any route, not just button-up, ends the drag.
            AddHandler _measurementHeader.LostMouseCapture, Sub(sender, e) _measurementDrag = Nothing
        End If
        Dim darkOverlay = CInt(viewport.BackgroundColor.R) + CInt(viewport.BackgroundColor.G) + CInt(viewport.BackgroundColor.B) < 380
        _measurementResults.Background = New SolidColorBrush(If(darkOverlay, Color.FromRgb(35, 39, 44), Colors.White))
        _measurementResults.BorderBrush = If(darkOverlay, Brushes.Cyan, Brushes.DarkCyan)
        _measurementBody.Foreground = If(darkOverlay, Brushes.White, Brushes.Black)
        _measurementHeader.Foreground = _measurementBody.Foreground
        _measurementHeader.Background = New SolidColorBrush(If(darkOverlay, Color.FromRgb(48, 65, 72), Color.FromRgb(220, 239, 242)))
        ' The section is Dimensions or Measurement. The key is Position for a pending dimension,
        ' LiveSnapped when a snapped target exists, and LiveFree otherwise.
        _measurementHeader.Text = LocalizationService.T(If(_dimensionMode.HasValue, "Dimensions", "Measurement"),
                                  If(_dimensionPending IsNot Nothing, "Position",
                                     If(_measurement.Target.HasValue, "LiveSnapped", "LiveFree")))
        If _dimensionMode.HasValue Then
            Dim dimension = DimensionPreview(result)
            ' Shows a distance of 0 when no dimension preview can be built, followed by the hint
            ' line.
            _measurementBody.Text = LocalizationService.T("Dimensions", "LiveDistance", If(dimension Is Nothing, 0.0, dimension.Distance)) & Environment.NewLine &
                                    LocalizationService.T("Dimensions", "Hint")
        Else
            _measurementBody.Text = result.Information()
        End If

        ' Passes the panel's current rectangle to the layout only when the panel is visible and
        ' already has a finite Canvas.Left. An unset Canvas.Left is NaN, so on first display no
        ' rectangle is passed.
        Dim occupied As System.Drawing.Rectangle? = Nothing
        If _measurementResults.Visibility = Visibility.Visible AndAlso IsFinite(Canvas.GetLeft(_measurementResults)) Then
            occupied = New System.Drawing.Rectangle(CInt(Canvas.GetLeft(_measurementResults)), CInt(Canvas.GetTop(_measurementResults)),
                                 CInt(_measurementResults.Width), CInt(_measurementResults.Height))
        End If
        Dim startScreen = SectionProjection3D(result.A)
        Dim endScreen = SectionProjection3D(result.B)
        ' Dimension mode asks for 360×160 and measurement mode for 430×310. The layout also gets
        ' the overlay size, the mouse position and both projected endpoints.
        Dim bounds = MeasurementPanelLayout.Place(New System.Drawing.Size(CInt(measurementResultsOverlay.ActualWidth), CInt(measurementResultsOverlay.ActualHeight)),
                                                If(_dimensionMode.HasValue, New System.Drawing.Size(360, 160), New System.Drawing.Size(430, 310)), occupied,
                                                New System.Drawing.PointF(CSng(_measurementMouse.X), CSng(_measurementMouse.Y)),
                                                New System.Drawing.PointF(CSng(startScreen.X), CSng(startScreen.Y)),
                                                New System.Drawing.PointF(CSng(endScreen.X), CSng(endScreen.Y)))
        ' Applies the computed bounds and only then makes the panel visible, so it never appears
        ' at a stale spot.
        _measurementResults.Width = bounds.Width
        _measurementResults.Height = bounds.Height
        Canvas.SetLeft(_measurementResults, bounds.X)
        Canvas.SetTop(_measurementResults, bounds.Y)
        _measurementResults.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Lays the panel out again whenever the overlay is resized.
    ''' </summary>
    Private Sub MeasurementPanelSizeChanged(sender As Object, e As SizeChangedEventArgs) Handles measurementResultsOverlay.SizeChanged
        UpdateMeasurementResults()
    End Sub

    Public Property IndependentView As ViewState


    ''' <summary>
    ''' A non-active viewport with its own IndependentView uses that view; otherwise it falls back
    ''' to the project's view, which is Nothing when there is no project.
    ''' </summary>
    Private ReadOnly Property ViewportState As ViewState
        Get
            Return If(IndependentView IsNot Nothing AndAlso Not IsActiveViewport, IndependentView, _proyecto?.Vista)
        End Get
    End Property

    ''' <summary>
    ''' Builds a separate textured copy of a triangle group. Vertices are unshared so each triangle
    ''' gets its own texture coordinates from NaturalTextureCatalog. Nothing is added if the texture
    ''' is unavailable or its opacity is zero or below.
    ''' </summary>
    Private Sub AddNaturalTriangleTexture(index As Integer, group As TriangleGroup, source As MeshGeometry3D, alpha As Single, cull As CullMode)
        If Not NaturalTextureCatalog.IsAvailable(group.NaturalTexture) OrElse group.NaturalTexture.Opacity <= 0 Then Return
        Dim positions As New Vector3Collection
        Dim normals As New Vector3Collection
        Dim coordinates As New Vector2Collection
        Dim indices As New IntCollection
        ' Steps through whole triangles; leftover indices beyond a multiple of three are ignored.
        ' With 7 indices the loop runs for i = 0 and 3.
        For i = 0 To source.Indices.Count - 3 Step 3
            Dim sourceIndices = {source.Indices(i), source.Indices(i + 1), source.Indices(i + 2)}
            Dim points = sourceIndices.Select(Function(pointIndex) FromVector3(source.Positions(pointIndex))).ToArray()
            Dim textureCoordinates = NaturalTextureCatalog.Coordinates(points(0), points(1), points(2), group.NaturalTexture)
            ' New indices are sequential per triangle: the second triangle gets 3, 4, 5, pointing
            ' at its own copied vertices.
            Dim firstVertex = positions.Count
            For vertex = 0 To 2
                positions.Add(source.Positions(sourceIndices(vertex)))
                normals.Add(source.Normals(sourceIndices(vertex)))
                indices.Add(firstVertex + vertex)
                coordinates.Add(New Vector2(CSng(textureCoordinates(vertex).Item1), CSng(textureCoordinates(vertex).Item2)))
            Next
        Next
        ' Copies the image into memory and rewinds it so the texture reads from the start. The
        ' stream is kept in _generatedTextureStreams instead of being disposed here, since the
        ' texture model is created from it.
        Dim textureStream = New MemoryStream()
        Using image = NaturalTextureCatalog.OpenImage(group.NaturalTexture.Id)
            image.CopyTo(textureStream)
        End Using
        textureStream.Position = 0
        _generatedTextureStreams.Add(textureStream)
        ' Final alpha is the group alpha times the texture opacity. For example, 0.8 × 0.5 = 0.4,
        ' which marks the model transparent below.
        Dim material As New DiffuseMaterial With {
            .DiffuseMap = HelixToolkit.SharpDX.TextureModel.Create(textureStream),
            .DiffuseColor = New HelixToolkit.Maths.Color4(1, 1, 1, alpha * CSng(group.NaturalTexture.Opacity)),
            .DiffuseMapSampler = HelixToolkit.SharpDX.Shaders.DefaultSamplers.LinearSamplerWrapAni4
        }
        ' The negative DepthBias draws the textured copy in front of the coplanar base triangles
        ' it overlaps.
        Dim model = New MeshGeometryModel3D With {
            .Geometry = New MeshGeometry3D With {.Positions = positions, .Normals = normals, .Indices = indices, .TextureCoordinates = coordinates},
            .Material = material,
            .CullMode = cull,
            .IsTransparent = alpha * group.NaturalTexture.Opacity < 0.999,
            .DepthBias = -1
        }
        viewport.Items.Add(model)
        ' Registered under the triangle's key with a "naturalTexture" tag, so it is tracked apart
        ' from the triangle's base model.
        RegisterModel(New EntityKey(TipoEntidad.Triangulo, index, "naturalTexture"), model)
    End Sub

    ''' <summary>
    ''' Skips work during re-entry, after disposal, or when the project has no 3D geometry.
    ''' </summary>
    Private Sub UpdateSceneClipping3D()
        If _updatingSceneClipping OrElse _disposed OrElse _proyecto Is Nothing OrElse Not _proyecto.TieneGeometria3D() Then Return
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return
        ' The flag blocks recursive updates and is reset in Finally, so an exception cannot leave
        ' clipping updates blocked.
        _updatingSceneClipping = True
        Try
            Dim frame = _proyecto.GetCentroYRadio()
            ' El bound y el reset funcionan dentro de la escena desplazada al origen por la
            ' cámara; convertimos el centro al mismo sistema relativo antes de aplicarlo.
            CameraSceneFraming.UpdateClipping(camera, New Media3D.Point3D(CDbl(frame.Item1.X) - CDbl(_center.X), CDbl(frame.Item1.Y) - CDbl(_center.Y), CDbl(frame.Item1.Z) - CDbl(_center.Z)), frame.Item2)
        Finally
            _updatingSceneClipping = False
        End Try
    End Sub

    ''' <summary>
    ''' Indica si el zoom por rectángulo no proporcional está esperando el área del usuario.
    ''' </summary>
    Public ReadOnly Property IsZoomRectangle3DActive As Boolean
        Get
            Return _zoomRectangleActive
        End Get
    End Property

    ''' <summary>
    ''' Reutiliza el puntero a la rueda solo para zoom proporcional; así la transformación
    ''' activa es la misma que aplicará HelixToolkit.
    ''' </summary>
    Public Function ZoomScale3D(factor As Double) As Boolean
        ' Leaves any rectangle-zoom mode first, then scales around the viewport centre within the
        ' zoom distance limits. Focus returns to the viewport whether or not the camera changed.
        CancelZoomRectangle3D()
        If _disposed OrElse Not viewport.IsZoomEnabled Then Return False
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return False
        viewport.StopSpin()
        camera.StopAnimation()
        Dim viewSize As New Size(viewport.ActualWidth, viewport.ActualHeight)
        Dim changed = CameraWheelNavigation.TryScale(camera, viewSize, New WpfPoint(viewSize.Width / 2, viewSize.Height / 2),
                                                     factor, viewport.ZoomDistanceLimitNear, viewport.ZoomDistanceLimitFar)
        If changed Then
            UpdateSceneClipping3D()
            viewport.InvalidateRender()
        End If
        viewport.Focus()
        Return changed
    End Function

    ''' <summary>
    ''' Arma la selección temporal por rectángulo reutilizando el panel de navegación 3D.
    ''' </summary>
    Public Sub BeginZoomRectangle3D()
        ' Clears pan, section drawing and any earlier rectangle before arming, so only one gesture
        ' owns the mouse. The cursor is saved to restore on cancel.
        CancelPan()
        CancelSectionDrawing3D()
        CancelZoomRectangle3D()
        If _disposed OrElse Not viewport.IsZoomEnabled OrElse TryCast(viewport.Camera, ProjectionCamera) Is Nothing Then Return
        _zoomRectangleActive = True
        _zoomRectangleSuppressRightUp = False
        _zoomRectangleOldCursor = renderHost3D.Cursor
        renderHost3D.Cursor = Cursors.Cross
        viewport.StopSpin()
        viewport.Camera.StopAnimation()
        viewport.Focus()
    End Sub

    ''' <summary>
    ''' Cancela la selección activa sin cambiar la cámara ni liberar el renderizador.
    ''' </summary>
    Public Sub CancelZoomRectangle3D()
        ' Calling this when the mode is not active does nothing, so callers may invoke it freely.
        If Not _zoomRectangleActive Then Return
        _zoomRectangleActive = False
        _zoomRectangleStart = Nothing
        ' Empties the whole navigation overlay, which holds only the rectangle shape while this
        ' mode is on.
        navigationOverlay.Children.Clear()
        _zoomRectangleShape = Nothing
        renderHost3D.Cursor = _zoomRectangleOldCursor
        If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
    End Sub

    ''' <summary>
    ''' Aplica el rectángulo completo, con potencial distorsión de aspecto, cancelando el spin.
    ''' </summary>
    Public Function FrameRectangle3D(rectangle As Rect) As Boolean
        ' Ends the mode before framing, so the cursor and overlay are restored even when framing
        ' fails or is refused.
        CancelZoomRectangle3D()
        If _disposed OrElse Not viewport.IsZoomEnabled Then Return False
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return False
        viewport.StopSpin()
        camera.StopAnimation()
        Dim changed = CameraWheelNavigation.TryFrameRectangle(camera, New Size(viewport.ActualWidth, viewport.ActualHeight),
                                                              rectangle, viewport.ZoomDistanceLimitNear, viewport.ZoomDistanceLimitFar)
        If changed Then
            UpdateSceneClipping3D()
            viewport.InvalidateRender()
        End If
        Return changed
    End Function

    ''' <summary>
    ''' Clamps to the viewport, so a drag past an edge gives a rectangle inside it; x = −30 becomes
    ''' 0.
    ''' </summary>
    Private Function NavigationPoint(position As WpfPoint) As WpfPoint
        Return New WpfPoint(Clamp(position.X, 0, viewport.ActualWidth), Clamp(position.Y, 0, viewport.ActualHeight))
    End Function

    ''' <summary>
    ''' The preview events run before the viewport's own handling, and marking them handled stops
    ''' normal camera navigation while the mode is on.
    ''' </summary>
    Private Sub NavigationRectangleDown(sender As Object, e As MouseButtonEventArgs) Handles renderHost3D.PreviewMouseLeftButtonDown
        If Not _zoomRectangleActive Then Return
        e.Handled = True
        viewport.Focus()
        _zoomRectangleStart = NavigationPoint(e.GetPosition(viewport))
        _zoomRectangleShape = New WpfShapes.Rectangle With {
            .Stroke = Brushes.DodgerBlue,
            .StrokeThickness = 1.5,
            .StrokeDashArray = New DoubleCollection({5.0, 3.0}),
            .Fill = New SolidColorBrush(Color.FromArgb(32, 30, 144, 255))
        }
        navigationOverlay.Children.Clear()
        navigationOverlay.Children.Add(_zoomRectangleShape)
        ' Captures the mouse so the button-up is still received if the release happens outside the
        ' viewport.
        renderHost3D.CaptureMouse()
    End Sub

    Private Sub NavigationRectangleMove(sender As Object, e As MouseEventArgs) Handles renderHost3D.PreviewMouseMove
        If Not _zoomRectangleActive Then Return
        e.Handled = True
        If _zoomRectangleStart Is Nothing OrElse _zoomRectangleShape Is Nothing Then Return
        ' Rect normalizes the two corners in any drag direction. Start (300,200) and current
        ' (100,50) give X 100, Y 50, width 200, height 150.
        Dim rectangle = New Rect(_zoomRectangleStart.Value, NavigationPoint(e.GetPosition(viewport)))
        Canvas.SetLeft(_zoomRectangleShape, rectangle.X)
        Canvas.SetTop(_zoomRectangleShape, rectangle.Y)
        _zoomRectangleShape.Width = rectangle.Width
        _zoomRectangleShape.Height = rectangle.Height
    End Sub

    ''' <summary>
    ''' A release with a start point frames that rectangle; a release without one just ends the
    ''' mode.
    ''' </summary>
    Private Sub NavigationRectangleUp(sender As Object, e As MouseButtonEventArgs) Handles renderHost3D.PreviewMouseLeftButtonUp
        If Not _zoomRectangleActive Then Return
        e.Handled = True
        If _zoomRectangleStart IsNot Nothing Then
            Dim rectangle = New Rect(_zoomRectangleStart.Value, NavigationPoint(e.GetPosition(viewport)))
            FrameRectangle3D(rectangle)
        Else
            CancelZoomRectangle3D()
        End If
    End Sub

End Class
