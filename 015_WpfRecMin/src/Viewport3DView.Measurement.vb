' Adds several pieces to the 3D viewport control: reporting GPU render failures, drawing a shared
' linear-geometry preview, overlaying live machine markers and their trails in screen space, and
' the point measurement and dimension tool. Live machines are projected to 2D each update, and
' their WPF visuals and PNG icons are cached by id and symbol key between calls. Measurement uses
' one PointMeasurementTool. Preview mouse and key handlers feed it hovers and picks. Its Changed
' event refreshes the overlay and results, and its Completed event either reports the result or
' starts a pending dimension that a second click places.
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.SharpDX
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel
Imports RMFreeCore.Localization
Imports RMFreeCore.Localization.LocalizationService
Imports RMFreeForms
Imports GarmeRen
Imports GalvaRo
Imports GalvaRo.Lines.LinearGeometryModels
Imports MelviLor
Imports GalvaRo.Annotations

Partial Public Class Viewport3DView
    Inherits UserControl

#Region "Miembros Generales"

#End Region

#Region "Viewport Events"

    ''' <summary>
    ''' Marks the exception handled so the viewport keeps running. It appends the GPU status and the
    ''' exception to a log under local application data, and if that write fails with an IO or
    ''' access error it writes to Trace instead.
    ''' </summary>
    Private Sub ViewportRenderException(sender As Object, e As HelixToolkit.SharpDX.Utilities.RelayExceptionEventArgs)
        e.Handled = True
        Dim message As String = GpuRenderingSelection.StatusText() + Environment.NewLine + e.Exception.ToString()
        Try
            Dim path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LanriTra", "RecMinX", "Diagnostics")
            IO.Directory.CreateDirectory(path)
            IO.File.AppendAllText(IO.Path.Combine(path, "gpu-render.log"), DateTimeOffset.Now.ToString("O") + Environment.NewLine + message + Environment.NewLine)
        Catch SEx As IO.IOException
            Trace.TraceError(message)
        Catch UaEx As UnauthorizedAccessException
            Trace.TraceError(message)
        End Try
        ' BeginInvoke queues the fallback message on the control's dispatcher, so the UI elements
        ' are only touched on their own thread.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              graphicsErrorText.Text = T("Perspective", "GpuFallback")
                                              graphicsErrorPanel.Visibility = Visibility.Visible
                                          End Sub))
    End Sub

#End Region



#Region "Linear geometry preview"

    ''' <summary>
    ''' Publica la previsualizacion compartida de geometria lineal en la vista 3D.
    ''' </summary>
    Public Sub SetSharedLinearPreview(preview As Lines.LinearGeometryPreview)
        ' Stores the preview before deciding anything, so a null or axis-less preview also clears
        ' the stored one.
        If _disposed Then Return

        _linearSharedPreview = preview
        If preview Is Nothing OrElse preview.Axis.Count = 0 Then
            ' OfType skips models that are still Nothing, so clearing before the first real
            ' preview is harmless.
            For Each model In {_linearPreviewAxis, _linearPreviewOutline}.OfType(Of LineGeometryModel3D)()
                model.Geometry = Nothing
                model.Visibility = Visibility.Collapsed
            Next
            Return
        End If

        ' Both line models are created together, once, and stay in the viewport after that; later
        ' calls only swap their geometry, colour and visibility.
        If _linearPreviewAxis Is Nothing Then
            _linearPreviewAxis = New LineGeometryModel3D With {.Color = System.Windows.Media.Colors.LimeGreen, .Thickness = 2.0}
            _linearPreviewAxis.IsHitTestVisible = False
            _linearPreviewOutline = New LineGeometryModel3D With {.Thickness = 1.0}
            _linearPreviewOutline.IsHitTestVisible = False
            viewport.Items.Add(_linearPreviewAxis)
            viewport.Items.Add(_linearPreviewOutline)
        End If

        Dim axisBuilder As New LineBuilder
        Dim outlineBuilder As New LineBuilder
        For Each segment In preview.Axis
            axisBuilder.AddLine(ToVec3(segment.StartPoint), ToVec3(segment.EndPoint))
        Next
        For Each segment In preview.Outline
            outlineBuilder.AddLine(ToVec3(segment.StartPoint), ToVec3(segment.EndPoint))
        Next
        ' ColorArgb is a packed ARGB integer. It goes through System.Drawing only to split it into
        ' channels, alpha included, for the WPF outline colour; the axis keeps its fixed green.
        Dim previewColor As System.Drawing.Color = System.Drawing.Color.FromArgb(preview.ColorArgb)
        _linearPreviewAxis.Geometry = axisBuilder.ToLineGeometry3D(False)
        _linearPreviewOutline.Geometry = outlineBuilder.ToLineGeometry3D(False)
        _linearPreviewOutline.Color = System.Windows.Media.Color.FromArgb(previewColor.A, previewColor.R, previewColor.G, previewColor.B)
        _linearPreviewAxis.Visibility = Visibility.Visible
        _linearPreviewOutline.Visibility = Visibility.Visible
    End Sub

