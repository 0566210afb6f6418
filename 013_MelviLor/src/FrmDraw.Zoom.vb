' Drives the 2D view of the drawing canvas. It maps screen pixels to world coordinates and back,
' and zooms by mouse wheel or by fixed factors while keeping one screen point fixed. It switches
' between plan and elevation views, remembering each view's state, and refreshes the automatic
' grid after every change of zoom or view. It also builds the canvas and finish context menus,
' including polygon clipping that extrudes the drawn contour into a prism and applies all affected
' geometry as one undoable command. Each routine reads ViewportState, edits the copy it holds,
' assigns it back and then invalidates pnlCanvas to repaint.
Imports MelviLor.Configuracion
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports MelviLor.ModeloGeometria
Imports MelviLor.ModeloGeometria.Clipping
Imports GarmeRen


Partial Public Class FrmDraw
    Inherits System.Windows.Forms.Form

    ' Dentro de FrmDraw

    Private Sub FrmDraw_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The flag keeps a repeated Load from subscribing the culture handler twice, which would
        ' apply localization twice per change.
        If Not _localizationSubscribed Then
            AddHandler LocalizationService.CultureChanged, AddressOf OnLocalizationCultureChanged
            _localizationSubscribed = True
        End If
        ApplyLocalization()

        ' The canvas must be focusable, because wheel messages go only to the focused control.
        pnlCanvas.TabStop = True

        ' Eventos nuevos:
        AddHandler pnlCanvas.MouseWheel, AddressOf pnlCanvas_MouseWheel
        AddHandler pnlCanvas.MouseEnter, AddressOf pnlCanvas_MouseEnter

        ' With KeyPreview on, the form sees key presses before the child controls do.
        Me.KeyPreview = True

        ' Diálogo embebido
        Me.WindowState = FormWindowState.Normal
        ' These settings let the form be hosted as a child control inside another container.
        ' TopLevel must be False before the form can be added to a parent.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.TopLevel = False
        Me.Dock = DockStyle.Fill

        ' The flag is set only after all subscriptions and layout are done.
        _inicializado = True
    End Sub

    Private Sub OnLocalizationCultureChanged(sender As Object, e As EventArgs)
        ' CultureChanged can be raised after this form is gone, so a disposed form ignores it.
        If IsDisposed OrElse Disposing Then Return

        ' A change raised on another thread is moved to the UI thread. BeginInvoke needs a window
        ' handle, so without one the change is dropped and the next ApplyLocalization call picks
        ' it up.
        If InvokeRequired Then
            If IsHandleCreated Then
                BeginInvoke(New Action(AddressOf ApplyLocalization))
            End If
            Return
        End If

        ApplyLocalization()
    End Sub

