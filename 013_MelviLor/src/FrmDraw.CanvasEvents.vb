' Drives the drawing canvas of the view form: painting, mouse and keyboard routing, 2D window
' zoom, resize compensation, theme switching, teardown, and capture of the current 2D view for
' import. The mouse and key handlers try a fixed chain of helper functions, each returning True
' when it consumed the event, so earlier helpers take priority over later ones. Window zoom is a
' three-step sequence: ActivarZoomVentana sets zoomBoxActive, MouseDown starts the drag, MouseMove
' draws an XOR frame, and MouseUp erases it and calls AplicarZoomVentana. WorldToScreen,
' AplicarZoomVentana, pnlCanvas_Resize and CaptureImportWindow all share ViewportState and must
' agree on one mapping: (coordinate - Origen) * Zoom + Offset, with the vertical axis negated and
' the horizontal axis mirrored for one side per view.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports GalvaRo.Cleanup
Imports GalvaRo.Import
Imports GalvaRo.Lines
Imports RMFreeCore.Compatibilidad
Imports RMFreeCore.Localization
Imports RMFreeCore.MeasurementUnits
Imports RMFreeCore.ProyectoGeom
Imports RMFreeCore.RMTypes
Imports GarmeRen
Imports GarmeRen.Compatibilidad


Partial Public Class FrmDraw
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Last client size with both dimensions positive. Resize shifts the offsets by half the change
    ''' from this size, and it stays zero until the first positive resize, which turns the shift off
    ''' until then.
    ''' </summary>
    Private _lastViewportCanvasSize As Size
    ''' <summary>
    ''' Set once so the fit-to-extents on activation runs only the first time.
    ''' </summary>
    Private _vistaInicialAplicada As Boolean

    ' --- Estado del zoom de ventana (2D) ---
    ' Solo operativo en modo 2D; controlado por los handlers MouseDown/Move/Up del pnlCanvas.

    Private zoomStart As Point                ' Punto inicial de selección (Z1, píxeles locales del canvas)
    ''' <summary>
    ''' Written on MouseDown and MouseMove during a zoom drag. The final rectangle on MouseUp is
    ''' built from the release location instead.
    ''' </summary>
    Private zoomCurrent As Point              ' Punto actual durante el arrastre

    ' Evento de coordenadas del mouse

    Private Function IfVistaW(p As Point3D) As Double
        ' Returns the world coordinate shown on the vertical screen axis: Y in the XY view, Z in
        ' XZ and YZ. Any other view type, such as D3, matches no case and returns 0.
        Dim w As Double
        Select Case ViewportState.TipoVista
            Case TipoVista.XY
                w = p.Y
            Case TipoVista.XZ
                w = p.Z
            Case TipoVista.YZ
                w = p.Z
        End Select
        Return w
    End Function

