' Partial class of a WPF user control that hosts a HelixToolkit SharpDX 3D viewport. It can save
' the rendered scene as PNG bytes, and it runs an auto-orbit mode. In that mode a DispatcherTimer
' turns the projection camera around the project's centre, horizontal drag sets the turn speed and
' vertical drag tilts the camera. The orbit stops itself when the control is hidden or unloaded,
' stops being the active viewport, has its camera replaced, or another tool becomes active. The
' class also starts picking a start vertex for a benched surface, and holds the state fields of
' its other 3D tools.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Imaging
Imports HelixToolkit.Wpf.SharpDX
Imports GalvaRo.Earthworks.BenchedSurface
Imports MelviLor

Partial Public Class Viewport3DView
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Genera un PNG real del contenido 3D del Viewport3DView actual.
    ''' Renderiza el Viewport3DX interno.
    ''' </summary>
    Public Function CaptureScenePreviewPng() As Byte()
        ' RenderBitmap can yield Nothing, in which case the method returns Nothing rather than an
        ' empty array, so callers must check for null.
        Dim bmp As BitmapSource = viewport.RenderBitmap()
        If bmp Is Nothing Then Return Nothing

        ' The PNG holds a single frame made from the rendered bitmap.
        Dim encoder As New PngBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bmp))

        Using ms As New MemoryStream()
            encoder.Save(ms)
            ' ToArray returns the written bytes as a new array, so the stream can be disposed
            ' safely afterwards.
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Shared by every instance of the control, keyed by string.
    ''' </summary>
    Private Shared ReadOnly _liveSymbolImages As New Dictionary(Of String, ImageSource)()

    ''' <summary>
    ''' A unit sphere at the origin with 12 by 8 divisions, built on the first access to Value and
    ''' then shared by all instances.
    ''' </summary>
    Private Shared ReadOnly PointSphereGeometry As New Lazy(Of HelixToolkit.SharpDX.MeshGeometry3D)(
    Function()
        Dim builder As New HelixToolkit.Geometry.MeshBuilder()
        builder.AddSphere(System.Numerics.Vector3.Zero, 1.0F, 12, 8)
        Return HelixToolkit.SharpDX.Converter.ToMeshGeometry3D(builder)
    End Function)

    '== AUTO ORBIT POR GRADOS ==
    Public Event AutoOrbitStateChanged As AutoOrbitStateChangedEventHandler

    ''' <summary>
    ''' Created on the first StartAutoOrbit call and reused afterwards; its enabled state is exactly
    ''' what IsAutoOrbiting reports.
    ''' </summary>
    Private _autoOrbitTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Clock time in seconds at the previous tick; it is reset to 0 together with the clock restart
    ''' so that the first tick's dt counts from the start.
    ''' </summary>
    Private _autoOrbitLastTime As Double

    ' Posición inicial del puntero al pulsar en el panel 3D.
    Private _autoOrbitPointer? As Point
    ''' <summary>
    ''' The tick compares this instance with viewport.Camera by reference and ends the orbit if the
    ''' camera has been swapped.
    ''' </summary>
    Private _autoOrbitCamera As ProjectionCamera
    Private _autoOrbitCenter As System.Numerics.Vector3
    ''' <summary>
    ''' Snapshot of the project's GeometryRevision; a mismatch during a tick causes the pivot to be
    ''' recomputed.
    ''' </summary>
    Private _autoOrbitRevision As Long

    ''' <summary>
    ''' Indica si la cámara opera actualmente en modo auto orbit por grados.
    ''' </summary>
    Public ReadOnly Property IsAutoOrbiting() As Boolean
        Get
            Return Not _autoOrbitTimer Is Nothing AndAlso _autoOrbitTimer.IsEnabled
        End Get
    End Property

    ''' <summary>
    ''' Checked on start, on every tick and on every left click, so any of these modes becoming
    ''' active ends the orbit.
    ''' </summary>
    Private Function AutoOrbitToolConflict() As Boolean
        ' Las herramientas de trabajo y selección tienen prioridad; el modo auto orbit
        ' se detiene antes de bloquear clicks que pertenecen a esas operaciones.
        Return IsMeasuring OrElse
               IsDrawingSection3D OrElse
               _zoomRectangleActive OrElse
               _placingNote3D OrElse
               IsSelectingBenchedSurfaceVertex OrElse
               _proyecto.ElementEditor.IsActive OrElse
               (_polyTool IsNot Nothing AndAlso _polyTool.IsActive)
    End Function

    ''' <summary>
    ''' Activa el giro automático de la cámara alrededor del centro del proyecto.
    ''' </summary>
    Public Function StartAutoOrbit() As Boolean
        ' Stopping first makes a restart begin from clean state; if an orbit was running, the stop
        ' event fires before the start event.
        StopAutoOrbit()
        ' The third item of the bounding-box tuple must be True, otherwise there is nothing to
        ' orbit and the method returns False.
        If _disposed OrElse _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse
           Not IsVisible OrElse Not IsActiveViewport OrElse
           Not _proyecto.GetGlobalBoundingBox().Item3 Then Return False

        ' These modes are shut down before the conflict check so they cannot block the start; a
        ' later False return leaves them shut down.
        StopCameraLine()
        _proyecto.ElementEditor.Deactivate()
        PrepareEntitySelection()
        If AutoOrbitToolConflict() Then Return False

        ' Solo se admite una cámara proyectiva.
        _autoOrbitCamera = TryCast(viewport.Camera, ProjectionCamera)
        If _autoOrbitCamera Is Nothing Then Return False
        ' Built-in spin and camera animation are halted so they do not compete with the timer for
        ' the camera.
        viewport.StopSpin()
        _autoOrbitCamera.StopAnimation()

        _autoOrbitCenter = _proyecto.GetCentroYRadio().Item1
        _autoOrbitRevision = _proyecto.GeometryRevision

        ' The speed is reset on every start, so a speed set by dragging does not carry over to the
        ' next orbit.
        _autoOrbitSpeed = 15.0
        _autoOrbitLastTime = 0.0

        If _autoOrbitTimer Is Nothing Then
            ' With a 33 ms interval the timer ticks about 30 times per second, at Render priority.
            _autoOrbitTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Render) With {
                .Interval = TimeSpan.FromMilliseconds(33)}
            ' The handler is attached only when the timer is created, and the timer is reused, so
            ' it is never attached twice.
            AddHandler _autoOrbitTimer.Tick, AddressOf AutoOrbitTick
        End If

        _autoOrbitClock.Restart()
        _autoOrbitTimer.Start()

        ' The camera no longer matches a fixed view side, so the view state is marked as free.
        ViewportState.Lado = LadoVista.Libre
        viewport.Focus()
        RaiseEvent AutoOrbitStateChanged()
        Return True
    End Function

    Public Sub StopAutoOrbit()
        ' Read before stopping the timer, because IsAutoOrbiting depends on the timer being
        ' enabled.
        Dim wasActive As Boolean = IsAutoOrbiting
        If _autoOrbitTimer IsNot Nothing Then _autoOrbitTimer.Stop()
        _autoOrbitClock.Stop()
        _autoOrbitPointer = Nothing
        ' Capture is released only when an orbit was running, so a capture held by another tool is
        ' not taken away.
        If wasActive AndAlso renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
        _autoOrbitCamera = Nothing

        ' The event fires only on a real transition, so repeated calls stay silent.
        If wasActive Then RaiseEvent AutoOrbitStateChanged()
    End Sub

    Private Sub AutoOrbitTick(sender As Object, e As EventArgs)
        ' Any failed condition ends the orbit from inside the tick itself.
        If _disposed OrElse _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse
           Not IsVisible OrElse Not IsActiveViewport OrElse
           Not ReferenceEquals(viewport.Camera, _autoOrbitCamera) OrElse
           AutoOrbitToolConflict() Then
            StopAutoOrbit()
            Return
        End If

        ' Cada cambio de datos recalcula el centro sin mover la cámara.
        If _autoOrbitRevision <> _proyecto.GeometryRevision Then
            ' After a data change with no valid bounding box, the orbit has no centre and stops.
            If Not _proyecto.GetGlobalBoundingBox().Item3 Then
                StopAutoOrbit()
                Return
            End If
            _autoOrbitCenter = _proyecto.GetCentroYRadio().Item1
            _autoOrbitRevision = _proyecto.GeometryRevision
        End If

        Dim currentTime As Double = _autoOrbitClock.Elapsed.TotalSeconds
        ' Limiting dt to 0.1 s prevents a jump after a stall: a tick delayed by 0.5 s at speed 15
        ' turns by 1.5 instead of 7.5, while a normal 0.033 s tick turns by about 0.5.
        Dim dt As Double = Clamp(currentTime - _autoOrbitLastTime, 0.0, 0.1)
        _autoOrbitLastTime = currentTime

        ' The automatic turn has no pitch; only a vertical drag tilts the camera.
        ApplyAutoOrbit(_autoOrbitSpeed * dt, 0.0)
    End Sub

    ''' <summary>
    ''' Rota la cámara proyectiva activa alrededor del centro de giro.
    ''' </summary>
    Private Sub ApplyAutoOrbit(yaw As Double, pitch As Double)
        If _autoOrbitCamera Is Nothing Then Return

        Dim position As Media3D.Point3D = _autoOrbitCamera.Position
        Dim lookDirection As Media3D.Vector3D = _autoOrbitCamera.LookDirection
        Dim upDirection As Media3D.Vector3D = _autoOrbitCamera.UpDirection
        ' The pivot is the orbit centre minus _center, moving it into the scene frame the camera
        ' uses; for example, centre (1000, 2000, 50) with _center (1000, 2000, 0) gives pivot (0,
        ' 0, 50).
        Dim pivot As New Media3D.Point3D(CDbl(_autoOrbitCenter.X) - CDbl(_center.X),
                                         CDbl(_autoOrbitCenter.Y) - CDbl(_center.Y),
                                         CDbl(_autoOrbitCenter.Z) - CDbl(_center.Z))

        OrbitCameraMath.Rotate(position, lookDirection, upDirection, pivot, yaw, pitch)
        ' The results of Rotate are written back to the camera, and InvalidateRender then requests
        ' a frame with the new pose.
        _autoOrbitCamera.Position = position
        _autoOrbitCamera.LookDirection = lookDirection
        _autoOrbitCamera.UpDirection = upDirection
        viewport.InvalidateRender()
    End Sub
    Private Sub AutoOrbitMouseDown(sender As Object, e As MouseButtonEventArgs) _
        Handles renderHost3D.PreviewMouseLeftButtonDown
        If Not IsAutoOrbiting Then Return
        ' On a conflict the event is left unhandled, so the same click still reaches the tool that
        ' caused it.
        If AutoOrbitToolConflict() Then
            ' La detención no se consume, permitiendo que ese mismo click active la
            ' herramienta o el cambio de pestaña que el usuario acaba de seleccionar.
            StopAutoOrbit()
            Return
        End If

        _autoOrbitPointer = e.GetPosition(renderHost3D)
        ' Capturing the mouse keeps move events coming when the drag leaves the control, and
        ' Handled stops the viewport's own mouse handling.
        renderHost3D.CaptureMouse()
        viewport.Focus()
        e.Handled = True
    End Sub

    Private Sub AutoOrbitMouseMove(sender As Object, e As MouseEventArgs) _
        Handles renderHost3D.PreviewMouseMove
        If Not IsAutoOrbiting OrElse Not _autoOrbitPointer.HasValue Then Return

        ' The button may be released without this control seeing MouseUp, so the drag state is
        ' cleared here as well.
        If e.LeftButton <> MouseButtonState.Pressed Then
            _autoOrbitPointer = Nothing
            If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
            Return
        End If

        Dim current As Point = e.GetPosition(renderHost3D)
        ' The delta is measured from the previous move, not from the press, so each step is
        ' incremental.
        Dim delta As Vector = current - _autoOrbitPointer.Value
        _autoOrbitPointer = current

        ' El movimiento horizontal ajusta la velocidad de giro; el vertical inclina la cámara.
        _autoOrbitSpeed = OrbitCameraMath.AdjustSpeed(_autoOrbitSpeed, delta.X)
        ' A 10 px vertical move tilts the camera by 3, through the 0.3 factor.
        ApplyAutoOrbit(0.0, delta.Y * 0.3)
        e.Handled = True
    End Sub

    Private Sub AutoOrbitMouseUp(sender As Object, e As MouseButtonEventArgs) _
        Handles renderHost3D.PreviewMouseLeftButtonUp
        ' Only a release that ends a drag started by the orbit is consumed.
        If _autoOrbitPointer Is Nothing Then Return

        _autoOrbitPointer = Nothing
        If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
        e.Handled = True
    End Sub

    Private Sub AutoOrbitCaptureLost(sender As Object, e As MouseEventArgs) _
        Handles renderHost3D.LostMouseCapture
        ' Losing capture ends the drag but leaves the orbit running.
        _autoOrbitPointer = Nothing
    End Sub

    Private Sub AutoOrbitHidden(sender As Object, e As DependencyPropertyChangedEventArgs) _
        Handles Me.IsVisibleChanged
        ' Without this, the timer would keep ticking while the control is hidden; the tick would
        ' stop it anyway, but here it stops at once.
        If Not IsVisible Then StopAutoOrbit()
    End Sub

    Private Sub AutoOrbitUnloaded(sender As Object, e As RoutedEventArgs) _
        Handles Me.Unloaded
        StopAutoOrbit()
    End Sub

