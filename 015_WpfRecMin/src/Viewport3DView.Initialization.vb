' Builds and maintains a HelixToolkit SharpDX 3D viewport for a project. It sets up the camera,
' lights and axis labels at start-up, rebuilds the scene when a project is set or changes, and
' converts between mouse positions and world points on drawing planes. Scene coordinates are kept
' relative to a floating _center, so conversions subtract it going in and add it coming out, and
' ActualizarCentro3D shifts selection transforms (and RefreshProjectGeometry shifts the camera)
' when it moves. SetProyecto swaps event subscriptions between projects and recalculates limits
' and the center before the scene is rebuilt and the camera fitted. Camera changes drive the
' headlight, clipping and overlay updates, and legend panels are recreated from project state on
' each refresh.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Geometry
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.SharpDX
Imports MediaColor = System.Windows.Media.Color
Imports SharpDXRay = HelixToolkit.Maths.Ray

Partial Public Class Viewport3DView
    Inherits UserControl
    Implements IDisposable


    ''' <summary>
    ''' Removes only the elements tracked in _modelsByKey, so the lights added by
    ''' InicializarViewport stay in viewport.Items; the group-move preview is cleared first.
    ''' </summary>
    Private Sub ClearAllModels()
        UpdateGroupMovePreview3D(Nothing)
        ' Raster cache entries are kept but flagged unused, so a later rebuild can reuse them
        ' instead of reloading.
        For Each cacheEntry In _rasterTextureCache.Values
            cacheEntry.InUse = False
        Next
        For Each elements In _modelsByKey.Values
            For Each element In elements
                viewport.Items.Remove(element)
            Next element
        Next elements
        _modelsByKey.Clear()
        _materials.Clear()
        ' Generated texture streams are owned here and disposed once their models are gone.
        For Each ms As IO.MemoryStream In _generatedTextureStreams
            ms.Dispose()
        Next
        _generatedTextureStreams.Clear()
    End Sub

    ''' <summary>
    ''' Rotates the sun with the camera's horizontal heading; only the X and Y of the look direction
    ''' count, and elevation stays fixed at SUN_ELEV_DEG.
    ''' </summary>
    Private Sub ActualizarSolDesdeCamara()
        Dim hcam = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If hcam Is Nothing Then Return
        Dim fwd = hcam.LookDirection
        Dim fn = New Vector3(CSng(fwd.X), CSng(fwd.Y), 0.0F)
        ' Looking straight down leaves no horizontal heading, so the previous sun direction is
        ' kept.
        If fn.LengthSquared() < 0.00001F Then Return
        fn = Vector3.Normalize(fn)
        ' Atan2(X, Y) measures the heading from +Y (N) towards +X (E). Looking due north gives
        ' heading 0, so with a zero offset the light direction is (0, 0.707, -0.707).
        Dim headingRad = Math.Atan2(fn.X, fn.Y) * SUN_AZIMUTH_FACTOR + _sunAzimuthOffsetDeg * Math.PI / 180.0
        Dim elevRad = SUN_ELEV_DEG * Math.PI / 180.0
        Dim cosE = Math.Cos(elevRad)
        ' Unit vector: the horizontal part is scaled by cos(elevation) and Z is negative, so the
        ' light always points downward.
        Dim dir = New Media3D.Vector3D(
            Math.Sin(headingRad) * cosE,
            Math.Cos(headingRad) * cosE,
            -Math.Sin(elevRad))
        _sunLight.Direction = dir
    End Sub

    ''' <summary>
    ''' Plane through the world origin (not _center) facing the camera, with the normalized look
    ''' direction as its normal.
    ''' </summary>
    Private Function GetFallbackDrawPlaneFromCamera() As MelviLor.DrawPolylineTool.DrawPlane3D
        Dim cam = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If cam Is Nothing Then Return Nothing
        Dim viewDir As New Media3D.Vector3D(cam.LookDirection.X, cam.LookDirection.Y, cam.LookDirection.Z)
        viewDir.Normalize()

        Return New MelviLor.DrawPolylineTool.DrawPlane3D With {
            .Origin = New GarmeRen.Point3D(0.0, 0.0, 0.0),
            .Normal = viewDir
        }
    End Function

    ''' <summary>
    ''' Items are cleared first, so the four lights become the first scene items and survive
    ''' ClearAllModels.
    ''' </summary>
    Private Sub InicializarViewport()
        viewport.Items.Clear()
        viewport.EnableRenderFrustum = False
        viewport.EffectsManager = Application.GlobalEffectsManager
        viewport.BackgroundColor = MediaColor.FromRgb(215, 215, 215)
        viewport.ShowFrameRate = False

        ' The lighting panel is hidden by collapsing both its grid column and the panel itself.
        colLuces.Width = New GridLength(0.0)
        panelLuces.Visibility = Visibility.Collapsed

        ' Starts south of the origin looking north and down at it, with Z as up; the look vector
        ' is exactly the negated position, so the origin is the target.
        viewport.Camera = New HelixToolkit.Wpf.SharpDX.PerspectiveCamera With {
            .Position = New Media3D.Point3D(0.0, -100.0, 80.0),
            .LookDirection = New Media3D.Vector3D(0.0, 100.0, -80.0),
            .UpDirection = New Media3D.Vector3D(0.0, 0.0, 1.0),
            .NearPlaneDistance = 0.5,
            .FarPlaneDistance = 200000.0
        }
        ' Turntable rotation together with a Z model-up keeps the horizon level while orbiting.
        viewport.CameraRotationMode = HelixToolkit.SharpDX.CameraRotationMode.Turntable
        viewport.ModelUpDirection = New Media3D.Vector3D(0.0, 0.0, 1.0)
        viewport.ZoomAroundMouseDownPoint = False

        _ambientLight = New AmbientLight3D With {.Color = MediaColor.FromRgb(190, 190, 190)}
        _sunLight = New DirectionalLight3D With {
            .Color = MediaColor.FromRgb(210, 210, 210),
            .Direction = New Media3D.Vector3D(-0.8, -0.9, -1.0)
        }
        ' The fill light points exactly opposite to the initial sun direction, lighting faces the
        ' sun leaves dark.
        _fillLight = New DirectionalLight3D With {
            .Color = MediaColor.FromRgb(160, 160, 160),
            .Direction = New Media3D.Vector3D(0.8, 0.9, 1.0)
        }
        _headLight = New DirectionalLight3D With {
            .Color = MediaColor.FromRgb(140, 140, 140)
        }
        Dim builder = New MeshBuilder()
        builder.AddSphere(New Vector3(0.0F, 0.0F, 0.0F), 0.5F, 12, 12)
        viewport.Items.Add(_ambientLight)
        viewport.Items.Add(_sunLight)
        viewport.Items.Add(_fillLight)
        viewport.Items.Add(_headLight)

        viewport.ShowViewCube = False
        ' Axis labels map X to east and Y to north, matching the heading used by
        ' ActualizarSolDesdeCamara.
        viewport.ShowCoordinateSystem = True
        viewport.CoordinateSystemLabelX = "E"
        viewport.CoordinateSystemLabelY = "N"
        viewport.CoordinateSystemLabelZ = "Z"
        ' The headlight needs a direction before the first CameraChanged event arrives.
        ActualizarHeadLight()

        AddHandler viewport.CameraChanged, AddressOf Viewport_CameraChanged
        AddHandler sldAmbient.ValueChanged, AddressOf sldAmbient_ValueChanged
        AddHandler sldDiffuse.ValueChanged, AddressOf sldDiffuse_ValueChanged
        AddHandler sldSpecular.ValueChanged, AddressOf sldSpecular_ValueChanged

        ' Lighting starts in technical-colour mode; the mode is stored before
        ' ActualizarIluminacion reads it.
        AplicarModoIluminacion(ModoIluminacion3D.ColorTecnico)

    End Sub

    Private Sub AplicarModoIluminacion(modo As ModoIluminacion3D)
        _modoIluminacionActual = modo

        ActualizarIluminacion()
    End Sub
    ''' <summary>
    ''' Every camera move refreshes clipping, point sizes, previews, measurements, overlays and the
    ''' headlight, so work added here runs on each orbit or zoom step.
    ''' </summary>
    Private Sub Viewport_CameraChanged(sender As Object, e As RoutedEventArgs)
        UpdateSceneClipping3D()
        QueuePointSphereSizes()
        UpdateSectionPreview3D()
        UpdateMeasurementOverlay()
        UpdateCleanupDiagnostics()
        UpdateMeasurementResults()
        ActualizarHeadLight()
        UpdateBenchedSurfaceOverlay3D(-1)
        UpdateElementEditingOverlay3D()
        UpdateDynamicInformationMarker3D()
    End Sub

    ''' <summary>
    ''' Keeps the headlight pointing along the camera's view, normalized; a near-zero look vector
    ''' leaves the last direction in place.
    ''' </summary>
    Private Sub ActualizarHeadLight()
        Dim cam = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If cam Is Nothing Then Return
        Dim vec = cam.LookDirection
        If vec.LengthSquared < 0.000001 Then Return
        vec.Normalize()
        _headLight.Direction = vec
    End Sub

    ''' <summary>
    ''' Pan, measurement, section drawing and note placement are cancelled before the polyline tool
    ''' is activated; with no tool they are still cancelled.
    ''' </summary>
    Public Sub ActivarDibujo()
        CancelPan()
        CancelMeasurement()
        CancelSectionDrawing3D()
        CancelNotePlacement()
        If _polyTool IsNot Nothing Then
            _polyTool.IsActive = True
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when _center moved, so callers know to compensate the camera; a call
    ''' without geometry still marks the center initialized.
    ''' </summary>
    Private Function ActualizarCentro3D(newCenter As Vector3, hasGeometry As Boolean) As Boolean
        ' Only the first geometry after a reset (SetProyecto clears _centerInitialized) forces a
        ' recentre regardless of distance.
        Dim firstGeometry = Not _centerInitialized AndAlso hasGeometry
        _centerInitialized = True
        If Not hasGeometry Then Return False

        Dim dx = CDbl(newCenter.X) - CDbl(_center.X)
        Dim dy = CDbl(newCenter.Y) - CDbl(_center.Y)
        Dim dz = CDbl(newCenter.Z) - CDbl(_center.Z)

        ' The test compares the squared distance with the squared threshold. A jump of (3000,
        ' 4000, 0) is exactly 5000 long and does not trigger a recentre.
        If firstGeometry OrElse dx * dx + dy * dy + dz * dz > CenterChangeThreshold * CenterChangeThreshold Then
            ' Con la primera geometria o con un salto de mas de 5 km se recentra
            ' la escena para conservar precision de float.
            _center = newCenter

            ' The shared linear preview is re-applied so it is rebuilt against the new _center.
            If _linearSharedPreview IsNot Nothing Then
                SetSharedLinearPreview(_linearSharedPreview)
            End If

            ' Each selection model is shifted by minus the center change to stay at its world
            ' position: first geometry at (100, 200, 0) with no prior transform gives an offset of
            ' (-100, -200, 0).
            For Each item In _selectionModels3D
                Dim tr = TryCast(item.Transform, TranslateTransform3D)
                item.Transform = New TranslateTransform3D(
                                    If(tr Is Nothing, 0.0R, tr.OffsetX) - dx,
                                    If(tr Is Nothing, 0.0R, tr.OffsetY) - dy,
                                    If(tr Is Nothing, 0.0R, tr.OffsetZ) - dz)
            Next

            ' Cached triangle data holds coordinates relative to the old center, so it is
            ' discarded.
            LimpiarCacheTriangulos()
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Deactivates the tool and hides its info panel, then forces a full preview refresh to clear
    ''' leftover drawing feedback.
    ''' </summary>
    Public Sub CancelarDibujo()
        CancelMeasurement()

        polylineInformationPanel.Visibility = Visibility.Collapsed
        If _polyTool IsNot Nothing Then
            _polyTool.IsActive = False
        End If
        UpdatePreview3D(True)
    End Sub


    ''' <summary>
    ''' Resets the draw plane to the horizontal plane through the origin.
    ''' </summary>
    Private Sub SetXYPlane()
        _drawPlaneOrigin = New System.Numerics.Vector3(0.0F, 0.0F, 0.0F)
        _drawPlaneNormal = New System.Numerics.Vector3(0.0F, 0.0F, 1.0F)
    End Sub
    '=== 6. MÉTODOS DE DIBUJO ===


    Private Function GetWorldPointOnActivePlane(e As Mouse3DEventArgs) As GarmeRen.Point3D?

        ' Without a polyline tool there is no input plane to hit.
        If _polyTool Is Nothing Then Return Nothing


        ' If the tool has no plane yet, one is created through the scene center, facing the
        ' camera.
        Dim activeDrawPlane = _polyTool.ActiveDrawPlane3D
        If activeDrawPlane Is Nothing Then
            Dim hcam = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
            If hcam Is Nothing Then Return Nothing
            Dim viewDir As New Media3D.Vector3D(hcam.LookDirection.X, hcam.LookDirection.Y, hcam.LookDirection.Z)
            If viewDir.LengthSquared <= 0.000000000001 Then Return Nothing
            viewDir.Normalize()

            Dim center3D As New GarmeRen.Point3D(CDbl(_center.X), CDbl(_center.Y), CDbl(_center.Z))
            _polyTool.EnsureActiveDrawPlane3D(center3D, viewDir)
            activeDrawPlane = _polyTool.ActiveDrawPlane3D
        End If

        If activeDrawPlane Is Nothing Then Return Nothing


        ' The plane used for the hit test is the tool's current input plane, which may differ from
        ' the active draw plane checked above.
        activeDrawPlane = _polyTool.GetCurrentInputPlane3D()
        If activeDrawPlane Is Nothing Then Return Nothing

        Dim origin = activeDrawPlane.Origin
        Dim pixelPosition = New Vector2(CSng(e.Position.X), CSng(e.Position.Y))
        ' The plane origin is moved into scene-local coordinates because the unprojected ray lives
        ' there; e.g. center (1000, 2000, 0) and origin (1000, 2000, 50) give local (0, 0, 50).
        Dim localOrigin = New Vector3(
            CSng(origin.X - _center.X),
            CSng(origin.Y - _center.Y),
            CSng(origin.Z - _center.Z))
        Dim normal = New Vector3(CSng(activeDrawPlane.Normal.X), CSng(activeDrawPlane.Normal.Y), CSng(activeDrawPlane.Normal.Z))
        If normal.LengthSquared() <= 0.000000000001F Then Return Nothing
        normal = Vector3.Normalize(normal)

        Dim ray As SharpDXRay
        Dim intersection As Vector3
        ' Fails when the pixel cannot be unprojected or the ray misses the plane (parallel, behind
        ' the camera, or non-finite).
        If Not viewport.UnProject(pixelPosition, ray) OrElse Not TryIntersectDrawingPlane(ray, localOrigin, normal, intersection) Then
            Return Nothing
        End If

        ' The tool receives the ray as two world points: its start and start plus direction.
        _polyTool.UpdateCurrent3DInputRay(
            New GarmeRen.Point3D(CDbl(ray.Position.X) + CDbl(_center.X), CDbl(ray.Position.Y) + CDbl(_center.Y), CDbl(ray.Position.Z) + CDbl(_center.Z)),
            New GarmeRen.Point3D(CDbl(ray.Position.X) + CDbl(ray.Direction.X) + _center.X,
                                       CDbl(ray.Position.Y) + CDbl(ray.Direction.Y) + _center.Y,
                                       CDbl(ray.Position.Z) + CDbl(ray.Direction.Z) + _center.Z))

        ' The local hit point is moved back to world coordinates by adding _center in double
        ' precision.
        Return New GarmeRen.Point3D(
            CDbl(intersection.X) + CDbl(_center.X),
            CDbl(intersection.Y) + CDbl(_center.Y),
            CDbl(intersection.Z) + CDbl(_center.Z))

    End Function

    ''' <summary>
    ''' True only when all three components are finite (no NaN or infinity).
    ''' </summary>
    Private Shared Function IsFiniteVector(value As Vector3) As Boolean
        Return IsFinite(value.X) AndAlso IsFinite(value.Y) AndAlso IsFinite(value.Z)
    End Function

    ''' <summary>
    ''' Ray-plane intersection in double precision: t = ((origin - rayStart) · normal) / (normal ·
    ''' direction); direction and normal need not be unit length.
    ''' </summary>
    Private Shared Function TryIntersectDrawingPlane(ray As SharpDXRay, origin As Vector3, normal As Vector3, ByRef intersection As Vector3) As Boolean
        intersection = Vector3.Zero

        ' Any NaN or infinite input rejects the hit before any arithmetic.
        If Not IsFiniteVector(ray.Position) OrElse Not IsFiniteVector(ray.Direction) OrElse
           Not IsFiniteVector(origin) OrElse Not IsFiniteVector(normal) Then
            Return False
        End If

        Dim rayLength As Double = ray.Direction.Length()
        Dim normalLength As Double = normal.Length()
        If Not IsFinite(rayLength) OrElse Not IsFinite(normalLength) OrElse
           rayLength <= 0.000000000001 OrElse normalLength <= 0.000000000001 Then
            Return False
        End If

        Dim denominator = CDbl(normal.X) * CDbl(ray.Direction.X) +
                          CDbl(normal.Y) * CDbl(ray.Direction.Y) +
                          CDbl(normal.Z) * CDbl(ray.Direction.Z)

        ' Rejects rays nearly parallel to the plane: the cosine between normal and direction must
        ' exceed 1e-6 in magnitude.
        If Math.Abs(denominator) <= 0.000001 * rayLength * normalLength Then
            Return False
        End If

        ' Example: start (0, 0, 10), direction (0, 0, -1), plane origin (0, 0, 0), normal (0, 0,
        ' 1): denominator -1, numerator -10, so t = 10 and the hit is (0, 0, 0).
        Dim t = ((CDbl(origin.X) - CDbl(ray.Position.X)) * CDbl(normal.X) +
                 (CDbl(origin.Y) - CDbl(ray.Position.Y)) * CDbl(normal.Y) +
                 (CDbl(origin.Z) - CDbl(ray.Position.Z)) * CDbl(normal.Z)) / denominator

        ' A negative t means the plane lies behind the ray start, which counts as a miss.
        If Not IsFinite(t) OrElse t < 0.0 Then
            Return False
        End If

        ' The point is computed in double and narrowed to Single; the narrowed result is checked
        ' once more for finiteness.
        intersection = New Vector3(
            CSng(CDbl(ray.Position.X) + t * CDbl(ray.Direction.X)),
            CSng(CDbl(ray.Position.Y) + t * CDbl(ray.Direction.Y)),
            CSng(CDbl(ray.Position.Z) + t * CDbl(ray.Direction.Z)))
        Return IsFiniteVector(intersection)
    End Function

    ''' <summary>
    ''' Hits the horizontal plane Z = 0 in scene-local coordinates, which is world Z = _center.Z,
    ''' not world Z = 0.
    ''' </summary>
    Private Function GetWorldPointOnPlane(e As Mouse3DEventArgs) As GarmeRen.Point3D?
        If Not TypeOf viewport.Camera Is HelixToolkit.Wpf.SharpDX.ProjectionCamera Then Return Nothing

        Dim pp = New Vector2(CSng(e.Position.X), CSng(e.Position.Y))
        Dim planeOrigin = New Vector3(0.0F, 0.0F, 0.0F)
        Dim planeNormal = New Vector3(0.0F, 0.0F, 1.0F)
        Dim wp As Vector3

        ' The hit is returned in world coordinates by adding _center.
        If viewport.UnProjectOnPlane(pp, planeOrigin, planeNormal, wp) Then
            Return New GarmeRen.Point3D(CDbl(wp.X) + CDbl(_center.X), CDbl(wp.Y) + CDbl(_center.Y), CDbl(wp.Z) + CDbl(_center.Z))
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Re-setting the same project still removes and re-adds its handlers, so subscriptions never
    ''' double up.
    ''' </summary>
    Public Sub SetProyecto(nuevoProyecto As MelviLor.ProyectoGeom)
        If _disposed Then Return
        ' Reference comparison: a different object with equal contents still counts as a change.
        Dim projectChanged = Not ReferenceEquals(_proyecto, nuevoProyecto)

        ' detener cualquier pan activo
        CancelPan()
        If projectChanged Then
            SetSharedLinearPreview(Nothing)
        End If
        If projectChanged Then
            StopAutoOrbit()
        End If
        CancelSectionDrawing3D()
        CancelZoomRectangle3D()
        CancelNotePlacement()
        CancelBenchedSurfaceVertexSelection(False)

        ' si habia un proyecto previo con centro y radio calculados, reiniciar
        If _proyecto IsNot Nothing Then
            ' reiniciar centro y radio
            _center = New Vector3(0.0F, 0.0F, 0.0F)
            ' A selection region owned by this view is cancelled on the outgoing project before
            ' its handlers are detached.
            If _proyecto.EntitySelection.HasRegion(Me) Then
                _proyecto.EntitySelection.Cancel()
            End If
            ' Clearing the flag makes the next geometry a forced recentre in ActualizarCentro3D.
            _centerInitialized = False
            _radius = 1.0F

            ' desuscribir eventos antiguos
            RemoveHandler _proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            RemoveHandler _proyecto.BlockSliceChanged, AddressOf OnProyectoModificado
            RemoveHandler _proyecto.CleanupDiagnosticsChanged, AddressOf UpdateCleanupDiagnostics
            RemoveHandler _proyecto.SelectionChanged, AddressOf OnSelectionChanged3D
            RemoveHandler _proyecto.TriangulacionModificada, AddressOf OnTriangulacionModificada
            RemoveHandler _proyecto.DynamicInformationPointChanged, AddressOf UpdateDynamicInformationMarker3D
            RemoveHandler _proyecto.SondeoIntervalMarkChanged, AddressOf UpdateDynamicInformationMarker3D
            RemoveHandler _proyecto.LiveMachinesChanged, AddressOf UpdateLiveMachines3D
        End If

        ' limpiar modelos de cajas
        ClearSelectionBoxes3D()

        ' The live-machine camera must be set up again for the new project's machines.
        If projectChanged Then
            _liveMachineCameraInitialized = False
            ' si se va a cambiar de proyecto limpiar asociaciones a items de geometria
            LimpiarCacheTriangulos()
            _centerInitialized = False
            _center = New Vector3(0.0F, 0.0F, 0.0F)
        End If

        If Not ReferenceEquals(_proyecto, nuevoProyecto) Then
            LimpiarCacheTriangulos()
        End If

        ' The overlays are cleared after the swap and before the null check, so they are empty
        ' even when no project is set.
        _proyecto = nuevoProyecto
        cleanupDiagnosticsOverlay.Children.Clear()
        dynamicInformationOverlay.Children.Clear()
        sondeoIntervalOverlay.Children.Clear()
        ClearLiveMachines3D()

        ' With no project, all models and legends are removed and center and radius go back to
        ' defaults.
        If _proyecto Is Nothing Then
            ClearAllModels()
            legendOverlayCanvas.Children.Clear()
            _center = New Vector3(0.0F, 0.0F, 0.0F)
            _radius = 1.0F
            Return
        End If

        ' suscribir eventos del nuevo proyecto
        AddHandler _proyecto.ProyectoModificado, AddressOf OnProyectoModificado
        AddHandler _proyecto.BlockSliceChanged, AddressOf OnProyectoModificado
        AddHandler _proyecto.CleanupDiagnosticsChanged, AddressOf UpdateCleanupDiagnostics
        AddHandler _proyecto.SelectionChanged, AddressOf OnSelectionChanged3D
        AddHandler _proyecto.TriangulacionModificada, AddressOf OnTriangulacionModificada
        AddHandler _proyecto.DynamicInformationPointChanged, AddressOf UpdateDynamicInformationMarker3D
        AddHandler _proyecto.SondeoIntervalMarkChanged, AddressOf UpdateDynamicInformationMarker3D
        AddHandler _proyecto.LiveMachinesChanged, AddressOf UpdateLiveMachines3D

        ' Each new project starts drawing on the horizontal XY plane.
        SetXYPlane()

        ' recalcular limites 3d
        _proyecto.RecalcularLimites3D()

        Dim cr = _proyecto.GetCentroYRadio()
        ' Limits are recalculated before center and radius are read, and the center is updated
        ' before the rebuild so the scene is built around it.
        ActualizarCentro3D(cr.centro, _proyecto.TieneGeometria3D())
        _radius = cr.radio
        ReconstruirEscenaDesdeProyecto()
        UpdateSelectionBoxes3D()
        AjustarCamaraDesdeLimites()
        RefreshLegendOverlays3D()

        UpdateDynamicInformationMarker3D()
    End Sub

    ''' <summary>
    ''' Runs a full rebuild whatever the group index, marshalled synchronously onto the UI thread
    ''' when raised elsewhere.
    ''' </summary>
    Private Sub OnTriangulacionModificada(groupIndex As Integer)
        If Dispatcher.CheckAccess() Then
            ReconstruirEscenaDesdeProyecto()
            UpdateSelectionBoxes3D()

        Else
            Dispatcher.Invoke(Sub() OnTriangulacionModificada(groupIndex))

        End If
    End Sub

    Private Sub OnSelectionChanged3D(sender As Object, e As MelviLor.ProyectoGeom.SelectionChangedEventArgs)
        If Dispatcher.CheckAccess() Then
            UpdateSelectionBoxes3D()
        Else
            ' Selection changes from other threads are queued asynchronously rather than blocking
            ' the caller.
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateSelectionBoxes3D))
        End If
    End Sub

    ''' <summary>
    ''' Recomputes limits, center and radius and rebuilds the scene; the camera is fitted only on
    ''' request.
    ''' </summary>
    Public Sub RefreshProjectGeometry(Optional adjustCamera As Boolean = False)
        If _disposed OrElse _proyecto Is Nothing Then Return
        _proyecto.RecalcularLimites3D()

        Dim cr = _proyecto.GetCentroYRadio()
        ' The old center is kept so the camera can be shifted by the same amount the scene moved.
        Dim oldCenter = _center
        Dim centerChanged = ActualizarCentro3D(cr.centro, _proyecto.TieneGeometria3D())
        If centerChanged AndAlso Not adjustCamera Then
            Dim hcam = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
            If hcam IsNot Nothing Then
                ' Local coordinates drop by the center change, so moving the camera by oldCenter -
                ' newCenter keeps the view on the same world spot.
                hcam.Position = New Media3D.Point3D(hcam.Position.X + oldCenter.X - _center.X,
                                                    hcam.Position.Y + oldCenter.Y - _center.Y,
                                                    hcam.Position.Z + oldCenter.Z - _center.Z)
            End If
        End If

        _radius = cr.radio
        ReconstruirEscenaDesdeProyecto()

        ' After fitting, the stored projection mode is re-applied: orthographic or, for any other
        ' value, perspective.
        If adjustCamera Then
            AjustarCamaraDesdeLimites()
            Select Case ViewportState.Proyeccion3D
                Case MelviLor.TipoProyeccion3D.Ortogonal
                    ActivarVista3DOrtogonal()
                Case Else
                    ActivarVista3DConica()
            End Select
        End If
        RefreshLegendOverlays3D()
        If _polyTool IsNot Nothing Then
            UpdatePreview3D(True)
        End If
    End Sub

    ''' <summary>
    ''' Takes the same path as a ProyectoModificado event from the project.
    ''' </summary>
    Public Sub RefreshPreviewFromProject()
        If _disposed OrElse _proyecto Is Nothing Then Return
        OnProyectoModificado()
    End Sub

    ''' <summary>
    ''' Snap markers are part of the preview, so a forced preview update redraws them.
    ''' </summary>
    Public Sub RefreshSnapVertexMarkers()
        If _disposed Then Return
        UpdatePreview3D(True)
    End Sub

    ' The three light sliders of the lighting panel re-apply the lights.
    Private Sub sldAmbient_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ActualizarIluminacion()
    End Sub

    Private Sub sldDiffuse_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ActualizarIluminacion()
    End Sub

    Private Sub sldSpecular_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ActualizarIluminacion()
    End Sub

    ''' <summary>
    ''' Rebuilds every legend panel from the project's overlay states; existing panels are thrown
    ''' away first.
    ''' </summary>
    Public Sub RefreshLegendOverlays3D()
        If _disposed Then Return
        legendOverlayCanvas.Children.Clear()
        If _proyecto Is Nothing Then Return

        MelviLor.ProjectLegendUsageService.SynchronizeOverlayStates(_proyecto)
        ' Only overlays that are non-null, visible in 3D and have a non-blank legend name get a
        ' panel.
        Dim legendOverlays = _proyecto.LegendOverlays.
            Where(Function(candidate) candidate IsNot Nothing AndAlso
                                      candidate.Visible3D AndAlso
                                      Not String.IsNullOrWhiteSpace(candidate.LegendName)).
            ToList()

        For Each overlayState In legendOverlays
            Dim legend = MelviLor.ProjectLegendUsageService.LoadOverlayLegendDefinition(_proyecto, overlayState.LegendName)
            ' A legend whose definition cannot be loaded is skipped silently.
            If legend Is Nothing Then Continue For

            Dim overlay As New LegendOverlayPanel3D()
            overlay.Configure(overlayState, legend)
            ' Each panel's close request goes to LegendOverlayPanel_CloseRequested, which removes
            ' just that panel.
            AddHandler overlay.CloseRequested, AddressOf LegendOverlayPanel_CloseRequested
            legendOverlayCanvas.Children.Add(overlay)
        Next
    End Sub

    ''' <summary>
    ''' Returns whether the project state changed; panels are rebuilt only then.
    ''' </summary>
    Public Function SetLegendVisible3D(legendName As String, visible As Boolean) As Boolean
        If _proyecto Is Nothing Then Return False
        Dim changed = MelviLor.ProjectLegendUsageService.SetLegendVisible(_proyecto, legendName,
                                                                            MelviLor.LegendOverlayView.View3D,
                                                                            visible)
        If changed Then RefreshLegendOverlays3D()
        Return changed
    End Function

    ''' <summary>
    ''' Hides every 3D legend in the project, then rebuilds panels, leaving the canvas empty.
    ''' </summary>
    Public Sub HideAllLegendOverlays3D()
        If _proyecto Is Nothing Then Return
        MelviLor.ProjectLegendUsageService.HideAll(_proyecto, MelviLor.LegendOverlayView.View3D)
        RefreshLegendOverlays3D()
    End Sub

    Public Function GetUsedLegendNames() As List(Of String)
        Return MelviLor.ProjectLegendUsageService.GetUsedLegendNames(_proyecto)
    End Function

    Public Function IsLegendVisible3D(legendName As String) As Boolean
        Return MelviLor.ProjectLegendUsageService.IsLegendVisible(_proyecto, legendName,
                                                                    MelviLor.LegendOverlayView.View3D)
    End Function

    ''' <summary>
    ''' Removes only the panel from the canvas; the project's overlay state is not changed here.
    ''' </summary>
    Private Sub LegendOverlayPanel_CloseRequested(sender As LegendOverlayPanel3D, legendName As String)
        If sender Is Nothing Then Return
        ' The handler is detached so the removed panel no longer holds a delegate to this view.
        RemoveHandler sender.CloseRequested, AddressOf LegendOverlayPanel_CloseRequested
        legendOverlayCanvas.Children.Remove(sender)
    End Sub

End Class
