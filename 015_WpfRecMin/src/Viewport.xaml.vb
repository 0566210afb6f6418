' Keeps point-sphere markers at a fixed on-screen size, renders the 3D viewport to a
' high-resolution bitmap for technical print panels, and runs the interactive 3D section-cut tool.
' Point-sphere refreshes are merged into one Render-priority dispatcher callback that rebuilds
' each model's instance matrices from the camera. The section tool is a step machine: a press and
' drag set an axis on a plane facing the camera, then a second press and drag set the width.
' Releasing that second drag applies the cut to the project through SectionOperations. Every
' pointer position is turned into a world point by snapping, by casting a camera ray onto that
' plane, or by both.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GalvaRo.Sections
Imports RMFreeCore.Localization
Imports GarmeRen
Imports Bitmap = System.Drawing.Bitmap
Imports Color = System.Windows.Media.Color
Imports Media3D = System.Windows.Media.Media3D
Imports Point = System.Windows.Point
Imports Vector = System.Windows.Vector

Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Project that snap engines are built from and that receives the finished section command;
    ''' BeginSectionDrawing3D does nothing while it is Nothing.
    ''' </summary>
    Private _proyecto As ProyectoGeom
    ''' <summary>
    ''' Offset added to scene-space points to give world points, as SectionInput3D does when it
    ''' moves between camera coordinates and snap or plane coordinates.
    ''' </summary>
    Private _center As Vector3

    ''' <summary>
    ''' True while a size refresh is queued on the dispatcher, so many size or camera changes before
    ''' the next render pass run UpdatePointSphereSize only once per model.
    ''' </summary>
    Private _pointSphereRefreshPending As Boolean

    ' -----------------------------------------------------------------------
    ' Keep Fast Instanced point handles at stable screen sizes
    ' -----------------------------------------------------------------------

    Private Sub QueuePointSphereSizes()
        ' Nothing is queued after disposal, while a refresh is already pending, or when no
        ' PointSphereModel3D exists in any model group.
        If _disposed OrElse _pointSphereRefreshPending OrElse
           Not _modelsByKey.Values.Any(Function(models) models.Any(Function(item) TypeOf item Is PointSphereModel3D)) Then Return

        _pointSphereRefreshPending = True
        Dispatcher.BeginInvoke(DispatcherPriority.Render,
                               New Action(Sub()
                                              ' The flag is cleared before the work runs, so a
                                              ' change made during this pass can queue a fresh
                                              ' refresh.
                                              _pointSphereRefreshPending = False
                                              If _disposed Then Return
                                              For Each model In _modelsByKey.Values.SelectMany(Function(models) models).OfType(Of PointSphereModel3D)()
                                                  UpdatePointSphereSize(model)
                                              Next
                                          End Sub))
    End Sub

    Private Sub PointSphereViewportSizeChanged(sender As Object, e As SizeChangedEventArgs) _
        Handles viewport.SizeChanged
        QueuePointSphereSizes()
    End Sub

    Private Sub UpdatePointSphereSize(model As PointSphereModel3D)
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return

        ' Falls back to the explicit size when the control has not been laid out yet, and to 600
        ' pixels when that size is also unset or not finite.
        Dim viewportWidth = If(viewport.ActualWidth > 0, viewport.ActualWidth,
                               If(IsFinite(viewport.Width) AndAlso viewport.Width > 0, viewport.Width, 600))
        Dim viewportHeight = If(viewport.ActualHeight > 0, viewport.ActualHeight,
                                If(IsFinite(viewport.Height) AndAlso viewport.Height > 0, viewport.Height, 600))
        Dim orthographicCamera = TryCast(camera, OrthographicCamera)
        Dim perspectiveCamera = TryCast(camera, PerspectiveCamera)
        Dim look = camera.LookDirection
        ' A zero-length look direction cannot be normalized, so the instances keep their previous
        ' sizes.
        If look.LengthSquared < 0.00000000000000000001 Then Return

        look.Normalize()
        Dim cameraPosition = New Vector3(CSng(camera.Position.X), CSng(camera.Position.Y), CSng(camera.Position.Z))
        Dim viewDirection = New Vector3(CSng(look.X), CSng(look.Y), CSng(look.Z))

        Dim unitsPerPixel As Double
        If orthographicCamera IsNot Nothing Then
            ' Orthographic case: the visible world width is spread over twice the pixel width; for
            ' example a camera Width of 100 on a 500 px viewport gives 0.1 units per pixel.
            unitsPerPixel = orthographicCamera.Width / (2.0 * viewportWidth)
        ElseIf perspectiveCamera IsNot Nothing Then
            ' FieldOfView is in degrees, so this is the tangent of half the angle, per pixel of
            ' height and per unit of depth; a 90° view on a 500 px tall viewport gives 1/500 =
            ' 0.002.
            unitsPerPixel = Math.Tan(perspectiveCamera.FieldOfView * Math.PI / 360.0) / viewportHeight
        Else
            unitsPerPixel = 0.0
        End If

        Dim instances As New List(Of Matrix4x4)(model.Centers.Count)
        For i = 0 To model.Centers.Count - 1
            Dim center = model.Centers(i)
            ' In perspective the size grows with the distance along the view direction, so the
            ' marker keeps a constant pixel size; centers behind the camera get depth 0 and
            ' collapse to a zero scale.
            Dim viewDepthScale As Single = If(orthographicCamera IsNot Nothing, 1.0F,
                                              Math.Max(0.0F, Vector3.Dot(center - cameraPosition, viewDirection)))
            ' Diameters is read by the same index as Centers, so it must have at least as many
            ' entries. Example: diameter 10 at depth 100 with 0.002 units per pixel gives scale 2.
            Dim scale = CSng(model.Diameters(i) * unitsPerPixel * viewDepthScale)
            Dim matrix = Matrix4x4.CreateScale(scale)
            matrix.Translation = center
            instances.Add(matrix)
        Next

        ' The whole instance list is replaced rather than edited in place, so the model receives a
        ' new collection on every refresh.
        model.Instances = instances
    End Sub

    ''' <summary>
    ''' Creates the selectable image used by the technical print composer with the
    ''' projection-neutral visible width.
    ''' </summary>
    Public Function CreatePrintPanel(bounds As System.Drawing.RectangleF) As TechnicalPrintPanel
        ' Camera and render host are UI objects, so this must run on the dispatcher thread.
        Dispatcher.VerifyAccess()

        Dim orthographicCamera = TryCast(viewport.Camera, OrthographicCamera)
        Dim perspectiveCamera = TryCast(viewport.Camera, PerspectiveCamera)
        Dim visibleWidth As Double
        If orthographicCamera IsNot Nothing Then
            visibleWidth = orthographicCamera.Width
        ElseIf perspectiveCamera IsNot Nothing Then
            ' Perspective case: the visible width at the distance given by the look vector's
            ' length, which is 2·|look|·tan(fov/2); a look length of 50 with a 90° view gives 100.
            visibleWidth = 2.0 * perspectiveCamera.LookDirection.Length *
                            Math.Tan(perspectiveCamera.FieldOfView * Math.PI / 360.0)
        Else
            Throw New InvalidOperationException(LocalizationService.T("TechnicalPrint", "CaptureFailed"))
        End If

        ' Camera types other than orthographic and perspective throw before any capture, so no
        ' bitmap is created for them.
        Dim image = CapturePrintImage(3000, 3000)
        Try
            Return New TechnicalPrintPanel(bounds, image, visibleWidth, perspectiveCamera IsNot Nothing)
        Catch
            ' The bitmap is disposed only if the panel cannot be built; once construction succeeds
            ' it belongs to the returned panel.
            image.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Renders the viewport to a bitmap without leaving the 3D interface. Uses SharpDX to render the scene to an offscreen buffer.
    ''' This is a better approach than simply capturing the visual state.
    ''' </summary>
    ''' <exception cref="InvalidOperationException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Function CapturePrintImage(maxWidth As Integer, maxHeight As Integer) As Bitmap
        Dispatcher.VerifyAccess()

        Dim renderHost = viewport.RenderHost
        If renderHost Is Nothing OrElse Not renderHost.IsRendering Then
            Throw New InvalidOperationException(LocalizationService.T("TechnicalPrint", "CaptureFailed"))
        End If

        Dim originalDpiScale = renderHost.DpiScale
        ' Host sizes are in physical pixels, so dividing by the current DPI scale gives the size
        ' the host is restored to afterwards.
        Dim baseWidth = CInt(renderHost.ActualWidth / originalDpiScale)
        Dim baseHeight = CInt(renderHost.ActualHeight / originalDpiScale)
        If baseWidth <= 0 OrElse baseHeight <= 0 OrElse maxWidth <= 0 OrElse maxHeight <= 0 Then
            Throw New ArgumentException("ImageSize")
        End If

        ' A single factor for both axes keeps the aspect ratio; a 1000×600 px host with a
        ' 3000×3000 limit gives min(3, 5) = 3, so the output is about 3000×1800.
        Dim scale = Math.Min(CDbl(maxWidth) / renderHost.ActualWidth, CDbl(maxHeight) / renderHost.ActualHeight)
        Try
            ' Raising the DPI scale makes the SharpDX host render the same view into a larger back
            ' buffer, which RenderBitmap then reads.
            renderHost.DpiScale = CSng(originalDpiScale * scale)
            Dim renderedImage = viewport.RenderBitmap()
            If renderedImage Is Nothing Then
                Throw New InvalidOperationException(LocalizationService.T("TechnicalPrint", "CaptureFailed"))
            End If

            ' Capture into a local stream rather than a file path, so the transient
            ' print capture is never persisted to disk.
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(renderedImage))
            Using stream As New MemoryStream()
                encoder.Save(stream)
                stream.Position = 0
                ' GDI+ needs the source stream to stay open for an image loaded from it, so the
                ' decoded image is copied into a new Bitmap that outlives the stream and the
                ' decoded image.
                Using decoded = System.Drawing.Image.FromStream(stream)
                    Return New Bitmap(decoded)
                End Using
            End Using
        Finally
            ' Runs on success and on failure, so the on-screen view always returns to its original
            ' DPI and size and is redrawn once; the size check above throws before the DPI scale
            ' is changed.
            renderHost.DpiScale = originalDpiScale
            renderHost.Resize(baseWidth, baseHeight)
            renderHost.UpdateAndRender()
        End Try
    End Function

    ' -----------------------------------------------------------------------
    ' Section cut layer
    ' -----------------------------------------------------------------------

    Private _section3DStep As SectionStep3D
    ''' <summary>
    ''' Axis endpoints in world coordinates, set by the first press and drag.
    ''' </summary>
    Private _section3DStart As Point3D
    Private _section3DEnd As Point3D
    ''' <summary>
    ''' Origin and unit normal of the drawing plane; both are taken from the camera while the axis
    ''' step is ready, and all later pointer positions are projected onto this plane.
    ''' </summary>
    Private _section3DOrigin As Point3D
    Private _section3DNormal As Media3D.Vector3D
    Private _section3DWidth As Double
    Private _section3DSnapEngine As SnapEngine
    Private _section3DSnap As SnapResult
    ''' <summary>
    ''' Screen position of the axis press, used to reject clicks that moved less than 4 px.
    ''' </summary>
    Private _section3DDown As Point
    Public Event SectionToolStateChanged As SectionToolStateChangedEventHandler
    Public Event SectionMessage As SectionMessageEventHandler

    Public ReadOnly Property IsDrawingSection3D As Boolean
        Get
            Return _section3DStep <> SectionStep3D.Off
        End Get
    End Property

    Public Sub BeginSectionDrawing3D()
        CancelPan()
        ' Other tools are cancelled only after these checks pass, except panning, which is
        ' cancelled first in every case.
        If _disposed OrElse _proyecto Is Nothing OrElse Not TypeOf viewport.Camera Is ProjectionCamera Then Return
        ' Ending any running section first removes its ProyectoModificado handler, so starting
        ' again never subscribes twice.
        CancelSectionDrawing3D()
        CancelNotePlacement()
        CancelarDibujo()
        CancelBenchedSurfaceVertexSelection(False)
        CancelZoomRectangle3D()
        _proyecto.ElementEditor.Deactivate()
        viewport.StopSpin()
        viewport.Camera.StopAnimation()
        _section3DSnapEngine = New SnapEngine(_proyecto)
        _section3DWidth = 0.0
        _section3DStep = SectionStep3D.AxisReady
        ' Any project modification ends the tool, because the snap engine was built from the
        ' project as it was when the tool started.
        AddHandler _proyecto.ProyectoModificado, AddressOf OnSectionSourceChanged3D
        renderHost3D.Cursor = Cursors.Cross
        viewport.Focus()
        RaiseEvent SectionToolStateChanged()
        RaiseEvent SectionMessage(LocalizationService.T("Sections", "AxisHint3D"))
    End Sub

    Public Sub CancelSectionDrawing3D()
        ' Runs even when the tool is off, so calling this always ends a measurement.
        CancelMeasurement()
        If _section3DStep = SectionStep3D.Off Then Return

        If _proyecto IsNot Nothing Then
            RemoveHandler _proyecto.ProyectoModificado, AddressOf OnSectionSourceChanged3D
        End If
        _section3DStep = SectionStep3D.Off
        _section3DSnap = Nothing
        _section3DSnapEngine = Nothing
        sectionOverlay3D.Children.Clear()
        renderHost3D.Cursor = Nothing
        ' The step is already Off here, so the LostMouseCapture this release may raise does not
        ' cancel a second time.
        If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
        RaiseEvent SectionToolStateChanged()
    End Sub

    Private Sub OnSectionSourceChanged3D()
        CancelSectionDrawing3D()
    End Sub

    Private Function SectionProjection3D(point As Point3D) As Point
        Dim screen As Point
        ' Returns a NaN point when the world point cannot be projected; callers test it with
        ' IsFinite.
        Return If(ProjectBenched3DVertex(point, screen), screen, New Point(Double.NaN, Double.NaN))
    End Function

    Private Shared Function SectionMatrix3D(matrix As Matrix4x4) As Media3D.Matrix3D
        ' Copies the elements one to one; both types use the row-vector layout with translation in
        ' M41..M43, so no transpose is needed.
        Return New Media3D.Matrix3D(CDbl(matrix.M11), CDbl(matrix.M12), CDbl(matrix.M13), CDbl(matrix.M14),
                              CDbl(matrix.M21), CDbl(matrix.M22), CDbl(matrix.M23), CDbl(matrix.M24),
                              CDbl(matrix.M31), CDbl(matrix.M32), CDbl(matrix.M33), CDbl(matrix.M34),
                              CDbl(matrix.M41), CDbl(matrix.M42), CDbl(matrix.M43), CDbl(matrix.M44))
    End Function

    Private Function SectionInput3D(mouse As Point, snap As Boolean) As Point3D?
        _section3DSnap = Nothing
        If Not snap Then PublishCursorSnap(Nothing)
        If snap Then
            ' Snap search runs in screen space, using SectionProjection3D to place candidate world
            ' points.
            _section3DSnap = _section3DSnapEngine.FindSnap3D(mouse, AddressOf SectionProjection3D,
                                                             _proyecto.Snap.SnapDistancePx, Nothing, False, Nothing)
            PublishCursorSnap(If(_section3DSnap Is Nothing OrElse Not _section3DSnap.IsValid, Nothing,
                                 CType(_section3DSnap.WorldPoint, Point3D?)))
            If _section3DSnap IsNot Nothing AndAlso _section3DSnap.IsValid Then
                ' While the axis is dragged, a snap point is used as it is only when it already
                ' lies on the drawing plane, within 1e-10 along the normal.
                If _section3DStep = SectionStep3D.AxisDrag Then
                    Dim snappedPoint = _section3DSnap.WorldPoint
                    If Math.Abs((snappedPoint.X - _section3DOrigin.X) * _section3DNormal.X +
                                (snappedPoint.Y - _section3DOrigin.Y) * _section3DNormal.Y +
                                (snappedPoint.Z - _section3DOrigin.Z) * _section3DNormal.Z) < 1.0E-10 Then
                        Return snappedPoint
                    End If
                End If
                ' Otherwise the pointer moves onto the snap's screen position, and the ray cast
                ' below finds the plane point under that snap.
                mouse = SectionProjection3D(_section3DSnap.WorldPoint)
            End If
        End If

        ' Until the axis starts, the plane follows the camera: its normal is the view direction
        ' and its origin is the camera target (position plus look vector) shifted into world
        ' coordinates.
        If _section3DStep = SectionStep3D.AxisReady Then
            Dim perspective = TryCast(viewport.Camera, ProjectionCamera)
            If perspective Is Nothing OrElse perspective.LookDirection.LengthSquared < 0.000000000001 Then Return Nothing
            _section3DNormal = perspective.LookDirection
            _section3DNormal.Normalize()
            _section3DOrigin = New Point3D(_center.X + perspective.Position.X + perspective.LookDirection.X,
                                           _center.Y + perspective.Position.Y + perspective.LookDirection.Y,
                                           _center.Z + perspective.Position.Z + perspective.LookDirection.Z)
            ' A valid snap before the press also becomes the plane origin, so the axis starts
            ' exactly on the snapped point.
            If _section3DSnap IsNot Nothing AndAlso _section3DSnap.IsValid Then
                _section3DOrigin = _section3DSnap.WorldPoint
                Return _section3DOrigin
            End If
        End If

        Dim perspectiveCamera = TryCast(viewport.Camera, ProjectionCamera)
        If perspectiveCamera Is Nothing OrElse viewport.ActualWidth <= 0.0 OrElse viewport.ActualHeight <= 0.0 Then
            Return Nothing
        End If

        ' View times projection, inverted, maps clip coordinates back to scene space, which lets
        ' the pointer be unprojected into a ray.
        Dim matrix As Media3D.Matrix3D =
            SectionMatrix3D(perspectiveCamera.CreateViewMatrix())
        matrix.Append(SectionMatrix3D(perspectiveCamera.CreateProjectionMatrix(
                        viewport.ActualWidth / viewport.ActualHeight)))
        If Not matrix.HasInverse Then Return Nothing
        matrix.Invert()

        ' Pixel coordinates are mapped to the clip range -1..1, with Y flipped because screen Y
        ' grows downward.
        Dim clipX = 2.0 * mouse.X / viewport.ActualWidth - 1.0
        Dim clipY = 1.0 - 2.0 * mouse.Y / viewport.ActualHeight
        Dim near = matrix.Transform(New Media3D.Point4D(clipX, clipY, 0.0, 1.0))
        ' Depths 0 and 0.5 give two points on the same pixel ray; their difference is the ray
        ' direction, and the first point is its origin.
        Dim far = matrix.Transform(New Media3D.Point4D(clipX, clipY, 0.5, 1.0))
        If Math.Abs(near.W) < 0.000000000001 OrElse Math.Abs(far.W) < 0.000000000001 Then Return Nothing

        Dim originX = near.X / near.W
        Dim originY = near.Y / near.W
        Dim originZ = near.Z / near.W
        Dim directionX = far.X / far.W - originX
        Dim directionY = far.Y / far.W - originY
        Dim directionZ = far.Z / far.W - originZ

        Dim normal = _section3DNormal
        Dim denominator = directionX * normal.X + directionY * normal.Y + directionZ * normal.Z
        ' A ray parallel to the plane has no intersection.
        If Math.Abs(denominator) < 1.0E-10 Then Return Nothing
        ' Ray-plane distance in scene space: u = ((origin − center − rayOrigin)·n) / (dir·n). For
        ' example rayOrigin 0, dir (0,0,−1), n (0,0,−1) and origin − center = (0,0,−10) give u =
        ' 10.
        Dim u = ((_section3DOrigin.X - _center.X - originX) * normal.X +
                 (_section3DOrigin.Y - _center.Y - originY) * normal.Y +
                 (_section3DOrigin.Z - _center.Z - originZ) * normal.Z) / denominator
        ' A negative u would be a hit behind the near point of the ray, so it is rejected like a
        ' miss.
        If Not IsFinite(u) OrElse u < 0.0 Then Return Nothing
        Return New Point3D(_center.X + originX + u * directionX,
                           _center.Y + originY + u * directionY,
                           _center.Z + originZ + u * directionZ)
    End Function

    ''' <summary>
    ''' A negative width means the stored section width is used; the plane normal is passed as a
    ''' Point3D.
    ''' </summary>
    Private Function SectionFrame3D(Optional width As Double = -1.0) As SectionFrame
        Return New SectionFrame(
            _section3DStart, _section3DEnd,
            New Point3D(_section3DNormal.X, _section3DNormal.Y, _section3DNormal.Z),
            If(width < 0.0, _section3DWidth, width))
    End Function

    Private Function UpdateSectionPointer3D(mouse As Point) As Boolean
        ' Snapping is used only in the axis steps; the width steps measure plain plane points.
        Dim input = SectionInput3D(mouse, _section3DStep <= SectionStep3D.AxisDrag)
        If input Is Nothing Then Return False
        If _section3DStep = SectionStep3D.AxisDrag Then _section3DEnd = CType(input, Point3D)
        If _section3DStep >= SectionStep3D.WidthReady Then
            ' Width is the absolute signed distance from the axis, measured with a fixed width of
            ' 1, so the result does not depend on the current width.
            _section3DWidth = Math.Abs(SectionFrame3D(1.0).SignedDistance(CType(input, Point3D)))
        End If
        UpdateSectionPreview3D()
        Return True
    End Function

    Private Sub SectionPointerDown3D(mouse As Point)
        viewport.Focus()
        ' A press is ignored when the pointer does not reach the plane; presses in the drag steps
        ' are ignored as well.
        If _section3DStep = SectionStep3D.AxisReady Then
            Dim input = SectionInput3D(mouse, True)
            If input Is Nothing Then Return
            _section3DStart = CType(input, Point3D)
            _section3DEnd = _section3DStart
            _section3DDown = mouse
            _section3DStep = SectionStep3D.AxisDrag
        ElseIf _section3DStep = SectionStep3D.WidthReady Then
            UpdateSectionPointer3D(mouse)
            _section3DStep = SectionStep3D.WidthDrag
        Else
            Return
        End If
        ' Capturing the mouse makes the release arrive here even when it happens outside the
        ' control.
        renderHost3D.CaptureMouse()
        UpdateSectionPreview3D()
    End Sub

    Private Sub SectionPointerUp3D(mouse As Point)
        ' When the release point misses the plane, the drag step falls back to its ready step and
        ' nothing is committed; the step changes before the capture is released, so the
        ' capture-lost handler does not cancel the tool.
        If Not UpdateSectionPointer3D(mouse) Then
            If _section3DStep = SectionStep3D.AxisDrag Then _section3DStep = SectionStep3D.AxisReady
            If _section3DStep = SectionStep3D.WidthDrag Then _section3DStep = SectionStep3D.WidthReady
            If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
            UpdateSectionPreview3D()
            Return
        End If

        If _section3DStep = SectionStep3D.AxisDrag Then
            Dim drag As Vector = mouse - _section3DDown
            ' The axis is kept only if the pointer moved at least 4 px and its world length is
            ' above about 1e-7; otherwise the press counts as a click and the axis step starts
            ' over.
            If drag.Length < 4.0 OrElse
               (_section3DEnd.X - _section3DStart.X) ^ 2 +
               (_section3DEnd.Y - _section3DStart.Y) ^ 2 +
               (_section3DEnd.Z - _section3DStart.Z) ^ 2 <= 9.999999999999998E-15 Then
                _section3DStep = SectionStep3D.AxisReady
            Else
                _section3DStep = SectionStep3D.WidthReady
                _section3DSnap = Nothing
                RaiseEvent SectionMessage(LocalizationService.T("Sections", "WidthHint"))
            End If
        ElseIf _section3DStep = SectionStep3D.WidthDrag Then
            ' Width must be above 1e-7 world units and span at least 4 px on screen between
            ' rectangle corners 0 and 3, so a width that cannot be seen is not applied.
            Dim hasWidth = _section3DWidth > 0.0000001
            If hasWidth Then
                Dim frame = SectionFrame3D()
                Dim rectangle = frame.Rectangle
                Dim projectedLeft = SectionProjection3D(rectangle(0))
                Dim projectedRight = SectionProjection3D(rectangle(3))
                hasWidth = IsFinite(projectedLeft.X) AndAlso IsFinite(projectedRight.X) AndAlso
                           (projectedLeft - projectedRight).Length >= 4.0
            End If

            If hasWidth Then
                Dim frame = SectionFrame3D()
                ' The frame is taken first, then the tool ends, so it is already unsubscribed from
                ' ProyectoModificado and out of drawing mode when the command changes the project.
                CancelSectionDrawing3D()
                Try
                    renderHost3D.Cursor = Cursors.Wait
                    Dim command = SectionOperations.Prepare(_proyecto, frame)
                    If command.HasChanges Then _proyecto.EjecutarComando(command)
                    RaiseEvent SectionMessage(LocalizationService.T("Sections", "Result",
                        frame.Length.ToString("N2"), (2.0 * frame.HalfWidth).ToString("N2"),
                        command.ProfileCount))
                Catch ex As Exception
                    MessageBox.Show(ex.Message, LocalizationService.T("Sections", "Title"),
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                Finally
                    renderHost3D.Cursor = Nothing
                End Try
                ' Cancelling has already released the capture and cleared the overlay, so the
                ' common tail below is skipped.
                Return
            End If
            _section3DStep = SectionStep3D.WidthReady
            RaiseEvent SectionMessage(LocalizationService.T("Sections", "WidthHint"))
        End If

        If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
        UpdateSectionPreview3D()
    End Sub

    Private Sub SectionMouseDown3D(sender As Object, e As MouseButtonEventArgs) _
        Handles renderHost3D.PreviewMouseLeftButtonDown
        If Not IsDrawingSection3D Then Return
        ' Preview events are marked handled so camera navigation does not also act on the left
        ' button while a section is being drawn.
        e.Handled = True
        SectionPointerDown3D(e.GetPosition(viewport))
    End Sub

    Private Sub SectionMouseMove3D(sender As Object, e As MouseEventArgs) Handles renderHost3D.PreviewMouseMove
        If Not IsDrawingSection3D Then Return
        e.Handled = True
        UpdateSectionPointer3D(e.GetPosition(viewport))
    End Sub

    ' Kolieskom zoomuje užívateľ aj počas návrhu rezu alebo šírky.
    Private Sub SectionMouseWheel3D(sender As Object, e As MouseWheelEventArgs) Handles renderHost3D.PreviewMouseWheel
        If Not IsDrawingSection3D Then Return
        ' The wheel event is passed to the normal navigation handler; this handler does not set
        ' Handled itself.
        NavigationMouseWheel(sender, e)
    End Sub

    Private Sub SectionMouseUp3D(sender As Object, e As MouseButtonEventArgs) _
        Handles renderHost3D.PreviewMouseLeftButtonUp
        If Not IsDrawingSection3D Then Return
        e.Handled = True
        SectionPointerUp3D(e.GetPosition(viewport))
    End Sub

    Private Sub SectionCaptureLost3D(sender As Object, e As MouseEventArgs) _
        Handles renderHost3D.LostMouseCapture
        ' Ends the tool only when capture is lost in the middle of a drag; releases done by this
        ' code happen after the step has already left the drag state.
        If Not renderHost3D.IsMouseCaptured AndAlso
           (_section3DStep = SectionStep3D.AxisDrag OrElse _section3DStep = SectionStep3D.WidthDrag) Then
            CancelSectionDrawing3D()
        End If
    End Sub

    Private Sub SectionKeyDown3D(sender As Object, e As KeyEventArgs) Handles renderHost3D.PreviewKeyDown
        If IsDrawingSection3D AndAlso e.Key = Key.Escape Then
            CancelSectionDrawing3D()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Redraws the preview when the overlay size changes, because the preview is placed in screen
    ''' coordinates.
    ''' </summary>
    Private Sub SectionSizeChanged3D(sender As Object, e As SizeChangedEventArgs) _
        Handles sectionOverlay3D.SizeChanged
        UpdateSectionPreview3D()
    End Sub

End Class