#Region " Seleccion de vertice para crear superficie por bancos 3D"
    ''' <summary>
    ''' A non-null value is what IsSelectingBenchedSurfaceVertex reports as the selection mode being
    ''' active.
    ''' </summary>
    Private _benched3DPolyline As OrderedPolyline3D
    ''' <summary>
    ''' The reference line is kept apart from the line being picked, so showing it cancels any
    ''' selection in progress first.
    ''' </summary>
    Private _benched3DReferencePolyline As OrderedPolyline3D

    Public Sub ShowBenchedSurfaceReference(
        line As GalvaRo.Earthworks.BenchedSurface.OrderedPolyline3D,
        startIndex As Integer)
        CancelBenchedSurfaceVertexSelection(False)
        _benched3DReferencePolyline = line
        _benched3DReferenceVertex = startIndex
        UpdateBenchedSurfaceOverlay3D(-1)
    End Sub

    Public Event BenchedSurfaceStartSelected As BenchedSurfaceStartSelectedEventHandler
    Public Event BenchedSurfaceSelectionCanceled As BenchedSurfaceSelectionCanceledEventHandler

    Public ReadOnly Property IsSelectingBenchedSurfaceVertex() As Boolean
        Get
            Return _benched3DPolyline IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Arranca el modo de selección de vértice de partida.
    ''' </summary>
    Public Sub BeginBenchedSurfaceVertexSelection(groupIndex As Integer,
                                                  line As OrderedPolyline3D)
        CancelPan()
        CancelSectionDrawing3D()
        ' Validation runs before any selection state changes, so a rejected call throws
        ' ArgumentException and leaves an existing vertex selection in place.
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count OrElse
           _proyecto.Lineas.Groups(groupIndex).Deleted Then
            Throw New ArgumentException("Línea de partida no disponible.")
        End If
        ' A closed line needs at least 3 vertices and an open line at least 2.
        If line Is Nothing OrElse line.Count < If(line.IsClosed, 3, 2) Then
            Throw New ArgumentException("Seleccione una línea con suficientes vértices.")
        End If

        CancelBenchedSurfaceVertexSelection(False)
        CancelarDibujo()
        _benched3DPolyline = line
        _benched3DGroup = groupIndex
        ' While selecting, the control listens to project changes and selection changes.
        AddHandler _proyecto.ProyectoModificado, AddressOf OnBenched3DSourceChanged
        AddHandler _proyecto.SelectionChanged, AddressOf OnBenched3DSelectionChanged
        viewport.Cursor = Cursors.Cross
        UpdateBenchedSurfaceOverlay3D(-1)
    End Sub


#End Region

#Region " Etiqueta informativa de cursor 3D "

    ''' <summary>
    ''' StartAutoOrbit closes this camera line display through StopCameraLine.
    ''' </summary>
    Private _cameraLineWindow As Window
    Private _cameraLineTimer As System.Windows.Threading.DispatcherTimer

