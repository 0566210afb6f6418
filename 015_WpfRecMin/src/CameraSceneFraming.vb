' Places a Helix SharpDX camera so a sphere of given center and radius fills the view, then fits
' the near and far planes around it. Fit sets the distance (perspective) or the width
' (orthographic) from the viewport aspect, puts the camera on a fixed diagonal view with Z up, and
' ends with UpdateClipping. UpdateClipping reads only the camera's current position and look
' direction, so it can also run on its own after the camera moves.
Imports HelixToolkit.Wpf.SharpDX
Imports System.Windows
Imports System.Windows.Media.Media3D

Public NotInheritable Class CameraSceneFraming
#Region "Public Shared Methods"
    Public Shared Sub Fit(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera, size As Size, target As Point3D, radius As Double)
        radius = Math.Max(0.001, radius)
        Dim aspect = If(size.Width > 0.0 AndAlso size.Height > 0.0, size.Width / size.Height, 1.0)
        Dim distance = radius * 3.0

        Dim perspective = TryCast(camera, HelixToolkit.Wpf.SharpDX.PerspectiveCamera)
        If perspective IsNot Nothing Then
            Dim fov = perspective.FieldOfView
            If Not IsFinite(fov) OrElse fov <= 0.0 OrElse fov >= 179.0 Then
                fov = 45.0
                perspective.FieldOfView = fov
            End If

            ' The smaller half-angle governs: for aspect below 1 the horizontal one, tan(h) =
            ' tan(v)·aspect. The distance makes the sphere, enlarged 15%, tangent to the view
            ' cone. Example: fov 90, aspect 1.5, radius 1 gives a 45° half-angle and distance
            ' 1.15/0.707 ≈ 1.63.
            Dim verticalSin = Math.Sin(Math.Atan(Math.Tan(fov * Math.PI / 360.0) * Math.Min(1.0, aspect)))
            distance = radius * 1.15 / verticalSin
        ElseIf TypeOf camera Is HelixToolkit.Wpf.SharpDX.OrthographicCamera Then
            ' The smaller screen side always gets 2.3 radii: for aspect 2 the width is 4.6r, so
            ' the visible height is 4.6r/2 = 2.3r.
            DirectCast(camera, HelixToolkit.Wpf.SharpDX.OrthographicCamera).Width = 2.3 * radius * Math.Max(1.0, aspect)
        End If

        ' The look direction's length equals the distance, so Position plus LookDirection lands
        ' exactly on the target.
        Dim forward = New Vector3D(0.0, 1.0, -1.0)
        forward.Normalize()
        forward *= distance

        camera.Position = target - forward
        camera.LookDirection = forward
        camera.UpDirection = New Vector3D(0.0, 0.0, 1.0)

        UpdateClipping(camera, target, radius)
    End Sub

    Public Shared Sub UpdateClipping(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera, target As Point3D, radius As Double)
        Dim lookDirection = camera.LookDirection
        Dim directionLength = lookDirection.Length
        If Not IsFinite(directionLength) OrElse directionLength <= 0.0 OrElse Not IsFinite(radius) Then
            Return
        End If
        radius = Math.Max(0.001, radius)

        Dim toTarget = target - camera.Position
        Dim targetDepth = Vector3D.DotProduct(toTarget, lookDirection / directionLength)
        ' Near is 1% of the depth to the sphere's front (with a 25% margin), never below 0.001.
        ' Example: depth 10, radius 2, target on axis gives near (10−2.5)·0.01 = 0.075 and far
        ' 10+8 = 18.
        Dim near = Math.Max(0.001, Math.Max(0.0, targetDepth - radius * 1.25) * 0.01)
        Dim far = Math.Max(near + 1.0, toTarget.Length + radius * 4.0)
        If Not IsFinite(near) OrElse Not IsFinite(far) Then
            Return
        End If

        ' Writes only on a relative change above 1e-6, so repeated calls leave unchanged planes
        ' alone.
        If Math.Abs(camera.NearPlaneDistance - near) > near * 0.000001 Then camera.NearPlaneDistance = near
        If Math.Abs(camera.FarPlaneDistance - far) > far * 0.000001 Then camera.FarPlaneDistance = far
    End Sub
#End Region
End Class
