' Handles four interactive features of the drawing canvas. The first picks a rosette origin in
' plan view and draws its guide rays. The second renders the scene to a PNG, and the third builds
' the key that decides when the cached scene frame must be redrawn. The fourth is a two-stage
' vertical section command: drag an axis A→B, then drag a half-width, and the resulting frame is
' applied to the project as one command. The mouse handlers return True when they consume the
' event, so the form's generic mouse logic only runs when neither tool is active. Starting a tool
' first cancels the other tools.
Imports MelviLor.ObjetosDibujo
Imports GalvaRo
Imports GalvaRo.Earthworks.BenchedSurface
Imports GalvaRo.Sections
Imports GarmeRen
Imports RMRecMin.Labels
Imports RMRecMin.Display
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports MelviLor.ObjetosDibujo.Poligono

Partial Public Class FrmDraw
    Inherits Form

#Region "Superficies"

#Region "Estado visual de rosace"
    ''' <summary>
    ''' A non-null value means origin selection is active. HandleRosetteOriginMouseDown tests it,
    ''' and it is cleared before the callback is invoked so that the callback runs exactly once.
    ''' </summary>
    Private _rosetteOriginCallback As Action(Of Point3D?)
    ''' <summary>
    ''' Created for each selection by BeginRosetteOriginSelection and dropped on cancel, so snapping
    ''' works against the project as it stood when picking began.
    ''' </summary>
    Private _rosetteSnap As SnapEngine

    ''' <summary>
    ''' Draws every ray from GetRosetteGuideRays as a wide contrast stroke under a dashed line. It
    ''' labels each ray with its angle (Item3) near the far end, and marks the rosette origin when
    ''' that origin lies on the canvas.
    ''' </summary>
    Private Sub DrawRosetteGuide(g As Graphics)
        Dim rays = GetRosetteGuideRays()
        If rays.Length = 0 Then
            Return
        End If

        ' The clip and smoothing settings are changed below. Restoring them in Finally keeps them
        ' from leaking into whatever is painted after the guide, even if drawing throws.
        Dim previousState = g.Save()
        Try
            g.SetClip(pnlCanvas.ClientRectangle)
            g.SmoothingMode = SmoothingMode.AntiAlias

            Dim guideColor = If(_darkMode, Color.Cyan, Color.DarkCyan)
            ' The semi-transparent glow pen is wider than the dashed pen and is drawn first, so
            ' the dashes stay readable over both dark and light geometry.
            Using glow As New Pen(If(_darkMode, Color.FromArgb(180, 0, 0, 0), Color.FromArgb(210, 255, 255, 255)), 3.5F)
                Using line As New Pen(guideColor, 1.5F)
                    line.DashStyle = Drawing2D.DashStyle.Dash
                    Using text As New SolidBrush(guideColor)
                        Using background As New SolidBrush(If(_darkMode, Color.FromArgb(225, 25, 30, 35), Color.FromArgb(235, 255, 255, 255)))
                            ' Different azimuth constructions can be nearly identical after
                            ' rounding. Draw one readable label per visible angle instead of
                            ' stacking duplicate text on top of itself.
                            Dim reservedLabelBounds As New List(Of RectangleF)()

                            For Each ray In rays
                                g.DrawLine(glow, ray.Item1, ray.Item2)
                                g.DrawLine(line, ray.Item1, ray.Item2)

                                ' The angle is formatted with at most two decimals in the UI
                                ' culture. For example, 45.678 becomes "45.68°", and the comma
                                ' decimal separator is used where the culture has one.
                                Dim label = ray.Item3.ToString("0.##", CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)) & "°"
                                Dim labelSize = g.MeasureString(label, pnlCanvas.Font)
                                Dim directionX = ray.Item2.X - ray.Item1.X
                                Dim directionY = ray.Item2.Y - ray.Item1.Y
                                Dim directionLength = Math.Sqrt(directionX * directionX + directionY * directionY)
                                ' The ray has already been drawn at this point. Only its label is
                                ' skipped when the ray is shorter than 25 px on screen, because
                                ' there is no room to place it.
                                If directionLength < 25 Then
                                    Continue For
                                End If

                                ' The label centre is pulled back from the ray end along the ray
                                ' by half the label size plus 9 px. For a ray pointing right, 100
                                ' px long, with a 40 px wide label: directionX/length = 1, so
                                ' centerX = end.X − (20 + 9) = end.X − 29.
                                Dim centerX = ray.Item2.X - directionX / directionLength * (labelSize.Width / 2 + 9)
                                Dim centerY = ray.Item2.Y - directionY / directionLength * (labelSize.Height / 2 + 9)
                                ' Keeps the label box inside the canvas with a 1 px margin.
                                ' Math.Max stops the upper bound from falling below 1 when the
                                ' label is wider or taller than the canvas.
                                Dim labelBounds = New RectangleF(CSng(Clamp(centerX - labelSize.Width / 2, 1, Math.Max(1, pnlCanvas.ClientSize.Width - labelSize.Width - 2))),
                                                                 CSng(Clamp(centerY - labelSize.Height / 2, 1, Math.Max(1, pnlCanvas.ClientSize.Height - labelSize.Height - 2))),
                                                                 labelSize.Width + 2, labelSize.Height)
                                ' The first label placed wins. Any later label whose box overlaps
                                ' one already reserved is dropped, so the order of rays decides
                                ' which text survives.
                                If reservedLabelBounds.Any(Function(it) it.IntersectsWith(labelBounds)) Then
                                    Continue For
                                End If

                                reservedLabelBounds.Add(labelBounds)
                                g.FillRectangle(background, labelBounds)
                                g.DrawString(label, pnlCanvas.Font, text, labelBounds.Location)
                            Next

                            Dim view = ViewportState
                            Dim displayScale = If(view.Lado = LadoVista.Inferior, -1.0, 1.0)
                            ' World-to-screen conversion of the origin. X is mirrored for the
                            ' Inferior side, and Y is negated because screen Y grows downward.
                            ' With OriginX 110, OrigenX 100, Zoom 2 and OffsetX 50, this gives 70,
                            ' or 30 when mirrored.
                            Dim originX = (_rosetteGuide.OriginX - view.OrigenX) * view.Zoom * displayScale + view.OffsetX
                            Dim originY = -(_rosetteGuide.OriginY - view.OrigenY) * view.Zoom + view.OffsetY
                            ' The origin marker (filled circle plus a cross 18 px wide) is drawn
                            ' only when the origin falls inside the panel, so no off-screen shapes
                            ' are emitted.
                            If originX >= 0 AndAlso originY >= 0 AndAlso
                               originX < pnlCanvas.Width AndAlso originY < pnlCanvas.Height Then
                                g.FillEllipse(background, CSng(originX - 5), CSng(originY - 5), 10.0F, 10.0F)
                                g.DrawEllipse(glow, CSng(originX - 5), CSng(originY - 5), 10.0F, 10.0F)
                                g.DrawEllipse(line, CSng(originX - 5), CSng(originY - 5), 10.0F, 10.0F)
                                g.DrawLine(line, CSng(originX - 9), CSng(originY), CSng(originX + 9), CSng(originY))
                                g.DrawLine(line, CSng(originX), CSng(originY - 9), CSng(originX), CSng(originY + 9))
                            End If
                        End Using
                    End Using
                End Using
            End Using
        Finally
            g.Restore(previousState)
        End Try
    End Sub

    ''' <summary>
    ''' Works only in plan (XY) view with a project loaded; otherwise it throws, with the message
    ''' carrying the localization key. Every other canvas tool is cancelled first, so the next left
    ''' click on the canvas is taken as the origin.
    ''' </summary>
    Public Sub BeginRosetteOriginSelection(callback As Action(Of Point3D?))
        If Proyecto Is Nothing OrElse ViewportState.TipoVista <> TipoVista.XY Then Throw New InvalidOperationException("Rosette.PlanOnly")
        ' Any earlier pending selection is cancelled with notify=True, so its callback still
        ' receives Nothing before it is replaced.
        CancelRosetteOriginSelection(True)
        CancelMeasurement()
        CancelSectionDrawing()
        CancelNotePlacement()
        EndLinearGeometry(True)
        CancelBenchedSurfaceVertexSelection(False)
        CancelarDibujoPolilinea()
        Proyecto.ElementEditor.Deactivate()
        ' The zoom box flags are cleared so that the coming click is not also read as a zoom
        ' gesture.
        zoomBoxActive = False
        zoomDragging = False
        _rosetteSnap = New SnapEngine(Proyecto)
        _rosetteOriginCallback = callback
        pnlCanvas.Cursor = Cursors.Cross
        pnlCanvas.Focus()
    End Sub

    ''' <summary>
    ''' The fields are cleared before the callback runs, so a callback that starts a new selection
    ''' sees a clean state. When nothing is pending it returns at once and leaves the cursor
    ''' untouched.
    ''' </summary>
    Public Sub CancelRosetteOriginSelection(Optional notify As Boolean = True)
        Dim callback = _rosetteOriginCallback
        _rosetteOriginCallback = Nothing
        _rosetteSnap = Nothing
        If callback Is Nothing Then Return
        ' Guards the cursor reset while the form is being torn down and the panel is already
        ' disposed.
        If Not pnlCanvas.IsDisposed Then pnlCanvas.Cursor = Cursors.Default
        If notify Then callback(Nothing)
    End Sub

    ''' <summary>
    ''' Returns False only when no selection is pending. A right click cancels the selection, and
    ''' other non-left buttons are swallowed without effect.
    ''' </summary>
    Private Function HandleRosetteOriginMouseDown(e As MouseEventArgs) As Boolean
        If _rosetteOriginCallback Is Nothing Then Return False
        If e.Button = MouseButtons.Right Then
            CancelRosetteOriginSelection(True)
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return True
        ' If the view left plan mode during the pick, the selection is abandoned rather than
        ' taking a point from another projection.
        If ViewportState.TipoVista <> TipoVista.XY Then
            CancelRosetteOriginSelection(True)
            Return True
        End If
        Dim world = ScreenToWorld(e.Location)
        ' A valid snap replaces the raw cursor position. The snap point is also passed separately
        ' so the coordinate display can show it.
        Dim snap = _rosetteSnap.TrySnap(e.Location, TipoVista.XY, Proyecto.Snap.SnapDistancePx, False)
        If snap IsNot Nothing AndAlso snap.IsValid Then world = snap.WorldPoint
        PublishCursorCoordinates(world, If(snap IsNot Nothing AndAlso snap.IsValid, snap.WorldPoint, CType(Nothing, Point3D?)))
        ' The callback is copied before the state is cleared without notification, so it receives
        ' the picked point instead of Nothing.
        Dim callback = _rosetteOriginCallback
        CancelRosetteOriginSelection(notify:=False)
        callback(world)
        Return True
    End Function
#End Region

#End Region

#Region "Portada y captura"
    ''' <summary>
    ''' Renders one scene frame at the canvas client size into a bitmap and returns it as PNG bytes.
    ''' It returns Nothing when there is no project or renderer, or when the canvas has zero width
    ''' or height.
    ''' </summary>
    Public Function CaptureScenePreviewPng() As Byte()
        If Proyecto Is Nothing OrElse _renderer Is Nothing OrElse pnlCanvas.ClientSize.Width <= 0 OrElse pnlCanvas.ClientSize.Height <= 0 Then Return Nothing
        Using preview As New Bitmap(pnlCanvas.ClientSize.Width, pnlCanvas.ClientSize.Height)
            Using g = Graphics.FromImage(preview)
                DrawSceneFrame(g)
            End Using
            Using stream As New System.IO.MemoryStream()
                preview.Save(stream, Imaging.ImageFormat.Png)
                Return stream.ToArray()
            End Using
        End Using
    End Function
