' Lets a 3D model preview orbit, zoom and pick with the mouse, using a Z-up orbit around a target
' point. Callers hold the target, yaw, pitch and distance, and change them through Orbit and Zoom.
' They then call UpdateCamera to rebuild the camera pose from those values. Project maps model
' points to screen pixels, and TryRay does the reverse. Both use the same camera basis and pixel
' scale, so each undoes the other. Zoom builds on TryRay and on WPF hit testing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public NotInheritable Class ModelPreviewNavigation
    Private Sub New()
    End Sub

    ' Aplica una pose orbital simple al camara.
    Public Shared Sub UpdateCamera(camera As ProjectionCamera, target As Point3D, yaw As Double, pitch As Double, distance As Double, light As DirectionalLight)
        Dim orthographic = TryCast(camera, OrthographicCamera)
        ' For an orthographic camera the view size comes from Width, not from how far away the
        ' camera is. The camera is therefore kept at least 10 units out without changing the zoom.
        Dim cameraDistance = If(orthographic Is Nothing, distance, Math.Max(10.0, distance))
        ' Width = 2·d·tan(22.5°), the span a 45-degree field of view covers at distance d. For
        ' example, d = 2 gives a width of about 1.657.
        If orthographic IsNot Nothing Then orthographic.Width = 2.0 * distance * Math.Tan(Math.PI / 8.0)
        ' Spherical offset with yaw around Z and pitch as elevation. For example, yaw 0, pitch 0
        ' and distance 5 give (5,0,0), so the camera looks down −X at the target.
        Dim orbit As New Vector3D(cameraDistance * Math.Cos(pitch) * Math.Cos(yaw), cameraDistance * Math.Cos(pitch) * Math.Sin(yaw), cameraDistance * Math.Sin(pitch))
        camera.Position = target + orbit
        camera.LookDirection = -orbit
        camera.UpDirection = New Vector3D(0, 0, 1)
        ' The perspective near plane is 1% of the distance, kept between 1e-7 and 0.001. For
        ' example, a distance of 0.05 gives 0.0005.
        camera.NearPlaneDistance = If(orthographic Is Nothing, Math.Max(0.0000001, Math.Min(0.001, distance * 0.01)), 0.001)
        ' The light points along the view direction, so the visible faces stay lit from any angle.
        Dim light_axis = camera.LookDirection
        light_axis.Normalize()
        light.Direction = light_axis
    End Sub

    ' Gira el campo de vision sin limites artificiales y con altura acotada.
    Public Shared Sub Orbit(ByRef yaw As Double, ByRef pitch As Double, dx As Double, dy As Double, Optional sensitivity As Double = 0.01)
        ' Yaw is left unbounded so the orbit can turn forever.
        yaw -= dx * sensitivity
        ' ±1.5 rad stays just short of ±π/2. At vertical the look direction would be parallel to
        ' UpDirection (0,0,1) and the cross product used for the right axis would be zero.
        pitch = Clamp(pitch + dy * sensitivity, -1.5, 1.5)
    End Sub

    ' Proyecta un punto del modelo a coordenadas de pantalla de la vista.
    Public Shared Function Project(camera As ProjectionCamera, viewport As Viewport3D, point As Point3D) As Point?
        If viewport.ActualWidth <= 0 OrElse viewport.ActualHeight <= 0 Then Return Nothing
        Dim axis = camera.LookDirection
        axis.Normalize()
        ' Builds an orthonormal camera basis. up is recomputed so it is exactly perpendicular to
        ' the view axis.
        Dim right = Vector3D.CrossProduct(axis, camera.UpDirection)
        right.Normalize()
        Dim up = Vector3D.CrossProduct(right, axis)
        Dim relative = point - camera.Position
        Dim depth = Vector3D.DotProduct(relative, axis)
        ' Points behind the near plane or past the far plane have no screen position.
        If depth <= camera.NearPlaneDistance OrElse depth > camera.FarPlaneDistance Then Return Nothing
        Dim orthographic = TryCast(camera, OrthographicCamera)
        ' FieldOfView is in degrees, so ·π/360 gives the half angle in radians. With width 800 and
        ' FOV 90, tan 45° = 1, so a point at depth 1 maps 400 px per unit. The orthographic scale
        ' is width / Width at every depth. Any non-orthographic camera is cast to
        ' PerspectiveCamera.
        Dim scale = If(orthographic Is Nothing, viewport.ActualWidth / (2.0 * Math.Tan(DirectCast(camera, PerspectiveCamera).FieldOfView * Math.PI / 360.0)) / depth, viewport.ActualWidth / orthographic.Width)
        ' Screen Y grows downward, so the up component is subtracted.
        Return New Point(viewport.ActualWidth / 2 + Vector3D.DotProduct(relative, right) * scale, viewport.ActualHeight / 2 - Vector3D.DotProduct(relative, up) * scale)
    End Function

    ' Convierte el puntero 2D en origen y direccion para hacer pick contra modelos WPF 3D.
    Public Shared Function TryRay(camera As ProjectionCamera, viewport As Viewport3D, mouse As Point, ByRef origin As Point3D, ByRef direction As Vector3D) As Boolean
        If viewport.ActualWidth <= 0 OrElse viewport.ActualHeight <= 0 Then Return False
        Dim axis = camera.LookDirection
        axis.Normalize()
        Dim right = Vector3D.CrossProduct(axis, camera.UpDirection)
        right.Normalize()
        Dim up = Vector3D.CrossProduct(right, axis)
        ' The pixel offsets are measured from the viewport center, with dy flipped so positive
        ' means up.
        Dim dx = mouse.X - viewport.ActualWidth / 2
        Dim dy = viewport.ActualHeight / 2 - mouse.Y
        Dim orthographic = TryCast(camera, OrthographicCamera)
        If orthographic IsNot Nothing Then
            ' Orthographic rays are parallel. Only the origin moves across the image plane, by the
            ' same pixels-per-unit as Project.
            origin = camera.Position + right * (dx * orthographic.Width / viewport.ActualWidth) + up * (dy * orthographic.Width / viewport.ActualWidth)
            direction = axis
        Else
            ' This is the same pixel focal length Project uses, so the ray passes through the
            ' point Project would draw under the cursor. The direction is left unnormalized.
            Dim fx = viewport.ActualWidth / (2.0 * Math.Tan(DirectCast(camera, PerspectiveCamera).FieldOfView * Math.PI / 360.0))
            origin = camera.Position
            direction = axis + right * (dx / fx) + up * (dy / fx)
        End If
        Return True
    End Function

    ' Hace zoom anclado al punto bajo el cursor conservando la direccion orbital.
    Public Shared Sub Zoom(camera As ProjectionCamera, viewport As Viewport3D, mouse As Point, delta As Integer, ByRef target As Point3D, ByRef distance As Double)
        If delta = 0 OrElse viewport.ActualWidth <= 0 OrElse viewport.ActualHeight <= 0 Then Return
        Dim axis = camera.LookDirection
        axis.Normalize()
        Dim near_point As Point3D
        Dim ray_direction As Vector3D
        If Not TryRay(camera, viewport, mouse, near_point, ray_direction) Then Return
        ' The fallback anchor is where the cursor ray meets the plane through target that is
        ' perpendicular to the view axis.
        Dim anchor = near_point + ray_direction * (Vector3D.DotProduct(target - near_point, axis) / Vector3D.DotProduct(ray_direction, axis))
        Dim best_distance = Double.PositiveInfinity
        ' The nearest mesh hit under the cursor replaces the fallback anchor, so zoom pivots on
        ' the visible surface.
        Dim handler As New HitTestResultCallback(Function(hit)
                                                     Dim geometry = TryCast(hit, RayMeshGeometry3DHitTestResult)
                                                     If geometry IsNot Nothing AndAlso geometry.DistanceToRayOrigin < best_distance Then
                                                         best_distance = geometry.DistanceToRayOrigin
                                                         anchor = geometry.PointHit
                                                     End If
                                                     Return HitTestResultBehavior.Continue
                                                 End Function)
        VisualTreeHelper.HitTest(viewport, Nothing, handler, New PointHitTestParameters(mouse))
        ' Each delta of 120 scales the distance by exp(−0.1) ≈ 0.905. The exponent is clamped to
        ' ±4 and the result to [0.0001, 100].
        Dim next_distance = Clamp(distance * Math.Exp(-Clamp(delta / 1200.0, -4.0, 4.0)), 0.0001, 100.0)
        Dim ratio = next_distance / distance
        ' Scaling the target about the anchor by the same ratio as the distance moves the camera
        ' along its line to the anchor. Once UpdateCamera applies the new values, the anchor keeps
        ' its screen position.
        target = anchor + (target - anchor) * ratio
        distance = next_distance
    End Sub
End Class