#Region "Eventos de Windows Forms"

    ''' <summary>
    ''' Activated fires every time the form gains focus. The flag limits VerTodo to one run, and the
    ''' _inicializado check delays it to a later activation if the form is activated before it is
    ''' initialized.
    ''' </summary>
    Private Sub FrmDraw_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        ' VerTodo runs only on the first activation after initialization.
        If _inicializado AndAlso Not _vistaInicialAplicada Then
            _vistaInicialAplicada = True
            VerTodo()
        End If
    End Sub

    ''' <summary>
    ''' Drawing order sets stacking: the scene frame goes first, then selections, guides,
    ''' measurement, diagnostics and tool previews, with markers and live machines last on top.
    ''' Nothing is drawn until both the renderer and the project exist.
    ''' </summary>
    Private Sub pnlCanvas_Paint_1(sender As Object, e As PaintEventArgs) Handles pnlCanvas.Paint
        If _renderer IsNot Nothing AndAlso Proyecto IsNot Nothing Then
            DrawSceneFrame(e.Graphics)
            _renderer.RenderSelection(e.Graphics, pnlCanvas.ClientRectangle)
            DrawEntitySelection(e.Graphics)
            DrawBenchedSurfaceVertexSelection(e.Graphics)
            DrawRosetteGuide(e.Graphics)
            DrawMeasurement(e.Graphics)
            DrawCleanupDiagnostics(e.Graphics)
            DrawLinearPreview(e.Graphics)
            DrawSectionPreview(e.Graphics)
            DrawElementEditing(e.Graphics)

            If _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
                ' The polyline tool gets the current viewport before each preview, so its snap and
                ' preview math use the same view as this frame.
                _polyTool.SetViewState(Me.ViewportState)
                DrawPolylinePreview2D(e.Graphics)
            End If

            DrawDynamicInformationMarker(e.Graphics)
            DrawSondeoIntervalMark(e.Graphics)
            DrawLiveMachines(e.Graphics)
        End If
    End Sub

    ''' <summary>
    ''' Paints the polyline tool overlay in screen space: snap vertex markers, the current snap
    ''' ring, committed segments and points, a rubber-band guide to the cursor, a cursor dot in
    ''' point mode, and finally the information panel.
    ''' </summary>
    Private Sub DrawPolylinePreview2D(g As Graphics)

        ' Each snap vertex is a white 5 px disc with a 3 px orange core. Vertices that project
        ' outside the client area are skipped.
        For Each vertex In _polyTool.GetSnapVertexMarkers()
            Dim c = WorldToScreen(vertex)
            If pnlCanvas.ClientRectangle.Contains(c) Then
                g.FillEllipse(Brushes.White, c.X - 2.5F, c.Y - 2.5F, 5, 5)
                g.FillEllipse(Brushes.DarkOrange, c.X - 1.5F, c.Y - 1.5F, 3, 3)
            End If
        Next

        ' CAMBIO: Obtenemos datos en lugar de dibujar
        Dim previewData = _polyTool.GetPreviewData()
        Dim snapTolerancePx = Me.ViewportState.SnapTolerancePx

        If previewData IsNot Nothing Then
            ' Pintura para dispositivos (InputDevice) - usa CurrentSnap
            If previewData.CurrentSnap IsNot Nothing AndAlso previewData.CurrentSnap.IsValid Then
                Dim pt = WorldToScreen(previewData.CurrentSnap.WorldPoint)
                ' The snap tolerance is truncated to whole pixels. With 10 px the ring is 20 px
                ' across and the filled core is 10 px, offset by 10 \ 2 = 5 from the snap point.
                Dim rPx = CInt(snapTolerancePx)

                Using penT As New Pen(Color.Orange, 2.0F)
                    g.DrawEllipse(penT, pt.X - rPx, pt.Y - rPx, rPx * 2, rPx * 2)
                End Using

                g.FillEllipse(Brushes.Orange, pt.X - rPx \ 2, pt.Y - rPx \ 2, rPx, rPx)
            End If

            ' Pintura de líneas (solo si es polilínea)
            If Not previewData.IsPointDrawing Then
                Using penL As New Pen(Color.Blue, 1)
                    ' Connects consecutive committed points. With zero or one point the upper
                    ' bound is below zero, so the loop body never runs.
                    For i As Integer = 0 To previewData.Points.Count - 2
                        Dim p1 = WorldToScreen(previewData.Points(i))
                        Dim p2 = WorldToScreen(previewData.Points(i + 1))
                        g.DrawLine(penL, p1, p2)
                    Next
                End Using
            End If

            ' Puntos
            For i As Integer = 0 To previewData.Points.Count - 1
                Dim pp = WorldToScreen(previewData.Points(i))
                ' ResolvedFlags is indexed in step with Points. Green marks a resolved point and
                ' red an unresolved one.
                Dim brush = If(previewData.ResolvedFlags(i), Brushes.Green, Brushes.Red)
                g.FillEllipse(brush, pp.X - 3, pp.Y - 3, 6, 6)
            Next

            ' Dashed guide from the last committed point to the valid snap point, or to the raw
            ' cursor position LastWorld when there is no valid snap.
            If Not previewData.IsPointDrawing AndAlso previewData.Points.Count > 0 Then
                Dim previous As Point3D = previewData.Points.Last()
                Dim current As Point3D = If(previewData.CurrentSnap IsNot Nothing AndAlso previewData.CurrentSnap.IsValid,
                                            previewData.CurrentSnap.WorldPoint, previewData.LastWorld)

                Dim previousScreen = WorldToScreen(previous)
                Dim currentScreen = WorldToScreen(current)
                Using guide As New Pen(Color.Blue) With {.DashStyle = DashStyle.Dash}
                    g.DrawLine(guide, previousScreen, currentScreen)
                End Using
            End If

            ' In point mode a blue cursor dot stands in for the missing snap ring. The finiteness
            ' check keeps NaN or infinite coordinates from reaching CInt in WorldToScreen, which
            ' would throw an overflow.
            If previewData.IsPointDrawing AndAlso previewData.HasCursorPoint Then
                If previewData.CurrentSnap Is Nothing OrElse Not previewData.CurrentSnap.IsValid Then
                    If IsFinite(previewData.LastWorld.X) AndAlso
                       IsFinite(previewData.LastWorld.Y) AndAlso
                       IsFinite(previewData.LastWorld.Z) Then
                        Dim p = WorldToScreen(previewData.LastWorld)
                        g.FillEllipse(Brushes.DodgerBlue, p.X - 3, p.Y - 3, 6, 6)
                    End If
                End If
            End If

            ' The panel contents come from the preview data and the view, and are drawn against
            ' the whole client rectangle in the current theme.
            PolylinePreviewRenderer.DrawInformation(g, pnlCanvas.ClientRectangle,
                                                    PolylineDrawingInformation.Calculate(previewData, Me.ViewportState, True),
                                                    _darkMode)
        End If


    End Sub

    ''' <summary>
    ''' Takes the two world axes of the active view, subtracts the origin, mirrors the horizontal
    ''' axis for one side, scales, and adds the pixel offset. The vertical axis is negated because
    ''' screen Y grows downward. Example: XY view, origin (100, 200), zoom 2, offset (50, 300),
    ''' point (110, 205): u = 10 and v = 5, giving (70, 290). In D3 no case matches, so every point
    ''' maps to (OffsetX, OffsetY).
    ''' </summary>
    Private Function WorldToScreen(p As Point3D) As Point
        Dim v = Me.ViewportState

        Dim u As Double
        Dim vCoord As Double

        Select Case v.TipoVista
            Case TipoVista.XY
                u = p.X - v.OrigenX
                vCoord = p.Y - v.OrigenY
                If v.Lado = LadoVista.Inferior Then u = -u

            Case TipoVista.XZ
                u = p.X - v.OrigenX
                vCoord = p.Z - v.OrigenY
                If v.Lado = LadoVista.Norte Then u = -u

            Case TipoVista.YZ
                u = p.Y - v.OrigenX
                vCoord = p.Z - v.OrigenY
                If v.Lado = LadoVista.Oeste Then u = -u
        End Select

        Dim sx = CInt(u * v.Zoom + v.OffsetX)
        Dim sy = CInt(-vCoord * v.Zoom + v.OffsetY)

        Return New Point(sx, sy)
    End Function


    ''' <summary>
    ''' Aplica el zoom de ventana en 2D a partir del rectángulo de selección
    ''' expresado en píxeles locales del canvas (client coordinates).
    ''' 
    ''' Requisitos:
    ''' - Funciona SOLO en modo 2D.
    ''' - Usa ScreenToWorld para convertir los extremos del rectángulo
    '''   (en píxeles locales del pnlCanvas) a coordenadas de mundo.
    ''' - Calcula el nuevo zoom y origen (OrigenX/Y) para que la ventana
    '''   definida por el usuario pase a llenar todo el canvas.
    ''' </summary>
    Private Sub AplicarZoomVentana(selRectClient As Rectangle)

        ' Si la selección es demasiado pequeña, ignoramos el zoom
        If selRectClient.Width < 4 OrElse selRectClient.Height < 4 Then
            ' A selection under 4 px in either direction leaves the view unchanged.
            Return
        End If

        ' 1) Convertir los extremos del rectángulo (en píxeles locales)
        '    a coordenadas de mundo.
        Dim p1 As New PointF(selRectClient.Left, selRectClient.Top)
        ' Right and Bottom lie one pixel past the last covered pixel, so the window covers the
        ' full dragged width.
        Dim p2 As New PointF(selRectClient.Right, selRectClient.Bottom)

        ' The corners are mapped back to world space. The vertical flip, and the mirrored sides,
        ' can swap them, so the bounds below are rebuilt with Min and Max.
        Dim w1 = ScreenToWorld(p1)
        Dim w2 = ScreenToWorld(p2)

        ' 2) Obtener límites del rectángulo en el plano activo (2D).
        Dim wx1 As Double
        Dim wx2 As Double
        Dim wy1 As Double
        Dim wy2 As Double

        Dim v = Me.ViewportState
        ' The components chosen here must match WorldToScreen. In D3 no case matches, all bounds
        ' stay 0, and the degenerate check below returns.
        Select Case v.TipoVista
            Case TipoVista.XY
                wx1 = Math.Min(w1.X, w2.X)
                wx2 = Math.Max(w1.X, w2.X)
                wy1 = Math.Min(w1.Y, w2.Y)
                wy2 = Math.Max(w1.Y, w2.Y)

            Case TipoVista.XZ
                ' X en horizontal, Z (cota) en vertical
                wx1 = Math.Min(w1.X, w2.X)
                wx2 = Math.Max(w1.X, w2.X)
                wy1 = Math.Min(w1.Z, w2.Z)
                wy2 = Math.Max(w1.Z, w2.Z)

            Case TipoVista.YZ
                ' Y en horizontal, Z (cota) en vertical
                wx1 = Math.Min(w1.Y, w2.Y)
                wx2 = Math.Max(w1.Y, w2.Y)
                wy1 = Math.Min(w1.Z, w2.Z)
                wy2 = Math.Max(w1.Z, w2.Z)
        End Select

        ' Comprobar dimensiones degeneradas
        If wx2 <= wx1 OrElse wy2 <= wy1 Then
            Return
        End If

        Dim clientSize = pnlCanvas.ClientSize
        ' A zero-sized canvas would give a zero zoom, so the view is left unchanged.
        If clientSize.Width <= 0 OrElse clientSize.Height <= 0 Then Return

        ' 3) Calcular el nuevo zoom en función de las dimensiones de la ventana.
        '    Respetamos un zoom uniforme (misma escala en X/Y).
        Dim wWorld = wx2 - wx1
        Dim hWorld = wy2 - wy1

        Dim factorX = clientSize.Width / wWorld
        Dim factorY = clientSize.Height / hWorld
        ' The smaller factor keeps the scale uniform and fits the whole window. Example: canvas
        ' 800x600 and window 100x50 world units give factors 8 and 12, so zoom is 8 and the window
        ' fills 400 px of height.
        Dim newZoom = Math.Min(factorX, factorY)

        ' 4) Calcular el nuevo origen (en coordenadas de mundo) para que
        '    la ventana definida quede centrada y ocupe todo el canvas.
        SaveCurrentViewToUndo()

        ' The current view is saved for undo just before these fields change. The origin becomes
        ' the lower-left corner of the window, so dx and dy below are half its size.
        v.OrigenX = wx1
        v.OrigenY = wy1
        v.Zoom = newZoom

        ' Centro de la ventana en mundo
        Dim centerXWorld = (wx1 + wx2) / 2.0
        Dim centerYWorld = (wy1 + wy2) / 2.0

        ' Centro del canvas en píxeles
        Dim centerXCanvas = clientSize.Width / 2.0
        Dim centerYCanvas = clientSize.Height / 2.0

        ' Nueva fórmula de offset:
        '   offsetX = canvasCenterX - (worldCenterX - origenX) * zoom
        '   offsetY = canvasCenterY + (worldCenterY - origenY) * zoom
        Dim dx = centerXWorld - v.OrigenX
        Dim dy = centerYWorld - v.OrigenY

        ' This side test has to match the horizontal mirroring in WorldToScreen, or the centred
        ' window would land on the wrong side of the canvas.
        Dim invertIzquierda As Boolean = False

        Select Case v.TipoVista
            Case TipoVista.XY
                invertIzquierda = (v.Lado = LadoVista.Inferior)
            Case TipoVista.XZ
                invertIzquierda = (v.Lado = LadoVista.Norte)
            Case TipoVista.YZ
                invertIzquierda = (v.Lado = LadoVista.Oeste)
        End Select

        If invertIzquierda Then
            dx = -dx
        End If

        ' Putting the window centre into the WorldToScreen formula with these offsets gives the
        ' canvas centre. Continuing the example with wx1 = 0, wy1 = 0: dx = 50 and dy = 25, so
        ' OffsetX = 400 - 400 = 0 and OffsetY = 300 + 200 = 500. World X 0..100 then spans 0..800
        ' px, and world Y 0..50 spans 500..100 px.
        v.OffsetX = centerXCanvas - dx * newZoom
        v.OffsetY = centerYCanvas + dy * newZoom

        ViewportState = v

        ' The automatic grid depends on the new zoom, so it is recomputed before the repaint.
        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Activa el modo 'Zoom de ventana' 2D.
    ''' </summary>
    Public Sub ActivarZoomVentana()
        ' Other interactive modes are cancelled first, so the following mouse events reach the
        ' zoom box instead of a pan, section, element edit or vertex pick.
        CancelPan()
        CancelSectionDrawing()
        Proyecto?.ElementEditor.Deactivate()
        CancelBenchedSurfaceVertexSelection(True)

        ' The box starts armed but not dragging, with no XOR frame on screen that would need
        ' erasing.
        zoomBoxActive = True
        zoomDragging = False
        zoomHasLastRect = False

        pnlCanvas.Cursor = Cursors.Cross

    End Sub

    ''' <summary>
    ''' In 2D views, each offset is moved by half the size change, which keeps the same world point
    ''' at the canvas centre. Example: width grows from 800 to 1000, so OffsetX increases by 100.
    ''' </summary>
    Private Sub pnlCanvas_Resize(sender As Object, e As EventArgs) Handles pnlCanvas.Resize
        Dim currentSize = pnlCanvas.ClientSize

        If IndependentView IsNot Nothing AndAlso
           ViewportState IsNot Nothing AndAlso
           ViewportState.TipoVista <> TipoVista.D3 AndAlso
           _lastViewportCanvasSize.Width > 0 AndAlso _lastViewportCanvasSize.Height > 0 AndAlso
           currentSize.Width > 0 AndAlso currentSize.Height > 0 Then

            ViewportState.OffsetX += (currentSize.Width - _lastViewportCanvasSize.Width) / 2.0
            ViewportState.OffsetY += (currentSize.Height - _lastViewportCanvasSize.Height) / 2.0
        End If

        ' Zero sizes, such as while minimized, are not stored. Restoring then compensates against
        ' the size from before the minimize.
        If currentSize.Width > 0 AndAlso currentSize.Height > 0 Then
            _lastViewportCanvasSize = currentSize
        End If

        ' The grid, repaint and legend positions need an initialized form with a project. The
        ' offset shift above runs either way.
        If Not _inicializado OrElse Proyecto Is Nothing Then Return

        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
        For Each legend As LegendOverlayPanel2D In _legendOverlayPanels2D.Values
            legend.ApplyStoredPosition()
        Next
    End Sub