#End Region

#Region " Elevacion 3D de vertice "

#End Region

#Region " Edicion 3D de linea"

#End Region
    Private _editPlaneOrigin As System.Numerics.Vector3
    Private _editPlaneNormal As System.Numerics.Vector3

#Region "3D Element over & selection mode"
    Private _elementCaptured3D As Boolean
    Private _elementInsertionHover3D As GeometryInsertionHit
#End Region
#Region "Translation 3D"
    Private _entityPointerStart3D As Point?
    Private _entityCaptured3D As Boolean
    Private _linearSharedPreview As GalvaRo.Lines.LinearGeometryPreview
    Private _linearPreviewAxis As LineGeometryModel3D
    Private _linearPreviewOutline As LineGeometryModel3D
#End Region
#Region "3D Measurement"
    Private _measurementSnap As SnapEngine
    Private _measurementResults As Border
    Private _measurementHeader As TextBlock
    Private _measurementBody As TextBlock
    Private _measurementMouse As Point
    Private _measurementDrag As Point?
    Private _dimensionPending As PointMeasurementResult
    Private _dimensionPlacement As GarmeRen.Point3D?
    Private _dimensionMode As GalvaRo.Annotations.DimensionMode?
#End Region
    Private _updatingSceneClipping As Boolean
    ''' <summary>
    ''' An active zoom rectangle counts as a conflict for auto orbit.
    ''' </summary>
    Private _zoomRectangleActive As Boolean
    Private _zoomRectangleStart As Point?
    Private _zoomRectangleShape As Rectangle
    Private _zoomRectangleOldCursor As Cursor
    Private _zoomRectangleSuppressRightUp As Boolean
#Region " Section 3D "
#End Region

#Region " Notas 3D "
    ''' <summary>
    ''' Placing a note also counts as a conflict for auto orbit.
    ''' </summary>
    Private _placingNote3D As Boolean
    Private _notePlacementAction As Action(Of GarmeRen.Point3D)
