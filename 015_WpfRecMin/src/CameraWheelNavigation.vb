' Turns pointer gestures into camera moves for Helix SharpDX perspective and orthographic cameras:
' panning, wheel zoom toward the cursor, and zooming to a dragged rectangle. TryZoom turns a wheel
' delta into a scale factor for TryScale; TryScale and TryFrameRectangle both run through
' ApplyScale. Every method returns False before writing any camera property when the input,
' viewport size or camera state fails its checks, so a False result means the camera is untouched.
Imports HelixToolkit.Wpf.SharpDX
Imports System.Windows
Imports System.Windows.Media.Media3D

Public NotInheritable Class CameraWheelNavigation
#Region "Public Shared Methods"
    ''' <summary>
    ''' Moves the camera in the plane parallel to the screen without changing the look direction. The
    ''' delta is in screen pixels, growing right and down; the camera moves the other way, so the scene
    ''' follows the cursor.
    ''' </summary>
    Public Shared Function TryPan(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera, size As Size, delta As Vector) As Boolean
        If camera Is Nothing OrElse size.Width <= 0.0 OrElse size.Height <= 0.0 OrElse
           Not IsFinite(size.Width) OrElse Not IsFinite(size.Height) OrElse
           Not IsFinite(delta.X) OrElse Not IsFinite(delta.Y) OrElse Not Finite(camera.Position) Then
            Return False
        End If

        Dim cameraDirection = camera.LookDirection
        Dim distance = cameraDirection.Length
        If Not IsFinite(distance) OrElse distance <= 0.0 Then Return False
        Dim forward = cameraDirection / distance
        ' Right is forward × up; a near-zero length means the up vector is parallel to the look
        ' direction, leaving no screen plane. For left-handed cameras right is negated and the
        ' cross order for up swapped, so both still point screen-right and screen-up.
        Dim rightDirection = Vector3D.CrossProduct(forward, camera.UpDirection)
        If Not IsFinite(rightDirection.Length) OrElse rightDirection.Length < 0.000000000001 Then Return False
        rightDirection.Normalize()
        If camera.CreateLeftHandSystem Then rightDirection = -rightDirection
        Dim upDirection = If(camera.CreateLeftHandSystem,
                             Vector3D.CrossProduct(forward, rightDirection),
                             Vector3D.CrossProduct(rightDirection, forward))

        ' viewHeight is the world height visible at the look-at distance. Example: fov 90 at
        ' distance 10 gives 2·10·tan 45° = 20 units; in a 400-pixel-tall view each pixel is 0.05
        ' units.
        Dim viewHeight As Double
        If TypeOf camera Is HelixToolkit.Wpf.SharpDX.OrthographicCamera Then
            viewHeight = DirectCast(camera, HelixToolkit.Wpf.SharpDX.OrthographicCamera).Width * size.Height / size.Width
        ElseIf TypeOf camera Is HelixToolkit.Wpf.SharpDX.PerspectiveCamera Then
            Dim fov = DirectCast(camera, HelixToolkit.Wpf.SharpDX.PerspectiveCamera).FieldOfView
            If Not IsFinite(fov) OrElse fov <= 0.0 OrElse fov >= 179.0 Then Return False
            viewHeight = 2.0 * distance * Math.Tan(fov * Math.PI / 360.0)
        Else
            Return False
        End If
        If Not IsFinite(viewHeight) OrElse viewHeight <= 0.0 Then Return False

        ' Y is added because screen Y grows downward. With 0.05 units per pixel, delta (10, 0)
        ' moves the camera 0.5 units along −right.
        Dim newPosition = camera.Position - rightDirection * (delta.X * viewHeight / size.Height) +
            upDirection * (delta.Y * viewHeight / size.Height)
        If Not Finite(newPosition) Then Return False
        camera.Position = newPosition
        Return True
    End Function

    Public Shared Function TryZoom(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera,
                                   size As Size,
                                   cursor As Point,
                                   delta As Integer,
                                   Optional sensitivity As Double = 1.0,
                                   Optional minimumDistance As Double = 0.001,
                                   Optional maximumDistance As Double = Double.PositiveInfinity) As Boolean
        If delta = 0 OrElse Not IsFinite(sensitivity) OrElse sensitivity < 0.0 Then Return False
        ' A negative wheel delta means zoom out. Keep that convention in one
        ' raw-delta place.
        Dim factor = Math.Exp(Clamp(-delta * 0.001 * Math.Log(2.5) * sensitivity, -4.0, 4.0))
        ' One 120-unit wheel notch gives exp(−0.12·ln 2.5) = 2.5^−0.12 ≈ 0.896, so the distance
        ' shrinks about 10%; −120 gives about 1.116. The exponent is bounded to −4..4 by Clamp,
        ' and sensitivity 0 yields factor 1.
        Return TryScale(camera, size, cursor, factor, minimumDistance, maximumDistance)
    End Function

    Public Shared Function TryScale(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera,
                                    size As Size,
                                    cursor As Point,
                                    factor As Double,
                                    Optional minimumDistance As Double = 0.001,
                                    Optional maximumDistance As Double = Double.PositiveInfinity) As Boolean
        ' The factor multiplies the camera-to-target distance: below 1 moves closer, and the world
        ' point under the cursor stays under it.
        Return ApplyScale(camera, size, cursor, factor, False, minimumDistance, maximumDistance)
    End Function

    Public Shared Function TryFrameRectangle(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera,
                                             size As Size,
                                             rectangle As Rect,
                                             Optional minimumDistance As Double = 0.001,
                                             Optional maximumDistance As Double = Double.PositiveInfinity) As Boolean
        If rectangle.IsEmpty OrElse Not IsFinite(rectangle.X) OrElse Not IsFinite(rectangle.Y) OrElse
           Not IsFinite(rectangle.Width) OrElse Not IsFinite(rectangle.Height) OrElse
           Not IsFinite(size.Width) OrElse Not IsFinite(size.Height) OrElse
           size.Width <= 0.0 OrElse size.Height <= 0.0 Then Return False
        ' The rectangle is clipped to the viewport first; a remainder under 4 pixels in either
        ' direction is rejected.
        rectangle.Intersect(New Rect(0.0, 0.0, size.Width, size.Height))
        If rectangle.IsEmpty OrElse rectangle.Width < 4.0 OrElse rectangle.Height < 4.0 Then Return False

        ' The larger ratio is used so the whole rectangle fits. Example: 800×600 view, 200×300
        ' rectangle gives max(0.25, 0.5) = 0.5, halving the distance while recenter puts the
        ' rectangle's center in the middle.
        Dim factor = Math.Max(rectangle.Width / size.Width, rectangle.Height / size.Height)
        Dim center As New Point(rectangle.X + rectangle.Width / 2.0, rectangle.Y + rectangle.Height / 2.0)
        Return ApplyScale(camera, size, center, factor, True, minimumDistance, maximumDistance)
    End Function

    Private Shared Function ApplyScale(camera As HelixToolkit.Wpf.SharpDX.ProjectionCamera,
                                       size As Size,
                                       cursor As Point,
                                       factor As Double,
                                       recenter As Boolean,
                                       minimumDistance As Double,
                                       maximumDistance As Double) As Boolean
        If camera Is Nothing OrElse Not IsFinite(factor) OrElse factor <= 0.0 OrElse
           Not IsFinite(size.Width) OrElse Not IsFinite(size.Height) OrElse
           size.Width <= 0.0 OrElse size.Height <= 0.0 OrElse
           Not IsFinite(cursor.X) OrElse Not IsFinite(cursor.Y) Then Return False

        Dim cameraDirection = camera.LookDirection
        Dim distance = cameraDirection.Length
        If Not IsFinite(distance) OrElse distance <= 0.0 OrElse Not Finite(camera.Position) Then Return False
        Dim forward = cameraDirection / distance
        Dim rightDirection = Vector3D.CrossProduct(forward, camera.UpDirection)
        If Not IsFinite(rightDirection.Length) OrElse rightDirection.Length < 0.000000000001 Then Return False
        rightDirection.Normalize()
        If camera.CreateLeftHandSystem Then rightDirection = -rightDirection
        Dim upDirection = If(camera.CreateLeftHandSystem,
                             Vector3D.CrossProduct(forward, rightDirection),
                             Vector3D.CrossProduct(rightDirection, forward))

        Dim aspect = size.Width / size.Height
        Dim verticalHalf As Double
        Dim perspective = TryCast(camera, HelixToolkit.Wpf.SharpDX.PerspectiveCamera)
        Dim orthographic = TryCast(camera, HelixToolkit.Wpf.SharpDX.OrthographicCamera)
        If perspective IsNot Nothing Then
            If Not IsFinite(perspective.FieldOfView) OrElse perspective.FieldOfView <= 0.0 OrElse
                   perspective.FieldOfView >= 179.0 Then Return False
            ' verticalHalf is half the visible world height at the look-at distance; for
            ' orthographic cameras it is width/(2·aspect).
            verticalHalf = distance * Math.Tan(perspective.FieldOfView * Math.PI / 360.0)
        ElseIf orthographic IsNot Nothing Then
            If Not IsFinite(orthographic.Width) OrElse orthographic.Width <= 0.0 Then Return False
            verticalHalf = orthographic.Width / (2.0 * aspect)
        Else
            Return False
        End If

        ' A minimum that is non-finite or not positive falls back to 0.001; a NaN maximum, or one
        ' below the minimum, becomes unbounded.
        Dim minimum = If(IsFinite(minimumDistance) AndAlso minimumDistance > 0.0,
                         minimumDistance, 0.001)
        Dim maximum = If(Not Double.IsNaN(maximumDistance) AndAlso maximumDistance >= minimum,
                         maximumDistance, Double.PositiveInfinity)
        ' The factor is rederived so the new distance stays in range. Example: distance 10, factor
        ' 0.05, minimum 1 clamps to 1, giving factor 0.1.
        factor = Clamp(distance * factor, minimum, maximum) / distance
        ' Position plus LookDirection is the view center; the cursor's −1..1 screen coordinates
        ' times the half extents shift it to the world point under the cursor on that plane.
        Dim target = camera.Position + cameraDirection +
            rightDirection * ((2.0 * cursor.X / size.Width - 1.0) * verticalHalf * aspect) +
            upDirection * ((1.0 - 2.0 * cursor.Y / size.Height) * verticalHalf)
        ' Scaling LookDirection keeps its length equal to the new distance, so later calls still
        ' find the look-at point at Position plus LookDirection.
        Dim viewOffset = cameraDirection * factor
        ' Zoom scales the camera position about the target, keeping the target under the cursor;
        ' recenter places the camera so the target becomes the view center.
        Dim newPosition = If(recenter, target - viewOffset,
                             target + (camera.Position - target) * factor)
        If Not Finite(newPosition) OrElse Not IsFinite(viewOffset.LengthSquared) OrElse
           viewOffset.LengthSquared <= 0.0 Then Return False

        ' An orthographic camera's apparent size depends on its width, not its distance, so the
        ' width is scaled by the same factor.
        If orthographic IsNot Nothing Then
            Dim width = orthographic.Width * factor
            If Not IsFinite(width) OrElse width <= 0.0 Then Return False
            orthographic.Width = width
        End If
        camera.Position = newPosition
        camera.LookDirection = viewOffset
        Return True
    End Function

    ''' <summary>
    ''' True only when X, Y and Z each pass IsFinite.
    ''' </summary>
    Private Shared Function Finite(point As Point3D) As Boolean
        Return IsFinite(point.X) AndAlso IsFinite(point.Y) AndAlso IsFinite(point.Z)
    End Function
#End Region
End Class
