' Keeps the project's overall 3D extents, fits a view to them, and routes edits through the
' undo/redo history. RecalcularLimites3D rebuilds _limites3D under SyncGeom from every visible,
' non-deleted group of each entity collection. GetExtents2D projects those bounds onto the plane
' of a view type, and AjustarVistaAExtents turns that projection into origin, zoom and offsets, so
' the extents must be recalculated after geometry changes before a fit will reflect them. Edits go
' through CommandManager and then raise the project-modified notification, including the drillhole
' legend recolouring, which is applied as a single command. Database zone deletions are written
' into matching drillholes, and Dispose releases collections, caches and event handlers.
Imports GarmeRen
Imports System.Drawing.Drawing2D
Imports System.Threading

Partial Public Class ProyectoGeom
    Implements IDisposable

    '-----LÍMITES GLOBALES 3D------

    '-----DEFINICIONES OBJETOS PARA DIBUJAR------

    '-----PARA EVITAR SIMULTANEIDAD EN LA MODIFICACIÓN Y DIBUJO DE OBJETOS------

    'Selección de entidades
    'Cache compartido para BuildGroupBoundsCache().
    '
    'Esta caché acelera consultas por grupo, pero su contenido depende de la
    'geometría cargada. Cualquier comando que cree, borre o mueva entidades debe
    'invalidarla antes de reconstruirla.

    '-----COLECCIONES INDEXADAS POR TIPO------

    Public Sub RecalcularLimites3D()
        ' The per-group bounds cache is dropped before the extents are rebuilt, so later per-group
        ' queries are computed again from the current geometry instead of stale boxes.
        InvalidateGroupBoundsCache()
        'Recalcular límites 3D
        SyncLock SyncGeom
            ' Bounds start inverted, with each minimum at Double.MaxValue and each maximum at
            ' Double.MinValue, so the first point passed to ActualizarBounds3D replaces both ends
            ' of every axis; TieneDatos starts False, and GetExtents2D treats False as "no
            ' extents".
            _limites3D = New Bounds3D With {
                        .MinX = Double.MaxValue,
                        .MaxX = Double.MinValue,
                        .MinY = Double.MaxValue,
                        .MaxY = Double.MinValue,
                        .MinZ = Double.MaxValue,
                        .MaxZ = Double.MinValue,
                        .TieneDatos = False
                    }
            ' Each layer vertex contributes both its Upper and its Lower point, so the box covers
            ' the full vertical span of every visible, non-deleted layer.
            For Each capa As CapaGroup In Capas.Groups.Where(Function(c) Not c.Deleted AndAlso c.Visible)
                For Each vertex As CapaVertex In capa.Vertices
                    ActualizarBounds3D(_limites3D, vertex.Upper)
                    ActualizarBounds3D(_limites3D, vertex.Lower)
                Next
            Next
            ' Each collection is copied with ToArray, and a missing collection becomes an empty
            ' sequence, so the loops below run over a fixed snapshot and skip absent entity types
            ' without a null check.
            Dim allSegments = (If(Lineas?.Segments, Enumerable.Empty(Of GarmeRen.LineSegment)())).ToArray()
            Dim allGroups = (If(Lineas?.Groups, Enumerable.Empty(Of LineGroup)())).ToArray()
            For Each segs In allSegments
                ' A segment whose GroupIndex falls outside the group array is skipped rather than
                ' failing the whole recalculation; the same guard is repeated for every indexed
                ' entity type below.
                If segs.GroupIndex >= 0 AndAlso segs.GroupIndex < allGroups.Length Then
                    Dim ent = allGroups(segs.GroupIndex)
                    If Not ent.Deleted AndAlso ent.Visible Then
                        ActualizarBounds3D(_limites3D, segs.StartPoint)
                        ActualizarBounds3D(_limites3D, segs.EndPoint)
                    End If
                End If
            Next
            ' Notes are enumerated from Notas directly, and their group index is checked against
            ' Groups.Count before Item is read.
            For Each nota In Notas.Notes
                If nota.GroupIndex >= 0 AndAlso nota.GroupIndex < Notas.Groups.Count Then
                    Dim ent = Notas.Groups.Item(nota.GroupIndex)
                    If Not ent.Deleted AndAlso ent.Visible Then
                        ActualizarBounds3D(_limites3D, nota.Position)
                    End If
                End If
            Next
            Dim allVertices = (If(Puntos?.Points, Enumerable.Empty(Of PointEntity)())).ToArray()
            Dim allGroupsP = (If(Puntos?.Groups, Enumerable.Empty(Of PointGroup)())).ToArray()
            For Each vertex As PointEntity In allVertices
                If vertex.GroupIndex >= 0 AndAlso vertex.GroupIndex < allGroupsP.Length Then
                    Dim ent = allGroupsP(vertex.GroupIndex)
                    If Not ent.Deleted AndAlso ent.Visible Then
                        ActualizarBounds3D(_limites3D, vertex.Position)
                    End If
                End If
            Next
            'Superficies
            Dim surfaceSegments = (If(Superficies?.Segments, Enumerable.Empty(Of SurfaceSegment)())).ToArray()
            Dim surfaceGroups = (If(Superficies?.Groups, Enumerable.Empty(Of SurfaceGroup)())).ToArray()
            For Each segs In surfaceSegments
                If segs.GroupIndex >= 0 AndAlso segs.GroupIndex < surfaceGroups.Length Then
                    Dim ent = surfaceGroups(segs.GroupIndex)
                    ' Surface segments also need RenderFlag set on their group, so a surface that
                    ' is visible but not rendered leaves the extents unchanged.
                    If Not ent.Deleted AndAlso ent.Visible AndAlso ent.RenderFlag Then
                        ActualizarBounds3D(_limites3D, segs.StartPoint)
                        ActualizarBounds3D(_limites3D, segs.EndPoint)
                    End If
                End If
            Next
            'Triángulos
            Dim triangles = (If(Triangulos?.Triangles, Enumerable.Empty(Of Triangle)())).ToArray()
            Dim triangleGroups = (If(Triangulos?.Groups, Enumerable.Empty(Of TriangleGroup)())).ToArray()
            Dim triangleVertices = (If(Triangulos?.Vertices, Enumerable.Empty(Of TriVertex)())).ToArray()

            For Each tri As Triangle In triangles
                If tri.GroupIndex >= 0 AndAlso tri.GroupIndex < triangleGroups.Length Then
                    Dim grp = triangleGroups(tri.GroupIndex)
                    ' A triangle counts only if all three vertex indices V0, V1 and V2 fall inside
                    ' the vertex array; if any one is out of range, the whole triangle is skipped.
                    If Not grp.Deleted AndAlso grp.Visible AndAlso
                       tri.V0 >= 0 AndAlso tri.V0 < triangleVertices.Length AndAlso
                       tri.V1 >= 0 AndAlso tri.V1 < triangleVertices.Length AndAlso
                       tri.V2 >= 0 AndAlso tri.V2 < triangleVertices.Length Then

                        Dim v0 = triangleVertices(tri.V0)
                        Dim v1 = triangleVertices(tri.V1)
                        Dim v2 = triangleVertices(tri.V2)

                        ActualizarBounds3D(_limites3D, v0.Position)
                        ActualizarBounds3D(_limites3D, v1.Position)
                        ActualizarBounds3D(_limites3D, v2.Position)
                    End If
                End If
            Next
            'Cuñas
            Dim allblocks = (If(Bloques?.Blocks, Enumerable.Empty(Of BlockEntity)())).ToArray()
            Dim allGroupsB = (If(Bloques?.Groups, Enumerable.Empty(Of BlockGroup)())).ToArray()
            For Each block As BlockEntity In allblocks
                If block.GroupIndex >= 0 AndAlso block.GroupIndex < allGroupsB.Length Then
                    Dim ent = allGroupsB(block.GroupIndex)
                    If Not ent.Deleted AndAlso ent.Visible Then
                        ' Blocks contribute their two opposite box corners, Center minus and plus
                        ' the half extents; for example, centre (10,20,5) with half extents
                        ' (2,3,1) adds (8,17,4) and (12,23,6).
                        Dim h = BlockSolid.HalfExtents(block)
                        ActualizarBounds3D(_limites3D, New Point3D(block.Center.X - h.X, block.Center.Y - h.Y, block.Center.Z - h.Z))
                        ActualizarBounds3D(_limites3D, New Point3D(block.Center.X + h.X, block.Center.Y + h.Y, block.Center.Z + h.Z))
                    End If
                End If
            Next
            Dim allRasterImages = (If(Rasters?.Images, Enumerable.Empty(Of RasterImageEntity)())).ToArray()
            Dim allRasterGroups = (If(Rasters?.Groups, Enumerable.Empty(Of RasterImageGroup)())).ToArray()

            For Each img In allRasterImages
                If img.GroupIndex >= 0 AndAlso img.GroupIndex < allRasterGroups.Length Then
                    Dim grp = allRasterGroups(img.GroupIndex)
                    If Not grp.Deleted AndAlso grp.Visible Then
                        ' A raster adds the world positions of pixel (0,0) and pixel
                        ' (PixelWidth,PixelHeight), both with Z = 0 from PixelToWorld.
                        Dim cornerTL = PixelToWorld(img, 0, 0)
                        Dim cornerBR = PixelToWorld(img, img.PixelWidth, img.PixelHeight)
                        ActualizarBounds3D(_limites3D, cornerTL)
                        ActualizarBounds3D(_limites3D, cornerBR)
                    End If
                End If
            Next
            Dim allSondeos = (If(Sondeos?.Sondeos, Enumerable.Empty(Of Sondeo)())).ToArray()
            Dim allSondeoGroups = (If(Sondeos?.Groups, Enumerable.Empty(Of SondeoGroup)())).ToArray()

            ' Drillholes are reached through their groups: each group owns the contiguous range
            ' StartIndex to StartIndex+Count-1, clamped to the array, so StartIndex 5 with Count 3
            ' over 6 drillholes visits only index 5, and a range with nothing left is skipped.
            For Each grp In allSondeoGroups
                If grp Is Nothing OrElse grp.Deleted OrElse Not grp.Visible Then Continue For

                Dim startIdx = Math.Max(0, grp.StartIndex)
                Dim endIdx = Math.Min(allSondeos.Length - 1, grp.StartIndex + grp.Count - 1)
                If endIdx < startIdx Then Continue For

                For i = startIdx To endIdx
                    Dim sondeo = allSondeos(i)
                    If sondeo Is Nothing OrElse sondeo.Puntos3D Is Nothing Then Continue For

                    For Each point As Point3D In sondeo.Puntos3D
                        ActualizarBounds3D(_limites3D, point)
                    Next
                Next
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Affine pixel-to-world mapping: X = GT0 + col·GT1 + row·GT2 and Y = GT3 + col·GT4 + row·GT5;
    ''' with GT0=1000, GT1=0.5, GT3=2000, GT5=-0.5 and zero rotation terms, pixel (10,20) maps to
    ''' (1005,1990); Z is always 0.
    ''' </summary>
    Private Function PixelToWorld(img As RasterImageEntity, col As Double, row As Double) As Point3D
        Dim mundoX As Double = img.GT0 + col * img.GT1 + row * img.GT2
        Dim mundoY As Double = img.GT3 + col * img.GT4 + row * img.GT5
        Return New Point3D(mundoX, mundoY, 0)
    End Function

    ''' <summary>
    ''' Projects the cached 3D bounds onto the view plane: XY takes U=X and V=Y, XZ takes U=X and
    ''' V=Z, YZ takes U=Y and V=Z; a view type not listed keeps all four limits at 0 while
    ''' TieneDatos is still set True.
    ''' </summary>
    Public Function GetExtents2D(vista As TipoVista) As BoundingBox2D
        Dim extents2d = New BoundingBox2D With {
        .MinU = 0,
        .MaxU = 0,
        .MinV = 0,
        .MaxV = 0,
        .TieneDatos = False
        }
        ' Without recorded data the result keeps zero limits and TieneDatos False, which callers
        ' use to skip fitting.
        If Not _limites3D.TieneDatos Then
            extents2d.TieneDatos = False
            Return extents2d
        End If
        Select Case vista
            Case TipoVista.XY
                extents2d.MinU = _limites3D.MinX
                extents2d.MaxU = _limites3D.MaxX
                extents2d.MinV = _limites3D.MinY
                extents2d.MaxV = _limites3D.MaxY
            Case TipoVista.XZ
                extents2d.MinU = _limites3D.MinX
                extents2d.MaxU = _limites3D.MaxX
                extents2d.MinV = _limites3D.MinZ
                extents2d.MaxV = _limites3D.MaxZ
            Case TipoVista.YZ
                extents2d.MinU = _limites3D.MinY
                extents2d.MaxU = _limites3D.MaxY
                extents2d.MinV = _limites3D.MinZ
                extents2d.MaxV = _limites3D.MaxZ
        End Select
        extents2d.TieneDatos = True
        Return extents2d
    End Function

    'Ajusta el zoom y desplazamiento u,v de la vista para ajustar los límites del proyecto
    'a una superficie de canvas de dimensiones (canvasW x canvasH) en pixeles.
    Public Sub AjustarVistaAExtents(canvasW As Double,
                                canvasH As Double,
                                Optional targetView As ViewState = Nothing)
        ' With no targetView the project's own Vista is adjusted, and it is written back to
        ' Me.Vista at the end; a supplied view is changed in place and not assigned back.
        Dim vista = If(targetView, Me.Vista)
        Dim tipoVista = vista.TipoVista
        Dim extents = GetExtents2D(tipoVista)
        ' Nothing changes when there is no data or when either canvas dimension is zero or
        ' negative, which also keeps the zoom divisions below away from zero.
        If Not extents.TieneDatos OrElse
       canvasW <= 0 OrElse canvasH <= 0 Then
            Return
        End If

        'Extents originales (en coordenadas del proyecto)
        Dim origMinU = extents.MinU
        Dim origMinV = extents.MinV

        'vamos a trabajar con extents relativos a u0,v0
        Dim relMinU = extents.MinU - origMinU
        ' Extents are shifted so the minimum corner becomes (0,0): relMinU and relMinV are always
        ' 0, and the max values equal the data width and height; that minimum corner becomes the
        ' view origin at the end.
        Dim relMaxU = extents.MaxU - origMinU
        Dim relMinV = extents.MinV - origMinV
        Dim relMaxV = extents.MaxV - origMinV
        'Ancho y alto en coordenadas "del mundo" con relativos a origen u0,v0
        Dim dataWidth = relMaxU - relMinU
        Dim dataHeight = relMaxV - relMinV

        ' A single point or a flat line has zero size on an axis; it is given 1 unit so the zoom
        ' division stays finite.
        If dataWidth <= 0 Then dataWidth = 1.0
        If dataHeight <= 0 Then dataHeight = 1.0

        '------------------------------
        ' 2) Añadir un pequeño margen
        '------------------------------
        Dim margenFactor As Double = 0.10 ' 10% margen
        ' The 10% margin enlarges both sizes before fitting; a width of 200 becomes 220.
        dataWidth *= 1.0 + margenFactor
        dataHeight *= 1.0 + margenFactor

        '------------------------------
        ' 3) Calcular zoom para que cabe todo
        '------------------------------
        Dim zoomX As Double = canvasW / dataWidth
        Dim zoomY As Double = canvasH / dataHeight
        ' The smaller zoom makes both axes fit: on an 800x600 canvas with data 220x110, zoomX is
        ' about 3.636 and zoomY about 5.455, so 3.636 is used and the width fills the canvas.
        Dim zoomFit As Double = Math.Min(zoomX, zoomY)

        '------------------------------
        ' 4) Calcular offsets (en coordenadas de pantalla en píxeles)
        '------------------------------
        ' Centro de la BBox de datos, en coordenadas relativas a u0,v0
        Dim centerWorldU As Double = (relMinU + relMaxU) / 2.0
        ' Because the relative minimums are 0, these centres are simply half the data width and
        ' half the data height.
        Dim centerWorldV As Double = (relMinV + relMaxV) / 2.0

        ' Centro de la ventana en píxeles
        Dim centerScreenX As Double = canvasW / 2.0
        Dim centerScreenY As Double = canvasH / 2.0

        ' Each view type has one side that shows its horizontal axis reversed: Inferior for XY,
        ' Norte for XZ and Oeste for YZ.
        Dim isMirror As Boolean = False
        Select Case vista.TipoVista
            Case TipoVista.XY
                isMirror = (vista.Lado = LadoVista.Inferior)
            Case TipoVista.XZ
                isMirror = (vista.Lado = LadoVista.Norte)
            Case TipoVista.YZ
                isMirror = (vista.Lado = LadoVista.Oeste)
        End Select
        'Si está en espejo tengo que desplazarme en la dirección contraria al eje
        Dim cwu = centerWorldU
        ' In a mirrored view the U centre changes sign so the offset moves the opposite way; with
        ' cwu 100, zoom 3.636 and an 800x600 canvas, offsetX = 400 - 363.6 = 36.4, and with a V
        ' centre of 50, offsetY = 300 + 181.8 = 481.8.
        If isMirror Then cwu = -cwu

        ' Desplazamiento horizontal: centra el eje u (con el signo del espejo) en la ventana
        Dim newOffsetXpixels As Double = centerScreenX - (cwu * zoomFit)
        ' Desplazamiento vertical: offsetY = canvasH/2 + cv * Zoom
        Dim newOffsetYpixels As Double = (canvasH / 2.0) + (centerWorldV * zoomFit)

        ' ─── 7) Actualizar la propiedad Vista ───
        Select Case tipoVista
            ' Every view type stores the same minimum corner, expressed in that view's own U and V
            ' axes, as the origin that the offsets are measured from.
            Case TipoVista.XY
                vista.OrigenX = origMinU
                vista.OrigenY = origMinV
            Case TipoVista.XZ
                vista.OrigenX = origMinU
                vista.OrigenY = origMinV
            Case TipoVista.YZ
                vista.OrigenX = origMinU
                vista.OrigenY = origMinV
        End Select

        ' Zoom and both offsets are written together, so the view never mixes a new zoom with the
        ' old offsets.
        vista.Zoom = zoomFit
        vista.OffsetX = newOffsetXpixels
        vista.OffsetY = newOffsetYpixels
        If targetView Is Nothing Then Me.Vista = vista

    End Sub

    ' ─────────────────────────────────────────────────────────
    '  EjecutarComando: crea y ejecuta un comando, llena el
    '  stack de undo, y notifica que el proyecto cambió.
    ' ─────────────────────────────────────────────────────────
    Public Sub EjecutarComando(cmd As MelviLor.ModeloGeometria.IEditCommand)
        ' A null command is ignored and does not trigger a notification.
        If cmd Is Nothing Then Return
        ' The command is executed and stored by CommandManager first, and only then is the
        ' modification notification raised.
        CommandManager.Execute(cmd)
        NotifyProyectoModificado()
    End Sub

    ' Registra en el historial undo/redo sin volver a aplicar cmd.Execute().
    Public Sub RegistrarComandoEjecutado(cmd As MelviLor.ModeloGeometria.IEditCommand)
        If cmd Is Nothing Then Return
        ' Used for changes already applied elsewhere: the command only enters the history, the
        ' geometry revision is bumped atomically, and DocumentContentChanged runs instead of
        ' NotifyProyectoModificado.
        CommandManager.RegisterExecuted(cmd)
        Interlocked.Increment(_geometryRevision)
        DocumentContentChanged()
    End Sub
    ' Deshace la última operación. Devuelve True si había algo que deshacer.
    Public Function Undo() As Boolean
        ' Listeners are notified only when an operation was actually undone, so an empty undo
        ' stack raises nothing.
        Dim ok = CommandManager.Undo()
        If ok Then NotifyProyectoModificado()
        Return ok
    End Function

    ' Rehace la última operación. Devuelve True si había algo que rehacer.
    Public Function Redo() As Boolean
        Dim ok = CommandManager.Redo()
        If ok Then NotifyProyectoModificado()
        Return ok
    End Function
    Public Sub LimpiarHistorial()
        ' Clearing the history raises no notification.
        CommandManager.Clear()
    End Sub

    ''' <summary>
    ''' Recolours drillhole assay values from a legend: each value at fieldIndex in every assay
    ''' interval of the group's drillholes gets a new colour, and all changes are gathered into one
    ''' command so a single undo restores them.
    ''' </summary>
    Public Sub AplicarLeyendaSondeos(groupIndex As Integer,
                                 fieldIndex As Integer,
                                 legend As LegendDefinition)
        If legend Is Nothing Then Return
        If Sondeos Is Nothing Then Return
        ' Out-of-range groups, a negative field index, a missing legend or missing drillholes end
        ' the call with no command and no notification.
        If groupIndex < 0 OrElse groupIndex >= Sondeos.Groups.Count Then Return
        If fieldIndex < 0 Then Return

        Dim changes As New List(Of SondeoLegendColorCommand.ColorChange)()

        For Each bh In Sondeos.GetSondeosOfGroup(groupIndex)
            If bh Is Nothing OrElse bh.Assays Is Nothing Then Continue For

            For Each interval In bh.Assays
                If interval Is Nothing OrElse interval.Valores Is Nothing Then Continue For
                ' Intervals with fewer values than fieldIndex+1 are skipped, so a field missing
                ' from some rows is tolerated.
                If fieldIndex >= interval.Valores.Count Then Continue For

                Dim val = interval.Valores(fieldIndex)
                If val Is Nothing Then Continue For

                Dim rawValue = val.Value
                Dim newColor As Integer

                ' Null and DBNull values take NullColor in both modes.
                If rawValue Is Nothing OrElse rawValue Is DBNull.Value Then
                    newColor = legend.NullColor
                ElseIf Not legend.IsNumeric Then
                    ' ---------- Modo categórico ----------
                    ' Busca cuál ítem de la leyenda corresponde al valor.
                    Dim strVal = Convert.ToString(rawValue, Globalization.CultureInfo.InvariantCulture)
                    ' The first item whose key equals the invariant-culture text wins. No match
                    ' gives NullColor.
                    Dim found = legend.Items.FirstOrDefault(Function(it) it.ExactValue = strVal)
                    newColor = If(found IsNot Nothing, found.ColorArgb, legend.NullColor)
                Else
                    ' ---------- Modo numérico ----------
                    ' Busca en qué rango cae el valor
                    Dim dblVal As Double
                    ' Parsing uses the invariant culture, then the current one, and only then
                    ' invariant thousands separators, so "1,234.5" becomes 1234.5 and, where the
                    ' comma is the decimal separator, "1,5" becomes 1.5. Text that does not parse
                    ' gets NullColor.
                    If Double.TryParse(Convert.ToString(rawValue, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblVal) OrElse
                       Double.TryParse(Convert.ToString(rawValue, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, dblVal) OrElse
                       Double.TryParse(Convert.ToString(rawValue, Globalization.CultureInfo.InvariantCulture),
                                   Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands,
                                   Globalization.CultureInfo.InvariantCulture,
                                   dblVal) Then
                        ' The item with the highest MinValue at or below the value gives the
                        ' colour: 7 with limits 10, 5 and 0 takes 5; below every limit, NullColor.
                        newColor = New RMFreeCore.Models.LegendColorLookup(legend).Numeric(dblVal)
                    Else
                        newColor = legend.NullColor
                    End If
                End If

                ' Solo registra el cambio si el color realmente cambia
                If val.ColorArgb <> newColor Then
                    ' The old colour is kept with each change, which is what lets the command
                    ' restore it on undo.
                    changes.Add(New SondeoLegendColorCommand.ColorChange() With {
                    .Target = val,
                    .OldColor = val.ColorArgb,
                    .NewColor = newColor
                })
                End If
            Next
        Next

        ' When every value already has its target colour, no command is executed, so an empty step
        ' is never added to the history.
        If changes.Count = 0 Then Return

        Dim cmd As New SondeoLegendColorCommand(changes, TranslateProject("Command.ApplyDrillholeLegend"))
        EjecutarComando(cmd)
    End Sub

#Region "IDisposable"
    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The _disposed flag makes a second Dispose call return without doing anything.
        If _disposed Then Return
        _disposed = True

        ' Live machine markers and their change handlers are cleared first.
        _liveMachines = Array.Empty(Of LiveMachineMarker)()
        LiveMachinesChangedEvent = Nothing

        ' The snap index for this project is released, CloseProjectInformation is called, and the
        ' undo history is emptied before the collections are set to Nothing.
        SnapEngine.ReleaseProjectIndex(Me)
        CloseProjectInformation()
        CommandManager.Clear()

        ' Limpiar colecciones
        Lineas = Nothing
        Superficies = Nothing
        Puntos = Nothing
        Notas = Nothing
        Triangulos = Nothing
        Bloques = Nothing
        Capas = Nothing
        Sondeos = Nothing
        Rasters = Nothing
        _collections.Clear()
        _drawItems.Clear()
        _selectedEntities.Clear()
        _blockRenderCache.Clear()
        ' The group bounds cache is cleared under its own lock, the same lock used to guard that
        ' cache elsewhere.
        SyncLock _groupBoundsCacheLock
            _groupBoundsCache.Clear()
        End SyncLock

        ' Desconectar eventos PÚBLICOS del proyecto
        ' (después de este punto no habrá handlers)
        ProyectoModificadoEvent = Nothing
        ' Setting the event fields to Nothing drops the references to every subscriber, so no
        ' handler runs after disposal.
        DocumentStateChangedEvent = Nothing
        BlockSliceChangedEvent = Nothing
        SondeoZonesChangedEvent = Nothing
        SondeoSurveyChangedEvent = Nothing
        SondeoIntervalMarkChangedEvent = Nothing
        TriangulacionModificadaEvent = Nothing
        SelectionChangedEvent = Nothing
        DynamicInformationPointChangedEvent = Nothing
        _cleanupOwner = Nothing
        _CleanupDiagnosticEdges = Array.Empty(Of GarmeRen.LineSegment)()
        _CleanupDiagnosticPoints = Array.Empty(Of GarmeRen.Point3D)()
        CleanupDiagnosticsChangedEvent = Nothing

        ' Desconectar eventos PÚBLICOS de las vistas
        OrdenDibujoModificadoEvent = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Raised by ApplyDatabaseZoneDeletion after the project-modified notification.
    ''' </summary>
    Public Event SondeoZonesChanged As SondeoZonesChangedEventHandler

    'Función auxiliar para comparar
    Friend Shared Function SameSondeoDatabase(a As RMFreeCore.Models.SondeoDataSourceContext,
                                                  b As RMFreeCore.Models.SondeoDataSourceContext) As Boolean
        ' Two sources match only if both have a Deposit of the same TipoBd; Access sources compare
        ' their file path without case, and the rest compare IdConnection, the database name and
        ' host without case, and port and user exactly.
        If a?.Deposit Is Nothing OrElse b?.Deposit Is Nothing _
       OrElse a.Deposit.TipoBd <> b.Deposit.TipoBd Then Return False
        If a.Deposit.IsAccess Then
            Return String.Equals(a.Deposit.FileAccess, b.Deposit.FileAccess,
                                 StringComparison.OrdinalIgnoreCase)
        End If
        Return a.Deposit.IdConnection = b.Deposit.IdConnection _
       AndAlso String.Equals(a.Deposit.BdGeodata, b.Deposit.BdGeodata,
                             StringComparison.OrdinalIgnoreCase) _
       AndAlso String.Equals(a.Connection?.Host, b.Connection?.Host,
                             StringComparison.OrdinalIgnoreCase) _
       AndAlso String.Equals(a.Connection?.Port, b.Connection?.Port,
                             StringComparison.Ordinal) _
       AndAlso String.Equals(a.Connection?.User, b.Connection?.User,
                             StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' For each non-deleted group loaded from the same database, the zones of the drillhole whose
    ''' numeric Id equals result.HoleId are replaced entirely by the reported intersections; an
    ''' empty Intersections list leaves that drillhole with no zones.
    ''' </summary>
    Friend Sub ApplyDatabaseZoneDeletion(source As RMFreeCore.Models.SondeoDataSourceContext,
                                         result As RMFreeCore.Data.Factory.SondeoZoneDeletionResult)
        If IsDisposed Then Return

        For g = 0 To Sondeos.Groups.Count - 1
            Dim grp = Sondeos.Groups(g)
            Dim groupSource = TryCast(grp.DataSourceContext, RMFreeCore.Models.SondeoDataSourceContext)
            If grp.Deleted OrElse Not SameSondeoDatabase(source, groupSource) Then Continue For
            For Each sondeo In Sondeos.GetSondeosOfGroup(g)
                Dim currentHoleId As Integer
                ' Drillholes whose Id is not an integer can never match and are skipped.
                If Not Integer.TryParse(sondeo.Id, currentHoleId) OrElse currentHoleId <> result.HoleId Then Continue For

                Dim intervals As New List(Of SondeoIntervalo)()
                For Each item In result.Intersections
                    Dim interval As New SondeoIntervalo() With {
                        .Desde = item.From,
                        .Hasta = item.To,
                        .IdItem = item.ZoneId,
                        .Valor = item.ZoneName,
                        .ColorArgb = GarmeRen.SondeoZoneDisplay.ColorFor(item.ZoneName)
                    }
                    ' The interval's start and end points are the first and last points of the
                    ' highlight path built along the drillhole for From..To; if no path comes
                    ' back, both stay at their default values.
                    Dim pts = SondeoIntervalHighlight.Create(
                    sondeo,
                    {New SondeoIntervalHighlight.Interval(item.From, item.To)}).Paths.FirstOrDefault()
                    If pts IsNot Nothing AndAlso pts.Count > 0 Then
                        interval.PuntoInicio = pts.First()
                        interval.PuntoFin = pts.Last()
                    End If
                    intervals.Add(interval)
                Next
                sondeo.Zonas = intervals
            Next
        Next
        ' Listeners are notified and SondeoZonesChanged is raised before any open drillhole
        ' information window refreshes that hole.
        NotifyProyectoModificado()
        RaiseEvent SondeoZonesChanged()

        ' The matching windows are copied to an array before the loop, so the refresh calls do not
        ' run over the live window collection.
        Dim zoneWindows = _projectInformationWindows.OfType(Of SondeoInformationWindow)().ToArray()
        For Each zoneWindow In zoneWindows
            zoneWindow.RefreshZoneInformation(source, result.HoleId)
        Next
    End Sub

End Class