#Region "Zoom"

    ''' <summary>
    ''' Finds the world rectangle visible on the canvas and sets each axis's step and origin for any
    ''' axis that has AutoStep or AutoOrigin on. CalcularPasoBonito is asked for about 6 divisions
    ''' of the visible range. The origin is floored to a multiple of the step. Example: minU = 137.4
    ''' with step 50 gives Floor(2.748) = 2, so the origin is 100.
    ''' </summary>
    Private Sub ActualizarGridAutomaticoDesdeVista()
        If Proyecto Is Nothing Then Return

        Dim state = ViewportState
        Dim grid = state.Grid
        If grid Is Nothing Then Return

        Dim cw = pnlCanvas.ClientSize.Width
        Dim ch = pnlCanvas.ClientSize.Height
        ' A canvas with zero size, for example while minimized, has no range to fit.
        If cw <= 0 OrElse ch <= 0 Then Return

        ' All four corners are projected because mirrored sides (Inferior, Norte, Oeste) flip u.
        ' The top-left corner is then not always the minimum.
        Dim pTL = ScreenToWorld(New PointF(0, 0))
        Dim pTR = ScreenToWorld(New PointF(cw, 0))
        Dim pBL = ScreenToWorld(New PointF(0, ch))
        Dim pBR = ScreenToWorld(New PointF(cw, ch))

        Dim minU As Double, maxU As Double, minV As Double, maxV As Double
        Dim minW As Double = 0.0
        Dim maxW As Double = 0.0

        Select Case state.TipoVista

            Case TipoVista.XY
                minU = Math.Min(Math.Min(pTL.X, pTR.X), Math.Min(pBL.X, pBR.X))
                maxU = Math.Max(Math.Max(pTL.X, pTR.X), Math.Max(pBL.X, pBR.X))
                minV = Math.Min(Math.Min(pTL.Y, pTR.Y), Math.Min(pBL.Y, pBR.Y))
                maxV = Math.Max(Math.Max(pTL.Y, pTR.Y), Math.Max(pBL.Y, pBR.Y))

            Case TipoVista.XZ
                minU = Math.Min(Math.Min(pTL.X, pTR.X), Math.Min(pBL.X, pBR.X))
                maxU = Math.Max(Math.Max(pTL.X, pTR.X), Math.Max(pBL.X, pBR.X))
                minW = Math.Min(Math.Min(pTL.Z, pTR.Z), Math.Min(pBL.Z, pBR.Z))
                maxW = Math.Max(Math.Max(pTL.Z, pTR.Z), Math.Max(pBL.Z, pBR.Z))
                ' ScreenToWorld returns Y = 0 in the XZ view, so the V range is forced to zero and
                ' the Y grid is left unchanged.
                minV = 0.0
                maxV = 0.0

            Case TipoVista.YZ
                minV = Math.Min(Math.Min(pTL.Y, pTR.Y), Math.Min(pBL.Y, pBR.Y))
                maxV = Math.Max(Math.Max(pTL.Y, pTR.Y), Math.Max(pBL.Y, pBR.Y))
                minW = Math.Min(Math.Min(pTL.Z, pTR.Z), Math.Min(pBL.Z, pBR.Z))
                maxW = Math.Max(Math.Max(pTL.Z, pTR.Z), Math.Max(pBL.Z, pBR.Z))
                ' In the YZ view, X is the axis out of the screen, so its range stays zero and its
                ' grid is not touched.
                minU = 0.0
                maxU = 0.0

        End Select

        ' --- Eje X (U) ---
        Dim rangoU = maxU - minU
        ' A zero range means this axis is not visible in the current view. Skipping it keeps its
        ' previous settings.
        If rangoU > 0 Then
            If grid.X.AutoStep Then
                grid.X.Step = CalcularPasoBonito(rangoU, 6)
            End If
            ' The Step > 0 test guards the division when AutoStep is off and the stored step is
            ' zero.
            If grid.X.AutoOrigin AndAlso grid.X.Step > 0 Then
                grid.X.Origin = Math.Floor(minU / grid.X.Step) * grid.X.Step
            End If
        End If

        ' --- Eje Y (V) ---
        Dim rangoV = maxV - minV
        If rangoV > 0 Then
            If grid.Y.AutoStep Then
                grid.Y.Step = CalcularPasoBonito(rangoV, 6)
            End If
            If grid.Y.AutoOrigin AndAlso grid.Y.Step > 0 Then
                grid.Y.Origin = Math.Floor(minV / grid.Y.Step) * grid.Y.Step
            End If
        End If

        ' --- Eje Z (W) ---
        Dim rangoW = maxW - minW
        If rangoW > 0 Then
            If grid.Z.AutoStep Then
                grid.Z.Step = CalcularPasoBonito(rangoW, 6)
            End If
            If grid.Z.AutoOrigin AndAlso grid.Z.Step > 0 Then
                grid.Z.Origin = Math.Floor(minW / grid.Z.Step) * grid.Z.Step
            End If
        End If

    End Sub

    ''' <summary>
    ''' Wheel notches closer together than this, in the same view, share one undo entry.
    ''' </summary>
    Private Const WheelZoomGroupMilliseconds As Double = 400

    Private Sub pnlCanvas_MouseEnter(sender As Object, e As EventArgs)
        ' The wheel goes to the focused control, so the canvas takes the focus under the pointer.
        pnlCanvas.Focus()
    End Sub

    ''' <summary>
    ''' Handles wheel zoom in 2D views. The sequence is: record undo if a new group starts, zoom
    ''' around the cursor, refit the grid, then repaint.
    ''' </summary>
    Private Sub pnlCanvas_MouseWheel(sender As Object, e As MouseEventArgs)
        ' The interaction event is raised before any guard, so listeners hear about every wheel
        ' notch even when no zoom happens.
        RaiseEvent ViewportInteraction()
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return

        ' En vista 3D dejamos que gestione su propio zoom
        If Not EsVista2D(ViewportState.TipoVista) Then Return
        If e.Delta = 0 Then Return

        ' The cursor position is read live and converted to canvas coordinates. A wheel event that
        ' arrives while the pointer is outside the canvas is ignored.
        Dim p As Point = pnlCanvas.PointToClient(Control.MousePosition)
        If Not pnlCanvas.ClientRectangle.Contains(p) Then Return

        Dim now = DateTime.UtcNow
        Dim currentView = ViewportState.TipoVista
        ' A new undo entry is saved on the first notch, after a view change, or after a pause of
        ' 400 ms. The timestamp is refreshed on every notch, so continuous scrolling extends one
        ' group. Example: notches at 0, 300 and 650 ms form one entry; notches at 0 and 500 ms
        ' form two.
        If Not _lastWheelZoomView.HasValue OrElse _lastWheelZoomView.Value <> currentView OrElse
           (now - _lastWheelZoomTime).TotalMilliseconds >= WheelZoomGroupMilliseconds Then
            SaveCurrentViewToUndo()
        End If
        _lastWheelZoomTime = now
        _lastWheelZoomView = currentView
        BeginWheelFramePreview()

        ZoomAt(p, e.Delta)

        ' Refrescar automáticamente el grid según el nuevo zoom/offset
        ActualizarGridAutomaticoDesdeVista()

        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Zooms by a fixed factor of 1.2 per event, whatever the size of delta, and keeps the world
    ''' point under pScreen at the same pixel. It solves the inverse of ScreenToWorld: screenX =
    ''' OffsetX + u·Zoom and screenY = OffsetY − v·Zoom.
    ''' </summary>
    Private Sub ZoomAt(pScreen As Point, delta As Integer)
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return

        ' Zoom centrado en el punto del cursor:
        ' pScreen (X, Y) → punto de pantalla que debe mantenerse fijo

        Dim state = ViewportState

        ' 1) Coordenadas de mundo bajo el cursor ANTES de zoom
        Dim pOld = ScreenToWorld(New PointF(pScreen.X, pScreen.Y))

        ' 2) Zoom actual y nuevo
        Dim oldZoom = state.Zoom
        Dim factor As Double

        If delta > 0 Then
            ' Ajusta este factor a tu gusto
            factor = 1.2
        ElseIf delta < 0 Then
            factor = 1.0 / 1.2          ' aprox 0.8333
        Else
            Return
        End If

        Dim newZoom = oldZoom * factor
        ' The zoom is clamped to the range 0.0001 to 100000.
        If newZoom < 0.0001 Then newZoom = 0.0001
        If newZoom > 100000.0 Then newZoom = 100000.0

        ' At a clamp limit the zoom cannot change, so the method returns without writing the state
        ' and without causing a redraw of the viewport.
        If Math.Abs(newZoom - oldZoom) < 0.000000000001 Then Return

        ' 3) Mantener fijo el punto de mundo que hay bajo el cursor
        Dim deltaU As Double
        Dim deltaV As Double

        Select Case state.TipoVista

            Case TipoVista.XY
                deltaU = pOld.X - state.OrigenX
                deltaV = pOld.Y - state.OrigenY
                ' The u offset is mirrored exactly as ScreenToWorld mirrors it, so deltaU is
                ' measured in screen direction.
                If state.Lado = LadoVista.Inferior Then deltaU = -deltaU

            Case TipoVista.XZ
                deltaU = pOld.X - state.OrigenX    ' u = X
                deltaV = pOld.Z - state.OrigenY    ' v = Z
                If state.Lado = LadoVista.Norte Then deltaU = -deltaU

            Case TipoVista.YZ
                deltaU = pOld.Y - state.OrigenX    ' u = Y
                deltaV = pOld.Z - state.OrigenY    ' v = Z
                If state.Lado = LadoVista.Oeste Then deltaU = -deltaU

            Case Else
                ' The 3D view has its own zoom and is left untouched here.
                Return

        End Select

        ' 4) Nuevo offset tal que el punto de mundo bajo el cursor permanece fijo
        Dim px As Double = pScreen.X
        Dim py As Double = pScreen.Y

        ' Example: cursor at (200, 150), deltaU = 10, deltaV = 5 and newZoom = 2.4 give OffsetX =
        ' 200 − 24 = 176 and OffsetY = 150 + 12 = 162.
        Dim newOffsetX = px - deltaU * newZoom
        Dim newOffsetY = py + deltaV * newZoom

        state.Zoom = newZoom
        state.OffsetX = newOffsetX
        state.OffsetY = newOffsetY

        ' Writing the state back applies the new zoom and offset to the viewport.
        ViewportState = state
    End Sub

    ''' <summary>
    ''' Zooms by a given factor around the centre of the canvas, using the same offset solution as
    ''' ZoomAt. Unlike the wheel path, it always saves an undo entry and applies no minimum or
    ''' maximum zoom.
    ''' </summary>
    Private Sub CambiarZoomRelativo(factor As Double)
        If Proyecto Is Nothing Then Return
        If factor <= 0 Then Return

        Dim w = pnlCanvas.ClientSize.Width
        Dim h = pnlCanvas.ClientSize.Height
        If w <= 0 OrElse h <= 0 Then Return

        ' The undo snapshot is taken before the zero-zoom guard and any change to the state.
        SaveCurrentViewToUndo()

        ' Trabajamos sobre el estado actual de la vista
        Dim state = ViewportState

        ' Protección frente a zoom nulo
        If state.Zoom <= 0 Then state.Zoom = 1.0

        ' Punto central de la pantalla
        Dim cxScreen As Double = w / 2.0
        Dim cyScreen As Double = h / 2.0
        Dim ptScreen As New PointF(CSng(cxScreen), CSng(cyScreen))

        ' Mundo actual en el centro antes de cambiar el zoom
        Dim old = ScreenToWorld(ptScreen)
        Dim deltaU As Double
        Dim deltaV As Double
        ' With no Case Else, views outside the three planes keep deltaU and deltaV at zero. The
        ' offsets then place the view origin at the canvas centre.
        Select Case state.TipoVista

            Case TipoVista.XY
                deltaU = old.X - state.OrigenX
                deltaV = old.Y - state.OrigenY
                If state.Lado = LadoVista.Inferior Then deltaU = -deltaU

            Case TipoVista.XZ
                deltaU = old.X - state.OrigenX
                deltaV = old.Z - state.OrigenY
                If state.Lado = LadoVista.Norte Then deltaU = -deltaU

            Case TipoVista.YZ
                deltaU = old.Y - state.OrigenX
                deltaV = old.Z - state.OrigenY
                If state.Lado = LadoVista.Oeste Then deltaU = -deltaU

        End Select

        ' Cambiamos el zoom de la vista
        state.Zoom *= factor

        ' Ajustamos el offset para compensarlo y que el punto central
        ' siga cayendo aproximadamente en el centro de la pantalla
        state.OffsetX = cxScreen - deltaU * state.Zoom
        state.OffsetY = cyScreen + deltaV * state.Zoom

        ' Asignar de nuevo para que se dispare el evento y se actualice el viewport
        ViewportState = state

        ' The grid is refitted after the state is assigned, because it projects the canvas corners
        ' through the new zoom.
        ActualizarGridAutomaticoDesdeVista()

        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Doubles the scale, so world distances take twice as many pixels.
    ''' </summary>
    Public Sub ZoomDobleVista()
        '' Zoom x2
        CambiarZoomRelativo(2.0)
    End Sub

    ''' <summary>
    ''' Halves the scale around the canvas centre.
    ''' </summary>
    Public Sub ZoomMitadVista()
        CambiarZoomRelativo(0.5)
    End Sub

#End Region

#Region "public actions on form"

    ''' <summary>
    ''' The scene frame is reset before the repaint so that the next paint rebuilds it.
    ''' </summary>
    Public Sub RefrescarDibujo()
        ' Dibuja el escenario
        ResetSceneFrame()
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Public entry point that hands the view change to CambiarTipoVista.
    ''' </summary>
    Public Sub CambiarVista(tipo As TipoVista, lado As LadoVista)
        CambiarTipoVista(tipo, lado)
    End Sub

#End Region

#Region "Cambio de vista (Frente / Posterior / ...)"

    ''' <summary>
    ''' Switches to another 2D view and side. Each (view, side) pair keeps its own stored state. On
    ''' a first visit the current zoom is kept and the view is fitted to the project extents.
    ''' </summary>
    Public Sub CambiarTipoVista(tipo As TipoVista, lado As LadoVista)

        ' Si hay un paneo en curso, lo cancelamos para evitar estados raros
        CancelPan()
        ' Si habia seccion abierta en construccion, se pierde al cambiar de vista.
        CancelSectionDrawing()
        ' Only the plan view (XY seen from above) keeps an open linear geometry and the
        ' benched-surface vertex selection.
        If tipo <> TipoVista.XY OrElse lado <> LadoVista.Superior Then
            ' Ongoing work is cancelled or ended before the early returns below, so it happens
            ' even when the target view is 3D.
            EndLinearGeometry(True)
            CancelBenchedSurfaceVertexSelection(True)
        End If

        ' A 3D target stops here, so the stored 2D states and the current state stay as they are.
        If Proyecto Is Nothing OrElse ViewportState Is Nothing Then Return
        If Not EsVista2D(tipo) Then
            Return
        End If

        Dim estadoActual = ViewportState
        Dim tipoAntes = estadoActual.TipoVista
        Dim ladoAntes = estadoActual.Lado

        ' Si no cambia nada, no hay trabajo
        If tipoAntes = tipo AndAlso ladoAntes = lado Then Return

        ' Si hay una medición en curso, se cancela
        If ActiveDimensionMode.HasValue Then
            CancelMeasurement()
        End If

        ' 1) Si venimos de otra 2D, guardamos el estado anterior
        If EsVista2D(tipoAntes) Then
            ' The outgoing view is stored as its Clonar result, keyed by its view and side, so
            ' that returning to it restores it.
            _lastViews((tipoAntes, ladoAntes)) = ViewportState.Clonar()
        End If

        ' 2) ¿Tenemos un estado guardado para la vista destino?
        Dim key = (tipo, lado)
        Dim savedState As ViewState = Nothing

        ' A stored view is restored from a Clonar of the saved state rather than from the stored
        ' object itself.
        If _lastViews.TryGetValue(key, savedState) Then
            ' Recuperamos EXACTAMENTE lo que había
            ViewportState = savedState.Clonar()

        Else
            ' Primera vez que se abre esa vista:
            '  - Mantenemos el zoom actual
            '  - Ajustamos el offset para que los EXTENTS queden en el centro
            Dim newState = ViewportState.Clonar()
            newState.TipoVista = tipo
            newState.Lado = lado

            ViewportState = newState

            ' Ahora que tenemos el nuevo estado, recentramos los extents
            Proyecto.AjustarVistaAExtents(pnlCanvas.ClientSize.Width,
                                      pnlCanvas.ClientSize.Height,
                                      ViewportState)
            ' Guardamos el estado recentrado como estado de esta vista
            _lastViews(key) = ViewportState.Clonar()
        End If

        ' The grid is refitted to the new view before the repaint, and history listeners are
        ' notified.
        ActualizarGridAutomaticoDesdeVista()
        pnlCanvas.Invalidate()
        RaiseEvent ViewHistoryChanged()

    End Sub

#End Region

#Region "Otras acciones sobre el formulario"

#End Region

#Region "Menú contextual sobre el lienzo"

    ''' <summary>
    ''' Builds a right-click menu for the 2D canvas. It has a Legends submenu and then the
    ''' drillhole, block-section and note entries for the clicked position.
    ''' </summary>
    Private Sub ShowCanvasContextMenu2D(clientPosition As Point)
        If Proyecto Is Nothing Then Return

        ' Overlay states are synchronized first, so the check marks match the project.
        ProjectLegendUsageService.SynchronizeOverlayStates(Proyecto)

        Dim menu As New ContextMenuStrip()
        AplicarTemaMenuContextual(menu)

        Dim legendsItem As New ToolStripMenuItem() With {
            .Text = Translate("Context.Legends")
        }

        Dim usedLegends = GetUsedLegendNames2D()
        If usedLegends.Count = 0 Then
            legendsItem.DropDownItems.Add(New ToolStripMenuItem() With {
                .Text = Translate("Context.NoLegends"),
                .Enabled = False
            })
        Else
            ' Legends are listed in alphabetical order. Each click reads the legend's visibility
            ' at click time and inverts it. Each loop pass gets its own legendName, so each item
            ' toggles its own legend.
            For Each legendName In usedLegends.OrderBy(Function(name) name)
                Dim item As New ToolStripMenuItem() With {
                    .Text = legendName,
                    .Checked = IsLegendVisible2D(legendName),
                    .CheckOnClick = False
                }
                AddHandler item.Click, Sub() SetLegendVisible2D(legendName, Not IsLegendVisible2D(legendName))
                legendsItem.DropDownItems.Add(item)
            Next

            legendsItem.DropDownItems.Add(New ToolStripSeparator())

            ' Hide All is enabled only while at least one legend overlay is visible in 2D.
            Dim hideAllItem As New ToolStripMenuItem() With {
                .Text = Translate("Context.HideAllLegends"),
                .Enabled = Proyecto.LegendOverlays.Any(Function(state) state IsNot Nothing AndAlso state.Visible2D)
            }
            AddHandler hideAllItem.Click, Sub() HideAllLegendOverlays2D()
            legendsItem.DropDownItems.Add(hideAllItem)
        End If

        menu.Items.Add(legendsItem)

        AddSondeoInformationMenu2D(menu, clientPosition)
        AddSondeoPlanningMenu2D(menu, clientPosition)
        AddBlockSectionsMenu2D(menu, clientPosition)
        AddNoteMenu2D(menu, clientPosition)

        ' Disposal is posted with BeginInvoke, so the menu is freed after the Closed event has
        ' finished using it.
        AddHandler menu.Closed, Sub() BeginInvoke(New Action(AddressOf menu.Dispose))
        menu.Show(pnlCanvas, clientPosition)
    End Sub

#End Region

#Region "Menu de finalizacion"

    ''' <summary>
    ''' Offers ways to finish the polygon being drawn. Point drawing offers only save-as-points. A
    ''' closed contour adds triangulation, clipping inside or outside, and the unit deactivation
    ''' entries.
    ''' </summary>
    Private Sub ShowFinishMenu(isClosed As Boolean, screenPos As Point)
        Dim menu As New ContextMenuStrip()
        AplicarTemaMenuContextual(menu)

        menu.Items.Add(Translate("Finish.SaveAsPoints"), Nothing, Sub() GuardarComoPuntos())

        If Not _polyTool.IsPointDrawing Then
            menu.Items.Add(Translate("Finish.SaveAsLine"), Nothing, Sub() GuardarComoLinea(isClosed))

            menu.Items.Add(Translate("Finish.SaveAsSurface"), Nothing, Sub() GuardarComoSuperficie(isClosed))

            If isClosed Then
                menu.Items.Add(Translate("Finish.SaveAsTriangulation"), Nothing, Sub() GuardarComoTriangulacion())
                menu.Items.Add(New ToolStripSeparator())
                menu.Items.Add(Translate("Clip.Inside"), Nothing, Sub() ProbarRecortePoligono(ClipKeepMode.Inside))
                menu.Items.Add(Translate("Clip.Outside"), Nothing, Sub() ProbarRecortePoligono(ClipKeepMode.Outside))
                AddUnitDeactivationFinishMenus(menu)

            End If
        End If
        menu.Items.Add(New ToolStripSeparator())
        ' Continuar dibujando
        menu.Items.Add(Translate("Finish.ContinueDrawing"), Nothing, Sub()
                                                                     End Sub)
        ' Opción Cancelar que deshace la última edición
        menu.Items.Add(Translate("Finish.Cancel"), Nothing, Sub() DeshacerCambios())

        AddHandler menu.Closed, Sub() BeginInvoke(New Action(AddressOf menu.Dispose))
        menu.Show(pnlCanvas, screenPos)
    End Sub

