' Builds the 2D view's context-menu entries for sondeos and closed-line unit deactivation, draws
' the sondeo interval mark overlay, recolours toolbar bitmaps and themes context menus. Menu
' builders capture the state they need when the menu is built: the sondeo, its group, its source,
' the planning draft and the clicked world point. The click handlers later pass these captured
' values to the windows or commands that do the work. ViewportState chooses between this form's
' IndependentView and the project's shared Vista, and the planning menu, printing and other
' view-dependent code read it.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports MelviLor.ModeloGeometria.Clipping
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class FrmDraw
    Inherits Form

    Public Property IndependentView As ViewState
    ''' <summary>
    ''' The getter returns IndependentView only when one exists and this viewport is not active;
    ''' otherwise it returns Proyecto?.Vista, which is Nothing when Proyecto is Nothing. The setter
    ''' always replaces an existing IndependentView. It writes Proyecto.Vista when this viewport is
    ''' active or has no independent view, so an active viewport with its own view updates both.
    ''' </summary>
    Public Property ViewportState As ViewState
        Get
            If IndependentView IsNot Nothing AndAlso Not IsActiveViewport Then
                Return IndependentView
            End If
            Return Proyecto?.Vista
        End Get
        Set(value As ViewState)
            If IndependentView IsNot Nothing Then
                IndependentView = value
            End If
            If IsActiveViewport OrElse IndependentView Is Nothing Then
                Proyecto.Vista = value
            End If
        End Set
    End Property


    Public Event EntidadCreada As EntidadCreadaEventHandler
    Public Event RequestClearSelection As RequestClearSelectionEventHandler
    Public Event ViewHistoryChanged As ViewHistoryChangedEventHandler
    Public Event ViewportInteraction As ViewportInteractionEventHandler

    ''' <summary>
    ''' Builds one sondeo's submenu: an activate/deactivate toggle, then five read-only views. All
    ''' five views share one enabled state taken from CanRead, and each disabled view shows the
    ''' NoSource tooltip.
    ''' </summary>
    Private Function CreateSondeoInformationItem2D(sondeo As Sondeo) As ToolStripMenuItem
        Dim sondeoGroup As SondeoGroup = Proyecto.Sondeos.Groups(sondeo.GroupIndex)
        ' Doubling each ampersand makes WinForms show it literally instead of treating it as a
        ' mnemonic marker.
        Dim item As New ToolStripMenuItem(sondeo.Nombre.Replace("&", "&&"))
        ' The toggle direction is fixed when the menu is built, and the click handler reuses this
        ' captured value and the matching caption.
        Dim activate As Boolean = Not sondeo.Active
        Dim actionText As String = SondeoInformationWindow.T(If(activate, "ActivateDrillhole", "DeactivateDrillhole"))
        Dim activityItem As New ToolStripMenuItem(actionText) With {.Name = "sondeoActivity"}
        AddHandler activityItem.Click, Sub(sender, args) ToggleSondeoActivity(sondeo, sondeoGroup, activate, actionText)
        item.DropDownItems.Add(activityItem)
        item.DropDownItems.Add(New ToolStripSeparator())

        Dim lithologyItem As New ToolStripMenuItem(SondeoInformationWindow.T("ViewLithology")) With {.Enabled = SondeoInformationWindow.CanRead(sondeo, sondeoGroup)}
        If Not lithologyItem.Enabled Then
            lithologyItem.ToolTipText = SondeoInformationWindow.T("NoSource")
        End If
        AddHandler lithologyItem.Click, Sub(sender, args) ShowSondeoInformation(sondeo, sondeoGroup, "Lithology")
        item.DropDownItems.Add(lithologyItem)

        ' This item and the three that follow copy lithologyItem.Enabled, so CanRead is evaluated
        ' once per menu.
        Dim assaysItem As New ToolStripMenuItem(SondeoInformationWindow.T("ViewAssays")) With {.Enabled = lithologyItem.Enabled}
        If Not assaysItem.Enabled Then
            assaysItem.ToolTipText = SondeoInformationWindow.T("NoSource")
        End If
        AddHandler assaysItem.Click, Sub(sender, args) ShowSondeoInformation(sondeo, sondeoGroup, "Assays")
        item.DropDownItems.Add(assaysItem)

        Dim zonesItem As New ToolStripMenuItem(SondeoInformationWindow.T("ViewZones")) With {.Enabled = lithologyItem.Enabled}
        If Not zonesItem.Enabled Then
            zonesItem.ToolTipText = SondeoInformationWindow.T("NoSource")
        End If
        AddHandler zonesItem.Click, Sub(sender, args) ShowSondeoInformation(sondeo, sondeoGroup, "Zones")
        item.DropDownItems.Add(zonesItem)

        Dim collarItem As New ToolStripMenuItem(SondeoInformationWindow.T("ViewCollar")) With {.Enabled = lithologyItem.Enabled}
        If Not collarItem.Enabled Then
            collarItem.ToolTipText = SondeoInformationWindow.T("NoSource")
        End If
        AddHandler collarItem.Click, Sub(sender, args) ShowSondeoInformation(sondeo, sondeoGroup, "Collar")
        item.DropDownItems.Add(collarItem)

        Dim combinedItem As New ToolStripMenuItem(SondeoInformationWindow.T("ViewCombined")) With {.Enabled = lithologyItem.Enabled}
        If Not combinedItem.Enabled Then
            combinedItem.ToolTipText = SondeoInformationWindow.T("NoSource")
        End If
        AddHandler combinedItem.Click, Sub(sender, args) ShowSondeoInformation(sondeo, sondeoGroup, "Combined")
        item.DropDownItems.Add(combinedItem)
        Return item
    End Function

    ''' <summary>
    ''' Each path is stroked twice, 8 px black and then 4 px yellow, which leaves a 2 px black
    ''' border on each side of a yellow core. The round caps keep joints and ends smooth.
    ''' </summary>
    Private Sub DrawSondeoIntervalMark(g As Graphics)
        If Proyecto.IsSondeoIntervalMarkVisible() Then
            ' The graphics state is saved and restored in Finally so the anti-aliasing setting
            ' does not leak into later drawing on the same Graphics.
            Dim state As GraphicsState = g.Save()
            Try
                g.SmoothingMode = SmoothingMode.AntiAlias
                Using outline As New Pen(Color.Black, 8.0F)
                    Using fill As New Pen(Color.Yellow, 4.0F)
                        outline.StartCap = LineCap.Round
                        outline.EndCap = LineCap.Round
                        fill.StartCap = LineCap.Round
                        fill.EndCap = LineCap.Round
                        For Each path As IReadOnlyList(Of Point3D) In Proyecto.SondeoIntervalMark.Paths
                            Dim points As PointF() = path.Select(Function(point) EditProjectPoint(point)).ToArray()
                            ' A path is skipped whole when any projected point has a non-finite
                            ' coordinate. No partial line is drawn.
                            If Not points.Any(Function(point) Not IsFinite(point.X) OrElse Not IsFinite(point.Y)) Then
                                If points.Length > 1 Then
                                    g.DrawLines(outline, points)
                                    g.DrawLines(fill, points)
                                End If
                                ' The end dots are centred on each end, a 12 px black disc under
                                ' an 8 px yellow disc (offsets 6 and 4 are the radii). A one-point
                                ' path draws its dot twice and no line.
                                For Each endpoint As PointF In New PointF() {points(0), points(points.Length - 1)}
                                    g.FillEllipse(Brushes.Black, endpoint.X - 6.0F, endpoint.Y - 6.0F, 12.0F, 12.0F)
                                    g.FillEllipse(Brushes.Yellow, endpoint.X - 4.0F, endpoint.Y - 4.0F, 8.0F, 8.0F)
                                Next
                            End If
                        Next
                    End Using
                End Using
            Finally
                g.Restore(state)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the planning submenu at the top of the menu only when exactly one sondeo is selected,
    ''' its group index is in range, the group is not deleted and its source is not unavailable. In
    ''' any other case the menu is left unchanged.
    ''' </summary>
    Private Sub AddSondeoPlanningMenu2D(menu As ContextMenuStrip, mouse As Point)
        Dim selected As List(Of EntityRef) = Proyecto.SelectedEntities.ToList()
        If selected.Count = 1 AndAlso selected(0).Tipo = TipoEntidad.Sondeo Then
            Dim groupIndex As Integer = selected(0).GroupIndex
            If groupIndex >= 0 AndAlso groupIndex < Proyecto.Sondeos.Groups.Count Then
                Dim sondeoGroup As SondeoGroup = Proyecto.Sondeos.Groups(groupIndex)
                Dim source As SondeoDataSourceContext = TryCast(sondeoGroup.DataSourceContext, SondeoDataSourceContext)
                If Not sondeoGroup.Deleted AndAlso Not SondeoSourceAvailability.IsUnavailable(source) Then
                    Dim draft As SondeoPlanningDraft = Proyecto.GetSondeoPlanningDraft(sondeoGroup)
                    ' The right-click position is converted to world coordinates once here. Every
                    ' coordinate item then applies this point, not the position where the item is
                    ' later clicked.
                    Dim world As Point3D = ScreenToWorld(New PointF(mouse.X, mouse.Y))
                    Dim worldCoords As Double() = {world.X, world.Y, world.Z}
                    Dim viewAxes As Integer() = Nothing
                    ' viewAxes lists which world axes the current 2D view can set, by index: 0 is
                    ' E, 1 is N, 2 is Z. A view type that is not XY, XZ or YZ adds no menu.
                    Select Case ViewportState.TipoVista
                        Case TipoVista.XY
                            viewAxes = {0, 1}
                        Case TipoVista.XZ
                            viewAxes = {0, 2}
                        Case TipoVista.YZ
                            viewAxes = {1, 2}
                        Case Else
                            Return
                    End Select
                    Dim planningItem As New ToolStripMenuItem(SondeoPlanningWindow.T("Menu"))
                    Dim axisNames As String() = {"E", "N", "Z"}
                    For Each isStart As Boolean In New Boolean() {True, False}
                        Dim endpoint = If(isStart, draft.Start, draft.End)
                        Dim pointItem As New ToolStripMenuItem(SondeoPlanningWindow.T(If(isStart, "Start", "End")))
                        ' Offers three single axes and three pairs. For example, in an XZ view
                        ' (axes 0 and 2) the enabled items are E, Z and ZE, while N, NE and ZN
                        ' stay disabled.
                        For Each axes As Integer() In New Integer()() {New Integer() {0}, New Integer() {1}, New Integer() {2}, New Integer() {1, 0}, New Integer() {2, 1}, New Integer() {2, 0}}
                            Dim caption As String = String.Concat(axes.Select(Function(axis) axisNames(axis)))
                            ' The current values are appended when at least one listed axis is
                            ' already defined, for example "ZE (z; e)" in the listed order.
                            If axes.Any(Function(axis) PlanningCoordinateDefined(endpoint, axis)) Then
                                caption = caption & " (" & String.Join("; ", axes.Select(Function(axis) FormatPlanningCoordinate(endpoint, axis))) & ")"
                            End If
                            Dim axesItem As New ToolStripMenuItem(caption) With {.Enabled = axes.All(Function(axis) viewAxes.Contains(axis))}
                            ' The For Each variables isStart and axes are new in each iteration,
                            ' so each lambda keeps its own endpoint and axis set.
                            AddHandler axesItem.Click, Sub(sender, args) SetSondeoPlanningCoordinates(groupIndex, draft, source, isStart, axes, worldCoords)
                            pointItem.DropDownItems.Add(axesItem)
                        Next
                        planningItem.DropDownItems.Add(pointItem)
                        Dim resetItem As New ToolStripMenuItem(SondeoPlanningWindow.T(If(isStart, "ResetStart", "ResetEnd")))
                        AddHandler resetItem.Click, Sub(sender, args) ResetSondeoPlanningPoint(groupIndex, draft, source, isStart)
                        planningItem.DropDownItems.Add(resetItem)
                    Next
                    planningItem.DropDownItems.Add(New ToolStripSeparator())
                    Dim defineItem As New ToolStripMenuItem(SondeoPlanningWindow.T("Define"))
                    AddHandler defineItem.Click, Sub(sender, args) ShowSondeoPlanning(groupIndex, draft, source)
                    planningItem.DropDownItems.Add(defineItem)
                    menu.Items.Insert(0, planningItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the planning window modally; the Using block disposes it after it closes.
    ''' </summary>
    Private Sub ShowSondeoPlanning(index As Integer, draft As SondeoPlanningDraft, source As SondeoDataSourceContext)
        Using dialog As New SondeoPlanningWindow(Proyecto, index, draft, source, _darkMode)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the canvas client size and the current ViewportState, so an inactive viewport prints
    ''' its independent view.
    ''' </summary>
    Public Function CreateTechnicalPrintPage() As TechnicalPrintPage
        Return New TechnicalPrintPage(Proyecto, pnlCanvas.ClientSize, ViewportState)
    End Function

    ''' <summary>
    ''' Returns a 32bpp ARGB copy whose pixel bytes have been changed by ToolbarIconPixels.Prepare
    ''' for the current theme.
    ''' </summary>
    Private Function PrepareToolbarBitmap(source As Bitmap) As Bitmap
        Dim result As New Bitmap(source.Width, source.Height, PixelFormat.Format32bppArgb)
        Dim data As BitmapData
        Using canvas As Graphics = Graphics.FromImage(result)
            ' SourceCopy writes the source pixels, alpha included, without blending them over the
            ' blank target.
            canvas.CompositingMode = CompositingMode.SourceCopy
            canvas.DrawImage(source, 0, 0, source.Width, source.Height)
        End Using
        data = result.LockBits(New Rectangle(0, 0, result.Width, result.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            ' The buffer holds 4 bytes per pixel and no row padding, which matches a 32bpp row
            ' stride. For example, a 16×16 icon gives 1024 bytes.
            Dim pixels(result.Width * result.Height * 4 - 1) As Byte
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
            pixels = ToolbarIconPixels.Prepare(pixels, result.Width, result.Height, _darkMode)
            Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        Finally
            ' The bits are unlocked in Finally, so the bitmap is released even if Prepare throws.
            result.UnlockBits(data)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds four top-level items in this order: Inside, Outside, ActivateInside and
    ''' ActivateOutside. The key is "" or "Activate" followed by Inside or Outside. Each item has
    ''' one entry per kind: Capa, Sondeo, Bloque and Punto.
    ''' </summary>
    Private Sub AddUnitDeactivationFinishMenus(menu As ContextMenuStrip)
        For Each activate As Boolean In New Boolean() {False, True}
            For Each inside As Boolean In New Boolean() {True, False}
                Dim item As New ToolStripMenuItem(ClosedLineUnitDeactivation.T(If(activate, "Activate", "") & If(inside, "Inside", "Outside")))
                For Each kind As TipoEntidad In New TipoEntidad() {TipoEntidad.Capa, TipoEntidad.Sondeo, TipoEntidad.Bloque, TipoEntidad.Punto}
                    item.DropDownItems.Add(ClosedLineUnitDeactivation.T(kind.ToString()), Nothing, Sub(sender, args) DeactivateDrawingUnits(kind, inside, activate))
                Next
                menu.Items.Add(item)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when the drawn contour gives no clip volume. A Nothing command means no unit
    ''' would change, and the user is told so.
    ''' </summary>
    Private Sub DeactivateDrawingUnits(kind As TipoEntidad, inside As Boolean, Optional activate As Boolean = False)
        Dim volume As PrismClipVolume = CreateDrawingClipVolume()
        If volume IsNot Nothing Then
            Dim title As String = ClosedLineUnitDeactivation.T(If(activate, "Activate", "") & If(inside, "Inside", "Outside"))
            Try
                Dim command As UnitDeactivationCommand = ClosedLineUnitDeactivation.BuildCommand(Proyecto, volume, kind, inside, activate)
                If command Is Nothing Then
                    MessageBox.Show(ClosedLineUnitDeactivation.T("NoChanges"), title)
                    Return
                End If
                Proyecto.EjecutarComando(command)
                ' After the command runs, the pending polyline tool input is cancelled and the
                ' canvas is repainted.
                _polyTool.CancelAll()
                pnlCanvas.Invalidate()
            Catch ex As ArgumentException
                MessageBox.Show(ClosedLineClipOperations.T("InvalidContour"), title)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The whole ARGB integer becomes the colour, alpha in the high byte. The renderer, when there
    ''' is one, and the panel both get it before the scene frame is reset and redrawn.
    ''' </summary>
    Public Sub SetViewBackgroundColor(argb As Integer)
        Dim color As Color = Color.FromArgb(argb)
        _renderer?.SetBackgroundColor(argb)
        pnlCanvas.BackColor = color
        ResetSceneFrame()
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Can be called from a worker thread. The call is posted to the UI thread without waiting and
    ''' only once the handle exists; otherwise it is dropped, as it is when the form is disposing.
    ''' </summary>
    Private Sub OnTriangulacionModificada(groupIndex As Integer)
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            If IsHandleCreated Then
                BeginInvoke(New Action(Of Integer)(AddressOf OnTriangulacionModificada), groupIndex)
            End If
            Return
        End If
        RefrescarDibujo()
    End Sub

    ''' <summary>
    ''' Sets the theme on the top-level strip. Submenus are re-themed on every Opening because their
    ''' items are added after this call.
    ''' </summary>
    Private Sub AplicarTemaMenuContextual(menu As ContextMenuStrip)
        If menu IsNot Nothing Then
            menu.ShowImageMargin = False
            menu.ShowCheckMargin = False
            If _darkMode Then
                menu.BackColor = Color.FromArgb(45, 45, 48)
                menu.ForeColor = Color.FromArgb(240, 240, 240)
            Else
                menu.BackColor = SystemColors.Control
                menu.ForeColor = SystemColors.ControlText
            End If
            menu.RenderMode = ToolStripRenderMode.Professional
            menu.Renderer = New ToolStripProfessionalRenderer(New ContextMenuColorTable(_darkMode))
            AddHandler menu.Opening, Sub(sender, args) AplicarTemaSubmenus(menu)
        End If
    End Sub

    ''' <summary>
    ''' Copies the parent's colours and renderer to every item and every dropdown that has items,
    ''' recursing down each level.
    ''' </summary>
    Private Sub AplicarTemaSubmenus(menu As ToolStrip)
        For Each item As ToolStripItem In menu.Items
            item.ForeColor = menu.ForeColor
            Dim dropDownItem As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
            If dropDownItem IsNot Nothing AndAlso dropDownItem.HasDropDownItems Then
                dropDownItem.DropDown.BackColor = menu.BackColor
                dropDownItem.DropDown.ForeColor = menu.ForeColor
                dropDownItem.DropDown.Renderer = menu.Renderer
                AplicarTemaSubmenus(dropDownItem.DropDown)
            End If
        Next
    End Sub


End Class
