' Turns mouse and key input in the 3D viewport into polyline drawing actions, fits the camera to
' the project's centre and radius, and tears down subscriptions and scene content on disposal. On
' mouse move, the closing snap on the first vertex is preferred over the general snap, and the
' chosen snap is pushed to the polyline tool and the preview. Mouse down and mouse up then read
' that stored snap to commit or finish points. The _leftDown and _rightDown flags block hover
' updates while a button is held. The camera pose saved on right-button press is compared on
' release to tell a view rotation from a finishing click.
Imports MelviLor
Imports HelixToolkit.Wpf.SharpDX

Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

#Region "campos"

    '  Cámara al pulsar el botón derecho

    '  Umbral para detectar si la cámara cambió entre pulsar y soltar

    ' Snapping al mover ratón en 3D

#End Region


#Region "Busqueda de centro y radio"

    ''' <summary>
    ''' Fits the camera so a sphere of _radius around the project centre fills the viewport. The
    ''' centre is expressed relative to _center, so a project centre of (105,210,50) with _center at
    ''' (100,200,0) is framed at (5,10,50).
    ''' </summary>
    Private Sub AjustarCamaraDesdeLimites()
        ' A zero or negative radius, for example from an empty project, becomes 10 so Fit never
        ' receives a degenerate sphere.
        If _radius <= 0F Then _radius = 10F

        ' When the current camera is not a projection camera, or there is none, a new perspective
        ' camera is installed so Fit has a camera to adjust.
        Dim projection3D = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If projection3D Is Nothing Then
            projection3D = New HelixToolkit.Wpf.SharpDX.PerspectiveCamera()
            viewport.Camera = projection3D
        End If

        Dim centroYRadio = _proyecto.GetCentroYRadio()
        Dim centro = centroYRadio.Item1
        Dim dx As Double = CDbl(centro.X) - CDbl(_center.X)
        Dim dy As Double = CDbl(centro.Y) - CDbl(_center.Y)
        Dim dz As Double = CDbl(centro.Z) - CDbl(_center.Z)

        ' Spin and running animation are stopped first, so they cannot overwrite the fitted pose
        ' afterwards.
        viewport.StopSpin()
        projection3D.StopAnimation()
        CameraSceneFraming.Fit(
            projection3D,
            New System.Windows.Size(viewport.ActualWidth, viewport.ActualHeight),
            New System.Windows.Media.Media3D.Point3D(dx, dy, dz),
            _radius)
        viewport.InvalidateRender()
    End Sub
#End Region
#Region "DibujadoPolilinea"

    ''' <summary>
    ''' Maneja el movimiento del mouse en la vista 3D. Actualiza la preview de la polilínea 
    ''' usando FindSnap para vértices/aristas/caras en el punto actual.
    ''' </summary>
    Private Sub viewport_MouseMove3D(sender As Object, e As System.Windows.RoutedEventArgs) Handles viewport.MouseMove3D
        ' While either button is held (orbiting or clicking), hover snap and preview stay frozen.
        If _leftDown OrElse _rightDown Then Return
        Dim mouseButtonEvent = TryCast(e, Mouse3DEventArgs)
        If mouseButtonEvent Is Nothing Then Return
        ' The screen position is stored before the tool check, so it is current even when no
        ' polyline is being drawn.
        _lastMouseScreen3D = mouseButtonEvent.Position
        If _polyTool Is Nothing OrElse Not _polyTool.IsActive Then
            ' The cursor snap marker is cleared only when no measuring, 3D section drawing or
            ' element editing is active, leaving those modes' markers in place.
            If Not IsMeasuring AndAlso Not IsDrawingSection3D AndAlso (_proyecto Is Nothing OrElse Not _proyecto.ElementEditor.IsActive) Then
                PublishCursorSnap(Nothing)
            End If
            Return
        End If

        ' Obtener dirección de vista actual (para PrimerPuntoAlineado 3D)
        Dim proj = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If proj Is Nothing Then Return
        Dim viewDir3D = New System.Windows.Media.Media3D.Vector3D(
            proj.LookDirection.X, proj.LookDirection.Y, proj.LookDirection.Z)
        ' Rejects a non-finite look direction or one with squared length up to 1e-12 (length up to
        ' 1e-6), because normalizing it would give meaningless components.
        If Not IsFinite(viewDir3D.LengthSquared) OrElse viewDir3D.LengthSquared <= 0.000000000001 Then Return
        viewDir3D.Normalize()
        _polyTool.UpdateCurrent3DViewDirection(viewDir3D)

        ' Nullable result; it has no value when the mouse ray gives no point on the active plane,
        ' which the fallback below checks.
        Dim worldPointOnPlane = GetWorldPointOnActivePlane(mouseButtonEvent)
        _lastHoverWorld3D = worldPointOnPlane

        ' Buscar el snap más relevante (punto, arista o cara)
        Dim snap = _polyTool.FindSnap3D(_lastMouseScreen3D, AddressOf WorldToScreen3D, snapPx)

        ' Snap específico para cerrar polilínea (punto inicial siempre tiene prioridad)
        Dim snapCerrar = _polyTool.TrySnapToFirstVertex_Screen(_lastMouseScreen3D, AddressOf WorldToScreen3D, snapPx)
        ' Precedence: a valid, finite snap onto the first vertex (to close the polyline) wins;
        ' otherwise a valid, finite general snap; otherwise there is no snap.
        Dim chosenSnap As MelviLor.SnapResult = Nothing
        If snapCerrar IsNot Nothing AndAlso snapCerrar.IsValid AndAlso IsFiniteVector(ToVec3(snapCerrar.WorldPoint)) Then
            chosenSnap = snapCerrar
        ElseIf snap IsNot Nothing AndAlso snap.IsValid AndAlso IsFiniteVector(ToVec3(snap.WorldPoint)) Then
            chosenSnap = snap
        End If
        ' Publishes Nothing when no snap was chosen, which clears the cursor marker.
        PublishCursorSnap(If(chosenSnap Is Nothing, CType(Nothing, GarmeRen.Point3D?), chosenSnap.WorldPoint))

        ' Punto de preview: usar snap si existe, sino proyección raw
        Dim previewPoint As GarmeRen.Point3D
        ' confirmar_snap3D is called on every branch so the tool's current snap always matches
        ' this move. MouseDown and MouseUp read that value back through GetPreviewData.
        If chosenSnap IsNot Nothing Then
            previewPoint = chosenSnap.WorldPoint
            _polyTool.confirmar_snap3D(chosenSnap)
        ElseIf worldPointOnPlane.HasValue Then
            previewPoint = _lastHoverWorld3D.Value
            _polyTool.confirmar_snap3D(Nothing)
        Else
            ' With neither a snap nor a plane point, the preview is hidden and the hover point
            ' keeps its previous value.
            _polyTool.confirmar_snap3D(Nothing)
            UpdatePreview3D(False)
            Return
        End If

        _polyTool.UpdateHoverPoint(previewPoint, TipoVista.D3)
        UpdatePreview3D(True)
    End Sub

    ''' <summary>
    ''' Maneja el click en la vista 3D. Con el botón derecho guarda la cámara actual; con el 
    ''' izquierdo agrega un punto a la polilínea (snap activo o proyección sobre el plano activo).
    ''' </summary>
    Private Sub viewport_MouseDown3D(sender As Object, e As System.Windows.RoutedEventArgs) Handles viewport.MouseDown3D
        ' With no active tool even the right-button camera snapshot is skipped, so _rightDown
        ' stays False and the matching MouseUp does nothing for the tool.
        If _polyTool Is Nothing OrElse Not _polyTool.IsActive Then Return
        Dim mouseButtonEvent = TryCast(e, Mouse3DEventArgs)
        If mouseButtonEvent Is Nothing Then Return
        Dim originalMouseEvent = TryCast(mouseButtonEvent.OriginalInputEventArgs, System.Windows.Input.MouseButtonEventArgs)
        If originalMouseEvent Is Nothing Then Return

        ' The camera pose is saved at right press for MouseUp to compare; if the camera is not a
        ' projection camera, the earlier saved values remain.
        If originalMouseEvent.ChangedButton = System.Windows.Input.MouseButton.Right Then
            _rightDown = True
            _leftDown = False
            Dim projection = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
            If projection IsNot Nothing Then
                _camPosDown = projection.Position
                _camLookDown = projection.LookDirection
                _camUpDown = projection.UpDirection
            End If
        ElseIf originalMouseEvent.ChangedButton = System.Windows.Input.MouseButton.Left Then
            _rightDown = False
            _leftDown = True
            ' Read before committing; its CurrentSnap is the snap confirmed by the last mouse
            ' move, not one computed at this click.
            Dim previewData = _polyTool.GetPreviewData()

            ' Pasar dirección de visión actual a la herramienta para PrimerPuntoAlineado 3D
            Dim proj = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
            If proj IsNot Nothing Then
                Dim viewDir = New System.Windows.Media.Media3D.Vector3D(
                    proj.LookDirection.X, proj.LookDirection.Y, proj.LookDirection.Z)
                viewDir.Normalize()
                _polyTool.NotifyFirstPointViewDirection(viewDir)
            End If

            ' Si hay snap activo, usarlo directamente
            If previewData.CurrentSnap IsNot Nothing AndAlso previewData.CurrentSnap.IsValid Then
                _polyTool.CommitPoint(previewData.CurrentSnap.WorldPoint, TipoVista.D3)
                UpdatePreview3D(True)
            Else
                ' Si no hay snap, proyectar al plano activo (comportamiento original)
                Dim worldPointOnPlane = GetWorldPointOnActivePlane(e)
                If worldPointOnPlane.HasValue Then
                    Dim proj2 = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
                    ' The view direction is sent again just before committing in this branch.
                    If proj2 IsNot Nothing Then
                        Dim viewDir2 = New System.Windows.Media.Media3D.Vector3D(
                            proj2.LookDirection.X, proj2.LookDirection.Y, proj2.LookDirection.Z)
                        viewDir2.Normalize()
                        _polyTool.NotifyFirstPointViewDirection(viewDir2)
                    End If

                    _polyTool.CommitPoint(worldPointOnPlane.Value, TipoVista.D3)
                    UpdatePreview3D(True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Al soltar el botón derecho: si la cámara giró, notifica la nueva dirección de vista; 
    ''' si no, termina la polilínea en el punto actual (snap o proyección sobre el plano activo).
    ''' </summary>
    Private Sub viewport_MouseUp3D(sender As Object, e As System.Windows.RoutedEventArgs) Handles viewport.MouseUp3D
        ' Releasing any button clears the left flag so hover processing resumes.
        _leftDown = False
        If _rightDown Then
            _rightDown = False
            If _polyTool Is Nothing OrElse Not _polyTool.IsActive Then Return

            Dim proj = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
            If proj Is Nothing Then Return

            ' Any change in position, look direction or up direction beyond CAMERA_EPS counts as
            ' camera movement, so a zoom that moves only Position still counts.
            Dim cameraChanged =
                (proj.Position - _camPosDown).Length > CAMERA_EPS OrElse
                (proj.LookDirection - _camLookDown).Length > CAMERA_EPS OrElse
                (proj.UpDirection - _camUpDown).Length > CAMERA_EPS

            ' Order of outcomes: camera moved → only the new view direction is reported;
            ' point-drawing mode → finish at the last world point; valid confirmed snap → finish
            ' there; otherwise finish at the plane projection, or do nothing if there is none.
            If cameraChanged Then
                Dim viewDir3D = New System.Windows.Media.Media3D.Vector3D(
                    proj.LookDirection.X, proj.LookDirection.Y, proj.LookDirection.Z)
                viewDir3D.Normalize()
                _polyTool.NotifyViewRotation(viewDir3D)
            ElseIf _polyTool.IsPointDrawing Then
                _polyTool.FinishPolyline(_polyTool.LastWorldPoint, TipoVista.D3)
            ElseIf _polyTool IsNot Nothing AndAlso _polyTool.GetPreviewData().CurrentSnap IsNot Nothing AndAlso _polyTool.GetPreviewData().CurrentSnap.IsValid Then
                _polyTool.FinishPolyline(_polyTool.GetPreviewData().CurrentSnap.WorldPoint, TipoVista.D3)
            Else
                Dim worldPointOnPlane = GetWorldPointOnActivePlane(e)
                If worldPointOnPlane.HasValue Then
                    _polyTool.FinishPolyline(worldPointOnPlane.Value, TipoVista.D3)
                End If
            End If
        End If
    End Sub
#End Region
#Region "KeyPressDown"

    ''' <summary>
    ''' Controla teclas especiales. Escape cancela el último punto (undo de punto único), 
    ''' no cierra la polilínea.
    ''' </summary>
    Private Sub viewport_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles viewport.KeyDown


        ' Base key handling runs first; only Escape is then handled, and only while the tool is
        ' active.
        MyBase.OnKeyDown(e)

        If e.Key = System.Windows.Input.Key.Escape Then
            If _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
                _polyTool.CancelLastPoint()
            End If
        End If
    End Sub
#End Region
#Region "Dispose"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' These cancellations run before the _disposed check, so they run again on every Dispose
        ' call.
        StopAutoOrbit()
        StopCameraLine()
        CancelSectionDrawing3D()
        CancelZoomRectangle3D()
        CancelNotePlacement()
        ' Cancelar selección de vértices de superficie bancada
        CancelBenchedSurfaceVertexSelection(False)

        ' Ensures unsubscription and viewport disposal happen once, even if Dispose is called
        ' again.
        If _disposed Then Return
        _disposed = True

        'quitar eventos de polydraw

        If _polyTool IsNot Nothing Then
            ' This removal sits outside the Try below, so an exception here is not swallowed.
            RemoveHandler _polyTool.DrawingVerticesChanged, AddressOf OnDrawingVerticesChanged
        End If

        ' The empty Catch swallows any failure during teardown, and the steps after the failing
        ' one are skipped.
        Try
            If _localizationSubscribed Then
                RemoveHandler RMFreeCore.Localization.LocalizationService.CultureChanged, AddressOf OnLocalizationCultureChanged
                _localizationSubscribed = False
            End If
            'Quitar eventos del proyecto
            If _proyecto IsNot Nothing Then
                RemoveHandler _proyecto.ProyectoModificado, AddressOf OnProyectoModificado
                RemoveHandler _proyecto.BlockSliceChanged, AddressOf OnProyectoModificado
                RemoveHandler _proyecto.CleanupDiagnosticsChanged, AddressOf UpdateCleanupDiagnostics
                RemoveHandler _proyecto.SelectionChanged, AddressOf OnSelectionChanged3D
                RemoveHandler _proyecto.DynamicInformationPointChanged, AddressOf UpdateDynamicInformationMarker3D
                RemoveHandler _proyecto.SondeoIntervalMarkChanged, AddressOf UpdateDynamicInformationMarker3D
                RemoveHandler _proyecto.LiveMachinesChanged, AddressOf UpdateLiveMachines3D
                ' The project reference is dropped only after all its handlers are removed.
                _proyecto = Nothing
            End If

            ' Quitar eventos de Viewport3D
            If viewport IsNot Nothing Then
                RemoveHandler viewport.MouseMove3D, AddressOf viewport_MouseMove3D
                RemoveHandler viewport.MouseDown3D, AddressOf viewport_MouseDown3D
                RemoveHandler viewport.MouseUp3D, AddressOf viewport_MouseUp3D
                RemoveHandler viewport.KeyDown, AddressOf viewport_KeyDown
                RemoveHandler viewport.CameraChanged, AddressOf Viewport_CameraChanged
            End If
            ' Models, cached raster textures and items are cleared before the viewport is
            ' disposed; selection models are cleared in either branch.
            If viewport IsNot Nothing Then
                ClearAllModels()
                ClearRasterTextureCache()
                _selectionModels3D.Clear()
                viewport.Items.Clear()
                viewport.Dispose()
            Else
                _selectionModels3D.Clear()
            End If
        Catch
        End Try
    End Sub
#End Region
End Class