#End Region

#Region "Eventos del pnlCanvas"

#Region "MouseMove del pnlCanvas"
    ''' <summary>
    ''' Panning has first claim on the move. A viewport that is not active only reports the world
    ''' cursor position, flagged False, and skips every tool.
    ''' </summary>
    Private Sub pnlCanvas_MouseMove(sender As Object, e As MouseEventArgs) Handles pnlCanvas.MouseMove
        If PanMouseMove(e) Then
            Return
        End If

        If Not IsActiveViewport Then
            ' Solo notificamos el punto del mundo para el status bar
            If Proyecto IsNot Nothing Then
                Dim world = ScreenToWorld(e.Location)
                RaiseEvent MouseWorldChanged(world.X, world.Y, world.Z, ViewportState.TipoVista, False)
            End If

            Return
        End If

        ' Measurement and section drawing consume the move before the dynamic-information point is
        ' updated.
        If HandleMeasurementMouseMove(e) OrElse HandleSectionMouseMove(e) Then
            Return
        End If

        ' The dynamic-information point follows the cursor for every move that gets past
        ' measurement and section, including moves that a later handler consumes.
        Proyecto?.UpdateDynamicInformation(e.Location, AddressOf EditProjectPoint)

        If HandleLinearMouseMove(e) OrElse HandleElementMouseMove(e) OrElse EntityMouseMove(e) Then
            Return
        End If

        ' Benched-surface hover runs only when the linear, element and entity handlers did not
        ' consume the move.
        UpdateBenchedSurfaceHover(e.Location)

        ' Actualización del rectángulo de zoom de ventana
        If zoomDragging AndAlso zoomBoxActive Then
            ' RectFromPoints builds the box from the drag start and the current cursor.
            Dim rectLocal = RectFromPoints(zoomStart, e.Location)

            ' Rectángulo a pantalla (coordenadas absolutas)
            Dim rectScreen = pnlCanvas.RectangleToScreen(rectLocal)

            ' DrawReversibleFrame draws by XOR in screen coordinates, so drawing the previous
            ' rectangle again erases it. That is why the last screen rectangle and its flag are
            ' kept.
            If zoomHasLastRect Then
                ControlPaint.DrawReversibleFrame(zoomLastScreenRect,
                                                 Color.Cyan,
                                                 FrameStyle.Dashed)
            End If

            ControlPaint.DrawReversibleFrame(rectScreen,
                                             Color.Cyan,
                                             FrameStyle.Dashed)

            zoomLastScreenRect = rectScreen
            zoomHasLastRect = True
            zoomCurrent = e.Location

        End If

        ' The world position is computed on every move that reaches this point, so the status
        ' coordinates stay current even while no tool is active.
        Dim psf As New PointF(e.X, e.Y)
        Dim world3D = ScreenToWorld(psf)
        Dim hoverSnap As Point3D? = Nothing

        ' Polyline hover is frozen during a zoom drag. Otherwise the hover snap is refreshed and
        ' the canvas repainted to move the preview.
        If Not zoomDragging AndAlso _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
            _polyTool.UpdateHoverPoint(world3D, Me.ViewportState.TipoVista)
            Dim snap = _polyTool.HoverSnap
            If snap IsNot Nothing AndAlso snap.IsValid Then
                hoverSnap = snap.WorldPoint
            End If
            pnlCanvas.Invalidate()
        End If

        ' Publishes the raw world position together with the snapped point, or Nothing when there
        ' is no valid snap.
        PublishCursorCoordinates(world3D, hoverSnap)


    End Sub