#End Region

#Region "Rectangulo de recorte"

    ''' <summary>
    ''' Returns Nothing when there is no project, no tool, fewer than three vertices, a 3D view
    ''' without a plane, or a degenerate plane normal. Otherwise it builds a prism from the contour,
    ''' extruded along the axis perpendicular to the active view.
    ''' </summary>
    Private Function CreateDrawingClipVolume() As PrismClipVolume
        If Proyecto Is Nothing Then Return Nothing
        If _polyTool Is Nothing Then Return Nothing

        Dim worldVertices = _polyTool.Vertices3D
        If worldVertices Is Nothing OrElse worldVertices.Count < 3 Then Return Nothing

        Dim normal As System.Windows.Media.Media3D.Vector3D

        Select Case ViewportState.TipoVista

            Case TipoVista.XY
                ' Plano XY → el recorte se hace en Z
                normal = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)

            Case TipoVista.XZ
                ' Plano XZ → el recorte se hace en Y
                normal = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)

            Case TipoVista.YZ
                ' Plano YZ → el recorte se hace en X
                normal = New System.Windows.Media.Media3D.Vector3D(1, 0, 0)

            Case TipoVista.D3
                Dim plane = _polyTool.ActiveDrawPlane3D
                If plane Is Nothing Then Return Nothing
                normal = New System.Windows.Media.Media3D.Vector3D(plane.Normal.X, plane.Normal.Y, plane.Normal.Z)
                ' A squared length below 1e-12 cannot be normalized into a usable direction.
                If normal.LengthSquared < 0.000000000001 Then Return Nothing
                normal.Normalize()

            Case Else
                Return Nothing

        End Select

        Dim clipDef As New ClipDefinition(worldVertices, normal)
        Return New PrismClipVolume(clipDef)
    End Function

    ''' <summary>
    ''' Clips every geometry category against the drawn contour, keeping the Inside or Outside part.
    ''' Only the categories whose result differs become commands.
    ''' </summary>
    Private Sub ProbarRecortePoligono(mode As ClipKeepMode)

        Dim volume As PrismClipVolume = CreateDrawingClipVolume()
        ' A missing volume ends the operation silently, without calling CancelAll on the tool.
        If volume Is Nothing Then Return

        If Not volume.IsValid Then
            MessageBox.Show(Translate("Clip.InvalidContour"))
            Return
        End If

        Dim commands As New List(Of IEditCommand)()

        Dim oldPoints = Proyecto.Puntos.Points.ToList()
        Dim newPoints = GeometryClipService.BuildClippedPoints(Proyecto, volume, mode, False)
        ' Points, blocks and drillholes are compared by count alone. Only a change in how many
        ' remain records a command for them.
        If newPoints.Count <> oldPoints.Count Then
            commands.Add(New ClipPointsCommand(Proyecto, oldPoints, newPoints, Translate("Clip.Points")))
        End If

        Dim oldBlocks = Proyecto.Bloques.Blocks.ToList()
        Dim newBlocks = GeometryClipService.BuildClippedBlocks(Proyecto, volume, mode, False)
        If newBlocks.Count <> oldBlocks.Count Then
            commands.Add(New ClipBlocksCommand(Proyecto, oldBlocks, newBlocks, Translate("Clip.Blocks"), Nothing, Nothing, Nothing))
        End If

        Dim capaResults = GeometryClipService.BuildClippedCapas(Proyecto, volume, mode, False)
        If capaResults.Count > 0 Then
            commands.Add(New ClipCapasCommand(Proyecto, capaResults, Translate("Clip.Geometry")))
        End If

        Dim oldLines = Proyecto.Lineas.Segments.ToList()
        Dim newLines = GeometryClipService.BuildClippedLines(Proyecto, volume, mode, False, -1)
        ' Lines and surfaces are also compared element by element, so a clip that reshapes
        ' segments without removing any still counts as a change.
        If newLines.Count <> oldLines.Count OrElse Not oldLines.SequenceEqual(newLines) Then
            commands.Add(New ClipLinesCommand(Proyecto, oldLines, newLines, Translate("Clip.Lines")))
        End If

        Dim oldSurfaces = Proyecto.Superficies.Segments.ToList()
        Dim newSurfaces = GeometryClipService.BuildClippedSurfaces(Proyecto, volume, mode, False)
        If newSurfaces.Count <> oldSurfaces.Count OrElse Not oldSurfaces.SequenceEqual(newSurfaces) Then
            commands.Add(New ClipSurfacesCommand(Proyecto, oldSurfaces, newSurfaces, Translate("Clip.Surfaces")))
        End If

        Dim oldTriangleVertices = Proyecto.Triangulos.Vertices.ToList()
        Dim oldTriangles = Proyecto.Triangulos.Triangles.ToList()
        Dim triangleResult = GeometryClipService.BuildClippedTriangles(Proyecto, volume, mode, False)
        ' Triangles change when the triangle count, the vertex count or the triangle sequence
        ' differs.
        If triangleResult.Triangles.Count <> oldTriangles.Count OrElse
           triangleResult.Vertices.Count <> oldTriangleVertices.Count OrElse
           Not oldTriangles.SequenceEqual(triangleResult.Triangles) Then
            commands.Add(New ClipTrianglesCommand(Proyecto, oldTriangleVertices, oldTriangles,
                                                  triangleResult.Vertices, triangleResult.Triangles,
                                                  Translate("Clip.Triangles")))
        End If

        Dim oldSondeos = Proyecto.Sondeos.Sondeos.ToList()
        Dim newSondeos = GeometryClipService.BuildClippedSondeos(Proyecto, volume, mode, False, False)
        If newSondeos.Count <> oldSondeos.Count Then
            commands.Add(New ClipSondeosCommand(Proyecto, oldSondeos, newSondeos, Translate("Clip.Drillholes")))
        End If

        If commands.Count > 0 Then
            Dim label As String
            If mode = ClipKeepMode.Inside Then
                label = Translate("Clip.Inside")
            Else
                label = Translate("Clip.Outside")
            End If
            Dim command As IEditCommand
            ' A single change is run directly. Several are wrapped in one composite labelled by
            ' the mode, so that one undo reverts the whole clip.
            If commands.Count = 1 Then
                command = commands(0)
            Else
                command = New CompositeCommand(commands, label)
            End If
            Proyecto.EjecutarComando(command)
            RaiseEvent RequestClearSelection()
        End If

        ' The drawing tool is reset whether or not anything was clipped.
        _polyTool.CancelAll()
        pnlCanvas.Invalidate()
    End Sub

#End Region

#Region "Helper"

    ''' <summary>
    ''' All keys are looked up in the FrmDraw section of the localization service.
    ''' </summary>
    Private Function Translate(key As String) As String
        Return LocalizationService.T("FrmDraw", key)
    End Function

    ''' <summary>
    ''' Converts a canvas pixel to a world point for the current 2D view. v is negated because
    ''' screen Y grows downward. The coordinate perpendicular to the view is 0. Example: OffsetX =
    ''' 100, Zoom = 2 and p.X = 140 give u = 20, or −20 on a mirrored side, and then x = u +
    ''' OrigenX.
    ''' </summary>
    Private Function ScreenToWorld(p As PointF) As Point3D
        Dim state = ViewportState
        ' A zero zoom would divide by zero, so the world origin is returned instead.
        If state.Zoom = 0 Then Return New Point3D(0, 0, 0)

        Dim u As Double = (p.X - state.OffsetX) / state.Zoom
        Dim v As Double = -(p.Y - state.OffsetY) / state.Zoom

        Dim x As Double = 0
        Dim y As Double = 0
        Dim z As Double = 0

        Select Case state.TipoVista

            Case TipoVista.XY
                If state.Lado = LadoVista.Inferior Then u = -u
                x = u + state.OrigenX
                y = v + state.OrigenY
                z = 0

            Case TipoVista.XZ
                If state.Lado = LadoVista.Norte Then u = -u
                x = u + state.OrigenX
                z = v + state.OrigenY
                y = 0

            Case TipoVista.YZ
                If state.Lado = LadoVista.Oeste Then u = -u
                y = u + state.OrigenX
                z = v + state.OrigenY
                x = 0

        End Select

        Return New Point3D(x, y, z)
    End Function

    ''' <summary>
    ''' Returns the world coordinate that serves as the horizontal axis u in the current view,
    ''' without the side mirroring. Views outside the three planes return 0.
    ''' </summary>
    Private Function IfVistaU(p As Point3D) As Double
        Select Case ViewportState.TipoVista
            Case TipoVista.XY
                Return p.X
            Case TipoVista.XZ
                Return p.X
            Case TipoVista.YZ
                Return p.Y
        End Select
        Return 0
    End Function

#End Region

End Class
