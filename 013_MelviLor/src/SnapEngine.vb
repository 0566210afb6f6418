' Finds the nearest snappable world point to a mouse position. It works either in a 2D
' orthographic panel (TrySnap, FindSnap) or in a 3D view whose projection the caller supplies
' (FindSnap3D). Each search starts with the pixel tolerance as the best distance and hands
' best/distance ByRef to helper checks, so each later candidate replaces the current one only when
' strictly closer. In 2D, large point sets go through CheckIndexedPoints, which keeps per-project
' spatial indexes in a weak table keyed by the project and empties that cache when the geometry
' revision or view changes. Borehole and 3D candidates are checked one at a time; the result is
' Nothing when nothing lies within tolerance.
Imports System.Runtime.CompilerServices
Imports GarmeRen

Public Class SnapEngine
    ''' <summary>
    ''' Project whose geometry, view state and snap settings are read on every call; also the key
    ''' into the shared Indexes table.
    ''' </summary>
    Private ReadOnly _proj As ProyectoGeom

    ''' <summary>
    ''' Cache for one project: Revision and View record what the stored indexes were built for, and
    ''' any mismatch empties Entries. Entries is keyed by the kind number passed to
    ''' CheckIndexedPoints (0 to 5 in TrySnap).
    ''' </summary>
    Private Class ProjectIndexes
        Public Revision As Long = -1
        Public View As TipoVista = TipoVista.D3
        Public Entries As New Dictionary(Of Integer, IndexEntry)
    End Class

    ''' <summary>
    ''' Source and Count identify the collection instance and id count an index was built over, so a
    ''' different list object or size forces a rebuild even when the revision and view are
    ''' unchanged.
    ''' </summary>
    Private Class IndexEntry
        Public Source As Object
        Public Count As Integer
        Public Index As ProjectedPointIndex
    End Class

    ''' <summary>
    ''' Attaches the cache to each project without keeping the project alive, and is shared by every
    ''' SnapEngine that works on the same project.
    ''' </summary>
    Private Shared ReadOnly Indexes As New ConditionalWeakTable(Of ProyectoGeom, ProjectIndexes)()

    ''' <summary>
    ''' Drops all cached indexes of a project; the next CheckIndexedPoints call rebuilds them from
    ''' scratch.
    ''' </summary>
    Friend Shared Sub ReleaseProjectIndex(project As ProyectoGeom)
        Indexes.Remove(project)
    End Sub

    ''' <summary>
    ''' Items are addressed by ids 0 to count-1: getPoint maps an id to a world point and enabled
    ''' filters it. best and bestDistance are replaced only when a candidate is closer than the
    ''' distance passed in.
    ''' </summary>
    Private Sub CheckIndexedPoints(kind As Integer, source As Object, count As Integer,
                                   getPoint As Func(Of Integer, Point3D), enabled As Func(Of Integer, Boolean),
                                   mouse As Point, view As TipoVista, ByRef best As SnapResult,
                                   ByRef bestDistance As Double)
        ' Returns before touching the cache, so an empty collection never creates an entry.
        If count = 0 Then Return

        Dim projectIndexes = Indexes.GetOrCreateValue(_proj)
        ' Any geometry edit (new revision) or view change invalidates every kind at once, because
        ' each index stores points already projected for one view.
        If projectIndexes.Revision <> _proj.GeometryRevision OrElse projectIndexes.View <> view Then
            projectIndexes.Entries.Clear()
            projectIndexes.Revision = _proj.GeometryRevision
            projectIndexes.View = view
        End If

        Dim entry As IndexEntry = Nothing
        ' An index is reused only for the same kind, the same source reference and the same count;
        ' coordinate edits that keep the count rely on GeometryRevision to force the rebuild.
        If Not projectIndexes.Entries.TryGetValue(kind, entry) OrElse entry.Source IsNot source OrElse entry.Count <> count Then
            entry = New IndexEntry With {
                .Source = source,
                .Count = count,
                .Index = New ProjectedPointIndex(count, getPoint, view)}
            projectIndexes.Entries(kind) = entry
        End If

        Dim viewState = _proj.Vista
        ' A zero, negative, infinite or NaN zoom would make the world centre and radius below
        ' meaningless; the index is still built and cached before this exit.
        If viewState.Zoom <= 0 OrElse Double.IsInfinity(viewState.Zoom) = True OrElse Double.IsNaN(viewState.Zoom) = True Then Return

        ' Same three mirrored side settings as in WorldToPanel, where the horizontal panel axis is
        ' negated.
        Dim lado = ((view = TipoVista.XY AndAlso viewState.Lado = LadoVista.Inferior) OrElse
                    (view = TipoVista.XZ AndAlso viewState.Lado = LadoVista.Norte) OrElse
                    (view = TipoVista.YZ AndAlso viewState.Lado = LadoVista.Oeste))
        ' Inverts WorldToPanel: panel x = ±(worldX - OrigenX) * Zoom + OffsetX. Example: zoom 2,
        ' OffsetX 100, OrigenX 10, mouse x 140 gives 20 + 10 = 30, or -20 + 10 = -10 when
        ' mirrored.
        Dim centerX = (mouse.X - viewState.OffsetX) / viewState.Zoom
        If lado Then
            centerX = -centerX
        End If
        centerX += viewState.OrigenX
        ' Panel y grows downward, hence OffsetY - mouse.Y. Example: OffsetY 200, mouse y 150, zoom
        ' 2, OrigenY 5 gives 25 + 5 = 30.
        Dim centerY = (viewState.OffsetY - mouse.Y) / viewState.Zoom + viewState.OrigenY
        ' VB lambdas cannot use ByRef parameters, so the running best is kept in locals captured
        ' by the callback and copied back afterwards.
        Dim localBest As SnapResult = best
        Dim localDistance As Double = bestDistance
        Dim bestIndex = -1
        ' Half-width of the search square in world units; the extra pixel covers the integer
        ' rounding in WorldToPanel. Example: bestDistance 8 px at zoom 2 gives 4.5.
        Dim radius = (bestDistance + 1.0) / viewState.Zoom

        ' The callback receives candidate ids near the centre; each one is re-checked below, so
        ' the final choice depends only on the exact tests.
        entry.Index.Query(centerX, centerY, radius,
            Sub(id)
                If Not enabled(id) Then Exit Sub

                Dim v As Point3D = getPoint(id)
                ' Picks the two world axes the view shows: XY uses (X, Y), XZ uses (X, Z), YZ uses
                ' (Y, Z). centerX is already back in unmirrored world units, so the raw coordinate
                ' compares directly.
                Dim coord1 = If(view = TipoVista.YZ, v.Y, v.X)
                Dim coord2 = If(view = TipoVista.XY, v.Y, v.Z)
                If Math.Abs(coord1 - centerX) > radius OrElse Math.Abs(coord2 - centerY) > radius Then Exit Sub

                ' The decision uses the same panel projection and pixel distance as CheckPoint, so
                ' indexed and unindexed categories compete on equal terms.
                Dim p = WorldToPanel(v, view)
                Dim d = Distance(p, mouse)
                ' On an exact tie the lower id wins, but only after this call has accepted a
                ' candidate (bestIndex >= 0), so the order of ids from Query does not change the
                ' result. A tie with the distance inherited from an earlier category does not
                ' replace it.
                If d < localDistance OrElse (bestIndex >= 0 AndAlso d = localDistance AndAlso id < bestIndex) Then
                    localBest = New SnapResult With {.WorldPoint = v, .IsValid = True}
                    localDistance = d
                    bestIndex = id
                End If
            End Sub)

        ' Publishes the local winner back through the ByRef parameters for the next category.
        best = localBest
        bestDistance = localDistance
    End Sub

    ''' <summary>
    ''' No index is built here; caches are created lazily on the first indexed query for the
    ''' project.
    ''' </summary>
    Public Sub New(proj As ProyectoGeom)
        _proj = proj
    End Sub

    ' ------------------------------------------------------------------
    ' MAIN API
    ' ------------------------------------------------------------------
    Public Function TrySnap(mousePx As Point,
                        view As TipoVista,
                        snapDistPx As Double,
                        Optional allGeometry As Boolean = False) As SnapResult

        Dim best As SnapResult = Nothing
        ' Starting at the tolerance means a candidate exactly snapDistPx away is rejected, because
        ' every check uses a strict less-than.
        Dim bestDist As Double = snapDistPx   ' tolerance IS the initial best

        ' ===========================================================
        ' 2D SNAP    (iXY / iXZ / iYZ)
        ' ===========================================================
        If allGeometry OrElse _proj.Snap.SnapLines Then

            '---- Line segment ENDPOINTS -----------------------------
            Dim lines = _proj.Lineas
            ' Kind 0 uses two ids per segment: an even id is the start of segment id \ 2 and an
            ' odd id is its end. Example: id 7 is the end point of segment 3.
            CheckIndexedPoints(0, lines.Segments, lines.Segments.Count * 2,
                               Function(i) If(i Mod 2 = 0, lines.Segments(i \ 2).StartPoint, lines.Segments(i \ 2).EndPoint),
                               Function(i)
                                   ' A segment counts only when its group is visible, active and
                                   ' not deleted.
                                   Dim gr = lines.Groups(lines.Segments(i \ 2).GroupIndex)
                                   Return gr.Visible AndAlso gr.Active AndAlso Not gr.Deleted
                               End Function,
                               mousePx, view, best, bestDist)

        End If

        If allGeometry OrElse _proj.Snap.SnapSurfaces Then

            '---- Linear surfaces ------------------------------------
            Dim surfaces = _proj.Superficies
            ' Kind 1 uses the same two-ids-per-segment scheme for surface segments.
            CheckIndexedPoints(1, surfaces.Segments, surfaces.Segments.Count * 2,
                               Function(i) If(i Mod 2 = 0, surfaces.Segments(i \ 2).StartPoint, surfaces.Segments(i \ 2).EndPoint),
                               Function(i)
                                   Dim gr = surfaces.Groups(surfaces.Segments(i \ 2).GroupIndex)
                                   Return gr.Visible AndAlso gr.Active AndAlso Not gr.Deleted
                               End Function,
                               mousePx, view, best, bestDist)

        End If

        If allGeometry OrElse _proj.Snap.SnapTriangles Then

            '---- Triangulations -------------------------------------
            Dim triangles = _proj.Triangulos
            ' Kind 2 uses three ids per triangle, with id Mod 3 choosing V0, V1 or V2 in the
            ' shared Vertices list. Example: id 5 is triangle 1, V2. A vertex shared by several
            ' triangles appears under several ids, and the tie rule keeps the lowest.
            CheckIndexedPoints(2, triangles.Triangles, triangles.Triangles.Count * 3,
                               Function(i)
                                   Dim triangle = triangles.Triangles(i \ 3)
                                   Return triangles.Vertices(If(i Mod 3 = 0, triangle.V0, If(i Mod 3 = 1, triangle.V1, triangle.V2))).Position
                               End Function,
                               Function(i)
                                   Dim gr = triangles.Groups(triangles.Triangles(i \ 3).GroupIndex)
                                   Return gr.Visible AndAlso gr.Active AndAlso Not gr.Deleted
                               End Function,
                               mousePx, view, best, bestDist)

        End If

        ' ===========================================================
        ' NOTA / PUNTO SIMPLE  (2D)
        ' ===========================================================
        If allGeometry OrElse _proj.Snap.SnapPoints Then

            Dim notes = _proj.Notas
            ' Kind 3: one id per note. In 2D notes follow SnapPoints, while FindSnap3D considers
            ' them only when allGeometry is set.
            CheckIndexedPoints(3, notes.Notes, notes.Notes.Count,
                               Function(i) notes.Notes(i).Position,
                               Function(i)
                                   Dim gr = notes.Groups(notes.Notes(i).GroupIndex)
                                   Return gr.Visible AndAlso gr.Active AndAlso Not gr.Deleted
                               End Function,
                               mousePx, view, best, bestDist)

            Dim points = _proj.Puntos
            CheckIndexedPoints(4, points.Points, points.Points.Count,
                               Function(i) points.Points(i).Position,
                               Function(i)
                                   Dim gr = points.Groups(points.Points(i).GroupIndex)
                                   ' Points also need their own Active flag, besides the group
                                   ' checks.
                                   Return points.Points(i).Active AndAlso gr.Visible AndAlso gr.Active AndAlso Not gr.Deleted
                               End Function,
                               mousePx, view, best, bestDist)

        End If

        ' Borehole intervals are not indexed; each endpoint is checked directly, and only in
        ' groups that draw lithology.
        If allGeometry OrElse _proj.Snap.SnapGeo Then

            '---- Borehole intervals --------------------------------
            For i = 0 To _proj.Sondeos.Groups.Count - 1
                Dim gr = _proj.Sondeos.Groups(i)
                ' Null groups and groups with lithology drawing off are skipped entirely.
                If gr Is Nothing OrElse Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active OrElse Not gr.DrawLithology Then Continue For
                For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                    If sd Is Nothing OrElse sd.Lithologias Is Nothing Then Continue For
                    For Each iv In sd.Lithologias
                        If iv Is Nothing Then Continue For
                        CheckPoint(iv.PuntoInicio, mousePx, view, best, bestDist)
                        CheckPoint(iv.PuntoFin, mousePx, view, best, bestDist)
                    Next
                Next
            Next

        End If

        If allGeometry OrElse _proj.Snap.SnapBarras Then

            '---- Assay intervals -----------------------------------
            For i = 0 To _proj.Sondeos.Groups.Count - 1
                Dim gr = _proj.Sondeos.Groups(i)
                ' Assay endpoints are considered only for groups that draw assays.
                If gr Is Nothing OrElse Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active OrElse Not gr.DrawAssays Then Continue For
                For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                    If sd Is Nothing OrElse sd.Assays Is Nothing Then Continue For
                    For Each asy In sd.Assays
                        If asy Is Nothing Then Continue For
                        CheckPoint(asy.PuntoInicio, mousePx, view, best, bestDist)
                        CheckPoint(asy.PuntoFin, mousePx, view, best, bestDist)
                    Next
                Next
            Next

        End If

        ' ===========================================================
        ' BOREHOLE START / END POINTS
        ' ===========================================================
        For i = 0 To _proj.Sondeos.Groups.Count - 1
            ' Borehole first and last path points are checked whatever the snap settings are, for
            ' every visible, active, non-deleted group.
            Dim gr = _proj.Sondeos.Groups(i)
            If gr Is Nothing OrElse Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active Then Continue For
            For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                If sd Is Nothing OrElse sd.Puntos3D Is Nothing OrElse sd.Puntos3D.Count = 0 Then Continue For
                CheckPoint(sd.Puntos3D(0), mousePx, view, best, bestDist)
                ' A one-point borehole is checked once, not twice.
                If sd.Puntos3D.Count > 1 Then CheckPoint(sd.Puntos3D(sd.Puntos3D.Count - 1), mousePx, view, best, bestDist)
            Next
        Next

        ' ===========================================================
        ' BLOCKS (2D)
        ' ===========================================================
        If allGeometry Then
            Dim blocks = _proj.Bloques
            ' Kind 5 uses nine ids per block: i Mod 9 from 0 to 7 selects a corner and 8 selects
            ' the centre. Example: id 20 is block 2, corner 2.
            CheckIndexedPoints(5, blocks.Blocks, blocks.Blocks.Count * 9,
                               Function(i) MeasurementBlockPoint(blocks.Blocks(i \ 9), i Mod 9),
                               Function(i)
                                   Dim block As BlockEntity = blocks.Blocks(i \ 9)
                                   Dim gr = blocks.Groups(block.GroupIndex)
                                   ' Also requires the block to be active and displayed by its
                                   ' group.
                                   Return block.Active AndAlso gr.Visible AndAlso gr.Active AndAlso Not gr.Deleted AndAlso gr.IsBlockDisplayed(block)
                               End Function,
                               mousePx, view, best, bestDist)

            ' Every path vertex of visible boreholes, including the endpoints already checked;
            ' repeats cannot change the result because equal distances never replace.
            For Each p3 In MeasurementBoreholePoints()
                CheckPoint(p3, mousePx, view, best, bestDist)
            Next
        End If

        ' ---- Return the found point --------------------------------
        If best IsNot Nothing Then best.IsValid = True
        ' Nothing when no candidate was closer than snapDistPx.
        TrySnap = best

    End Function

    ' Checks one world point against the mouse position
    Private Sub CheckPoint(p3 As Point3D,
                           mousePx As Point,
                           view As TipoVista,
                           ByRef best As SnapResult,
                           ByRef bestDist As Double)
        '   Point on the panel
        Dim p = WorldToPanel(p3, view)
        '   Distance to the mouse
        Dim d = Distance(p, mousePx)
        '   Closer point found
        If d < bestDist Then
            ' Strict comparison: a point at the same distance as the current best keeps the
            ' earlier one.
            bestDist = d
            best = New SnapResult With {.WorldPoint = p3, .IsValid = True}
        End If
    End Sub


    ' ======================================================================
    '  Public : 2D snapping for a world point
    ' ----------------------------------------------------------------------
    Public Function FindSnap(pWorld As Point3D, vista As TipoVista) As SnapResult

        ' Convert world point → panel point
        Dim pPantalla As Point = WorldToPanel(pWorld, vista)
        ' Projects the world point into the panel and snaps around that spot with the view's
        ' tolerance. allGeometry stays False, so only enabled categories plus borehole endpoints
        ' are searched.
        Return TrySnap(pPantalla, vista, _proj.Vista.SnapTolerancePx)

    End Function

    ' ======================================================================
    '  Helper: 2D world to panel conversion
    ' ----------------------------------------------------------------------
    Private Function WorldToPanel(p As Point3D, vista As TipoVista) As Point

        ' ---- Projection World  →  Panel, with zoom and offset --------
        Dim a = _proj.Vista
        ' Any TipoVista other than the three listed leaves x and y at zero.
        Dim x As Double
        Dim y As Double

        Select Case vista
            ' OrigenX and OrigenY are the panel origin along whichever two world axes the view
            ' shows.
            Case TipoVista.XY : x = p.X - a.OrigenX : y = p.Y - a.OrigenY
            Case TipoVista.XZ : x = p.X - a.OrigenX : y = p.Z - a.OrigenY
            Case TipoVista.YZ : x = p.Y - a.OrigenX : y = p.Z - a.OrigenY
        End Select
        ' These three side settings negate the horizontal coordinate; CheckIndexedPoints applies
        ' the same rule in reverse.
        If vista = TipoVista.XY AndAlso a.Lado = LadoVista.Inferior OrElse
           vista = TipoVista.XZ AndAlso a.Lado = LadoVista.Norte OrElse
           vista = TipoVista.YZ AndAlso a.Lado = LadoVista.Oeste Then
            x = -x
        End If

        ' Screen y is flipped and CInt rounds to the nearest integer. Example: x 10, zoom 2,
        ' OffsetX 100 gives 120; y 30, zoom 2, OffsetY 200 gives 140.
        Dim sx As Integer = CInt(x * a.Zoom + a.OffsetX)
        Dim sy As Integer = CInt(-y * a.Zoom + a.OffsetY)
        Return New Point(sx, sy)
    End Function

    ' ======================================================================
    '  Euclidean distance in pixels between two points
    ' ----------------------------------------------------------------------
    Private Function Distance(a As Point, b As Point) As Double
        ' Converting to Double before subtracting keeps the differences and their squares out of
        ' Integer arithmetic, so large pixel gaps cannot overflow.
        Dim dx As Double = CDbl(a.X) - b.X
        Dim dy As Double = CDbl(a.Y) - b.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' True when nothing is excluded, or when at least one visible, active, non-deleted group of
    ''' the kind is not in the set. It only decides whether a whole category is scanned; the loops
    ''' below do not consult excludedGroups per point.
    ''' </summary>
    Private Function HasSnapTargetGroup(kind As TipoEntidad, excluded As ISet(Of EntityRef)) As Boolean
        If excluded Is Nothing OrElse excluded.Count = 0 Then Return True

        Dim groups = _proj.GetGroups(kind)
        For i = 0 To groups.Count - 1
            Dim gr = groups(i)
            If gr Is Nothing OrElse Not gr.Visible OrElse Not gr.Active OrElse gr.Deleted Then Continue For
            ' Membership depends on the set's equality for EntityRef built from Tipo and
            ' GroupIndex.
            If Not excluded.Contains(New EntityRef With {.Tipo = kind, .GroupIndex = i}) Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' The caller's worldToScreen defines the projection, and the optional accept filter sees
    ''' entity type, group index and world point. Every candidate is scanned linearly; the 2D
    ''' indexes are not used here.
    ''' </summary>
    Public Function FindSnap3D(mouseScreen As System.Windows.Point,
                               worldToScreen As Func(Of Point3D, System.Windows.Point),
                               snapTolerancePx As Double,
                               Optional accept As Func(Of TipoEntidad, Integer, Point3D, Boolean) = Nothing,
                               Optional allGeometry As Boolean = False,
                               Optional excludedGroups As ISet(Of EntityRef) = Nothing) As SnapResult

        Dim best As SnapResult = Nothing
        Dim bestDist As Double = snapTolerancePx

        ' --- LINE segment endpoints ---
        If allGeometry OrElse _proj.Snap.SnapLines Then
            ' When every usable group of this kind is excluded, the GoTo skips the whole category.
            If Not HasSnapTargetGroup(TipoEntidad.Linea, excludedGroups) Then GoTo endStep1
            Dim lineMgr = _proj.Lineas
            For Each seg In lineMgr.Segments
                Dim gr = lineMgr.Groups(seg.GroupIndex)
                If Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active Then Continue For
                CheckPoint3D(seg.StartPoint, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Linea, seg.GroupIndex)
                CheckPoint3D(seg.EndPoint, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Linea, seg.GroupIndex)
            Next
endStep1:
        End If

        ' --- Surface segments ---
        If allGeometry OrElse _proj.Snap.SnapSurfaces Then
            If Not HasSnapTargetGroup(TipoEntidad.Superficie, excludedGroups) Then GoTo endStep2
            Dim surfMgr = _proj.Superficies
            For Each seg In surfMgr.Segments
                Dim gr = surfMgr.Groups(seg.GroupIndex)
                If Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active Then Continue For
                CheckPoint3D(seg.StartPoint, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Superficie, seg.GroupIndex)
                CheckPoint3D(seg.EndPoint, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Superficie, seg.GroupIndex)
            Next
endStep2:
        End If

        ' --- Triangle vertices ---
        If allGeometry OrElse _proj.Snap.SnapTriangles Then
            If Not HasSnapTargetGroup(TipoEntidad.Triangulo, excludedGroups) Then GoTo endStep3
            Dim triMgr = _proj.Triangulos
            For Each t In triMgr.Triangles
                Dim gr = triMgr.Groups(t.GroupIndex)
                If Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active Then Continue For
                ' Vertices shared between triangles are projected once per triangle that uses
                ' them.
                CheckPoint3D(triMgr.Vertices(t.V0).Position, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Triangulo, t.GroupIndex)
                CheckPoint3D(triMgr.Vertices(t.V1).Position, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Triangulo, t.GroupIndex)
                CheckPoint3D(triMgr.Vertices(t.V2).Position, mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Triangulo, t.GroupIndex)
            Next
endStep3:
        End If

        ' --- Individual points ---
        If allGeometry OrElse _proj.Snap.SnapPoints Then
            If Not HasSnapTargetGroup(TipoEntidad.Punto, excludedGroups) Then GoTo endStep4

            For Each pt In _proj.Puntos.Points
                If Not pt.Active Then Continue For
                Dim gr = _proj.Puntos.Groups(pt.GroupIndex)
                If Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active Then Continue For
                Dim pp = pt.Position
                ' Passes a fresh Point3D built from the position's coordinates.
                CheckPoint3D(New Point3D(pp.X, pp.Y, pp.Z), mouseScreen, worldToScreen, best, bestDist, accept, TipoEntidad.Punto, pt.GroupIndex)
            Next
endStep4:
        End If

        ' --- Borehole start / end (raw Puntos3D) ---
        For i = 0 To _proj.Sondeos.Groups.Count - 1
            Dim gr = _proj.Sondeos.Groups(i)
            If gr Is Nothing OrElse Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active Then Continue For
            For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                If sd Is Nothing OrElse sd.Puntos3D Is Nothing OrElse sd.Puntos3D.Count = 0 Then Continue For
                ' Borehole points bypass accept (Nothing is passed) and carry Linea with group
                ' index -1.
                CheckPoint3D(sd.Puntos3D(0), mouseScreen, worldToScreen, best, bestDist, Nothing, TipoEntidad.Linea, -1)
                If sd.Puntos3D.Count > 1 Then CheckPoint3D(sd.Puntos3D(sd.Puntos3D.Count - 1), mouseScreen, worldToScreen, best, bestDist, Nothing, TipoEntidad.Linea, -1)
            Next
        Next

        ' --- Lithology intervals ---
        If allGeometry OrElse _proj.Snap.SnapGeo Then

            For i = 0 To _proj.Sondeos.Groups.Count - 1
                Dim gr = _proj.Sondeos.Groups(i)
                If gr Is Nothing OrElse Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active OrElse Not gr.DrawLithology Then Continue For
                For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                    If sd Is Nothing OrElse sd.Lithologias Is Nothing Then Continue For
                    For Each iv In sd.Lithologias
                        If iv Is Nothing Then Continue For
                        ' Interval endpoints are likewise passed without accept, so no caller
                        ' filter can reject them.
                        CheckPoint3D(iv.PuntoInicio, mouseScreen, worldToScreen, best, bestDist, Nothing, TipoEntidad.Linea, -1)
                        CheckPoint3D(iv.PuntoFin, mouseScreen, worldToScreen, best, bestDist, Nothing, TipoEntidad.Linea, -1)
                    Next
                Next
            Next
        End If

        ' --- Assay intervals ---
        If allGeometry OrElse _proj.Snap.SnapBarras Then

            For i = 0 To _proj.Sondeos.Groups.Count - 1
                Dim gr = _proj.Sondeos.Groups(i)
                If gr Is Nothing OrElse Not gr.Visible OrElse gr.Deleted OrElse Not gr.Active OrElse Not gr.DrawAssays Then Continue For
                For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                    If sd Is Nothing OrElse sd.Assays Is Nothing Then Continue For
                    For Each asy In sd.Assays
                        If asy Is Nothing Then Continue For
                        CheckPoint3D(asy.PuntoInicio, mouseScreen, worldToScreen, best, bestDist, Nothing, TipoEntidad.Linea, -1)
                        CheckPoint3D(asy.PuntoFin, mouseScreen, worldToScreen, best, bestDist, Nothing, TipoEntidad.Linea, -1)
                    Next
                Next
            Next
        End If

        ' --- Measurement geometry ---
        If allGeometry Then
            '
            ' 1) Notes
            '
            For Each note In _proj.Notas.Notes
                ' In 3D, notes are considered only when allGeometry is set, and without the accept
                ' filter.
                Dim gr = _proj.Notas.Groups(note.GroupIndex)
                If Not gr.Visible OrElse Not gr.Active OrElse gr.Deleted Then Continue For
                CheckPoint3D(note.Position, mouseScreen, worldToScreen, best, bestDist)
            Next
            '
            ' 2) Blocks: corners + centre
            '
            For Each bl In _proj.Bloques.Blocks
                Dim gr = _proj.Bloques.Groups(bl.GroupIndex)
                If Not bl.Active OrElse Not gr.Visible OrElse Not gr.Active OrElse gr.Deleted OrElse Not gr.IsBlockDisplayed(bl) Then Continue For

                ' Indices 0 to 8 follow MeasurementBlockPoint: eight corners, then the centre.
                For i = 0 To 8
                    CheckPoint3D(MeasurementBlockPoint(bl, i), mouseScreen, worldToScreen, best, bestDist)
                Next
            Next

            For Each p3 In MeasurementBoreholePoints()
                CheckPoint3D(p3, mouseScreen, worldToScreen, best, bestDist)
            Next
        End If

        If best IsNot Nothing Then best.IsValid = True
        FindSnap3D = best

    End Function

    ''' <summary>
    ''' Index 8 is the block centre; 0 to 7 go to BlockSolid.Corner with factor 1.0. Both snap paths
    ''' use this mapping.
    ''' </summary>
    Private Shared Function MeasurementBlockPoint(block As BlockEntity, index As Integer) As Point3D
        Return If(index = 8, block.Center, BlockSolid.Corner(block, index, 1.0))
    End Function

    ''' <summary>
    ''' Lazily yields every path vertex of boreholes in visible, active, non-deleted groups; empty
    ''' paths just yield nothing.
    ''' </summary>
    Private Iterator Function MeasurementBoreholePoints() As IEnumerable(Of Point3D)
        For i = 0 To _proj.Sondeos.Groups.Count - 1
            Dim gr = _proj.Sondeos.Groups(i)
            If gr Is Nothing OrElse Not gr.Visible OrElse Not gr.Active OrElse gr.Deleted Then Continue For
            For Each sd In _proj.Sondeos.GetSondeosOfGroup(i)
                If sd Is Nothing OrElse sd.Puntos3D Is Nothing Then Continue For
                For Each p In sd.Puntos3D
                    Yield p
                Next
            Next
        Next
    End Function

    ' Checks one world point against the mouse position on screen
    Private Sub CheckPoint3D(pWorld As Point3D,
                              mouseScreen As System.Windows.Point,
                              worldToScreen As Func(Of Point3D, System.Windows.Point),
                              ByRef best As SnapResult,
                              ByRef bestDist As Double,
                              Optional accept As Func(Of TipoEntidad, Integer, Point3D, Boolean) = Nothing,
                              Optional entityType As TipoEntidad = TipoEntidad.Linea,
                              Optional groupIndex As Integer = -1)
        ' accept runs before projection, so rejected points cost no projection. Calls without
        ' context use Linea and -1.
        If accept IsNot Nothing AndAlso Not accept(entityType, groupIndex, pWorld) Then Return

        '   Point on screen
        Dim pScreen As System.Windows.Point = worldToScreen(pWorld)
        '   Distance to the mouse position
        Dim dx As Double = pScreen.X - mouseScreen.X
        Dim dy As Double = pScreen.Y - mouseScreen.Y
        ' Distance in the caller's screen units as doubles, with no integer rounding, unlike the
        ' 2D path.
        Dim dist = Math.Sqrt(dx * dx + dy * dy)
        '   Closer point found
        If dist < bestDist Then
            bestDist = dist
            ' DistancePx is filled only on this 3D path; CheckPoint leaves it unset.
            best = New SnapResult With {
                .WorldPoint = pWorld,
                .DistancePx = dist,
                .IsValid = True
            }
        End If
    End Sub


End Class