#End Region

    ''' <summary>
    ''' Candidates are tried in order until one loads. With dark mode and size 32 the order is
    ''' _dark_32, _dark_20, _32, _20. With size 20 the fallbacks are left out to avoid duplicates.
    ''' Nothing is returned when every candidate fails.
    ''' </summary>
    Private Function CargarIconoToolbarWinForms(iconName As String, iconSize As Integer, darkMode As Boolean) As Image
        Dim candidates As New List(Of String)
        If darkMode Then
            candidates.Add($"/Images/{iconName}_dark_{iconSize}.png")
            If iconSize <> 20 Then candidates.Add($"/Images/{iconName}_dark_20.png")
        End If
        candidates.Add($"/Images/{iconName}_{iconSize}.png")
        If iconSize <> 20 Then candidates.Add($"/Images/{iconName}_20.png")

        For Each resourcePath In candidates
            Dim image = IntentarCargarIconoWinForms(resourcePath)
            If image IsNot Nothing Then Return image
        Next
        Return Nothing
    End Function

    Private Function IntentarCargarIconoWinForms(resourcePath As String) As Image
        Try
            ' The lookup uses WPF application resources with a relative URI. A missing resource,
            ' or a stream that cannot be decoded, surfaces as IO or argument exceptions, which
            ' count as not found so the next candidate is tried.
            Dim resource = System.Windows.Application.GetResourceStream(New Uri(resourcePath, UriKind.Relative))
            If resource Is Nothing Then Return Nothing
            Using resource.Stream
                ' The bitmap and stream are disposed on return, so the image returned by
                ' PrepareToolbarBitmap must not depend on them.
                Using bmp As New Bitmap(resource.Stream)
                    Return PrepareToolbarBitmap(bmp)
                End Using
            End Using
        Catch ex As IO.IOException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

#Region "MouseDown del pnlCanvas"
    ''' <summary>
    ''' ViewportInteraction is raised before any routing, even when a handler then consumes the
    ''' click. Pan, rosette origin, measurement, section, note, linear, element and benched-surface
    ''' handlers take priority in that order.
    ''' </summary>
    Private Sub pnlCanvas_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlCanvas.MouseDown
        RaiseEvent ViewportInteraction()

        If PanMouseDown(e) OrElse
           HandleRosetteOriginMouseDown(e) OrElse
           HandleMeasurementMouseDown(e) OrElse
           HandleSectionMouseDown(e) OrElse
           HandleNotePlacement(e) OrElse
           HandleLinearMouseDown(e) OrElse
           HandleElementMouseDown(e) OrElse
           HandleBenchedSurfaceMouseDown(e) Then Return

        ' In zoom mode only the left button starts the drag. Other buttons fall through and do
        ' nothing.
        If zoomBoxActive Then

            If e.Button = MouseButtons.Left Then
                ' Inicio del arrastre de zoom de ventana
                zoomDragging = True
                zoomStart = e.Location
                zoomCurrent = e.Location
                zoomHasLastRect = False
                Return
            End If
        ElseIf _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
            ' DrawPolylineTool procesa el punto directamente.
            Dim world = ScreenToWorld(New PointF(e.X, e.Y))

            ' With the polyline tool, a left click commits the point and a right click finishes
            ' the polyline at that position. Both use the current view plane.
            Select Case e.Button
                Case MouseButtons.Left
                    _polyTool.CommitPoint(world, Me.ViewportState.TipoVista)

                Case MouseButtons.Right
                    ' Y el click derecho termina el polígono
                    _polyTool.FinishPolyline(world, Me.ViewportState.TipoVista)
            End Select

            pnlCanvas.Invalidate()
        Else
            ' With no tool active, entity selection gets the click first. A right click it does
            ' not consume opens the 2D context menu.
            If EntityMouseDown(e) Then
                Return
            End If

            If e.Button = MouseButtons.Right Then
                ShowCanvasContextMenu2D(e.Location)
            End If
        End If
    End Sub
