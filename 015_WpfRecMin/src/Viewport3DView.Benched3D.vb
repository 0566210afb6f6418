' Lets the 3D viewport run a temporary mode in which the user picks a start vertex on a polyline,
' and also frames the camera on geometry and flies it along a camera line. In the vertex mode,
' polyline vertices in RecMin coordinates are shifted by _center, projected with the camera's view
' and projection matrices, and drawn on a canvas overlay. The same projection is used to hit-test
' clicks. Any change to the proyecto's geometry or selection, or a completed pick, ends the mode
' through CancelBenchedSurfaceVertexSelection, which resets the shared _benched3D fields. Camera
' flights are held in _cameraLineWindow and _cameraLineTimer and end on manual input, hiding,
' unloading or closing the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GarmeRen

Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl

#Region "Elementos de UI"

#End Region

#Region "Variables privadas"

#End Region

    ''' <summary>
    ''' Cancels the temporary vertex-selection mode without changing the camera viewpoint.
    ''' </summary>
    ''' <param name="notify">True to notify the owning MDI form about the cancellation.</param>
    Public Sub CancelBenchedSurfaceVertexSelection(Optional ByVal notify As Boolean = True)
        ' Read before the fields are reset, so that the cursor reset and the cancel event depend
        ' on whether the mode was active on entry.
        Dim wasActive As Boolean = IsSelectingBenchedSurfaceVertex

        ' Detaches both cancel handlers so that later proyecto changes no longer reach this view;
        ' calling this again is harmless.
        If _proyecto IsNot Nothing Then
            RemoveHandler _proyecto.ProyectoModificado, AddressOf OnBenched3DSourceChanged
            RemoveHandler _proyecto.SelectionChanged, AddressOf OnBenched3DSelectionChanged
        End If

        _benched3DPolyline = Nothing
        _benched3DGroup = -1
        _benched3DReferencePolyline = Nothing
        _benched3DReferenceVertex = -1
        benchedSurfaceOverlay.Children.Clear()
        If wasActive Then viewport.Cursor = Nothing

        If wasActive AndAlso notify Then RaiseEvent BenchedSurfaceSelectionCanceled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Cancels the selection when the proyecto geometry changes.
    ''' </summary>
    Private Sub OnBenched3DSourceChanged()
        CancelBenchedSurfaceVertexSelection()
    End Sub

    ''' <summary>
    ''' Cancels the selection when the visible source set changes.
    ''' </summary>
    ''' <param name="sender">The event source.</param>
    ''' <param name="e">The event data.</param>
    Private Sub OnBenched3DSelectionChanged(ByVal sender As Object, ByVal e As ProyectoGeom.SelectionChangedEventArgs)
        CancelBenchedSurfaceVertexSelection()
    End Sub

    ''' <summary>
    ''' Projects a three-dimensional polyline vertex to overlay coordinates.
    ''' </summary>
    ''' <param name="point">The three-dimensional point in RecMin coordinates.</param>
    ''' <param name="screen">Receives the screen coordinates.</param>
    ''' <returns>True when the point is visible in the active projection camera.</returns>
    Private Function ProjectBenched3DVertex(ByVal point As Point3D, ByRef screen As Point) As Boolean
        Dim camera As ProjectionCamera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return False

        ' A perspective camera's frustum only extends forward: a point whose offset from the
        ' camera has a zero or negative dot product with LookDirection is level with or behind the
        ' eye, and the divide by W would mirror it onto the screen.
        If TypeOf camera Is PerspectiveCamera AndAlso
           (point.X - _center.X - camera.Position.X) * camera.LookDirection.X +
           (point.Y - _center.Y - camera.Position.Y) * camera.LookDirection.Y +
           (point.Z - _center.Z - camera.Position.Z) * camera.LookDirection.Z <= 0 Then

            Return False
        End If

        Dim width As Double = viewport.ActualWidth
        Dim height As Double = viewport.ActualHeight
        If width <= 0 OrElse height <= 0 Then Return False

        ' Points are shifted by _center into scene coordinates, then taken through view times
        ' projection into clip space.
        Dim clip = System.Numerics.Vector4.Transform(New System.Numerics.Vector4(CSng(point.X - _center.X), CSng(point.Y - _center.Y), CSng(point.Z - _center.Z), 1.0F),
                                     camera.CreateViewMatrix() * camera.CreateProjectionMatrix(width / height))
        ' Rejects points outside the depth range 0..W, which is the near-to-far span in this
        ' projection convention.
        If Not IsFinite(clip.W) OrElse clip.W <= 0 OrElse clip.Z < 0 OrElse clip.Z > clip.W Then Return False

        ' Maps normalized device coordinates to pixels and flips Y because screen Y grows
        ' downward. Example: X/W = 0.5 and width 800 give 1.5 * 400 = 600. Y/W = 0.5 and height
        ' 600 give 0.5 * 300 = 150.
        screen = New Point((clip.X / clip.W + 1) * width / 2, (1 - clip.Y / clip.W) * height / 2)
        Return IsFinite(screen.X) AndAlso IsFinite(screen.Y)
    End Function

    ''' <summary>
    ''' Finds the visible and startable polyline vertex under the pointer.
    ''' </summary>
    ''' <param name="position">The mouse position in viewport coordinates.</param>
    ''' <returns>The vertex index, or -1 when no valid vertex is close enough.</returns>
    Private Function FindBenched3DVertex(ByVal position As Point) As Int32
        Dim index As Int32 = -1
        ' Squared pick radius of 15 pixels, so distances are compared without a square root. A
        ' vertex 10 px from the pointer scores 100, which is within 225.
        Dim bestDistance As Double = 15.0 * 15.0

        If _benched3DPolyline Is Nothing Then Return index
        ' Keeps the closest vertex that can start, is visible and lies inside the radius. On equal
        ' distances the later index wins because only a greater distance is skipped.
        For i = 0 To _benched3DPolyline.Count - 1
            If Not _benched3DPolyline.CanStartAt(i) Then Continue For
            Dim screen As Point
            If Not ProjectBenched3DVertex(_benched3DPolyline.Vertices(i), screen) Then Continue For

            Dim distance As Double = (position.X - screen.X) ^ 2 + (position.Y - screen.Y) ^ 2
            If distance > bestDistance Then Continue For
            index = i
            bestDistance = distance
        Next

        Return index
    End Function

    ''' <summary>
    ''' Handles Benched3DMouseDown.
    ''' </summary>
    ''' <param name="sender">The event source.</param>
    ''' <param name="e">The event data.</param>
    Private Sub Benched3DMouseDown(
            ByVal sender As Object,
            ByVal e As MouseButtonEventArgs) Handles viewport.PreviewMouseLeftButtonDown

        If Not IsSelectingBenchedSurfaceVertex Then Return

        Dim index As Int32 = FindBenched3DVertex(e.GetPosition(viewport))
        If index < 0 Then Return

        ' Marking the preview event handled keeps the click from reaching later handlers, so the
        ' pick does not also act as a camera gesture.
        e.Handled = True
        ' Built before the cancel call, because that call clears _benched3DPolyline and
        ' _benched3DGroup.
        Dim request As New BenchedSurfaceStartRequest(_proyecto, _benched3DGroup, _benched3DPolyline, index)
        ' Passes False so that only the start-selected event is raised, not the cancel event.
        CancelBenchedSurfaceVertexSelection(False)
        RaiseEvent BenchedSurfaceStartSelected(Me, request)
    End Sub

    ''' <summary>
    ''' Handles Benched3DMouseMove.
    ''' </summary>
    ''' <param name="sender">The event source.</param>
    ''' <param name="e">The event data.</param>
    Private Sub Benched3DMouseMove(
            ByVal sender As Object,
            ByVal e As MouseEventArgs) Handles viewport.PreviewMouseMove

        If Not IsSelectingBenchedSurfaceVertex Then Return
        UpdateBenchedSurfaceOverlay3D(FindBenched3DVertex(e.GetPosition(viewport)))
    End Sub

    ''' <summary>
    ''' Handles Benched3DSizeChanged.
    ''' </summary>
    ''' <param name="sender">The event source.</param>
    ''' <param name="e">The event data.</param>
    Private Sub Benched3DSizeChanged(
            ByVal sender As Object,
            ByVal e As SizeChangedEventArgs) Handles viewport.SizeChanged

        ' Projected positions depend on the viewport size, so the overlay is redrawn. No hover
        ' index is passed, so during selection the hover highlight disappears until the mouse
        ' moves again.
        UpdateBenchedSurfaceOverlay3D()
    End Sub

    ''' <summary>
    ''' Updates the lightweight overlay with the active polyline vertices.
    ''' </summary>
    ''' <param name="hoverIndex">The index of the vertex under the cursor, or -1.</param>
    Private Sub UpdateBenchedSurfaceOverlay3D(Optional ByVal hoverIndex As Int32 = -1)
        benchedSurfaceOverlay.Children.Clear()

        ' Outside the selection mode, a reference polyline can still be shown, with its reference
        ' vertex drawn as highlighted.
        Dim pl = If(_benched3DPolyline, _benched3DReferencePolyline)
        If pl Is Nothing Then Return
        If Not IsSelectingBenchedSurfaceVertex Then hoverIndex = _benched3DReferenceVertex

        For i = 0 To pl.Count - 1
            Dim p As Point
            If Not ProjectBenched3DVertex(pl.Vertices(i), p) Then Continue For

            ' Draws a direction arrow at the middle of each edge. The next index wraps with Mod,
            ' so on a closed polyline the last edge points back to vertex 0.
            If i < pl.EdgeCount Then
                Dim nextIndex As Int32 = (i + 1) Mod pl.Count
                Dim q As Point
                If ProjectBenched3DVertex(pl.Vertices(nextIndex), q) Then
                    ' On an open polyline, hovering the last vertex swaps the edge ends, so every
                    ' arrow is drawn pointing the opposite way.
                    If Not pl.IsClosed AndAlso hoverIndex = pl.Count - 1 Then Dim tmp = p : p = q : q = tmp
                    Dim dx = q.X - p.X
                    Dim dy = q.Y - p.Y
                    Dim length = Math.Sqrt(dx * dx + dy * dy)
                    ' Edges 32 px or shorter on screen get no arrow. The shaft runs 11 px each
                    ' side of the midpoint, and each head stroke goes 8 px back and 4 px sideways
                    ' from the tip.
                    If length > 32 Then
                        Dim ux = dx / length
                        Dim uy = dy / length
                        Dim mid As New Point((p.X + q.X) / 2, (p.Y + q.Y) / 2)
                        Dim tip As New Point(mid.X + 11 * ux, mid.Y + 11 * uy)
                        AddBenched3DStroke(mid.X - 11 * ux, mid.Y - 11 * uy, tip.X, tip.Y)
                        AddBenched3DStroke(tip.X, tip.Y, tip.X - 8 * ux + 4 * uy, tip.Y - 8 * uy - 4 * ux)
                        AddBenched3DStroke(tip.X, tip.Y, tip.X - 8 * ux - 4 * uy, tip.Y - 8 * uy + 4 * ux)
                    End If
                End If
            End If

            ' Projects the vertex again because the swap above may have left the next vertex in p.
            ' Markers are drawn only for startable vertices within 20 px of the viewport edges.
            If Not ProjectBenched3DVertex(pl.Vertices(i), p) OrElse
               Not pl.CanStartAt(i) OrElse
               p.X < -20 OrElse p.Y < -20 OrElse
               p.X > viewport.ActualWidth + 20 OrElse p.Y > viewport.ActualHeight + 20 Then
                Continue For
            End If

            ' The hovered or reference vertex gets a larger marker with an orange outline.
            Dim radius As Double = If(i = hoverIndex, 9, 6.5)
            Dim marker As New Shapes.Ellipse With {.Width = 2 * radius, .Height = 2 * radius}
            marker.Fill = Brushes.White
            marker.Stroke = If(i = hoverIndex, Brushes.DarkOrange, Brushes.DeepSkyBlue)
            marker.StrokeThickness = 2
            Canvas.SetLeft(marker, p.X - radius)
            Canvas.SetTop(marker, p.Y - radius)
            benchedSurfaceOverlay.Children.Add(marker)
        Next
    End Sub

    ''' <summary>
    ''' Adds one 2-px DeepSkyBlue line segment in overlay pixel coordinates.
    ''' </summary>
    Private Sub AddBenched3DStroke(ByVal x1 As Double,
                                   ByVal y1 As Double,
                                   ByVal x2 As Double,
                                   ByVal y2 As Double)
        Dim stroke As New Shapes.Line With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2}
        stroke.Stroke = Brushes.DeepSkyBlue
        stroke.StrokeThickness = 2
        benchedSurfaceOverlay.Children.Add(stroke)
    End Sub

    Public Sub FocusBenchedSurfaceDiagnostic(ByVal points As IEnumerable(Of Point3D))
        FocusGeometryPoints(points)
    End Sub

    ''' <summary>
    ''' Focuses the projection camera on a block, a group of blocks or any geometric entity.
    ''' </summary>
    ''' <param name="points">The object geometry in RecMin coordinates.</param>
    Public Sub FocusGeometryPoints(ByVal points As IEnumerable(Of Point3D))
        ' The center is the middle of the bounding box. The radius is the farthest point's
        ' distance from that center, but never less than 5, so a single point still gets a usable
        ' frame.
        Dim pts As Point3D() = points.ToArray()
        Dim camera As ProjectionCamera = TryCast(viewport.Camera, ProjectionCamera)
        If pts.Length = 0 OrElse camera Is Nothing Then Return

        Dim cx = (pts.Min(Function(p) p.X) + pts.Max(Function(p) p.X)) / 2
        Dim cy = (pts.Min(Function(p) p.Y) + pts.Max(Function(p) p.Y)) / 2
        Dim cz = (pts.Min(Function(p) p.Z) + pts.Max(Function(p) p.Z)) / 2
        Dim radius = Math.Max(5, pts.Max(Function(p) Math.Sqrt((p.X - cx) * (p.X - cx) + (p.Y - cy) * (p.Y - cy) + (p.Z - cz) * (p.Z - cz))))

        Dim look = camera.LookDirection
        If look.Length <= 0 Then Return
        look.Normalize()
        ' Distance 4 * radius is kept only when the camera is not a PerspectiveCamera.
        Dim distance = radius * 4
        Dim aspect = If(viewport.ActualHeight > 0, viewport.ActualWidth / viewport.ActualHeight, 1)
        Dim perspective = TryCast(camera, PerspectiveCamera)
        If perspective IsNot Nothing Then
            ' Turns the vertical field of view into a half angle in radians. When the viewport is
            ' wider than tall, the angle is divided down by the aspect ratio so the sphere also
            ' fits horizontally. Example: 90 degrees and aspect 2 give atan(1 / 2) ≈ 0.464 rad,
            ' and radius 10 gives 14 / sin(0.464) ≈ 31.3.
            Dim halfVertical = Math.Atan(Math.Tan(Clamp(perspective.FieldOfView, 1, 179) * Math.PI / 360) / Math.Max(1, aspect))
            distance = radius * 1.4 / Math.Sin(halfVertical)
        End If
        Dim ortho = TryCast(camera, OrthographicCamera)
        ' An orthographic camera frames by width instead of distance: 2.8 * radius, widened by the
        ' aspect when it exceeds 1.
        If ortho IsNot Nothing Then ortho.Width = radius * 2.8 * Math.Max(1, aspect)

        Dim target = New Media3D.Point3D(cx - _center.X, cy - _center.Y, cz - _center.Z)
        camera.Position = target - look * distance
        ' LookDirection gets length equal to distance, so position plus LookDirection lands
        ' exactly on the target.
        camera.LookDirection = look * distance
        camera.NearPlaneDistance = Math.Max(0.01, radius * 0.001)
        ' The far plane is only ever extended here, never pulled in.
        camera.FarPlaneDistance = Math.Max(camera.FarPlaneDistance, distance + radius * 4)
    End Sub

    ''' <summary>
    ''' Looks up localized text for the camera-line window under the "CameraLine" section.
    ''' </summary>
    Private Shared Function CameraLineText(ByVal key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("CameraLine", key)
    End Function

    ''' <summary>
    ''' Flies the camera along a line. A small window shows the position along the line and the
    ''' direction; the flight covers 20 m a second and stops at the end, on manual input in the
    ''' view or when the window closes.
    ''' </summary>
    Public Sub ShowCameraLine(ByVal path As GalvaRo.Lines.CameraLinePath, ByVal name As String, ByVal owner As Window)
        ' Ends any earlier flight first, so at most one line window and timer are active.
        StopCameraLine()
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing OrElse path Is Nothing Then Return
        Dim progress As New Slider With {.Minimum = 0, .Maximum = 1, .Width = 260, .Margin = New Thickness(8)}
        Dim reverse As New CheckBox With {.Content = CameraLineText("Reverse"), .Margin = New Thickness(8, 0, 8, 8)}
        Dim panel As New StackPanel
        panel.Children.Add(progress)
        panel.Children.Add(reverse)
        Dim lineWindow As New Window With {.Title = CameraLineText("Title") & " - " & name, .Content = panel, .Owner = owner,
                                           .SizeToContent = SizeToContent.WidthAndHeight, .ResizeMode = ResizeMode.NoResize, .ShowInTaskbar = False}
        ' Samples the path at the slider fraction, optionally reversed, and aims the camera from
        ' the pose position at the pose target. Both are shifted by _center.
        Dim place = Sub()
                        Dim pose = path.Sample(progress.Value, reverse.IsChecked = True)
                        Dim position As New Media3D.Point3D(pose.Position.X - _center.X, pose.Position.Y - _center.Y, pose.Position.Z - _center.Z)
                        camera.Position = position
                        camera.LookDirection = New Media3D.Point3D(pose.Target.X - _center.X, pose.Target.Y - _center.Y, pose.Target.Z - _center.Z) - position
                    End Sub
        ' The slider drives the camera both when the user drags it and when the timer advances it.
        AddHandler progress.ValueChanged, Sub() place()
        AddHandler reverse.Click, Sub() place()
        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(40)}
        ' Fraction per 40 ms tick needed for 20 m/s. For a 200 m line that is 0.8 / 200 = 0.004,
        ' which gives 250 ticks, or about 10 s. Lengths under 1 are treated as 1.
        Dim stepSize = 0.04 * 20.0 / Math.Max(path.Length, 1.0)
        AddHandler timer.Tick, Sub()
                                   progress.Value = Math.Min(1.0, progress.Value + stepSize)
                                   If progress.Value >= 1.0 Then timer.Stop()
                               End Sub
        ' The identity check makes a Closed event from a window that is no longer current do
        ' nothing, so it cannot stop a newer flight.
        AddHandler lineWindow.Closed, Sub()
                                          If _cameraLineWindow IsNot lineWindow Then Return
                                          _cameraLineWindow = Nothing
                                          StopCameraLine()
                                      End Sub
        _cameraLineWindow = lineWindow
        _cameraLineTimer = timer
        ' Places the camera at the start before the window appears and the timer begins.
        place()
        lineWindow.Show()
        timer.Start()
    End Sub

    ''' <summary>
    ''' Can be called with nothing active; both fields are cleared whether or not a flight was
    ''' running.
    ''' </summary>
    Public Sub StopCameraLine()
        _cameraLineTimer?.Stop()
        _cameraLineWindow?.Close()
        _cameraLineTimer = Nothing
        _cameraLineWindow = Nothing
    End Sub

    Private Sub CameraLineHidden(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Not IsVisible Then StopCameraLine()
    End Sub

    Private Sub CameraLineUnloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        StopCameraLine()
        StopAutoOrbit()
    End Sub

    ''' <summary>
    ''' Any mouse button press, wheel turn or key press in the viewport counts as manual input and
    ''' ends both the line flight and the auto orbit.
    ''' </summary>
    Private Sub CameraLineManualMouse(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles viewport.PreviewMouseDown
        StopCameraLine()
        StopAutoOrbit()
    End Sub

    Private Sub CameraLineManualWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs) Handles viewport.PreviewMouseWheel
        StopCameraLine()
        StopAutoOrbit()
    End Sub

    Private Sub CameraLineManualKey(ByVal sender As Object, ByVal e As KeyEventArgs) Handles viewport.PreviewKeyDown
        StopCameraLine()
        StopAutoOrbit()
    End Sub

    Private Sub AddCapas3D(ByVal index As Int32)
        ' The faces are built once from the group at this index and passed to AddCapaState3D
        ' twice, once with True and once with False.
        Dim faces As IReadOnlyList(Of GalvaRo.Capas.CapaDisplayFace) = GalvaRo.Capas.CapaDisplayGeometry.Build(_proyecto.Capas.Groups(index))
        AddCapaState3D(index, faces, True)
        AddCapaState3D(index, faces, False)
    End Sub

End Class