#End Region

#Region "Live machines"

    Private Sub UpdateLiveMachines3D()
        ' Returns early without marshalling when the control is disposed or the overlay is not
        ' there yet.
        If _disposed OrElse liveMachinesOverlay Is Nothing Then Return
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateLiveMachines3D))
            Return
        End If
        If _proyecto Is Nothing Then
            ClearLiveMachines3D()
            Return
        End If
        ' Frames the machines at most once per control, and only when the project has no 3D
        ' geometry that would otherwise set the view; Count > 0 guarantees FocusLiveMachines3D has
        ' points to bound.
        If Not _liveMachineCameraInitialized AndAlso _proyecto.LiveMachines.Count > 0 AndAlso Not _proyecto.TieneGeometria3D Then
            _liveMachineCameraInitialized = True
            FocusLiveMachines3D()
        End If
        Dim active As New HashSet(Of Integer)
        For Each marker In _proyecto.LiveMachines
            Dim position As System.Windows.Point
            ' Markers that fail to project, or that land more than 100 px left or right of the
            ' overlay or 60 px above or below it, are skipped. With a width of 800, X = 950 is
            ' dropped, and the loop after this one removes its visual.
            If Not ProjectBenched3DVertex(marker.Position, position) OrElse position.X < -100 OrElse position.Y < -60 OrElse
               position.X > liveMachinesOverlay.ActualWidth + 100 OrElse position.Y > liveMachinesOverlay.ActualHeight + 60 Then Continue For
            active.Add(marker.MachineryId)
            Dim machineVisual As LiveMachineVisual = Nothing
            ' The visuals for a machine are built once and reused while its id stays active. The
            ' trail is added to the overlay before the panel, so the icon draws on top of its own
            ' trail.
            If Not _liveMachineVisuals.TryGetValue(marker.MachineryId, machineVisual) Then
                machineVisual = New LiveMachineVisual With {
                    .Panel = New StackPanel,
                    .Icon = New Image With {.Width = 40, .Height = 40, .HorizontalAlignment = HorizontalAlignment.Center},
                    .Label = New TextBlock With {.Foreground = Brushes.White, .FontSize = 11}
                }
                machineVisual.Panel.Children.Add(machineVisual.Icon)
                machineVisual.Panel.Children.Add(New Border With {.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(220, 25, 30, 35)), .Padding = New Thickness(3, 1, 3, 1), .Child = machineVisual.Label})
                _liveMachineVisuals.Add(marker.MachineryId, machineVisual)
                liveMachinesOverlay.Children.Add(machineVisual.Trail)
                liveMachinesOverlay.Children.Add(machineVisual.Panel)
            End If
            Dim trailPoints As New PointCollection
            For Each trailVertex In marker.Trail
                Dim trailPoint As System.Windows.Point
                ' Trail vertices that do not project are dropped rather than failing the whole
                ' trail.
                If ProjectBenched3DVertex(trailVertex, trailPoint) Then trailPoints.Add(trailPoint)
            Next
            machineVisual.Trail.Points = trailPoints
            Dim markerColor = MelviLor.LiveMachineIcons.MarkerColor(marker)
            machineVisual.Trail.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(150, markerColor.R, markerColor.G, markerColor.B))
            Dim dx As Double = Nothing
            Dim dy As Double = Nothing
            ' dx and dy give the heading from the second-to-last projected trail point to the
            ' current position. With fewer than two trail points both stay zero.
            If trailPoints.Count > 1 Then
                dx = position.X - trailPoints(trailPoints.Count - 2).X
                dy = position.Y - trailPoints(trailPoints.Count - 2).Y
            End If
            Dim iconKey As String = LiveMachineIcons.SymbolKey(marker, dx, dy)
            Dim iconImage As ImageSource = Nothing
            ' Icons are cached by symbol key, so markers with the same key share one frozen bitmap
            ' instead of re-encoding the drawing each update.
            If Not _liveSymbolImages.TryGetValue(iconKey, iconImage) Then
                Using stream As New IO.MemoryStream
                    LiveMachineIcons.GetSymbol(marker, dx, dy).Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                    stream.Position = 0
                    Dim bitmap As New System.Windows.Media.Imaging.BitmapImage
                    bitmap.BeginInit()
                    ' OnLoad reads the whole PNG during EndInit, so the stream can be disposed at
                    ' End Using. Freeze makes the image immutable and shareable.
                    bitmap.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bitmap.StreamSource = stream
                    bitmap.EndInit()
                    bitmap.Freeze()
                    iconImage = bitmap
                End Using
                _liveSymbolImages.Add(iconKey, iconImage)
            End If
            machineVisual.Icon.Source = iconImage
            machineVisual.Icon.Width = marker.SymbolSize
            machineVisual.Icon.Height = marker.SymbolSize
            machineVisual.Label.Text = marker.Name
            machineVisual.Panel.ToolTip = marker.Information
            ' Measure must run first so DesiredSize is valid here. The panel is centred on X, and
            ' its top sits half a symbol above Y, so the icon's centre lands on the point:
            ' SymbolSize 40 at Y = 200 gives a top of 180.
            machineVisual.Panel.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Canvas.SetLeft(machineVisual.Panel, position.X - machineVisual.Panel.DesiredSize.Width / 2)
            Canvas.SetTop(machineVisual.Panel, position.Y - marker.SymbolSize / 2)
        Next
        ' ToArray takes a snapshot of the stale ids so the dictionary can be changed inside the
        ' loop.
        For Each id In _liveMachineVisuals.Keys.Where(Function(item) Not active.Contains(item)).ToArray
            liveMachinesOverlay.Children.Remove(_liveMachineVisuals(id).Trail)
            liveMachinesOverlay.Children.Remove(_liveMachineVisuals(id).Panel)
            _liveMachineVisuals.Remove(id)
        Next
    End Sub

    Private Sub ClearLiveMachines3D()
        liveMachinesOverlay.Children.Clear()
        _liveMachineVisuals.Clear()
    End Sub

    Private Sub FocusLiveMachines3D()
        ' Sin geometria 3D, centra la camara en la posicion de las maquinas.
        Dim cursors = _proyecto.LiveMachines.Select(Function(marker) marker.Position).ToArray
        Dim minX = cursors.Min(Function(p) p.X)
        Dim maxX = cursors.Max(Function(p) p.X)
        Dim minY = cursors.Min(Function(p) p.Y)
        Dim maxY = cursors.Max(Function(p) p.Y)
        Dim minZ = cursors.Min(Function(p) p.Z)
        Dim maxZ = cursors.Max(Function(p) p.Z)
        Dim center = New Point3D((minX + maxX) / 2, (minY + maxY) / 2, (minZ + maxZ) / 2)
        ActualizarCentro3D(New Numerics.Vector3(CSng(center.X), CSng(center.Y), CSng(center.Z)), True)
        ' The radius is 1.5 times the largest bounding-box extent, but never below 150. Extents of
        ' 40, 300 and 10 give 450; a single machine gives 150.
        Dim radius = Math.Max(100.0, Math.Max(Math.Max(maxX - minX, maxY - minY), maxZ - minZ)) * 1.5
        _radius = CSng(radius)
        If TypeOf viewport.Camera Is HelixToolkit.Wpf.SharpDX.ProjectionCamera Then
            Dim cam As HelixToolkit.Wpf.SharpDX.ProjectionCamera = DirectCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
            ' Sets the camera one radius behind along -Y and one radius above, looking down at 45
            ' degrees with Z up. The center computed here is offset by _center.
            cam.Position = New System.Windows.Media.Media3D.Point3D(center.X - _center.X, center.Y - _center.Y - radius, center.Z - _center.Z + radius)
            cam.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, radius, -radius)
            cam.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
            ' With radius 450 the near plane is 0.1, because 0.045 is below the floor. The far
            ' plane is 4500, and an orthographic camera gets a width of 675.
            cam.NearPlaneDistance = Math.Max(0.1, radius / 10000)
            cam.FarPlaneDistance = radius * 10
            If TypeOf cam Is HelixToolkit.Wpf.SharpDX.OrthographicCamera Then
                CType(cam, HelixToolkit.Wpf.SharpDX.OrthographicCamera).Width = radius * 1.5
            End If
        End If
    End Sub

    ''' <summary>
    ''' Culling bounds depend on the overlay size, so resizing reprojects every marker.
    ''' </summary>
    Private Sub LiveMachinesSizeChanged(sender As Object, e As SizeChangedEventArgs) Handles liveMachinesOverlay.SizeChanged
        UpdateLiveMachines3D()
    End Sub

#End Region

#Region "Dimension measurement"

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the tool's Changed and Completed events.
    ''' </summary>
    Private WithEvents _measurement As New PointMeasurementTool

    Public ReadOnly Property ActiveDimensionMode As DimensionMode?
        Get
            ' Reports a mode only while a measurement session is active, and Nothing otherwise.
            Return If(IsMeasuring, _dimensionMode, Nothing)
        End Get
    End Property

    Public Sub BeginDimension()
        ' BeginMeasurement resets _dimensionMode, so the mode has to be set afterwards. The check
        ' skips it when BeginMeasurement returned early because the control was disposed or there
        ' was no project.
        BeginMeasurement()
        If IsMeasuring Then
            _dimensionMode = DimensionMode.ThreeDimensions
            MeasurementChanged()
        End If
    End Sub

    Private Function DimensionPreview(result As PointMeasurementResult) As DimensionGeometry
        Dim cam As HelixToolkit.Wpf.SharpDX.ProjectionCamera = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        Dim up? As Point3D = Nothing
        If cam IsNot Nothing Then up = New Point3D(cam.UpDirection.X, cam.UpDirection.Y, cam.UpDirection.Z)
        ' The camera's up direction goes to the builder when a projection camera exists. A null
        ' result means no usable dimension could be built from this measurement.
        Dim dimension = DimensionOperations.Build(result, TipoVista.D3, DimensionMode.ThreeDimensions, up, _dimensionPlacement)
        If cam Is Nothing Then Return dimension

        Dim look = cam.LookDirection
        ' Look × up is the screen's right vector, and right × look is its up vector. When look is
        ' parallel to up the cross product is nearly zero, so the label keeps the placement Build
        ' gave it.
        Dim planeX = System.Windows.Media.Media3D.Vector3D.CrossProduct(look, cam.UpDirection)
        If planeX.LengthSquared < 0.00000001 Then Return dimension

        planeX.Normalize()
        Dim planeY = System.Windows.Media.Media3D.Vector3D.CrossProduct(planeX, look)
        planeY.Normalize()
        ' PlaceLabel receives a projector from 3D points to screen coordinates through
        ' SectionProjection3D, plus the screen axes in 3D.
        Return DimensionOperations.PlaceLabel(dimension, Function(p)
                                                             Dim picture = SectionProjection3D(p)
                                                             Return New System.Drawing.PointF(CSng(picture.X), CSng(picture.Y))
                                                         End Function, New Point3D(planeX.X, planeX.Y, planeX.Z), New Point3D(planeY.X, planeY.Y, planeY.Z))
    End Function

    Public Event MeasurementStateChanged As MeasurementStateChangedEventHandler
    Public ReadOnly Property IsMeasuring As Boolean
        Get
            Return _measurement.IsActive
        End Get
    End Property

    Public Sub BeginMeasurement()
        ' CancelPan runs even when the method then returns because of disposal or a missing
        ' project.
        CancelPan()

        If _disposed OrElse _proyecto Is Nothing Then Return
        _dimensionPending = Nothing
        _dimensionPlacement = Nothing
        _dimensionMode = Nothing
        ' Every other viewport interaction is cancelled, and spin and camera animation are
        ' stopped, so measurement alone receives input and the view holds still.
        CancelSectionDrawing3D()
        CancelNotePlacement()
        CancelarDibujo()
        CancelZoomRectangle3D()
        CancelBenchedSurfaceVertexSelection(False)
        _proyecto.ElementEditor.Deactivate()
        viewport.StopSpin()
        viewport.Camera.StopAnimation()
        ' A new SnapEngine is built from the current project for each session.
        _measurementSnap = New SnapEngine(_proyecto)
        _measurement.Begin()
        renderHost3D.Cursor = System.Windows.Input.Cursors.Cross
        viewport.Focus()
    End Sub

    Public Sub CancelMeasurement()
        _dimensionPending = Nothing
        _dimensionPlacement = Nothing
        _dimensionMode = Nothing
        _measurement.Cancel()
        _measurementSnap = Nothing
    End Sub

    Private Sub MeasurementChanged() Handles _measurement.Changed
        ' Restores the default cursor once the tool is no longer active; the Cross cursor is only
        ' set in BeginMeasurement.
        If Not IsMeasuring Then renderHost3D.Cursor = Nothing
        UpdateMeasurementOverlay()
        UpdateMeasurementResults()
        RaiseEvent MeasurementStateChanged()
    End Sub

    Private Sub MeasurementCompleted(result As PointMeasurementResult) Handles _measurement.Completed
        If _dimensionMode IsNot Nothing Then
            ' In dimension mode a result that yields no dimension shows an information box, and no
            ' dimension is left pending. A valid result becomes pending until a click places it.
            If DimensionPreview(result) Is Nothing Then
                MessageBox.Show(Window.GetWindow(Me), T("Dimensions", "Zero"), T("Dimensions", "Title"), MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            _dimensionPending = result
            MeasurementChanged()
            Return
        End If

        MessageBox.Show(Window.GetWindow(Me), result.CopyAndReport(Nothing), T("Measurement", "Title"), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub MeasurementHover(mouse As System.Windows.Point)
        _measurementMouse = mouse
        If _dimensionPending IsNot Nothing Then
            ' While a dimension is pending, the mouse only moves the label placement, and the snap
            ' indicator is cleared.
            _dimensionPlacement = MeasurementFreePoint(mouse)
            PublishCursorSnap(Nothing)
            MeasurementChanged()
            Return
        End If

        ' Searches for a snap within the project's pixel snap distance, and passes the unsnapped
        ' free point as the fallback target.
        _measurement.Hover(_measurementSnap.FindSnap3D(mouse, AddressOf SectionProjection3D, _proyecto.Snap.SnapDistancePx, Nothing, True, Nothing), MeasurementFreePoint(mouse))
        PublishCursorSnap(_measurement.Target)
    End Sub

    Private Sub MeasurementMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles renderHost3D.PreviewMouseLeftButtonDown
        If IsMeasuring AndAlso Not MeasurementPanelHasMouse() Then
            ' Marking the preview event handled stops the viewport's own mouse handling from
            ' acting on measurement clicks, unless the pointer is over the measurement panel.
            e.Handled = True
            viewport.Focus()
            MeasurementPick(e.GetPosition(viewport))
        End If
    End Sub

    Private Sub MeasurementPick(mouse As System.Windows.Point)
        ' Hover runs first so the target or placement reflects the exact click position.
        MeasurementHover(mouse)
        If _dimensionPending IsNot Nothing Then
            ' If no free point could be derived for the click, it is ignored and the dimension
            ' stays pending.
            If _dimensionPlacement Is Nothing Then Return
            DimensionOperations.Add(_proyecto, DimensionPreview(_dimensionPending))
            _dimensionPending = Nothing
            _dimensionPlacement = Nothing
            MeasurementChanged()
            Return
        End If

        _measurement.Pick()
    End Sub

    Private Sub MeasurementMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles renderHost3D.PreviewMouseLeftButtonUp
        ' Releases are swallowed under the same rule as presses, so the viewport never sees a
        ' release without its press.
        If IsMeasuring AndAlso Not MeasurementPanelHasMouse() Then e.Handled = True
    End Sub

    Private Sub MeasurementMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles renderHost3D.PreviewMouseMove
        If IsMeasuring AndAlso Not MeasurementPanelHasMouse() Then MeasurementHover(e.GetPosition(viewport))
    End Sub

    Private Sub MeasurementKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles renderHost3D.PreviewKeyDown
        ' Escape ends the session, and handling the key keeps it from reaching the viewport.
        If IsMeasuring AndAlso e.Key = System.Windows.Input.Key.Escape Then
            CancelMeasurement()
            e.Handled = True
        End If
    End Sub



#End Region

End Class