#End Region

#Region "MouseUp del pnlCanvas"
    Private Sub pnlCanvas_MouseUp(sender As Object, e As MouseEventArgs) Handles pnlCanvas.MouseUp
        ' An active measurement swallows every button release, including the end of a zoom drag.
        If PanMouseUp(e) OrElse IsMeasuring OrElse HandleSectionMouseUp(e) OrElse HandleElementMouseUp(e) OrElse EntityMouseUp(e) Then
            Return
        End If

        If zoomDragging AndAlso zoomBoxActive AndAlso e.Button = MouseButtons.Left Then
            If zoomHasLastRect Then
                ' The last XOR frame is erased before the zoom, otherwise it would stay on screen.
                ControlPaint.DrawReversibleFrame(zoomLastScreenRect,
                                                 Color.Cyan,
                                                 FrameStyle.Dashed)
            End If
            zoomDragging = False
            zoomHasLastRect = False

            Dim rectLocal = RectFromPoints(zoomStart, e.Location)

            ' A box under 5 px leaves zoom mode without zooming. This threshold is above the 4 px
            ' check inside AplicarZoomVentana.
            If rectLocal.Width < 5 OrElse rectLocal.Height < 5 Then
                zoomBoxActive = False
                pnlCanvas.Cursor = Cursors.Default
                Return
            End If

            AplicarZoomVentana(rectLocal)

            ' Una vez aplicado el zoom, salimos automáticamente del modo
            ' 'Zoom de ventana' en esta primera implementación.
            zoomBoxActive = False
            pnlCanvas.Cursor = Cursors.Default

            Return
        End If

    End Sub
