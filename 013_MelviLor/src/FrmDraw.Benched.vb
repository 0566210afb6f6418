Imports GalvaRo.Earthworks.BenchedSurface
Imports GarmeRen
Imports RMFreeCore.Models

''' <summary>
''' FrmDraw members that its other pieces call and none held. First the choice of the starting
''' vertex of a benched surface in the 2D view, as the 3D view does it: the startable vertices of
''' the line are marked, the edges show the walking direction, and a click on a vertex raises
''' BenchedSurfaceStartSelected; after the start, the line stays drawn as reference. Then the
''' drillhole and block entries of the 2D context menu.
''' </summary>
Partial Public Class FrmDraw
    Inherits Form

    Private _benchedPolyline As OrderedPolyline3D
    Private _benchedReferencePolyline As OrderedPolyline3D

    Public Event BenchedSurfaceStartSelected As BenchedSurfaceStartSelectedEventHandler
    Public Event BenchedSurfaceSelectionCanceled As BenchedSurfaceSelectionCanceledEventHandler

    Public ReadOnly Property IsSelectingBenchedSurfaceVertex As Boolean
        Get
            Return _benchedPolyline IsNot Nothing
        End Get
    End Property

    Public Sub BeginBenchedSurfaceVertexSelection(groupIndex As Integer, line As OrderedPolyline3D)
        CancelPan()
        CancelSectionDrawing()
        If Proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= Proyecto.Lineas.Groups.Count OrElse
           Proyecto.Lineas.Groups(groupIndex).Deleted Then
            Throw New ArgumentException("Línea de partida no disponible.")
        End If
        ' A closed line needs at least 3 vertices and an open line at least 2.
        If line Is Nothing OrElse line.Count < If(line.IsClosed, 3, 2) Then
            Throw New ArgumentException("Seleccione una línea con suficientes vértices.")
        End If

        CancelBenchedSurfaceVertexSelection(False)
        CancelarDibujoPolilinea()
        _benchedPolyline = line
        _benchedSourceGroup = groupIndex
        _benchedHoverVertex = -1
        ' Any change of the project or of the selection ends the choice.
        AddHandler Proyecto.ProyectoModificado, AddressOf OnBenchedSourceChanged
        AddHandler Proyecto.SelectionChanged, AddressOf OnBenchedSelectionChanged
        pnlCanvas.Cursor = Cursors.Cross
        pnlCanvas.Invalidate()
    End Sub

    Public Sub CancelBenchedSurfaceVertexSelection(Optional notify As Boolean = True)
        Dim wasActive = IsSelectingBenchedSurfaceVertex
        If Proyecto IsNot Nothing Then
            RemoveHandler Proyecto.ProyectoModificado, AddressOf OnBenchedSourceChanged
            RemoveHandler Proyecto.SelectionChanged, AddressOf OnBenchedSelectionChanged
        End If
        _benchedPolyline = Nothing
        _benchedSourceGroup = -1
        _benchedHoverVertex = -1
        _benchedReferencePolyline = Nothing
        _benchedReferenceVertex = -1
        If wasActive Then pnlCanvas.Cursor = Cursors.Default
        pnlCanvas.Invalidate()
        If wasActive AndAlso notify Then RaiseEvent BenchedSurfaceSelectionCanceled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Draws the line a surface was started from, with its start vertex highlighted.</summary>
    Public Sub ShowBenchedSurfaceReference(line As OrderedPolyline3D, startIndex As Integer)
        CancelBenchedSurfaceVertexSelection(False)
        _benchedReferencePolyline = line
        _benchedReferenceVertex = startIndex
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>Centres the view on the points and fits them, as FocusLiveMachines does.</summary>
    Public Sub FocusBenchedSurfaceDiagnostic(points As IEnumerable(Of Point3D))
        Dim pts = points.ToArray()
        If Proyecto Is Nothing OrElse pts.Length = 0 OrElse ViewportState.TipoVista = TipoVista.D3 Then Return
        ' The horizontal and vertical screen axes of the view: X/Y, X/Z or Y/Z.
        Dim across = pts.Select(Function(p) If(ViewportState.TipoVista = TipoVista.YZ, p.Y, p.X)).ToArray()
        Dim up = pts.Select(Function(p) If(ViewportState.TipoVista = TipoVista.XY, p.Y, p.Z)).ToArray()
        With ViewportState
            .OrigenX = (across.Min() + across.Max()) / 2
            .OrigenY = (up.Min() + up.Max()) / 2
            .OffsetX = pnlCanvas.ClientSize.Width / 2
            .OffsetY = pnlCanvas.ClientSize.Height / 2
            ' A span of at least 10 keeps a single point from zooming in without limit.
            Dim span = Math.Max(Math.Max(across.Max() - across.Min(), up.Max() - up.Min()), 10)
            .Zoom = Math.Max(0.000001, Math.Min(pnlCanvas.ClientSize.Width, pnlCanvas.ClientSize.Height) / (span * 1.25))
        End With
        pnlCanvas.Invalidate()
    End Sub

    Private Sub OnBenchedSourceChanged()
        CancelBenchedSurfaceVertexSelection()
    End Sub

    Private Sub OnBenchedSelectionChanged(sender As Object, e As ProyectoGeom.SelectionChangedEventArgs)
        CancelBenchedSurfaceVertexSelection()
    End Sub

    ''' <summary>The startable vertex within 15 pixels of the location (the later one on a tie), or -1.</summary>
    Private Function FindBenchedVertex(location As Point) As Integer
        Dim index = -1
        Dim bestDistance As Double = 15.0 * 15.0
        If _benchedPolyline Is Nothing Then Return index
        For i = 0 To _benchedPolyline.Count - 1
            If Not _benchedPolyline.CanStartAt(i) Then Continue For
            Dim screen = EditProjectPoint(_benchedPolyline.Vertices(i))
            Dim distance As Double = (location.X - screen.X) ^ 2 + (location.Y - screen.Y) ^ 2
            If distance > bestDistance Then Continue For
            index = i
            bestDistance = distance
        Next
        Return index
    End Function

    ''' <summary>A left click on a startable vertex starts the surface there; other clicks go on to the other tools.</summary>
    Private Function HandleBenchedSurfaceMouseDown(e As MouseEventArgs) As Boolean
        If Not IsSelectingBenchedSurfaceVertex OrElse e.Button <> MouseButtons.Left Then Return False
        Dim index = FindBenchedVertex(e.Location)
        If index < 0 Then Return False
        ' The request is built before cancelling, which clears the line and the group.
        Dim request As New BenchedSurfaceStartRequest(Proyecto, _benchedSourceGroup, _benchedPolyline, index)
        CancelBenchedSurfaceVertexSelection(False)
        RaiseEvent BenchedSurfaceStartSelected(Me, request)
        Return True
    End Function

    Private Sub UpdateBenchedSurfaceHover(location As Point)
        If Not IsSelectingBenchedSurfaceVertex Then Return
        Dim index = FindBenchedVertex(location)
        If index = _benchedHoverVertex Then Return
        _benchedHoverVertex = index
        pnlCanvas.Invalidate()
    End Sub

    Private Sub DrawBenchedSurfaceVertexSelection(g As Graphics)
        ' Outside the choice, the reference line is drawn with its start vertex highlighted.
        Dim line = If(_benchedPolyline, _benchedReferencePolyline)
        If line Is Nothing Then Return
        Dim hoverIndex = If(IsSelectingBenchedSurfaceVertex, _benchedHoverVertex, _benchedReferenceVertex)
        Dim screen = line.Vertices.Select(Function(p) EditProjectPoint(p)).ToArray()
        Using edgePen As New Pen(Color.DeepSkyBlue, 2), hoverPen As New Pen(Color.DarkOrange, 2)
            For i = 0 To line.EdgeCount - 1
                Dim p = screen(i), q = screen((i + 1) Mod line.Count)
                ' An open line hovered at its last vertex shows the arrows reversed, the walking
                ' direction from that end.
                If Not line.IsClosed AndAlso hoverIndex = line.Count - 1 Then Dim swap = p : p = q : q = swap
                Dim dx = q.X - p.X, dy = q.Y - p.Y
                Dim length = Math.Sqrt(dx * dx + dy * dy)
                ' Edges shorter than 32 px get no arrow: a 22 px shaft about the midpoint, with a
                ' head 8 px back and 4 px to each side.
                If length <= 32 Then Continue For
                Dim ux = CSng(dx / length), uy = CSng(dy / length)
                Dim mid As New PointF((p.X + q.X) / 2, (p.Y + q.Y) / 2)
                Dim tip As New PointF(mid.X + 11 * ux, mid.Y + 11 * uy)
                g.DrawLine(edgePen, mid.X - 11 * ux, mid.Y - 11 * uy, tip.X, tip.Y)
                g.DrawLine(edgePen, tip.X, tip.Y, tip.X - 8 * ux + 4 * uy, tip.Y - 8 * uy - 4 * ux)
                g.DrawLine(edgePen, tip.X, tip.Y, tip.X - 8 * ux - 4 * uy, tip.Y - 8 * uy + 4 * ux)
            Next
            For i = 0 To line.Count - 1
                If Not line.CanStartAt(i) Then Continue For
                Dim radius = If(i = hoverIndex, 9.0F, 6.5F)
                Dim box As New RectangleF(screen(i).X - radius, screen(i).Y - radius, 2 * radius, 2 * radius)
                g.FillEllipse(Brushes.White, box)
                g.DrawEllipse(If(i = hoverIndex, hoverPen, edgePen), box)
            Next
        End Using
    End Sub

    ' ===== Drillhole and block entries of the 2D context menu =====

    Private Sub ShowSondeoInformation(sondeo As Sondeo, group As SondeoGroup, view As String)
        Select Case view
            Case "Lithology" : SondeoInformationWindow.ShowLithology(sondeo, group, Handle, Proyecto)
            Case "Assays" : SondeoInformationWindow.ShowSamples(sondeo, group, Handle, Proyecto)
            Case "Zones" : SondeoInformationWindow.ShowZones(sondeo, group, Handle, Proyecto)
            Case "Collar" : SondeoInformationWindow.ShowSituation(sondeo, group, Handle, Proyecto)
            Case "Combined" : SondeoInformationWindow.ShowCombined(sondeo, group, Handle, Proyecto)
        End Select
    End Sub

    Private Sub ToggleSondeoActivity(sondeo As Sondeo, group As SondeoGroup, activate As Boolean, description As String)
        If UnitActivityOperations.SetSondeoActive(Proyecto, sondeo, activate, description) Then pnlCanvas.Invalidate()
    End Sub

    Private Shared Function PlanningCoordinateDefined(endpoint As Double?(), axis As Integer) As Boolean
        Return endpoint(axis).HasValue
    End Function

    Private Shared Function FormatPlanningCoordinate(endpoint As Double?(), axis As Integer) As String
        Return If(endpoint(axis).HasValue, endpoint(axis).Value.ToString("F2"), "-")
    End Function

    ''' <summary>Sets the chosen axes of the start or end point to the position where the menu opened.</summary>
    Private Sub SetSondeoPlanningCoordinates(groupIndex As Integer, draft As SondeoPlanningDraft, source As SondeoDataSourceContext,
                                             isStart As Boolean, axes As Integer(), worldCoords As Double())
        Dim endpoint = If(isStart, draft.Start, draft.End)
        For Each axis In axes
            endpoint(axis) = worldCoords(axis)
        Next
        pnlCanvas.Invalidate()
    End Sub

    Private Sub ResetSondeoPlanningPoint(groupIndex As Integer, draft As SondeoPlanningDraft, source As SondeoDataSourceContext, isStart As Boolean)
        draft.Reset(isStart)
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>The block under the cursor, the one nearest the viewer, offers its sections window.</summary>
    Private Sub AddBlockSectionsMenu2D(menu As ContextMenuStrip, mouse As Point)
        If ViewportState.TipoVista = TipoVista.D3 Then Return
        Dim block = BlockSectionHitTest.FindNearest(Proyecto, New PointF(mouse.X, mouse.Y), AddressOf EditProjectPoint, AddressOf ViewDepth)
        If Not block.HasValue Then Return
        Dim anchor = block.Value
        menu.Items.Add(New ToolStripSeparator())
        AddHandler menu.Items.Add(BlockSectionsWindow.T("BlockSections")).Click, Sub() Proyecto.ShowBlockSections(Handle, anchor, _darkMode)
    End Sub

    ''' <summary>Distance from the viewer along the view direction; the sides mirror as in WorldToScreen.</summary>
    Private Function ViewDepth(p As Point3D) As Double
        Select Case ViewportState.TipoVista
            Case TipoVista.XY : Return If(ViewportState.Lado = LadoVista.Inferior, p.Z, -p.Z)
            Case TipoVista.XZ : Return If(ViewportState.Lado = LadoVista.Norte, -p.Y, p.Y)
            Case Else : Return If(ViewportState.Lado = LadoVista.Oeste, p.X, -p.X)
        End Select
    End Function
End Class