#End Region
#Region " Pan con botón del mouse "
    Private _panActive3D As Boolean
    Private _panLast3D As Point?
    Private _panCamera As ProjectionCamera
    Private _panOldCursor As Cursor
#End Region
Private _liveMachineCameraInitialized As Boolean
#Region " Camara estilo trackball "
    Private _camPosDown As Media3D.Point3D
    Private _camLookDown As Media3D.Vector3D
    Private _camUpDown As Media3D.Vector3D
    Private Const CAMERA_EPS As Double = 0.0001
    Private Const CenterChangeThreshold As Double = 5000.0
#End Region

#Region " Cursores y 3D "
    Private _drawPlaneOrigin As System.Numerics.Vector3
    Private _drawPlaneNormal As System.Numerics.Vector3
    ''' <summary>
    ''' When this tool is active, AutoOrbitToolConflict returns True.
    ''' </summary>
    Private _polyTool As DrawPolylineTool
    Private _previewLine As LineGeometryModel3D
    Private _previewPoints As PointGeometryModel3D
    Private _previewSnap As BillboardTextModel3D
    Private _lastMouseScreen3D As Point
    Private _previewResolvedPoints As PointGeometryModel3D
    Private _previewSnapVertices As PointGeometryModel3D
    Private _snapVertexPositions As IReadOnlyList(Of GarmeRen.Point3D)
    Private _contextRightDownPoint3D As Point?
#End Region
#Region " Modelado de superficie 3D "
    Private _radius As Single
    Private _ambientLight As AmbientLight3D
    Private _sunLight As DirectionalLight3D
    Private _fillLight As DirectionalLight3D
    Private _headLight As DirectionalLight3D
    Private Const SUN_ELEV_DEG As Double = 45.0
    Private Const SUN_AZIMUTH_FACTOR As Double = 0.6
    Private Const SelectionBoxThickness3D As Double = 1.0
#End Region
#Region " Ventana de info de sondeo "

#End Region

#Region " Pre-cargar texturas al entrar en renderHost3D"
#End Region

End Class