#End Region

    ' ===== Estado del frame (cache del escenario) =====
    Private _wheelFrameTimer As Timer
    ''' <summary>
    ''' True while the mouse wheel is moving. SceneFrameKey and _sceneFrame.Draw both read it, and
    ''' EndWheelFramePreview clears it.
    ''' </summary>
    Private _wheelFramePreview As Boolean
    ''' <summary>
    ''' The grid part of the frame key from the last full, non-preview computation. It is reused
    ''' unchanged while the wheel preview is active.
    ''' </summary>
    Private _sceneGridKey As String

    ''' <summary>
    ''' Debounces wheel zooming. Each call restarts a 180 ms countdown, so with wheel ticks every 50
    ''' ms the preview stays on until 180 ms after the last tick. The timer and its handler are
    ''' created only once.
    ''' </summary>
    Private Sub BeginWheelFramePreview()
        If _wheelFrameTimer Is Nothing Then
            _wheelFrameTimer = New Timer() With {.Interval = 180}
            AddHandler _wheelFrameTimer.Tick, AddressOf EndWheelFramePreview
        End If
        _wheelFramePreview = True
        ' Stopping before starting resets the countdown; Start alone would not restart a running
        ' timer.
        _wheelFrameTimer.Stop()
        _wheelFrameTimer.Start()
    End Sub

    Private Sub EndWheelFramePreview(sender As Object, e As EventArgs)
        ' The wheel has been idle for the interval: the next paint draws the full frame again.
        _wheelFrameTimer.Stop()
        _wheelFramePreview = False
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Builds a string key from the geometry revision, the element counts, the background colour
    ''' and the grid settings. Any change in these values gives a different key. Proyecto must not
    ''' be null here.
    ''' </summary>
    Private Function SceneFrameKey() As String
        Dim grid = ViewportState.Grid
        Dim parts As New List(Of Object) From {
            Proyecto.GeometryRevision,
            Proyecto.Lineas.Segments.Count,
            Proyecto.Superficies.Segments.Count,
            Proyecto.Triangulos.Triangles.Count,
            Proyecto.Puntos.Points.Count,
            Proyecto.Notas.Notes.Count,
            Proyecto.DrawItemCount,
            Proyecto.Bloques.Groups.Count,
            Proyecto.Rasters.Groups.Count,
            pnlCanvas.BackColor.ToArgb()
        }
        ' The grid settings are only re-read outside wheel preview. During preview the stored
        ' _sceneGridKey is appended as it is.
        If Not _wheelFramePreview Then
            Dim gridParts As New List(Of Object)()
            If grid IsNot Nothing Then
                gridParts.AddRange(New Object() {grid.LineColor, grid.LineDashStyle, grid.LineWidth, grid.ShowLabels, grid.LabelColor, grid.LabelFontName, grid.LabelFontSize})
                ' Visibility, origin and step of each of the three axes are added in X, Y, Z
                ' order, so the key differs when any single axis changes.
                For Each axis In New AxisGridSettings() {grid.X, grid.Y, grid.Z}
                    gridParts.AddRange(New Object() {axis.Visible, axis.Origin, axis.Step})
                Next
            End If
            _sceneGridKey = String.Join("|", gridParts)
        End If
        Return String.Join("|", parts) & "|" & _sceneGridKey
    End Function

    ''' <summary>
    ''' Hands the key, the preview flag and the renderer's Render method to _sceneFrame.
    ''' DrawSceneFrame is shared by the on-screen paint path and CaptureScenePreviewPng.
    ''' </summary>
    Private Sub DrawSceneFrame(g As Graphics)
        Dim key = SceneFrameKey()
        _sceneFrame.Draw(g, pnlCanvas.ClientRectangle, ViewportState, key, pnlCanvas.BackColor, _wheelFramePreview, AddressOf _renderer.Render)
    End Sub

    ''' <summary>
    ''' Ends any pending wheel preview, using a null-safe stop because the timer may never have been
    ''' created, and invalidates the cached frame so the next draw renders fully.
    ''' </summary>
    Private Sub ResetSceneFrame()
        _wheelFrameTimer?.Stop()
        _wheelFramePreview = False
        _sceneFrame.Invalidate()
    End Sub

    ' ===== Sección vertical (perfil) =====
    ' Comando interactivo de sección transversal. Se toma un eje (origen 2D)
    ' y una semianchura para aplicar la sección al proyecto.
    Friend Enum SectionStep
        ''' <summary>
        ''' The declaration order is relied on: DrawSectionPreview tests _sectionStep &gt;=
        ''' WidthReady, so the width steps must stay after the axis steps. The Ready steps wait for
        ''' a press; the Drag steps run while the button is held.
        ''' </summary>
        Off
        AxisReady
        AxisDrag
        WidthReady
        WidthDrag
    End Enum
    Private _sectionStep As SectionStep
    ''' <summary>
    ''' A and B both lie in the view plane, with the out-of-plane coordinate zeroed when snapped.
    ''' </summary>
    Private _sectionStart As Point3D ' A
    Private _sectionEnd As Point3D   ' B
    ''' <summary>
    ''' The half-width in world units, always ≥ 0 because UpdateSectionWidth takes the absolute
    ''' value. The full section width is twice this.
    ''' </summary>
    Private _sectionWidth As Double ' semianchura
    ''' <summary>
    ''' The view and side are captured at the start. SectionViewIsValid cancels the command as soon
    ''' as the viewport differs from them.
    ''' </summary>
    Private _sectionView As TipoVista
    Private _sectionSide As LadoVista
    Private _sectionSnapEngine As SnapEngine
    ''' <summary>
    ''' The most recent snap result. It is drawn as an orange circle and published with the cursor
    ''' coordinates, and it is cleared during the width steps.
    ''' </summary>
    Private _sectionSnap As SnapResult

    Public Event SectionToolStateChanged As SectionToolStateChangedEventHandler
    Public Event SectionMessage As SectionMessageEventHandler

    Public ReadOnly Property IsDrawingSection As Boolean
        Get
            Return _sectionStep <> SectionStep.Off
        End Get
    End Property

    ''' <summary>
    ''' Does nothing without a project or in the 3D view. Otherwise it cancels the other tools and
    ''' any zoom box, records the current view and side, and enters AxisReady.
    ''' </summary>
    Public Sub BeginSectionDrawing()
        CancelPan()
        If Proyecto IsNot Nothing AndAlso ViewportState.TipoVista <> TipoVista.D3 Then
            ' Also cancels any measurement in progress, because CancelSectionDrawing always does
            ' so.
            CancelSectionDrawing()
            CancelNotePlacement()
            EndLinearGeometry(True)
            CancelarDibujoPolilinea()
            CancelBenchedSurfaceVertexSelection(False)
            Proyecto.ElementEditor.Deactivate()
            ' A reversible frame drawn over the same rectangle a second time erases the zoom
            ' rectangle left on screen.
            If zoomHasLastRect Then
                ControlPaint.DrawReversibleFrame(zoomLastScreenRect, Color.Cyan, FrameStyle.Dashed)
            End If
            zoomBoxActive = False
            zoomDragging = False
            zoomHasLastRect = False
            _sectionView = ViewportState.TipoVista
            _sectionSide = ViewportState.Lado
            _sectionSnapEngine = New SnapEngine(Proyecto)
            _sectionSnap = Nothing
            _sectionStep = SectionStep.AxisReady
            _sectionWidth = 0
            pnlCanvas.Cursor = Cursors.Cross
            pnlCanvas.Focus()
            RaiseEvent SectionToolStateChanged()
            RaiseEvent SectionMessage(LocalizationService.T("Sections", "AxisHint"))
            pnlCanvas.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The measurement is cancelled unconditionally. The state reset and the event happen only when
    ''' a section was in progress.
    ''' </summary>
    Public Sub CancelSectionDrawing()
        CancelMeasurement()
        If IsDrawingSection Then
            _sectionStep = SectionStep.Off
            _sectionSnap = Nothing
            _sectionSnapEngine = Nothing
            ' Releasing capture raises MouseCaptureChanged, but _sectionStep is already Off, so
            ' SectionCaptureChanged does not cancel again.
            pnlCanvas.Capture = False
            pnlCanvas.Cursor = Cursors.Default
            pnlCanvas.Invalidate()
            RaiseEvent SectionToolStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' Gives the direction normal to the captured view: Z for plan, Y for XZ, and X for any other
    ''' view.
    ''' </summary>
    Private Function SectionDirection() As Point3D
        Select Case _sectionView
            Case TipoVista.XY
                Return New Point3D(0, 0, 1)
            Case TipoVista.XZ
                Return New Point3D(0, 1, 0)
            Case Else
                Return New Point3D(1, 0, 0)
        End Select
    End Function

    ''' <summary>
    ''' Besides answering, it cancels the whole command when the viewport has changed. Callers
    ''' therefore treat False as meaning the tool has ended.
    ''' </summary>
    Private Function SectionViewIsValid() As Boolean
        If Proyecto Is Nothing OrElse ViewportState.TipoVista <> _sectionView OrElse ViewportState.Lado <> _sectionSide Then
            CancelSectionDrawing()
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Updates _sectionSnap as a side effect, which is why the AxisReady mouse move calls it and
    ''' discards the result. A snapped point has its out-of-plane coordinate zeroed; otherwise the
    ''' unsnapped ScreenToWorld result is returned.
    ''' </summary>
    Private Function SectionAxisPoint(location As Point) As Point3D
        _sectionSnap = _sectionSnapEngine.TrySnap(location, _sectionView, Proyecto.Snap.SnapDistancePx, False)
        If _sectionSnap IsNot Nothing AndAlso _sectionSnap.IsValid Then
            Dim snapped = _sectionSnap.WorldPoint
            Select Case _sectionView
                Case TipoVista.XY
                    Return New Point3D(snapped.X, snapped.Y, 0)
                Case TipoVista.XZ
                    Return New Point3D(snapped.X, 0, snapped.Z)
                Case Else
                    Return New Point3D(0, snapped.Y, snapped.Z)
            End Select
        End If
        Return ScreenToWorld(location)
    End Function

    ''' <summary>
    ''' Any negative halfWidth (the default is −1) means "use the current _sectionWidth".
    ''' </summary>
    Private Function SectionFrameForWidth(Optional halfWidth As Double = -1) As SectionFrame
        Return New SectionFrame(_sectionStart, _sectionEnd, SectionDirection(), If(halfWidth < 0, _sectionWidth, halfWidth))
    End Function

    ''' <summary>
    ''' A frame with half-width 1 is built only to measure the cursor's signed distance from the
    ''' axis. The absolute value makes either side give the same width: a cursor 3.2 units away on
    ''' either side gives half-width 3.2, full width 6.4.
    ''' </summary>
    Private Sub UpdateSectionWidth(location As Point)
        Dim frame = SectionFrameForWidth(1)
        _sectionWidth = Math.Abs(frame.SignedDistance(ScreenToWorld(location)))
    End Sub

    Private Function HandleSectionMouseDown(e As MouseEventArgs) As Boolean
        If Not IsDrawingSection OrElse Not SectionViewIsValid() Then Return False
        If e.Button = MouseButtons.Right Then
            CancelSectionDrawing()
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return True
        If _sectionStep = SectionStep.AxisReady Then
            _sectionStart = SectionAxisPoint(e.Location)
            ' B starts equal to A, so the preview begins as a point and follows the cursor during
            ' AxisDrag.
            _sectionEnd = _sectionStart
            _sectionStep = SectionStep.AxisDrag
            ' Capture keeps delivering the move and release events when the cursor leaves the
            ' panel. Losing capture mid-drag cancels the command (see SectionCaptureChanged).
            pnlCanvas.Capture = True
        ElseIf _sectionStep = SectionStep.WidthReady Then
            UpdateSectionWidth(e.Location)
            _sectionStep = SectionStep.WidthDrag
            pnlCanvas.Capture = True
        End If
        pnlCanvas.Invalidate()
        Return True
    End Function

    Private Function HandleSectionMouseMove(e As MouseEventArgs) As Boolean
        If Not IsDrawingSection OrElse Not SectionViewIsValid() Then Return False
        Select Case _sectionStep
            Case SectionStep.AxisReady
                SectionAxisPoint(e.Location)
            Case SectionStep.AxisDrag
                _sectionEnd = SectionAxisPoint(e.Location)
            Case SectionStep.WidthReady, SectionStep.WidthDrag
                ' The width comes from the raw cursor, so the snap marker is cleared rather than
                ' suggesting that it applies.
                _sectionSnap = Nothing
                UpdateSectionWidth(e.Location)
        End Select
        PublishCursorCoordinates(ScreenToWorld(e.Location), If(_sectionSnap IsNot Nothing AndAlso _sectionSnap.IsValid, _sectionSnap.WorldPoint, CType(Nothing, Point3D?)))
        pnlCanvas.Invalidate()
        Return True
    End Function

    Private Function HandleSectionMouseUp(e As MouseEventArgs) As Boolean
        If Not IsDrawingSection OrElse Not SectionViewIsValid() Then Return False
        If e.Button <> MouseButtons.Left Then Return True
        If _sectionStep = SectionStep.AxisDrag Then
            _sectionEnd = SectionAxisPoint(e.Location)
            Dim startScreen = EditProjectPoint(_sectionStart)
            Dim endScreen = EditProjectPoint(_sectionEnd)
            ' A squared screen distance under 16 means an axis shorter than 4 px, for example a 3
            ' px drag (9 < 16). This is treated as a click, and the command returns to AxisReady
            ' for another attempt.
            If Math.Pow(startScreen.X - endScreen.X, 2) + Math.Pow(startScreen.Y - endScreen.Y, 2) < 16 Then
                _sectionStep = SectionStep.AxisReady
            Else
                _sectionStep = SectionStep.WidthReady
                _sectionSnap = Nothing
                RaiseEvent SectionMessage(LocalizationService.T("Sections", "WidthHint"))
            End If
            ' The step has already left AxisDrag here, so releasing capture does not trigger the
            ' cancel in SectionCaptureChanged.
            pnlCanvas.Capture = False
        ElseIf _sectionStep = SectionStep.WidthDrag Then
            UpdateSectionWidth(e.Location)
            ' A width under 2 screen pixels is rejected, and the command returns to WidthReady for
            ' another drag. At Zoom 10, a half-width of 0.15 gives 1.5 px and is rejected. The
            ' tiny absolute threshold also rejects zero.
            If _sectionWidth * ViewportState.Zoom < 2 OrElse _sectionWidth <= 0.0000001 Then
                _sectionStep = SectionStep.WidthReady
                pnlCanvas.Capture = False
                RaiseEvent SectionMessage(LocalizationService.T("Sections", "WidthHint"))
            Else
                ' The frame is captured before CancelSectionDrawing resets the tool state;
                ' cancelling also releases capture while the step is Off.
                Dim frame = SectionFrameForWidth()
                CancelSectionDrawing()
                Try
                    UseWaitCursor = True
                    pnlCanvas.Cursor = Cursors.WaitCursor
                    ' The section work is prepared as a command and executed through
                    ' EjecutarComando only when it has changes. The result message is raised in
                    ' both cases.
                    Dim command = SectionOperations.Prepare(Proyecto, frame)
                    If command.HasChanges Then
                        Proyecto.EjecutarComando(command)
                    End If
                    ' The arguments are the axis length, the full width (twice the half-width),
                    ' both with two decimals, and the profile count.
                    RaiseEvent SectionMessage(LocalizationService.T("Sections", "Result", New Object() {frame.Length.ToString("N2"), (frame.HalfWidth * 2).ToString("N2"), command.ProfileCount}))
                Catch ex As Exception
                    ' Any failure in preparing or executing the command is shown to the user.
                    ' Finally still restores the cursors and refreshes the drawing.
                    MessageBox.Show(Me, ex.Message, LocalizationService.T("Sections", "Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    UseWaitCursor = False
                    pnlCanvas.Cursor = Cursors.Default
                    RefrescarDibujo()
                End Try
            End If
        End If
        pnlCanvas.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Capture lost during either drag step, for example on a focus change, ends the whole section
    ''' command rather than only the drag.
    ''' </summary>
    Private Sub SectionCaptureChanged(sender As Object, e As EventArgs) Handles pnlCanvas.MouseCaptureChanged
        If Not pnlCanvas.Capture Then
            If _sectionStep = SectionStep.AxisDrag OrElse _sectionStep = SectionStep.WidthDrag Then
                CancelSectionDrawing()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calling SectionViewIsValid from the paint path means a view change also cancels the tool at
    ''' the next repaint.
    ''' </summary>
    Private Sub DrawSectionPreview(g As Graphics)
        If IsDrawingSection AndAlso SectionViewIsValid() Then
            Dim state = g.Save()
            Try
                g.SmoothingMode = SmoothingMode.AntiAlias
                Using axisPen As New Pen(If(_darkMode, Color.Cyan, Color.DarkCyan), 2.0F)
                    Using outlinePen As New Pen(If(_darkMode, Color.Cyan, Color.DarkCyan), 1.0F)
                        Using fill As New SolidBrush(Color.FromArgb(25, 0, 180, 200))
                            Using textBrush As New SolidBrush(If(_darkMode, Color.White, Color.Black))
                                outlinePen.DashStyle = Drawing2D.DashStyle.Dash
                                ' In AxisReady no axis exists yet, so only the snap marker below
                                ' can appear.
                                If _sectionStep <> SectionStep.AxisReady Then
                                    Dim startScreen = EditProjectPoint(_sectionStart)
                                    Dim endScreen = EditProjectPoint(_sectionEnd)
                                    ' The band is drawn only once a width step is reached and the
                                    ' width is non-zero. Its corners come from the frame's
                                    ' Rectangle projected to the screen.
                                    If _sectionStep >= SectionStep.WidthReady AndAlso _sectionWidth > 0.0000001 Then
                                        Dim corners = SectionFrameForWidth().Rectangle.Select(Function(p) EditProjectPoint(p)).ToArray()
                                        g.FillPolygon(fill, corners)
                                        g.DrawPolygon(outlinePen, corners)
                                        ' The label sits 8 px below and to the right of the axis
                                        ' midpoint and shows the full width (2 × half-width).
                                        g.DrawString(LocalizationService.T("Sections", "WidthLabel", New Object() {(2 * _sectionWidth).ToString("N2")}), Me.Font, textBrush, (startScreen.X + endScreen.X) / 2.0F + 8.0F, (startScreen.Y + endScreen.Y) / 2.0F + 8.0F)
                                    End If
                                    g.DrawLine(axisPen, startScreen, endScreen)
                                    g.FillEllipse(textBrush, startScreen.X - 3.0F, startScreen.Y - 3.0F, 6.0F, 6.0F)
                                    g.FillEllipse(textBrush, endScreen.X - 3.0F, endScreen.Y - 3.0F, 6.0F, 6.0F)
                                    g.DrawString("A", Me.Font, textBrush, startScreen.X + 6.0F, startScreen.Y - 18.0F)
                                    g.DrawString("B", Me.Font, textBrush, endScreen.X + 6.0F, endScreen.Y - 18.0F)
                                End If
                            End Using
                        End Using
                    End Using
                End Using
                ' Drawn after the brushes are disposed and outside the step test, so the snap
                ' indicator also shows while hovering in AxisReady.
                If _sectionSnap IsNot Nothing AndAlso _sectionSnap.IsValid Then
                    Dim snapScreen = EditProjectPoint(_sectionSnap.WorldPoint)
                    Using snapPen As New Pen(Color.Orange, 2.0F)
                        g.DrawEllipse(snapPen, snapScreen.X - 7.0F, snapScreen.Y - 7.0F, 14.0F, 14.0F)
                    End Using
                End If
            Finally
                g.Restore(state)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a separator and an information item for the borehole nearest to the mouse. The search
    ''' uses screen positions from EditProjectPoint with a tolerance of 10. The menu is left
    ''' unchanged when none is found.
    ''' </summary>
    Private Sub AddSondeoInformationMenu2D(menu As ContextMenuStrip, mouse As Point)
        Dim nearest = SondeoInformationHitTest.FindNearest(Proyecto.Sondeos, mouse, AddressOf EditProjectPoint, 10)
        If nearest IsNot Nothing Then
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(CreateSondeoInformationItem2D(nearest))
        End If
    End Sub

#Region "Tangente"
    ''' <summary>
    ''' Supplies the Render method handed to _sceneFrame. CaptureScenePreviewPng returns Nothing
    ''' while this field is unset.
    ''' </summary>
    Private _renderer As Renderer
#End Region
    '-- Zoom Box Constante.

End Class