#End Region


#End Region

#Region "TeclaPresionada"

    ''' <summary>
    ''' The base handler runs first, and keys it marks handled are ignored. Delete works only with
    ''' no modifiers, when no text box, combo box or grid has focus, and when no drawing, section,
    ''' measurement or polyline mode is active. Escape then cancels the first active mode in this
    ''' order: pan, rosette origin, measurement, section, note, entity region, linear point, element
    ''' editor, benched-surface vertex, and finally the last polyline point.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Handled Then Return

        If e.KeyCode = Keys.Delete AndAlso e.Modifiers = Keys.None AndAlso Proyecto IsNot Nothing AndAlso
           Not TypeOf ActiveControl Is TextBoxBase AndAlso
           Not TypeOf ActiveControl Is ComboBox AndAlso
           Not TypeOf ActiveControl Is DataGridView Then
            If (_polyTool Is Nothing OrElse Not _polyTool.IsActive) AndAlso
               Not IsDrawingLinearGeometry AndAlso Not IsDrawingSection AndAlso Not IsMeasuring AndAlso
               Proyecto.ElementEditor.TryDeleteSelectionFromKeyboard() Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If
        End If

        If e.KeyCode = Keys.Escape AndAlso IsPanning Then
            CancelPan()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Escape AndAlso _rosetteOriginCallback IsNot Nothing Then
            CancelRosetteOriginSelection(True)
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Escape AndAlso IsMeasuring Then
            CancelMeasurement()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Escape AndAlso IsDrawingSection Then
            CancelSectionDrawing()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Escape AndAlso _placingNote Then
            CancelNotePlacement()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Enter AndAlso Proyecto IsNot Nothing AndAlso
           Proyecto.ElementEditor.HasSelectionRegion(Me) Then
            Proyecto.ElementEditor.FinishSelectionPolygon(Me)
            pnlCanvas.Invalidate()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        ElseIf Proyecto IsNot Nothing AndAlso Not Proyecto.ElementEditor.IsActive AndAlso
               Proyecto.EntitySelection.HasRegion(Me) Then
            If e.KeyCode = Keys.Enter Then
                Proyecto.EntitySelection.FinishPolygon(Me)
            ElseIf e.KeyCode = Keys.Escape Then
                Proyecto.EntitySelection.Cancel()
                pnlCanvas.Capture = False
            Else
                Return
            End If
            pnlCanvas.Invalidate()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        ElseIf e.KeyCode = Keys.Escape AndAlso IsDrawingLinearGeometry Then
            ' In linear drawing, Escape removes the last point instead of ending the drawing.
            UndoLinearPoint()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        ElseIf e.KeyCode = Keys.Escape AndAlso Proyecto IsNot Nothing AndAlso Proyecto.ElementEditor.IsActive Then
            Proyecto.ElementEditor.Cancel()
            pnlCanvas.Capture = False
            pnlCanvas.Cursor = Cursors.Default
            pnlCanvas.Invalidate()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        ElseIf e.KeyCode = Keys.Escape AndAlso IsSelectingBenchedSurfaceVertex Then
            e.Handled = True
            e.SuppressKeyPress = True
            CancelBenchedSurfaceVertexSelection(True)
            Return
        ElseIf e.KeyCode = Keys.Escape AndAlso _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
            ' The polyline step is the only Escape branch that does not mark the key as handled.
            If _polyTool.CancelLastPoint() Then
                pnlCanvas.Invalidate()
            End If
        End If
    End Sub

