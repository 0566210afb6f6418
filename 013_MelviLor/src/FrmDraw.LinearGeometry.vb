' Handles two kinds of canvas mouse input for the drawing form: picking 2D entities by click,
' rectangle or region, and drawing a linear alignment in the top XY view. The mouse handlers
' return True when they consume an event, so the caller can skip other tools. During linear
' drawing, _linearSession holds the committed stations and _linearPreview holds a tentative
' extension toward the cursor. PublishLinearPreview merges the two and raises events for the host.
' BeginLinearGeometry must run first, because ValidateLinearGeometryFinish and the mouse handlers
' use _linearSession without a null check. Finishing is only requested through an event.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO.Compression
Imports System.Runtime.InteropServices

Imports MelviLor.GraficosDibujo
Imports MelviLor.Renderers.Primitives
Imports MelviLor.Renderers
Imports GalvaRo.Areas
Imports GalvaRo.Lines
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports GarmeRen
Imports MelviLor.LabelRegistry

Partial Public Class FrmDraw
    Inherits Form

    ''' <summary>
    ''' Screen position of a left press in Pointer mode, set on mouse down and cleared on mouse up;
    ''' when it has a value, mouse up may perform a pick.
    ''' </summary>
    Private _entityPointerStart As Point?

    ''' <summary>
    ''' Committed alignment; it is Nothing whenever no linear drawing is active, which is exactly
    ''' what IsDrawingLinearGeometry tests.
    ''' </summary>
    Private _linearSession As LinearAlignmentSession
    Private _linearParameters As LinearGeometryParameters
    ''' <summary>
    ''' Tentative stations toward the hover point; it becomes Nothing after a commit, reset, end or
    ''' failed preview.
    ''' </summary>
    Private _linearPreview As LinearRouteExtension
    Private _linearSnap As SnapEngine
    ''' <summary>
    ''' Last world point previewed; UpdateLinearGeometry replays it so the preview follows changed
    ''' parameters without a mouse move.
    ''' </summary>
    Private _linearHover As Point3D?
    ''' <summary>
    ''' While True, mouse moves and presses are consumed without changing anything; only
    ''' SetLinearGeometryBusy changes it.
    ''' </summary>
    Private _linearBusy As Boolean
    Private _linearContextMenu As ContextMenuStrip
    ''' <summary>
    ''' Tells whether the last LinearWorldPoint result came from a snap; every call overwrites it,
    ''' so read it right after the call.
    ''' </summary>
    Private _linearAnchorSnapped As Boolean
    ''' <summary>
    ''' World point at which the finish menu was last opened.
    ''' </summary>
    Private _linearFinishPoint As Point3D?
    ''' <summary>
    ''' True when the preview replaces the whole alignment rather than extending the last committed
    ''' station.
    ''' </summary>
    Private _linearFullPreview As Boolean
    Private _linearStartSnapped As Boolean
    ''' <summary>
    ''' Turn count passed to Preview and Commit; reset to 0 after each commit and on begin, reset
    ''' and end.
    ''' </summary>
    Private _linearExtraTurns As Integer

    Public Event LinearGeometryFinishRequested As LinearGeometryFinishRequestedEventHandler
    Public Event LinearGeometryEnded As LinearGeometryEndedEventHandler
    Public Event LinearGeometryMessage As LinearGeometryMessageEventHandler
    Public Event LinearGeometryPreviewChanged As LinearGeometryPreviewChangedEventHandler
    Public Event LinearGeometryInformationChanged As LinearGeometryInformationChangedEventHandler

    ''' <summary>
    ''' Returns True when the press was used for selection; any button other than left or a
    ''' region-cancelling right click is left to other handlers.
    ''' </summary>
    Private Function EntityMouseDown(e As MouseEventArgs) As Boolean
        If Not CanSelectEntities2D() Then Return False
        Dim selection As EntitySelectionController = Proyecto.EntitySelection
        ' A right click while a region is being built abandons it and releases mouse capture.
        If e.Button = MouseButtons.Right AndAlso selection.HasRegion(Me) Then
            selection.Cancel()
            pnlCanvas.Capture = False
            pnlCanvas.Invalidate()
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return False
        pnlCanvas.Focus()
        ' In Pointer mode the choice waits for mouse up, so a click can be told apart from a drag.
        If selection.Mode = GeometrySelectionMode.Pointer Then
            _entityPointerStart = e.Location
        Else
            ' Other modes act on the press at once, passing Shift, Control and double-click;
            ' capture is held only for a rectangle drag, so the release still arrives if the
            ' cursor leaves the panel.
            selection.Down(e.Location, AddressOf EditProjectPoint, Me,
                           (ModifierKeys And Keys.Shift) <> Keys.None,
                           (ModifierKeys And Keys.Control) <> Keys.None,
                           e.Clicks >= 2)
            pnlCanvas.Capture = selection.IsRectangle(Me)
        End If
        pnlCanvas.Invalidate()
        Return True
    End Function

    Private Function EntityMouseMove(e As MouseEventArgs) As Boolean
        ' Moves matter only while a region is in progress.
        If Not CanSelectEntities2D() OrElse Not Proyecto.EntitySelection.HasRegion(Me) Then Return False
        Proyecto.EntitySelection.Move(e.Location, Me)
        pnlCanvas.Invalidate()
        Return True
    End Function

    Private Function EntityMouseUp(e As MouseEventArgs) As Boolean
        ' Clearing the pending start here keeps an old press from turning a later left release
        ' into a pick.
        If Not CanSelectEntities2D() OrElse e.Button <> MouseButtons.Left Then
            _entityPointerStart = Nothing
            Return False
        End If
        Dim selection As EntitySelectionController = Proyecto.EntitySelection
        If selection.IsRectangle(Me) Then
            selection.FinishRectangle(e.Location, Me)
            pnlCanvas.Capture = False
        ElseIf _entityPointerStart.HasValue Then
            Dim start = _entityPointerStart.Value
            _entityPointerStart = Nothing
            ' Manhattan distance of at most 5 px counts as a click: press (100,100) and release
            ' (103,102) gives 5 and picks, while (104,102) gives 6, is treated as a drag and picks
            ' nothing.
            If Math.Abs(e.X - start.X) + Math.Abs(e.Y - start.Y) <= 5 Then
                selection.Pick(e.Location, AddressOf EditProjectPoint,
                               (ModifierKeys And Keys.Shift) <> Keys.None,
                               (ModifierKeys And Keys.Control) <> Keys.None,
                               Nothing, False)
            End If
        End If
        pnlCanvas.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Draws the region being built as a dashed blue outline, with a translucent fill once it has
    ''' three points, and circles the first point in green when the region can be closed from the
    ''' last point.
    ''' </summary>
    Private Sub DrawEntitySelection(g As Graphics)
        If Proyecto Is Nothing OrElse Proyecto.ElementEditor.IsActive Then Return
        Dim points = Proyecto.EntitySelection.RegionPoints(Me)
        If points.Length < 2 Then Return
        Using pen As New Pen(Color.RoyalBlue, 1.5F)
            Using brush As New SolidBrush(Color.FromArgb(30, Color.RoyalBlue))
                pen.DashStyle = DashStyle.Dash
                If points.Length >= 3 Then
                    g.FillPolygon(brush, points)
                    g.DrawPolygon(pen, points)
                Else
                    g.DrawLines(pen, points)
                End If
                If Proyecto.EntitySelection.CanClose(points.Last(), Me) Then
                    g.DrawEllipse(Pens.LimeGreen, points(0).X - 6.0F, points(0).Y - 6.0F, 12.0F, 12.0F)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Spacing goes into the current view and into every stored view (last views, undo and redo
    ''' stacks), so views restored later carry the same spacing; views without a grid get a new
    ''' GridSettings first.
    ''' </summary>
    Public Sub ApplyGridSpacing(settings As GridSettings)
        If ViewportState Is Nothing Then Return
        Dim views As New List(Of ViewState) From {ViewportState}
        views.AddRange(_lastViews.Values)
        For Each stack In _undoViews.Values
            views.AddRange(stack)
        Next
        For Each stack In _redoViews.Values
            views.AddRange(stack)
        Next
        For Each view As ViewState In views
            If view.Grid Is Nothing Then view.Grid = New GridSettings()
            view.Grid.ApplySpacingFrom(settings)
        Next
        ActualizarGridAutomaticoDesdeVista()
        ResetSceneFrame()
        pnlCanvas.Invalidate()
    End Sub

    Public ReadOnly Property LinearDrawingInformation As LinearGeometryDrawingInformation
        Get
            ' Nothing when no linear drawing is active.
            Return _linearSession?.GetDrawingInformation(_linearPreview, _linearFullPreview)
        End Get
    End Property

    ''' <summary>
    ''' Preview supplied from outside this form, kept for painting; invalidation is skipped once the
    ''' form is disposed.
    ''' </summary>
    Private _sharedLinearPreview As LinearGeometryPreview
    Public Sub SetSharedLinearPreview(preview As LinearGeometryPreview)
        _sharedLinearPreview = preview
        If Not IsDisposed Then pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' The information event is always raised, carrying Nothing when idle. The merged preview is
    ''' built only when the preview event has subscribers.
    ''' </summary>
    Public Sub PublishLinearPreview()
        RaiseEvent LinearGeometryInformationChanged(LinearDrawingInformation)
        If LinearGeometryPreviewChangedEvent IsNot Nothing Then
            Dim full As LinearGeometryPreview = Nothing
            If IsDrawingLinearGeometry Then
                Dim stations = _linearSession.Stations.ToList()
                ' With a preview, the last committed station is dropped and the preview stations
                ' are appended in its place. In full mode all committed stations are cleared
                ' first: 4 committed plus a 3-station preview gives 6 normally, 3 in full mode.
                If _linearPreview IsNot Nothing Then
                    If _linearFullPreview Then stations.Clear()
                    If stations.Count > 0 Then stations.RemoveAt(stations.Count - 1)
                    stations.AddRange(_linearPreview.Stations)
                End If
                full = LinearGeometryPreview.Build(stations, _linearParameters)
            End If
            RaiseEvent LinearGeometryPreviewChanged(Me, full)
        End If
    End Sub

    Public ReadOnly Property IsDrawingLinearGeometry As Boolean
        Get
            Return _linearSession IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property LinearStations As AlignmentStation()
        Get
            Return If(_linearSession IsNot Nothing, _linearSession.Stations.ToArray(), Array.Empty(Of AlignmentStation)())
        End Get
    End Property

    ''' <summary>
    ''' Parameters are stored only if Rebuild succeeds, and a rebuild's ArgumentException message is
    ''' used as the localization key. Uniform slope also needs the session to report both ends
    ''' fitted.
    ''' </summary>
    Public Function ValidateLinearGeometryFinish(parameters As LinearGeometryParameters) As Boolean
        Try
            _linearSession.Rebuild(parameters)
            _linearParameters = parameters
        Catch ex As ArgumentException
            RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", ex.Message))
            Return False
        End Try
        If parameters.SlopeMode = LinearSlopeMode.Uniform AndAlso Not _linearSession.IsUniformFitted Then
            RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", "NeedSnappedEnds"))
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Cancels other tools and clears every linear field. If Validate throws, pan, section and note
    ''' placement are already cancelled but no session is created.
    ''' </summary>
    Public Sub BeginLinearGeometry(parameters As LinearGeometryParameters)
        CancelPan()
        CancelSectionDrawing()
        CancelNotePlacement()
        parameters.Validate()
        CancelarDibujoPolilinea()
        CancelBenchedSurfaceVertexSelection(False)
        Proyecto.ElementEditor.Deactivate()
        _linearSession = New LinearAlignmentSession()
        _linearParameters = parameters
        _linearSnap = New SnapEngine(Proyecto)
        _linearPreview = Nothing
        _linearHover = Nothing
        _linearBusy = False
        _linearAnchorSnapped = False
        _linearFinishPoint = Nothing
        _linearStartSnapped = False
        _linearFullPreview = False
        _linearExtraTurns = 0

        Dim shiftInProgress = zoomHasLastRect
        ' Drawing the reversible frame again over the same rectangle erases the leftover zoom box
        ' before the zoom flags are cleared.
        If shiftInProgress Then
            ControlPaint.DrawReversibleFrame(zoomLastScreenRect, Color.Cyan, FrameStyle.Dashed)
        End If
        zoomBoxActive = False
        zoomDragging = False
        zoomHasLastRect = False

        pnlCanvas.Cursor = Cursors.Cross
        pnlCanvas.Focus()
        pnlCanvas.Invalidate()
        ' Publishing here lets listeners show the empty starting state.
        PublishLinearPreview()
    End Sub
    ''' <summary>
    ''' Publishing and LinearGeometryEnded happen only if a session existed, so a second call raises
    ''' nothing; notify False suppresses only the Ended event.
    ''' </summary>
    Public Sub EndLinearGeometry(Optional notify As Boolean = True)
        Dim wasActive = IsDrawingLinearGeometry
        _linearContextMenu?.Close()
        _linearSession = Nothing
        _linearPreview = Nothing
        _linearHover = Nothing
        _linearBusy = False
        _linearExtraTurns = 0
        pnlCanvas.Cursor = Cursors.Default
        pnlCanvas.Invalidate()
        If wasActive Then PublishLinearPreview()
        If notify AndAlso wasActive Then RaiseEvent LinearGeometryEnded()
    End Sub

    ''' <summary>Asks the host to finish the linear geometry (it validates and builds it).</summary>
    Private Sub FinishLinearGeometry()
        RaiseEvent LinearGeometryFinishRequested()
    End Sub

    ''' <summary>
    ''' Drops the stations but keeps the session, parameters and snap engine, so drawing starts over
    ''' within the same tool.
    ''' </summary>
    Public Sub ResetLinearGeometry()
        _linearSession?.Reset()
        _linearPreview = Nothing
        _linearHover = Nothing
        _linearAnchorSnapped = False
        _linearFinishPoint = Nothing
        pnlCanvas.Invalidate()
        _linearStartSnapped = False
        _linearFullPreview = False
        _linearExtraTurns = 0
        PublishLinearPreview()
    End Sub

    Public Sub SetLinearGeometryBusy(busy As Boolean)
        _linearBusy = busy
    End Sub
    ''' <summary>
    ''' A Validate failure propagates to the caller; only Rebuild exceptions are turned into
    ''' messages, and they leave the old parameters in place.
    ''' </summary>
    Public Sub UpdateLinearGeometry(parameters As LinearGeometryParameters)
        parameters.Validate()
        Try
            _linearSession?.Rebuild(parameters)
            _linearParameters = parameters
        Catch ex As ArgumentException
            RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", ex.Message))
            Return
        End Try
        If _linearHover.HasValue Then
            UpdateLinearPreview(_linearHover.Value)
        Else
            PublishLinearPreview()
            pnlCanvas.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Snapping is tried only for the first station or in uniform mode; intermediate points in
    ''' other modes use the raw cursor position. The snapped point is also published as the second
    ''' coordinate.
    ''' </summary>
    Private Function LinearWorldPoint(location As Point) As Point3D
        Dim worldPoint = ScreenToWorld(New PointF(location.X, location.Y))
        _linearAnchorSnapped = False
        If _linearSession.Stations.Count = 0 OrElse _linearParameters.SlopeMode = LinearSlopeMode.Uniform Then
            Dim result As SnapResult = _linearSnap.TrySnap(location, TipoVista.XY, Proyecto.Snap.SnapDistancePx, False)
            If result IsNot Nothing AndAlso result.IsValid Then
                worldPoint = result.WorldPoint
                _linearAnchorSnapped = True
            End If
        End If
        PublishCursorCoordinates(worldPoint, If(_linearAnchorSnapped, CType(worldPoint, Point3D?), Nothing))
        Return worldPoint
    End Function

    ''' <summary>
    ''' Drawing ends, with False returned so other handlers get the event, when the element editor
    ''' or polyline tool is active or the view is no longer XY from above.
    ''' </summary>
    Private Function HandleLinearMouseMove(e As MouseEventArgs) As Boolean
        If Not IsDrawingLinearGeometry Then Return False
        If Proyecto.ElementEditor.IsActive OrElse (_polyTool IsNot Nothing AndAlso _polyTool.IsActive) Then
            EndLinearGeometry()
            Return False
        End If
        If ViewportState.TipoVista <> TipoVista.XY OrElse ViewportState.Lado <> LadoVista.Superior Then
            EndLinearGeometry()
            Return False
        End If
        If _linearBusy Then Return True
        ' While the finish menu is open, moves are consumed so the preview stays at the point
        ' where the menu opened.
        If _linearContextMenu IsNot Nothing AndAlso _linearContextMenu.Visible Then Return True
        UpdateLinearPreview(LinearWorldPoint(e.Location))
        Return True
    End Function
    ''' <summary>
    ''' The hover point is stored even if previewing fails. Example: uniform mode, 2 stations,
    ''' snapped cursor uses PreviewUniform; the same cursor unsnapped uses Preview.
    ''' </summary>
    Private Sub UpdateLinearPreview(point As Point3D)
        _linearHover = point
        Try
            _linearFullPreview = _linearParameters.SlopeMode = LinearSlopeMode.Uniform AndAlso _linearAnchorSnapped AndAlso
                                 _linearSession.Stations.Count > 0
            _linearPreview = If(_linearFullPreview,
                                _linearSession.PreviewUniform(point, _linearParameters, _linearExtraTurns),
                                _linearSession.Preview(point, _linearParameters, _linearExtraTurns))
        Catch ex As ArgumentException
            _linearPreview = Nothing
            RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", ex.Message))
        End Try
        pnlCanvas.Invalidate()
        PublishLinearPreview()
    End Sub
    ''' <summary>
    ''' Left presses commit points, right presses open the finish menu at the cursor; both are
    ''' ignored while busy.
    ''' </summary>
    Private Function HandleLinearMouseDown(e As MouseEventArgs) As Boolean
        If Not IsDrawingLinearGeometry Then Return False
        If _linearBusy Then Return True
        If e.Button = MouseButtons.Left Then
            Try
                Dim point = LinearWorldPoint(e.Location)
                If _linearParameters.SlopeMode = LinearSlopeMode.Uniform Then
                    ' In uniform mode the first point must snap; later snapped points open the
                    ' finish menu instead of being committed.
                    If _linearSession.Stations.Count = 0 AndAlso Not _linearAnchorSnapped Then
                        RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", "NeedSnappedEnds"))
                        Return True
                    End If
                    If _linearSession.Stations.Count > 0 AndAlso _linearAnchorSnapped Then
                        _linearFinishPoint = point
                        UpdateLinearPreview(point)
                        Dim finishMenu = GetLinearContextMenu()
                        AplicarTemaMenuContextual(finishMenu)
                        finishMenu.Show(pnlCanvas, e.Location)
                        Return True
                    End If
                End If
                ' Records whether the alignment began on a snapped point.
                If _linearSession.Stations.Count = 0 Then _linearStartSnapped = _linearAnchorSnapped
                ' After a commit the preview, extra turns and finish point are cleared, and the
                ' message reports the new station count.
                _linearSession.Commit(point, _linearParameters, _linearExtraTurns)
                _linearPreview = Nothing
                _linearExtraTurns = 0
                _linearFinishPoint = Nothing
                RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", "Points", _linearSession.Stations.Count))
            Catch ex As ArgumentException
                RaiseEvent LinearGeometryMessage(LocalizationService.T("LinearGeometry", ex.Message))
            End Try
            pnlCanvas.Invalidate()
            PublishLinearPreview()
        ElseIf e.Button = MouseButtons.Right Then
            ' The right click's point is previewed first, so the menu opens over an up-to-date
            ' preview.
            _linearFinishPoint = LinearWorldPoint(e.Location)
            UpdateLinearPreview(_linearFinishPoint.Value)
            Dim menu = GetLinearContextMenu()
            AplicarTemaMenuContextual(menu)
            menu.Show(pnlCanvas, e.Location)
        End If
        Return True
    End Function

End Class
