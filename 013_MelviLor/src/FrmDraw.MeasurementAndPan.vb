' Drives several interactive canvas tools of the drawing form: point measurement with optional
' dimension placement, a floating results panel, note placement and hand panning, plus
' screen-space rays for a slope rosette guide. The mouse handlers return True when they consume an
' event, so a caller can offer each event to them before other tools. A measurement moves from
' Hover and Pick on _measurement to the Completed handler, which either shows a report or stores a
' pending dimension that a further left click commits. Starting note placement or panning first
' cancels other active tools, and a pan drag registers the earlier view state only when the
' offsets actually changed.
Imports GarmeRen
Imports GalvaRo.Intersections
Imports GalvaRo.Earthworks.BenchedSurface
Imports GalvaRo.Annotations
Imports RMFreeCore.Localization
Imports RMFreeCore.Localization.LocalizationService
Imports QuavaRex.Labels
Imports QuavaRex.Display

Partial Public Class FrmDraw
    Inherits Form

    ''' <summary>
    ''' Results panel, created on first use by UpdateMeasurementResults; the header and body labels
    ''' are its children.
    ''' </summary>
    Private _measurementResults As Panel
    Private _measurementHeader As Label
    Private _measurementBody As Label
    ''' <summary>
    ''' Last canvas mouse position, passed to the panel layout as a point to consider.
    ''' </summary>
    Private _measurementMouse As Point
    ''' <summary>
    ''' Point inside the header where a drag began; Nothing while the header is not being dragged.
    ''' </summary>
    Private _measurementDrag As Point?

    ''' <summary>
    ''' In dimension mode a finished two-point measurement becomes the pending dimension instead of
    ''' a report, and it is kept only when DimensionPreview can build geometry from it; otherwise a
    ''' message is shown and nothing is stored.
    ''' </summary>
    Private Sub MeasurementCompleted(result As PointMeasurementResult) Handles _measurement.Completed
        If _dimensionMode.HasValue Then
            If DimensionPreview(result) Is Nothing Then
                MessageBox.Show(Me, T("Dimensions", "Zero"), T("Dimensions", "Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                _dimensionPending = result
                MeasurementChanged()
            End If
        Else
            MessageBox.Show(Me, result.CopyAndReport(Nothing), T("Measurement", "Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' While a dimension is pending, movement only moves the placement point. Otherwise it hovers
    ''' the snap result, and after the first pick it also passes a free second point pinned to the
    ''' first point's depth for the current view, so that point stays in the same plane: in an XY
    ''' view with the first point at Z = 12, the reference gets Z = 12 whatever ScreenToWorld
    ''' returned.
    ''' </summary>
    Private Function HandleMeasurementMouseMove(e As MouseEventArgs) As Boolean
        If Not IsMeasuring Then Return False
        _measurementMouse = e.Location
        If _dimensionPending IsNot Nothing Then
            _dimensionPlacement = ScreenToWorld(e.Location)
            PublishCursorCoordinates(_dimensionPlacement.Value, Nothing)
            MeasurementChanged()
            Return True
        End If

        Dim secondReference As Point3D? = Nothing
        If _measurement.FirstPoint.HasValue Then
            Dim reference = ScreenToWorld(e.Location)
            Dim first = _measurement.FirstPoint.Value
            Select Case ViewportState.TipoVista
                Case TipoVista.XY : reference.Z = first.Z
                Case TipoVista.XZ : reference.Y = first.Y
                Case TipoVista.YZ : reference.X = first.X
            End Select
            secondReference = reference
        End If

        _measurement.Hover(_measurementSnap.TrySnap(e.Location, ViewportState.TipoVista, Proyecto.Snap.SnapDistancePx, True), secondReference)
        PublishCursorCoordinates(ScreenToWorld(e.Location), _measurement.Target)
        Return True
    End Function

    ''' <summary>
    ''' Right click cancels the measurement. Left click commits the pending dimension or picks a
    ''' point. Any other button is still reported as handled, so it never reaches other tools while
    ''' measuring.
    ''' </summary>
    Private Function HandleMeasurementMouseDown(e As MouseEventArgs) As Boolean
        If Not IsMeasuring Then Return False

        If e.Button = MouseButtons.Right Then
            CancelMeasurement()
            Return True
        End If

        If e.Button = MouseButtons.Left Then
            ' Replaying the move first makes the target or placement match the click position even
            ' if no move event arrived at that exact spot.
            HandleMeasurementMouseMove(e)
            If _dimensionPending IsNot Nothing Then
                DimensionOperations.Add(Proyecto, DimensionPreview(_dimensionPending))
                ' Clearing both fields sends later mouse moves back to snap hovering instead of
                ' dimension placement.
                _dimensionPending = Nothing
                _dimensionPlacement = Nothing
                MeasurementChanged()
            Else
                _measurement.Pick()
            End If
            Return True
        End If

        Return True
    End Function

    ''' <summary>
    ''' Draws the overlays in screen space with colours chosen by dark mode: circles on both corners
    ''' of a pending dimension, an A marker at the first point, a rubber line to the preview point
    ''' only in plain measurement mode, and the dimension preview with its note.
    ''' </summary>
    Private Sub DrawMeasurement(g As Graphics)
        If Not IsMeasuring Then Return

        Using markerPen = New Pen(If(_darkMode, Color.Cyan, Color.DarkCyan), 2)
            Using textBrush = New SolidBrush(If(_darkMode, Color.White, Color.Black))
                If _dimensionPending IsNot Nothing Then
                    For Each corner In {_dimensionPending.A, _dimensionPending.B}
                        Dim position = WorldToScreen(corner)
                        g.DrawEllipse(markerPen, position.X - 5, position.Y - 5, 10, 10)
                    Next
                End If

                If _measurement.FirstPoint.HasValue Then
                    Dim start = WorldToScreen(_measurement.FirstPoint.Value)
                    g.DrawEllipse(markerPen, start.X - 5, start.Y - 5, 10, 10)
                    g.DrawString("A", Font, textBrush, start.X + 8, start.Y - 16)
                    If _measurement.PreviewPoint.HasValue AndAlso Not _dimensionMode.HasValue Then g.DrawLine(markerPen, start, WorldToScreen(_measurement.PreviewPoint.Value))
                End If

                ' A pending dimension takes priority over the live preview, so after both picks
                ' the drawn dimension follows the placement point.
                If _dimensionMode.HasValue AndAlso If(_dimensionPending, _measurement.Preview) IsNot Nothing Then
                    Dim preview = DimensionPreview(If(_dimensionPending, _measurement.Preview))
                    If preview IsNot Nothing Then
                        For Each segment In preview.Segments
                            g.DrawLine(markerPen, WorldToScreen(segment.StartPoint), WorldToScreen(segment.EndPoint))
                        Next
                        NoteDrawing.Draw(g, DimensionOperations.NoteFor(preview), WorldToScreen(preview.LabelPosition), If(_darkMode, Color.White, Color.Black), True)
                    End If
                End If

                ' The snap target is drawn as a square and labelled B once a first point exists,
                ' otherwise A, matching the point the next pick will set.
                If _measurement.Target.HasValue Then
                    Dim target = WorldToScreen(_measurement.Target.Value)
                    g.DrawRectangle(markerPen, target.X - 6, target.Y - 6, 12, 12)
                    g.DrawString(If(_measurement.FirstPoint.HasValue, "B", "A"), Font, textBrush, target.X + 8, target.Y + 4)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Hides the panel and drops any header drag when there is no result or measuring has stopped.
    ''' Otherwise it builds the panel on first use, reapplies theme colours and text, then positions
    ''' it.
    ''' </summary>
    Private Sub UpdateMeasurementResults()
        Dim result = If(_dimensionPending, _measurement.Preview)
        If result Is Nothing OrElse Not IsMeasuring Then
            If _measurementResults IsNot Nothing Then _measurementResults.Visible = False
            If _measurementHeader IsNot Nothing Then _measurementHeader.Capture = False
            _measurementDrag = Nothing
            Return
        End If

        If _measurementResults Is Nothing Then
            _measurementResults = New Panel With {
                .Visible = False,
                .Size = New Size(430, 310),
                .BorderStyle = BorderStyle.FixedSingle
            }
            _measurementBody = New Label With {
                .AutoSize = False,
                .Dock = DockStyle.Fill,
                .Padding = New Padding(10, 6, 10, 8)
            }
            _measurementHeader = New Label With {
                .Dock = DockStyle.Top,
                .Height = 32,
                .Padding = New Padding(10, 8, 8, 4),
                .Cursor = Cursors.SizeAll
            }
            ' The Fill body is added before the Top header because WinForms docks controls from
            ' the back of the z-order; with the header docked first it keeps its strip and the
            ' body fills the rest.
            _measurementResults.Controls.Add(_measurementBody)
            _measurementResults.Controls.Add(_measurementHeader)
            pnlCanvas.Controls.Add(_measurementResults)

            ' Header dragging: mouse down stores the grab point and captures the mouse; move
            ' shifts the panel by the offset from that point; mouse up or capture loss ends it.
            ' The grab point never needs updating because the header moves with the panel.
            AddHandler _measurementHeader.MouseDown, Sub(sender, e)
                                                         If e.Button = MouseButtons.Left Then
                                                             _measurementDrag = e.Location
                                                             _measurementHeader.Capture = True
                                                         End If
                                                     End Sub
            AddHandler _measurementHeader.MouseMove, Sub(sender, e)
                                                         If _measurementDrag.HasValue Then
                                                             Dim delta = New Point(e.X - _measurementDrag.Value.X, e.Y - _measurementDrag.Value.Y)
                                                             ' Both axes are clamped inside the canvas. If the
                                                             ' panel is wider than the canvas, for example 430 in
                                                             ' a 400-pixel canvas, the limit is Math.Max(0, -30)
                                                             ' = 0, so the left edge stays at 0.
                                                             _measurementResults.Location = New Point(
                                                                 Clamp(_measurementResults.Left + delta.X, 0, Math.Max(0, pnlCanvas.Width - _measurementResults.Width)),
                                                                 Clamp(_measurementResults.Top + delta.Y, 0, Math.Max(0, pnlCanvas.Height - _measurementResults.Height)))
                                                         End If
                                                     End Sub
            AddHandler _measurementHeader.MouseUp, Sub() _measurementDrag = Nothing
            AddHandler _measurementHeader.MouseCaptureChanged, Sub() _measurementDrag = Nothing
        End If

        _measurementResults.BackColor = If(_darkMode, Color.FromArgb(35, 39, 44), Color.White)
        _measurementResults.ForeColor = If(_darkMode, Color.White, Color.Black)
        _measurementHeader.BackColor = If(_darkMode, Color.FromArgb(48, 65, 72), Color.FromArgb(220, 239, 242))
        ' The header key is Position while a dimension is pending, otherwise LiveSnapped when a
        ' snap target exists and LiveFree when none does.
        _measurementHeader.Text = T(If(_dimensionMode.HasValue, "Dimensions", "Measurement"),
                                    If(_dimensionPending Is Nothing, If(_measurement.Target.HasValue, "LiveSnapped", "LiveFree"), "Position"))
        If _dimensionMode.HasValue Then
            Dim geometry = DimensionOperations.Build(result, ViewportState.TipoVista, _dimensionMode.Value, Nothing, _dimensionPlacement)
            ' A distance of 0.0 is shown when Build returns Nothing.
            _measurementBody.Text = T("Dimensions", "LiveDistance", If(geometry Is Nothing, 0.0, geometry.Distance)) & Environment.NewLine & T("Dimensions", "Hint")
        Else
            _measurementBody.Text = result.Information()
        End If

        Dim clientArea = pnlCanvas.ClientSize
        ' Dimension mode uses a smaller panel than the full measurement report.
        Dim panelSize = If(_dimensionMode.HasValue, New Size(360, 160), New Size(430, 310))
        ' Current bounds are passed only while the panel is visible; after it has been hidden,
        ' Place gets Nothing as the previous position.
        Dim modifiedBounds As Rectangle? = If(_measurementResults.Visible, _measurementResults.Bounds, CType(Nothing, Rectangle?))
        _measurementResults.Bounds = MeasurementPanelLayout.Place(clientArea, panelSize, modifiedBounds, _measurementMouse, WorldToScreen(result.A), WorldToScreen(result.B))
        _measurementResults.Visible = True
        _measurementResults.BringToFront()
    End Sub

    ''' <summary>
    ''' Any canvas resize reruns the whole update, so the panel is placed against the new client
    ''' size.
    ''' </summary>
    Private Sub MeasurementPanelSizeChanged() Handles pnlCanvas.Resize
        UpdateMeasurementResults()
    End Sub

    Public Event NoteRequested As NoteRequestedEventHandler
    ''' <summary>
    ''' Callback for the next placed note; when it is Nothing, the NoteRequested event is raised
    ''' instead.
    ''' </summary>
    Private _notePlacementAction As Action(Of Point3D)

    Public Sub CancelNotePlacement()
        _notePlacementAction = Nothing
        If _placingNote Then
            _placingNote = False
            pnlCanvas.Cursor = Cursors.Default
        End If
    End Sub
    ''' <summary>
    ''' Cancels every other canvas tool before arming note placement, so only one tool reacts to the
    ''' next click.
    ''' </summary>
    Public Sub BeginNotePlacement(Optional onPlaced As Action(Of Point3D) = Nothing)
        CancelPan()
        CancelNotePlacement()
        CancelSectionDrawing()
        EndLinearGeometry(True)
        CancelarDibujoPolilinea()
        CancelBenchedSurfaceVertexSelection(False)
        Proyecto.ElementEditor.Deactivate()
        ' A reversible frame inverts pixels, so drawing the last zoom rectangle again erases it
        ' before the zoom flags are reset.
        If zoomHasLastRect Then ControlPaint.DrawReversibleFrame(zoomLastScreenRect, Color.Cyan, FrameStyle.Dashed)
        zoomBoxActive = False
        zoomDragging = False
        zoomHasLastRect = False
        _notePlacementAction = onPlaced
        _placingNote = True
        pnlCanvas.Cursor = Cursors.Cross
        pnlCanvas.Focus()
    End Sub

    ''' <summary>
    ''' Returns False, and gives up placement, when the element editor or polyline tool has become
    ''' active, so that tool gets the click. A left click places at the valid snap point, or else at
    ''' the raw world point; a right click cancels.
    ''' </summary>
    Private Function HandleNotePlacement(e As MouseEventArgs) As Boolean
        If Not _placingNote Then
            Return False
        ElseIf Proyecto.ElementEditor.IsActive OrElse (_polyTool IsNot Nothing AndAlso _polyTool.IsActive) Then
            CancelNotePlacement()
            Return False
        ElseIf e.Button = MouseButtons.Left Then
            Dim world = ScreenToWorld(New PointF(e.X, e.Y))
            Dim snap = New SnapEngine(Proyecto).TrySnap(e.Location, ViewportState.TipoVista, Proyecto.Snap.SnapDistancePx, False)
            If snap IsNot Nothing AndAlso snap.IsValid Then
                world = snap.WorldPoint
            End If
            PublishCursorCoordinates(world, If(snap IsNot Nothing AndAlso snap.IsValid, snap.WorldPoint, CType(Nothing, Point3D?)))
            ' The callback is copied before CancelNotePlacement clears the field.
            Dim callback = _notePlacementAction
            CancelNotePlacement()
            ' BeginInvoke runs the callback or event after the current mouse message has been
            ' handled, not inside the mouse handler.
            pnlCanvas.BeginInvoke(New Action(Sub() If callback Is Nothing Then RaiseEvent NoteRequested(world) Else callback(world)))
        ElseIf e.Button = MouseButtons.Right Then
            CancelNotePlacement()
        End If
        Return True
    End Function

    ''' <summary>
    ''' The world point is worked out once, when the menu is built, so the menu item uses the
    ''' right-click location even if the mouse moves before it is clicked.
    ''' </summary>
    Private Sub AddNoteMenu2D(menu As ContextMenuStrip, mouse As Point)
        Dim world = ScreenToWorld(New PointF(mouse.X, mouse.Y))
        Dim snap = New SnapEngine(Proyecto).TrySnap(mouse, ViewportState.TipoVista, Proyecto.Snap.SnapDistancePx, False)
        If snap IsNot Nothing AndAlso snap.IsValid Then
            world = snap.WorldPoint
        End If
        PublishCursorCoordinates(world, If(snap IsNot Nothing AndAlso snap.IsValid, snap.WorldPoint, CType(Nothing, Point3D?)))
        AddHandler menu.Items.Add(T("Notes", "Add")).Click, Sub() RaiseEvent NoteRequested(world)
    End Sub

    Public Event PanStateChanged As PanStateChangedEventHandler

    Private _panActive As Boolean
    ''' <summary>
    ''' Mouse position at the previous drag step, in canvas pixels.
    ''' </summary>
    Private _panLast As Point
    ''' <summary>
    ''' Viewport snapshot taken at the start of a drag; Nothing when no drag is in progress.
    ''' </summary>
    Private _panBefore As ViewState

    Public ReadOnly Property IsPanning As Boolean
        Get
            Return _panActive
        End Get
    End Property

    ''' <summary>
    ''' Does nothing without a project or viewport, or in the 3D view. Calling CancelPan first lets
    ''' a restart finish any drag and raise the state event.
    ''' </summary>
    Public Sub BeginPan()
        If Proyecto Is Nothing OrElse ViewportState Is Nothing OrElse ViewportState.TipoVista = TipoVista.D3 Then Return
        CancelPan()
        PrepareElementEditing()
        CancelMeasurement()
        CancelBenchedSurfaceVertexSelection(False)
        Proyecto.ElementEditor.Deactivate()
        _panActive = True
        pnlCanvas.Cursor = Cursors.Hand
        pnlCanvas.Focus()
        RaiseEvent PanStateChanged()
    End Sub

    Public Sub CancelPan()
        If Not _panActive Then Return
        FinishPanDrag()
        _panActive = False
        pnlCanvas.Cursor = Cursors.Default
        RaiseEvent PanStateChanged()
    End Sub

    ''' <summary>
    ''' Registers the snapshot as the previous view state only when view type and side are unchanged
    ''' and an offset moved; a click without movement registers nothing. Clearing the snapshot
    ''' before releasing capture means the capture-change handler that the release fires finds no
    ''' drag and does not re-enter.
    ''' </summary>
    Private Sub FinishPanDrag()
        Dim state = _panBefore
        _panBefore = Nothing
        If state IsNot Nothing AndAlso ViewportState IsNot Nothing AndAlso state.TipoVista = ViewportState.TipoVista AndAlso state.Lado = ViewportState.Lado Then
            If state.OffsetX <> ViewportState.OffsetX OrElse state.OffsetY <> ViewportState.OffsetY Then RegisterPreviousViewState(state)
        End If
        If pnlCanvas.Capture Then pnlCanvas.Capture = False
    End Sub

    ''' <summary>
    ''' A left press snapshots the viewport and captures the mouse, so movement outside the canvas
    ''' keeps arriving until release.
    ''' </summary>
    Private Function PanMouseDown(e As MouseEventArgs) As Boolean
        If Not _panActive Then Return False
        If e.Button = MouseButtons.Right Then
            CancelPan()
        ElseIf e.Button = MouseButtons.Left Then
            _panBefore = ViewportState.Clonar()
            _panLast = e.Location
            pnlCanvas.Focus()
            pnlCanvas.Capture = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Panning stops when this viewport is no longer active or when the view type or side changed
    ''' during the drag. Offsets move by the pixel change since the last event: going from (100, 50)
    ''' to (110, 45) adds 10 to OffsetX and -5 to OffsetY.
    ''' </summary>
    Private Function PanMouseMove(e As MouseEventArgs) As Boolean
        If Not _panActive Then Return False
        If Not IsActiveViewport Then
            CancelPan()
            Return False
        End If
        If _panBefore IsNot Nothing Then
            If ViewportState.TipoVista <> _panBefore.TipoVista OrElse ViewportState.Lado <> _panBefore.Lado Then
                CancelPan()
                Return False
            End If
            ViewportState.OffsetX += e.X - _panLast.X
            ViewportState.OffsetY += e.Y - _panLast.Y
            _panLast = e.Location
            pnlCanvas.Invalidate()
        End If
        Return True
    End Function

    Private Function PanMouseUp(e As MouseEventArgs) As Boolean
        If Not _panActive Then Return False
        If e.Button = MouseButtons.Left Then
            ' Applying the release position as a final move keeps the last bit of travel before
            ' the drag is finished.
            PanMouseMove(e)
            FinishPanDrag()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Capture lost in the middle of a drag, without a mouse up, still closes the drag and
    ''' registers its view state.
    ''' </summary>
    Private Sub PanCaptureLost() Handles pnlCanvas.MouseCaptureChanged
        If _panActive AndAlso _panBefore IsNot Nothing AndAlso Not pnlCanvas.Capture Then
            FinishPanDrag()
        End If
    End Sub

    Private Sub PanHidden() Handles Me.VisibleChanged
        If Not Visible Then CancelPan()
    End Sub

#Region "BENCHED ROSETTE GUIDE"

    Private _rosetteGuide As SlopeRosette

    ''' <summary>
    ''' Validates the rosette, then stores a clone instead of the caller's instance; passing Nothing
    ''' clears the guide.
    ''' </summary>
    Public Sub SetRosetteGuide(rosette As SlopeRosette)
        rosette?.Validate(Nothing)
        _rosetteGuide = rosette?.Clone()

        If Not pnlCanvas.IsDisposed Then pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Turns each sector's start azimuth into a screen segment running from the rosette origin to
    ''' the canvas edge, and only in the XY view. The origin uses the same mapping as the view: the
    ''' Inferior side mirrors X, and Y is inverted. Azimuth 0 points up and 90 points right, or left
    ''' when mirrored.
    ''' </summary>
    Public Function GetRosetteGuideRays() As (Origin As PointF, [End] As PointF, Azimuth As Double)()
        Dim rays As New List(Of (Origin As PointF, [End] As PointF, Azimuth As Double))()

        If _rosetteGuide Is Nothing OrElse Proyecto Is Nothing OrElse ViewportState.TipoVista <> TipoVista.XY Then
            Return rays.ToArray()
        End If

        Dim vista = ViewportState

        Dim maxWidth = pnlCanvas.ClientSize.Width - 1R
        Dim maxHeight = pnlCanvas.ClientSize.Height - 1R
        If maxWidth <= 0R OrElse maxHeight <= 0R OrElse Not IsFinite(vista.Zoom) OrElse vista.Zoom <= 0R Then Return rays.ToArray()

        Dim displayScale = If(vista.Lado = LadoVista.Inferior, -1R, 1R)
        Dim originX = (_rosetteGuide.OriginX - vista.OrigenX) * vista.Zoom * displayScale + vista.OffsetX
        Dim originY = -(_rosetteGuide.OriginY - vista.OrigenY) * vista.Zoom + vista.OffsetY
        If Not (IsFinite(originX) AndAlso IsFinite(originY)) Then Return rays.ToArray()

        For Each sector In _rosetteGuide.Sectors
            Dim azimuthRad = sector.StartAzimuth * Math.PI / 180.0
            Dim unitX = Math.Sin(azimuthRad) * displayScale
            Dim unitY = -Math.Cos(azimuthRad)
            Dim tMin = 0.0, tMax = Double.PositiveInfinity
            ' tMin starts at 0, so a segment begins at the origin when that is inside the canvas
            ' and at the entry edge otherwise; sectors whose ray misses the canvas are skipped.
            ' For an origin at (50, 50) in a 200 by 100 canvas with azimuth 90, the result is (50,
            ' 50) to (199, 50).
            If Not ClipRosetteAxis(originX, unitX, maxWidth, tMin, tMax) OrElse Not ClipRosetteAxis(originY, unitY, maxHeight, tMin, tMax) OrElse tMax < tMin Then Continue For

            rays.Add((
                New PointF(CSng(originX + tMin * unitX), CSng(originY + tMin * unitY)),
                New PointF(CSng(originX + tMax * unitX), CSng(originY + tMax * unitY)),
                sector.StartAzimuth))
        Next

        Return rays.ToArray()
    End Function

    ''' <summary>
    ''' Slab clipping on one axis: narrows [entry, leave] to the t values where origin + t *
    ''' direction lies within 0..maximum. A near-zero direction leaves the interval unchanged and
    ''' accepts only when the origin is already inside that range.
    ''' </summary>
    Private Shared Function ClipRosetteAxis(origin As Double, direction As Double, maximum As Double, ByRef entry As Double, ByRef leave As Double) As Boolean
        If Math.Abs(direction) < 1.0E-12 Then Return origin >= 0R AndAlso origin <= maximum

        Dim start = -origin / direction
        Dim endValue = (maximum - origin) / direction
        entry = Math.Max(entry, Math.Min(start, endValue))
        leave = Math.Min(leave, Math.Max(start, endValue))
        Return leave >= entry
    End Function

#End Region

End Class