#End Region

#Region "Colores"

    ''' <summary>
    ''' Stores the dark-mode flag used by the polyline information panel and the tool forms, then
    ''' refreshes the 2D legend overlays.
    ''' </summary>
    Public Sub AplicarTemaVisual(modoOscuro As Boolean)
        LocalizedToolForm.SetDarkMode(modoOscuro)
        _darkMode = modoOscuro

        If modoOscuro Then
            Dim bg = Color.FromArgb(30, 30, 30)

            Dim canvasBg As Color = Color.FromArgb(37, 37, 38)
            Dim buttonBg As Color = Color.FromArgb(45, 45, 48)
            Dim buttonBorder As Color = Color.FromArgb(51, 51, 55)
            Dim buttonFg As Color = Color.FromArgb(240, 240, 240)
            Dim menuBorder As Color = Color.FromArgb(85, 85, 89)
            Dim menuHighlight As Color = Color.FromArgb(38, 79, 120)
        End If

        RefreshLegendOverlays2D()

    End Sub

#End Region


#Region "Desactivador"

    ''' <summary>
    ''' Clears section state, releases the timer, scene frame and raster cache, and detaches every
    ''' project and localization handler, so events raised later do not reach this disposed form.
    ''' BlockSliceChanged and SondeoIntervalMarkChanged share handlers with other events, so each
    ''' subscription is removed separately.
    ''' </summary>
    Private Sub FrmDraw_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        _sectionStep = SectionStep.Off
        _sectionSnapEngine = Nothing
        _sectionSnap = Nothing

        _wheelFrameTimer?.Dispose()
        _sceneFrame.Dispose()
        _renderer?.ClearRasterCache()
        If Proyecto IsNot Nothing Then
            RemoveHandler Proyecto.TriangulacionModificada, AddressOf OnTriangulacionModificada
            RemoveHandler Proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            RemoveHandler Proyecto.BlockSliceChanged, AddressOf OnProyectoModificado
            RemoveHandler Proyecto.CleanupDiagnosticsChanged, AddressOf CleanupDiagnosticsChanged
            RemoveHandler Proyecto.OrdenDibujoModificado, AddressOf OnOrdenDibujoModificado
            RemoveHandler Proyecto.DynamicInformationPointChanged, AddressOf OnDynamicInformationPointChanged
            RemoveHandler Proyecto.SondeoIntervalMarkChanged, AddressOf OnDynamicInformationPointChanged
        End If
        If _localizationSubscribed Then
            ' The flag makes sure the handler is removed only once, and only if it was added.
            RemoveHandler LocalizationService.CultureChanged, AddressOf OnLocalizationCultureChanged
            _localizationSubscribed = False
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing for 3D or when there is no viewport. In 2D it passes the full screen mapping
    ''' and canvas size, so the import window matches what WorldToScreen shows.
    ''' </summary>
    Public Function CaptureImportWindow() As ProjectedImportWindow
        Dim vp = ViewportState
        If vp Is Nothing OrElse vp.TipoVista = TipoVista.D3 Then Return Nothing

        ' Uses the same side conditions that mirror the horizontal axis in WorldToScreen and
        ' AplicarZoomVentana.
        Dim invertVertical As Boolean = (vp.TipoVista = TipoVista.XY AndAlso vp.Lado = LadoVista.Inferior) OrElse
                                        (vp.TipoVista = TipoVista.XZ AndAlso vp.Lado = LadoVista.Norte) OrElse
                                        (vp.TipoVista = TipoVista.YZ AndAlso vp.Lado = LadoVista.Oeste)
        Return ProjectedImportWindow.FromViewport(vp.TipoVista, invertVertical,
                                                  vp.OrigenX, vp.OrigenY, vp.Zoom,
                                                  vp.OffsetX, vp.OffsetY,
                                                  pnlCanvas.ClientSize.Width, pnlCanvas.ClientSize.Height)
    End Function

End Class
