' Manages the 2D drawing form's legend overlay panels, saves the polyline tool's vertices as
' project entities, and keeps a separate undo/redo history of viewport states for each 2D view
' type and side. The public entry points that touch the project return early while `Proyecto` is
' Nothing, so `SetProyecto` must run first. `SetProyecto` rebuilds the renderer and the event
' subscriptions. The entity saves take project snapshots before and after, so undo records only
' what the save added. View navigation (`VerTodo`, `UndoView`, `RedoView`) moves clones of
' `ViewportState` between the undo and redo stacks, then recomputes the automatic grid and
' repaints `pnlCanvas`.
Imports QuavaRex.Display
Imports QuavaRex.Labels
Imports Microsoft.VisualBasic.Logging
Imports MelviLor.ModeloGeometria
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.StartPanel
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports MelviLor.Import
Imports GarmeRen
Imports System.ComponentModel

Partial Public Class FrmDraw
    Inherits Form

    Private _benchedSourceGroup As Integer = -1
    Private _benchedHoverVertex As Integer = -1
    Private _benchedReferenceVertex As Integer = -1

    Private _elementHover As Integer = -1


    ''' <summary>
    ''' Once shown, the tip stays up to 20 s, first appears after 250 ms, and reappears 100 ms after
    ''' moving between tips.
    ''' </summary>
    Private ReadOnly _liveMachineTip As New System.Windows.Forms.ToolTip With {
        .AutoPopDelay = 20000,
        .InitialDelay = 250,
        .ReshowDelay = 100
    }
    Private _liveMachineTipText As String = ""
    Private WithEvents _measurement As New PointMeasurementTool
    Public Property Proyecto As ProyectoGeom

    Private ReadOnly _sceneFrame As SceneFrame2D = New SceneFrame2D()

    'Vista 2D o 3D
    ' El canvas del dibujo no pertenece a la vista
    ' Cada módulo DibujoXY, DibujoYZ... es responsable de cómo se dibuja
    Public Property IsActiveViewport As Boolean = True   ' sólo de 2D

    'Chequear ver todo
    Private _bloqueandoCheck As Boolean = False
    ''' <summary>
    ''' Keyed by (view type, side), so each 2D orientation has its own history; the stacks are
    ''' created on demand by `GetUndoViewStack` and `GetRedoViewStack`.
    ''' </summary>
    Private ReadOnly _undoViews As New Dictionary(Of (TipoVista, LadoVista), Stack(Of ViewState))
    Private ReadOnly _redoViews As New Dictionary(Of (TipoVista, LadoVista), Stack(Of ViewState))
    ''' <summary>
    ''' Holds one clone per (view type, side), overwritten by each `GuardarVista2DActual` call.
    ''' </summary>
    Private ReadOnly _lastViews As New Dictionary(Of (TipoVista, LadoVista), ViewState)
    Private _inicializado As Boolean = False


    'Zoom Box
    Private zoomBoxActive As Boolean = False
    Private zoomDragging As Boolean = False        ' estamos arrastrando
    Private zoomHasLastRect As Boolean = False     ' hay un último recuadro almacenado

    'Factory
    'Event to indicate that an entity has been created in this module


    'Brake Agregar última vista al historial y ver todo

    Private _lastWheelZoomTime As Date = Date.MinValue
    ''' <summary>
    ''' Nullable, so "no wheel zoom yet" is distinct from every real view type.
    ''' </summary>
    Private _lastWheelZoomView As TipoVista? = Nothing   ' null al inicio

    Private _localizationSubscribed As Boolean = False
    ''' <summary>
    ''' Passed to every legend panel's `Configure` call and to the missing-coordinate dialog.
    ''' </summary>
    Private _darkMode As Boolean = False
    ''' <summary>
    ''' Case-insensitive, like the `visibleNames` set built in `RefreshLegendOverlays2D`, so "Rock"
    ''' and "ROCK" share one panel.
    ''' </summary>
    Private ReadOnly _legendOverlayPanels2D As New Dictionary(Of String, LegendOverlayPanel2D)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Brings the panels on `pnlCanvas` in line with the project's overlay states: it disposes
    ''' panels whose legend is no longer visible, creates panels that are missing, and reconfigures
    ''' every remaining visible one.
    ''' </summary>
    Public Sub RefreshLegendOverlays2D()
        If InvokeRequired Then
            ' BeginInvoke queues the refresh on the UI thread and returns at once, so a
            ' worker-thread caller does not wait for it.
            BeginInvoke(Sub() RefreshLegendOverlays2D())
            Return
        End If

        If Proyecto Is Nothing Then
            ClearLegendOverlays2D()
            Return
        End If

        ' Runs before `Proyecto.LegendOverlays` is read, so the filter below sees the states as
        ' this service leaves them.
        ProjectLegendUsageService.SynchronizeOverlayStates(Proyecto)

        ' Null states and blank names are dropped; a null name could not be used as a dictionary
        ' key.
        Dim visibleStates = Proyecto.LegendOverlays _
            .Where(Function(state) state IsNot Nothing AndAlso state.Visible2D AndAlso
                                   Not String.IsNullOrWhiteSpace(state.LegendName)) _
            .ToList()
        Dim visibleNames = New HashSet(Of String)(visibleStates.Select(Function(state) state.LegendName),
                                                  StringComparer.OrdinalIgnoreCase)

        ' Keys are copied with `ToList` because entries are removed inside the loop, and
        ' enumerating the live `Keys` while removing would throw.
        For Each obsoleteKey In _legendOverlayPanels2D.Keys.ToList()
            If Not visibleNames.Contains(obsoleteKey) Then
                Dim obsoletePanel = _legendOverlayPanels2D(obsoleteKey)
                ' The handler is detached before `Dispose`, so the disposed panel no longer holds
                ' a reference back to this form.
                RemoveHandler obsoletePanel.CloseRequested, AddressOf LegendOverlayPanel2D_CloseRequested
                pnlCanvas.Controls.Remove(obsoletePanel)
                obsoletePanel.Dispose()
                _legendOverlayPanels2D.Remove(obsoleteKey)
            End If
        Next

        For Each state In visibleStates
            Dim legendDefinition = ProjectLegendUsageService.LoadOverlayLegendDefinition(Proyecto, state.LegendName)
            ' A legend whose definition cannot be loaded gets no new panel, but a panel already
            ' stored for that name is kept unchanged because its name is still in `visibleNames`.
            If legendDefinition Is Nothing Then
                Continue For
            End If

            Dim overlayPanel As LegendOverlayPanel2D = Nothing
            If Not _legendOverlayPanels2D.TryGetValue(state.LegendName, overlayPanel) Then
                overlayPanel = New LegendOverlayPanel2D()
                AddHandler overlayPanel.CloseRequested, AddressOf LegendOverlayPanel2D_CloseRequested
                _legendOverlayPanels2D.Add(state.LegendName, overlayPanel)
                pnlCanvas.Controls.Add(overlayPanel)
            End If

            ' Reconfiguring on every pass lets state edits and dark-mode changes reach existing
            ' panels; `BringToFront` keeps each panel above the other canvas children.
            overlayPanel.Configure(state, legendDefinition, _darkMode)
            overlayPanel.ApplyStoredPosition()
            overlayPanel.Visible = True
            overlayPanel.BringToFront()
        Next
    End Sub
    Private Sub ClearLegendOverlays2D()
        ' The values are copied before the loop, and the dictionary is cleared once after every
        ' panel is detached and disposed.
        For Each overlayPanel In _legendOverlayPanels2D.Values.ToList()
            RemoveHandler overlayPanel.CloseRequested, AddressOf LegendOverlayPanel2D_CloseRequested
            pnlCanvas.Controls.Remove(overlayPanel)
            overlayPanel.Dispose()
        Next
        _legendOverlayPanels2D.Clear()
    End Sub
    ''' <summary>
    ''' The close button only clears the state's `Visible2D` flag; the following refresh then
    ''' removes and disposes this panel through the obsolete-key loop.
    ''' </summary>
    Private Sub LegendOverlayPanel2D_CloseRequested(sender As LegendOverlayPanel2D, state As ModeloGeometria.LegendOverlayState)
        If state Is Nothing Then
            Return
        End If
        state.Visible2D = False
        RefreshLegendOverlays2D()
    End Sub
    Public Sub SetLegendVisible2D(legendName As String, visible As Boolean)
        If Proyecto Is Nothing OrElse String.IsNullOrWhiteSpace(legendName) Then
            Return
        End If

        ' The flag is changed through the service, then the refresh creates or removes the panel
        ' to match.
        ProjectLegendUsageService.SetLegendVisible(Proyecto, legendName, LegendOverlayView.View2D, visible)
        RefreshLegendOverlays2D()
    End Sub
    Public Function IsLegendVisible2D(legendName As String) As Boolean
        If Proyecto Is Nothing Then
            Return False
        End If

        ' Unlike `SetLegendVisible2D`, a blank name is not filtered here and is passed to the
        ' service as is.
        Return ProjectLegendUsageService.IsLegendVisible(Proyecto, legendName, LegendOverlayView.View2D)
    End Function
    Public Function GetUsedLegendNames2D() As List(Of String)
        If Proyecto Is Nothing Then
            ' A new list is returned on every call, empty without a project, so callers may modify
            ' it freely.
            Return New List(Of String)()
        End If

        Return ProjectLegendUsageService.GetUsedLegendNames(Proyecto).ToList()
    End Function
    Public Sub HideAllLegendOverlays2D()
        If Proyecto Is Nothing Then
            Return
        End If

        ' Only `Visible2D` is cleared, so any other per-view flags on the states are left as they
        ' were; the refresh then disposes every panel.
        For Each state In Proyecto.LegendOverlays
            If state IsNot Nothing Then
                state.Visible2D = False
            End If
        Next

        RefreshLegendOverlays2D()
    End Sub

    ''' <summary>
    ''' Every value except `D3` counts as 2D, so any view type added later is treated as 2D by the
    ''' history methods.
    ''' </summary>
    Private Shared Function EsVista2D(ByVal tipo As TipoVista) As Boolean
        Select Case tipo
            Case TipoVista.D3
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns True at once when the tool reports no missing coordinate; otherwise a modal dialog
    ''' asks for it. On Cancel it returns False and the save methods exit before `CancelAll`, so the
    ''' drawn vertices survive for another attempt.
    ''' </summary>
    Private Function ConfirmarCoordenadaDibujo() As Boolean
        Dim missingAxis As String = Nothing
        Dim missingValue As Double

        If Not _polyTool.TryGetMissingCoordinate(missingAxis, missingValue) Then
            Return True
        End If

        Using dlg As New MissingDrawingCoordinateDialog(missingAxis, missingValue, _darkMode)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            _polyTool.ResolveMissingCoordinate(dlg.Coordinate)
        End Using

        Return True
    End Function

    Private Sub GuardarComoLinea(ByVal isClosed As Boolean)
        'User action to save polylines as a line

        If Proyecto Is Nothing Then Exit Sub
        If _polyTool Is Nothing Then Exit Sub
        If Not ConfirmarCoordenadaDibujo() Then Exit Sub

        ' The snapshot is taken before saving, so comparing it with the later snapshot gives only
        ' the groups this save added. The command is registered as already executed, so the save
        ' is not repeated.
        Dim beforeImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)

        Dim idx As Integer = EntitiesSaveHelper.GuardarComoLinea(Proyecto, _polyTool.Vertices3D, isClosed)

        Dim afterImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim drawCommand As IEditCommand = ImportEditService.BuildAddedGroupsCommand(Proyecto, beforeImportSnapshot, afterImportSnapshot, Translate("Command.DrawLine"))
        ' When `BuildAddedGroupsCommand` returns Nothing, no undo entry is recorded, but the save
        ' itself stays in the project.
        If drawCommand IsNot Nothing Then Proyecto.RegistrarComandoEjecutado(drawCommand)

        ' Evento para informar que se ha creado una entidad
        If idx >= 0 Then
            ' A negative index from the helper skips this event, but the tool is still cleared
            ' below.
            RaiseEvent EntidadCreada(TipoEntidad.Linea, idx)
        End If

        ' 4) Limpiar el estado de dibujo SIEMPRE,
        '    haya guardado o no (pero si hubo return antes,
        '    esto no se ejecutará, que es lo que queremos)
        _polyTool.CancelAll()
        pnlCanvas.Invalidate()   ' para borrar la polilínea del buffer

    End Sub
    ''' <summary>
    ''' Unlike the other save methods, this one exits when there are no vertices. When it saves, it
    ''' also selects the new point group and notifies the project of the change.
    ''' </summary>
    Private Sub GuardarComoPuntos()
        If Proyecto Is Nothing Then Exit Sub
        If _polyTool Is Nothing Then Exit Sub
        If _polyTool.Vertices3D.Count = 0 Then Exit Sub
        If Not ConfirmarCoordenadaDibujo() Then Exit Sub

        Dim beforeImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim idx As Integer = EntitiesSaveHelper.GuardarComoPuntos(Proyecto, _polyTool.Vertices3D)

        Dim afterImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim drawCommand As IEditCommand = ImportEditService.BuildAddedGroupsCommand(Proyecto, beforeImportSnapshot, afterImportSnapshot, Translate("Command.DrawPoints"))
        If drawCommand IsNot Nothing Then Proyecto.RegistrarComandoEjecutado(drawCommand)

        If idx >= 0 Then
            RaiseEvent EntidadCreada(TipoEntidad.Punto, idx)
        End If

        _polyTool.CancelAll()
        pnlCanvas.Invalidate()
        If idx >= 0 Then
            ' The selection is replaced with one reference, of type `Punto`, whose group index is
            ' the new group.
            Proyecto.SetSelection(New EntityRef() {
            New EntityRef With {.Tipo = TipoEntidad.Punto, .GroupIndex = idx}
        })
            Proyecto.NotifyProyectoModificado()
        End If
    End Sub
    ''' <summary>
    ''' Follows the same snapshot, command and event order as `GuardarComoLinea`; `isClosed` is
    ''' passed to the helper unchanged.
    ''' </summary>
    Private Sub GuardarComoSuperficie(ByVal isClosed As Boolean)
        If Proyecto Is Nothing Then Exit Sub
        If _polyTool Is Nothing Then Exit Sub
        If Not ConfirmarCoordenadaDibujo() Then Exit Sub

        Dim beforeImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim idx As Integer = EntitiesSaveHelper.GuardarComoSuperficie(Proyecto, _polyTool.Vertices3D, isClosed)

        Dim afterImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim drawCommand As IEditCommand = ImportEditService.BuildAddedGroupsCommand(Proyecto, beforeImportSnapshot, afterImportSnapshot, Translate("Command.DrawSurface"))
        If drawCommand IsNot Nothing Then Proyecto.RegistrarComandoEjecutado(drawCommand)

        If idx >= 0 Then RaiseEvent EntidadCreada(TipoEntidad.Superficie, idx)

        _polyTool.CancelAll()
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Same sequence as the other saves, with the triangulation helper and its own command label.
    ''' </summary>
    Private Sub GuardarComoTriangulacion()
        If Proyecto Is Nothing Then Exit Sub
        If _polyTool Is Nothing Then Exit Sub
        If Not ConfirmarCoordenadaDibujo() Then Exit Sub

        Dim beforeImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim idx As Integer = EntitiesSaveHelper.GuardarComoTriangulacion(Proyecto, _polyTool.Vertices3D)

        Dim afterImportSnapshot As ImportEditService.ImportSnapshot = ImportEditService.TakeSnapshot(Proyecto)
        Dim drawCommand As IEditCommand = ImportEditService.BuildAddedGroupsCommand(Proyecto, beforeImportSnapshot, afterImportSnapshot, Translate("Command.DrawTriangulation"))
        If drawCommand IsNot Nothing Then Proyecto.RegistrarComandoEjecutado(drawCommand)

        If idx >= 0 Then
            RaiseEvent EntidadCreada(TipoEntidad.Triangulo, idx)
        End If

        ' 4) Limpiar el estado de dibujo SIEMPRE,
        _polyTool.CancelAll()
        pnlCanvas.Invalidate()

    End Sub

    ''' <summary>
    ''' The old tool's handler is removed before the field is replaced, so a detached tool can no
    ''' longer open this form's finish menu. Passing the tool already held removes and then re-adds
    ''' the handler, so it stays subscribed only once.
    ''' </summary>
    Public Sub SetPolylineTool(ByVal tool As DrawPolylineTool)
        ' Si ya teníamos una tool, desuscribimos el evento
        If _polyTool IsNot Nothing Then
            RemoveHandler _polyTool.RequestFinishMenu, AddressOf OnRequestFinishMenu
        End If

        _polyTool = tool

        ' Nos suscribimos al nuevo
        If _polyTool IsNot Nothing Then
            AddHandler _polyTool.RequestFinishMenu, AddressOf OnRequestFinishMenu
        End If
    End Sub
    Private Sub OnRequestFinishMenu(isClosed As Boolean)
        ' Requests from an inactive tool are ignored.
        If _polyTool Is Nothing OrElse Not _polyTool.IsActive Then Exit Sub

        ' The menu opens at the cursor: the screen position is converted to canvas client
        ' coordinates.
        Dim screenPoint = MousePosition
        Dim clientPoint = pnlCanvas.PointToClient(screenPoint)

        ShowFinishMenu(isClosed, clientPoint)
    End Sub

    Public Sub SetProyecto(p As ProyectoGeom)
        ' Every interactive mode is cancelled first, so no tool keeps state tied to the outgoing
        ' project.
        CancelPan()
        CancelSectionDrawing()
        EndLinearGeometry(True)
        CancelBenchedSurfaceVertexSelection(False)
        CancelNotePlacement()
        ClearLegendOverlays2D()

        If Proyecto IsNot Nothing Then
            ' Each AddHandler below is matched by a RemoveHandler here; a missing one would let
            ' the old project keep calling into this form. `OnProyectoModificado` handles two
            ' events, and so does `OnDynamicInformationPointChanged`.
            RemoveHandler Proyecto.TriangulacionModificada, AddressOf OnTriangulacionModificada

            ' --- NUEVO: limpiar selección anclada a este viewport ---
            If Proyecto.EntitySelection.HasRegion(Me) Then
                Proyecto.EntitySelection.Cancel()
            End If
            RemoveHandler Proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            RemoveHandler Proyecto.BlockSliceChanged, AddressOf OnProyectoModificado
            RemoveHandler Proyecto.CleanupDiagnosticsChanged, AddressOf CleanupDiagnosticsChanged
            RemoveHandler Proyecto.OrdenDibujoModificado, AddressOf OnOrdenDibujoModificado
            RemoveHandler Proyecto.DynamicInformationPointChanged, AddressOf OnDynamicInformationPointChanged
            RemoveHandler Proyecto.SondeoIntervalMarkChanged, AddressOf OnDynamicInformationPointChanged
            RemoveHandler Proyecto.LiveMachinesChanged, AddressOf OnLiveMachinesChanged
        End If

        ' The scene frame and raster cache are reset before `Proyecto` changes, so nothing cached
        ' from the previous project is drawn.
        ResetSceneFrame()
        _renderer?.ClearRasterCache()
        Proyecto = p

        If Proyecto IsNot Nothing Then
            AddHandler Proyecto.TriangulacionModificada, AddressOf OnTriangulacionModificada
            AddHandler Proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            AddHandler Proyecto.BlockSliceChanged, AddressOf OnProyectoModificado
            AddHandler Proyecto.CleanupDiagnosticsChanged, AddressOf CleanupDiagnosticsChanged
            AddHandler Proyecto.OrdenDibujoModificado, AddressOf OnOrdenDibujoModificado
            AddHandler Proyecto.DynamicInformationPointChanged, AddressOf OnDynamicInformationPointChanged
            AddHandler Proyecto.SondeoIntervalMarkChanged, AddressOf OnDynamicInformationPointChanged
            AddHandler Proyecto.LiveMachinesChanged, AddressOf OnLiveMachinesChanged
        End If

        If Proyecto Is Nothing Then
            ' Without a project there is no renderer, and the invalidate repaints the canvas
            ' without one.
            _renderer = Nothing
            pnlCanvas.Invalidate()
            Return
        End If

        _renderer = New Renderer(Proyecto)
        ' The lambda reads `ViewportState` on each call, so later reassignments, such as those in
        ' `UndoView` and `RedoView`, reach the renderer without rewiring it.
        _renderer.ViewProvider = Function() ViewportState ' ← Renderer siempre pregunta a FrmDraw
        ProjectLegendUsageService.SynchronizeOverlayStates(Proyecto)
        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
        ' Overlays are rebuilt last, after the renderer exists and the overlay states are
        ' synchronized.
        RefreshLegendOverlays2D()
    End Sub

    ''' <summary>
    ''' All other modes are cancelled even when there is no tool; then leftover vertices are cleared
    ''' and the tool is switched on in polyline mode.
    ''' </summary>
    Public Sub ActivarDibujoPolilinea()
        CancelPan()
        CancelMeasurement()
        CancelSectionDrawing()
        CancelNotePlacement()
        EndLinearGeometry(True)
        Proyecto?.ElementEditor.Deactivate()
        CancelBenchedSurfaceVertexSelection(True)
        If _polyTool Is Nothing Then Return

        _polyTool.CancelAll()
        _polyTool.IsPointDrawing = False
        _polyTool.IsActive = True
    End Sub
    Public Sub ActivarDibujoPuntos()

        ActivarDibujoPolilinea()
        If _polyTool Is Nothing Then Exit Sub

        ' Set after `ActivarDibujoPolilinea`, because that call resets this flag to False.
        _polyTool.IsPointDrawing = True

    End Sub
    ''' <summary>Cancel in the finish menu: the polyline drawn so far is dropped, nothing is saved.</summary>
    Private Sub DeshacerCambios()
        If _polyTool Is Nothing Then Exit Sub
        _polyTool.CancelAll()
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Only switches the tool off without `CancelAll`, so the vertices stay in the tool, unlike in
    ''' `DeshacerCambios`.
    ''' </summary>
    Public Sub CancelarDibujoPolilinea()
        CancelMeasurement()
        If _polyTool Is Nothing Then Exit Sub
        _polyTool.IsActive = False
        pnlCanvas.Invalidate()
    End Sub
    Public Function EstaDibujandoPolilinea() As Boolean
        ' Needs a tool set through `SetPolylineTool`; with none, reading `IsActive` throws a
        ' NullReferenceException.
        Return _polyTool.IsActive
    End Function

    ''' <summary>
    ''' Normalizes two corners from a drag in any direction: (10,40) and (4,20) give x=4, y=20,
    ''' width 6, height 20.
    ''' </summary>
    Private Function RectFromPoints(p1 As Point, p2 As Point) As Rectangle
        Dim x = Math.Min(p1.X, p2.X)
        Dim y = Math.Min(p1.Y, p2.Y)
        Dim w = Math.Abs(p2.X - p1.X)
        Dim h = Math.Abs(p2.Y - p1.Y)
        Return New Rectangle(x, y, w, h)
    End Function

    ' =============== Init ===================================================
    Public Sub New()
        InitializeComponent()
        ApplyLocalization()
    End Sub

    Private Sub OnProyectoModificado()
        ' Re-dibujar cuando cambie algo importante en el proyecto
        If InvokeRequired Then
            ' AddressOf needs a target delegate type, since BeginInvoke takes a plain Delegate;
            ' hence the `CType` to Action.
            BeginInvoke(CType(AddressOf OnProyectoModificado, Action))
            Return
        End If

        RefrescarDibujo()
        RefreshLegendOverlays2D()
    End Sub


    Private Sub OnOrdenDibujoModificado()
        If InvokeRequired Then BeginInvoke(Sub() OnOrdenDibujoModificado()) : Return
        RefrescarDibujo()
    End Sub
    Public Sub GuardarVista2DActual()
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return

        Dim t As TipoVista = ViewportState.TipoVista
        Dim lado As LadoVista = ViewportState.Lado

        If EsVista2D(t) Then
            ' A clone is stored, so later changes to the live viewport do not alter the saved
            ' copy; 3D views are never stored.
            _lastViews((t, lado)) = ViewportState.Clonar()
        End If
    End Sub
    Public Sub ApplyLocalization()
        ' The `IsDisposed` check makes a late call return without touching a disposed form.
        If IsDisposed Then Return
        Text = Translate("Title")
    End Sub

    ''' <summary>
    ''' Keeps the newest `MaxViewHistory` entries. `ToArray` lists the top first. If
    ''' `MaxViewHistory` were 3 and the stack held E,D,C,B,A from the top down, the loop would push
    ''' C, then D, then E, dropping A and B and leaving E on top.
    ''' </summary>
    Private Shared Sub TrimViewHistory(stack As Stack(Of ViewState))
        If stack Is Nothing OrElse stack.Count <= MaxViewHistory Then Return
        Dim items = stack.ToArray()
        stack.Clear()
        For i = Math.Min(MaxViewHistory, items.Length) - 1 To 0 Step -1
            stack.Push(items(i))
        Next
    End Sub

    Private Shared Function DoubleEquals(firstValue As Double, secondValue As Double) As Boolean
        ' The tolerance is 1e-10 times the larger magnitude, but never below 1e-10: 1000 and
        ' 1000.00000005 are equal (tolerance 1e-7), while 0.5 and 0.5000000002 are not (tolerance
        ' 1e-10).
        Dim tolerance = Math.Max(1.0R, Math.Max(Math.Abs(firstValue), Math.Abs(secondValue))) * 1.0E-10R
        Return Math.Abs(firstValue - secondValue) <= tolerance
    End Function

    Private Shared Function ViewStatesEqual(firstView As ViewState, secondView As ViewState) As Boolean
        If firstView Is Nothing OrElse secondView Is Nothing Then Return False
        ' Only type, side, origin, offset and zoom are compared; any other `ViewState` fields do
        ' not affect equality.
        Return firstView.TipoVista = secondView.TipoVista AndAlso
               firstView.Lado = secondView.Lado AndAlso
               DoubleEquals(firstView.OrigenX, secondView.OrigenX) AndAlso
               DoubleEquals(firstView.OrigenY, secondView.OrigenY) AndAlso
               DoubleEquals(firstView.OffsetX, secondView.OffsetX) AndAlso
               DoubleEquals(firstView.OffsetY, secondView.OffsetY) AndAlso
               DoubleEquals(firstView.Zoom, secondView.Zoom)
    End Function

    ''' <summary>
    ''' Pushes a clone onto the undo stack of the entry's own type and side and clears that redo
    ''' stack, as a new navigation does. 3D states are ignored.
    ''' </summary>
    Private Sub RegisterPreviousViewState(previousView As ViewState)
        If previousView Is Nothing Then Return

        Dim t As TipoVista = previousView.TipoVista
        Dim lado As LadoVista = previousView.Lado
        If Not EsVista2D(t) Then Return

        Dim undoStack = GetUndoViewStack(t, lado)
        undoStack.Push(previousView.Clonar())
        TrimViewHistory(undoStack)
        GetRedoViewStack(t, lado).Clear()
        RaiseEvent ViewHistoryChanged()
    End Sub

    ''' <summary>
    ''' Creates and stores an empty stack on first use, so even the `Can…` queries add dictionary
    ''' entries.
    ''' </summary>
    Private Function GetUndoViewStack(tipo As TipoVista, lado As LadoVista) As Stack(Of ViewState)
        Dim key = (tipo, lado)
        Dim stack As Stack(Of ViewState) = Nothing
        If Not _undoViews.TryGetValue(key, stack) Then
            stack = New Stack(Of ViewState)()
            _undoViews.Add(key, stack)
        End If
        Return stack
    End Function

    Private Function GetRedoViewStack(tipo As TipoVista, lado As LadoVista) As Stack(Of ViewState)
        Dim key = (tipo, lado)
        Dim stack As Stack(Of ViewState) = Nothing
        If Not _redoViews.TryGetValue(key, stack) Then
            stack = New Stack(Of ViewState)()
            _redoViews.Add(key, stack)
        End If
        Return stack
    End Function
    Public Sub SaveCurrentViewToUndo()
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return
        ' The pushed state is the one `UndoView` returns to, so it must be taken before the
        ' viewport changes.
        RegisterPreviousViewState(ViewportState)
    End Sub

    Public Function CanUndoView() As Boolean
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return False
        Dim t As TipoVista = ViewportState.TipoVista
        Dim lado As LadoVista = ViewportState.Lado
        If Not EsVista2D(t) Then Return False
        Return GetUndoViewStack(t, lado).Count > 0
    End Function

    Public Function CanRedoView() As Boolean
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return False
        Dim t As TipoVista = ViewportState.TipoVista
        Dim lado As LadoVista = ViewportState.Lado
        If Not EsVista2D(t) Then Return False
        Return GetRedoViewStack(t, lado).Count > 0
    End Function

    Public Sub UndoView()
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return
        Dim t As TipoVista = ViewportState.TipoVista
        Dim lado As LadoVista = ViewportState.Lado
        If Not EsVista2D(t) Then Return

        Dim undoStack = GetUndoViewStack(t, lado)
        If undoStack.Count = 0 Then Return
        Dim redoStack = GetRedoViewStack(t, lado)

        ' The current view is cloned before the pop, so it can go onto the redo stack once the
        ' popped entry passes the check.
        Dim currentView As ViewState = ViewportState.Clonar()

        Dim previousView As ViewState = undoStack.Pop()
        ' If the popped entry is for a different type or side, the whole undo stack is cleared and
        ' the viewport is left unchanged; the redo stack is not touched.
        If previousView.TipoVista <> t OrElse previousView.Lado <> lado Then
            undoStack.Clear()
            RaiseEvent ViewHistoryChanged()
            Return
        End If

        redoStack.Push(currentView)
        TrimViewHistory(redoStack)
        ' After replacing the viewport, the automatic grid is recomputed for the new scale and the
        ' canvas repainted.
        ViewportState = previousView.Clonar()
        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
        RaiseEvent ViewHistoryChanged()
    End Sub

    ''' <summary>
    ''' Mirrors `UndoView`: the current view moves to the undo stack, and the popped redo entry
    ''' becomes the viewport.
    ''' </summary>
    Public Sub RedoView()
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return
        Dim t As TipoVista = ViewportState.TipoVista
        Dim lado As LadoVista = ViewportState.Lado
        If Not EsVista2D(t) Then Return

        Dim redoStack = GetRedoViewStack(t, lado)
        If redoStack.Count = 0 Then Return
        Dim undoStack = GetUndoViewStack(t, lado)

        Dim currentView As ViewState = ViewportState.Clonar()

        Dim nextView As ViewState = redoStack.Pop()
        If nextView.TipoVista <> t OrElse nextView.Lado <> lado Then
            redoStack.Clear()
            RaiseEvent ViewHistoryChanged()
            Return
        End If

        undoStack.Push(currentView)
        TrimViewHistory(undoStack)
        ViewportState = nextView.Clonar()
        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
        RaiseEvent ViewHistoryChanged()
    End Sub
    Public Sub VerTodo()
        If Proyecto Is Nothing Then Return
        If ViewportState Is Nothing Then Return
        If Not EsVista2D(ViewportState.TipoVista) Then Return

        ' Aseguramos tamaños sensatos
        If pnlCanvas.ClientSize.Width <= 0 OrElse
           pnlCanvas.ClientSize.Height <= 0 Then Exit Sub

        Dim previousView As ViewState = ViewportState.Clonar()
        '   1) Recalcula los extents (ya sea 3D o, en tu futuro, 2D)
        Proyecto.RecalcularLimites3D()

        ' With no 3D geometry but live machines present, the view focuses on the machines instead,
        ' and no history entry is recorded in this method.
        If Not Proyecto.TieneGeometria3D() AndAlso Proyecto.LiveMachines.Count > 0 Then
            FocusLiveMachines()
            Return
        End If

        ' 2) Ajusta SOLO el viewport activo para calzar ese extent
        Proyecto.AjustarVistaAExtents(
            pnlCanvas.ClientSize.Width,
            pnlCanvas.ClientSize.Height,
            ViewportState)

        ' The old view is recorded only if the fit changed it, so repeated `VerTodo` calls do not
        ' pile up identical entries or clear the redo stack.
        If Not ViewStatesEqual(previousView, ViewportState) Then
            RegisterPreviousViewState(previousView)
        End If
        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Picks a step of 1, 2, 5 or 10 times a power of ten that splits the range into 4 to 8 lines.
    ''' For range 100 with 6 lines, log10(16.67) floors to 1 and the power is 10; step 10 gives 10
    ''' lines and is rejected, step 20 gives 5 and is returned. When no factor fits, 10 times the
    ''' power is returned. A range of zero or less returns 1 before Log10 runs.
    ''' </summary>
    Private Function CalcularPasoBonito(ByVal rango As Double, Optional ByVal lineasObjetivo As Integer = 6) As Double
        If rango <= 0 Then Return 1.0
        Dim magnitud As Integer = CInt(Math.Floor(Math.Log10(rango / lineasObjetivo)))
        Dim potencia As Double = 10 ^ magnitud
        Dim factores As Double() = {1, 2, 5, 10}
        For Each f As Double In factores
            Dim paso As Double = f * potencia
            Dim lineas As Double = rango / paso
            If lineas >= 4 AndAlso lineas <= 8 Then
                Return paso
            End If
        Next
        Return 10 * potencia
    End Function

End Class
