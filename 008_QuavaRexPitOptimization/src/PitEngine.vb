' Computes nested open pits for a block model. Each block with a positive initial value projects
' an upward slope cone, and every block the cone covers becomes a precedence arc from that apex.
' Each column touched by an arc or holding a positive block then gets a vertical chain of arcs,
' and NestedPitSolver solves the resulting graph for all prices together. Calculate drives this:
' it fills the grid arrays, builds the cones, adds the chains, solves, and turns the per-price
' selections into a shell price per block plus statistics. The cone builders share instance
' fields: the grids, blkdist, the visit and geometry caches, and the arc and node sets. If the
' combined solve throws InvalidOperationException, each price is solved on its own from highest to
' lowest.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports QuavaRex.Pseudoflow

Public Class PitEngine
    ''' <summary>
    ''' Local grid indexed by absolute index minus the ini* minimum on each axis, holding the
    ''' 1-based block id; 0 marks an empty cell, which Calculate also relies on to detect duplicate
    ''' blocks.
    ''' </summary>
    Private BLK_ID(,,) As Integer
    ''' <summary>
    ''' 1 where a block exists in the local grid, 0 elsewhere; the cone code treats a cell as a
    ''' candidate only when this is 1.
    ''' </summary>
    Private blk_EXISTE(,,) As Byte
    ''' <summary>
    ''' Calculate fills it with each block's own angle or defaultSlope; the variable cone reads the
    ''' angle of the block each ray lands on.
    ''' </summary>
    Private blkang(,,) As Single 'parametro 4 matriz de angulos tridimensional
    ''' <summary>
    ''' Indexed by block id 1..Count with slot 0 unused; only blocks whose value is above zero get a
    ''' cone.
    ''' </summary>
    Private valor_inicial() As Single
    ''' <summary>
    ''' Absolute grid position of each block id, used to turn an id back into its column and level.
    ''' </summary>
    Private blkposx() As Integer
    Private blkposy() As Integer
    Private blkposz() As Integer
    ''' <summary>
    ''' Node entry pairing a block id with its initial value; nodeIds keeps list_nodos to one entry
    ''' per id.
    ''' </summary>
    Private Structure nodo_valor
        Public n As Integer
        Public v As Double
    End Structure
    ''' <summary>
    ''' Cone hit in local coordinates, where blkc is the apex id and blks the covered block id; the
    ''' arc recorded is (blkc, blks).
    ''' </summary>
    Private Structure punto_cono
        Public X As Integer
        Public y As Integer
        Public z As Integer
        Public blkc As Integer
        Public blks As Integer
    End Structure
    Private Structure pointdouble
        Public X As Double
        Public y As Double
    End Structure

    ''' <summary>
    ''' Minimum and maximum absolute block indices per axis; every local array index is an absolute
    ''' index minus the matching ini* value.
    ''' </summary>
    Private ininumblkx, ininumblky, ininumblkz, finnumblkx, finnumblky, finnumblkz As Integer
    Private ladox, ladoy, ladoz, angulo_constante, DefaultAngle As Single
    ''' <summary>
    ''' Cone radius per azimuth in degrees: column 1 holds the radius at the previous level and
    ''' column 2 at the current one; the cone code only reads multiples of 5.
    ''' </summary>
    Private blkdist(359, 2) As Single
    ''' <summary>
    ''' Slope angle last used along each azimuth, carried from level to level by the variable cone.
    ''' </summary>
    Private BLKang_last(359) As Single
    Private blkdist_ang_constante As Single
    ''' <summary>
    ''' Extent of the current variable-cone level; maxdia is the largest absolute x or y offset over
    ''' all azimuths and sizes the scan rectangle.
    ''' </summary>
    Private min_x, min_y, max_x, max_y, maxdia As Single
    Private poli_numblkx1, poli_numblky1, poli_numblkx2, poli_numblky2 As Integer
    Private num_reg_conos As Integer
    Private list_posiciones_cono_add As New List(Of punto_cono)
    ''' <summary>
    ''' Fallback set of accepted (local x, local y) columns, used only when the grid is too large
    ''' for the stamped visit arrays.
    ''' </summary>
    Private indiceUnico As New HashSet(Of (Integer, Integer))
    ''' <summary>
    ''' Arcs keyed (source, target) by block id; the Boolean value is not read, the key set is the
    ''' edge set.
    ''' </summary>
    Private arcs As IDictionary(Of (Integer, Integer), Boolean) = New CompactArcDictionary()
    Private nodeIds As New HashSet(Of Integer)
    Private list_nodos As New List(Of nodo_valor)
    ''' <summary>
    ''' Per-cell azimuth and distance from the current apex, valid only where the stamp equals
    ''' coneCacheEpoch, so raising the epoch invalidates every entry without clearing the arrays.
    ''' </summary>
    Private coneCacheStamp() As Integer = New Integer() {}
    Private coneCacheAzimuth() As Short = New Short() {}
    Private coneCacheDistance() As Single = New Single() {}
    Private coneCacheEpoch As Integer
    Private coneCacheWidth As Integer
    Private coneCacheHeight As Integer
    Private _token As CancellationToken
    ''' <summary>
    ''' Per-cell accepted stamp and skip pointer for the current cone; together they give the next
    ''' column in a row that is still pending.
    ''' </summary>
    Private coneVisitStamp() As Integer = New Integer() {}
    Private coneNextX() As Integer = New Integer() {}
    Private coneVisitEpoch As Integer
    Private coneVisitWidth As Integer
    Private coneVisitHeight As Integer
    Private coneVisitEnabled As Boolean
    ''' <summary>
    ''' Sine and cosine tables indexed by whole degrees; only multiples of 5 are filled, matching
    ''' the 5-degree azimuth steps.
    ''' </summary>
    Private Shared ReadOnly coneSin As Double() = BuildConeDirections(True)
    Private Shared ReadOnly coneCos As Double() = BuildConeDirections(False)

    ''' <summary>
    ''' Builds a variable-slope cone from block (ppx, ppy, ppz), given in absolute indices, one
    ''' level at a time up to finnumblkz. Along each 5-degree azimuth the radius grows per level by
    ''' ladoz / tan(angle). The angle starts as the apex angle and then becomes the angle of the
    ''' block the ray lands on, averaged with the previous one when they differ.
    ''' flow_calcular_blk_in links the blocks inside those radii, and the function always returns
    ''' True.
    ''' </summary>
    Private Function flow_calcular_cono_ang_variable(ppx As Integer, ppy As Integer, ppz As Integer) As Boolean 'ppx posicion en x del bloque
        Dim x, y As Single
        Dim z As Integer
        Dim angulo_actual As Integer
        Dim angulo_topview1 As Single
        Dim angulo_topview2 As Single
        Dim angulo_avanzar, cota_azimut As Single
        Dim blk_actual, pendiente_apertura As Single
        Dim distxz, distyz As Single
        Dim existeconestatopview1 As Boolean
        Dim direnx, direny As Integer
        Dim distanc1 As Single
        Dim distanc3 As Single
        Dim xx, yy As Integer
        Dim xxx, yyy, zzz As Single
        Dim xtt, ytt, xttt, yttt As Single
        Dim contx, conty As Integer
        Dim distan As Single
        Dim contador_existe As Boolean
        Dim punto As punto_cono
        Dim xxpos As Single
        Dim yypos As Single
        Dim centrocelda_x, centrocelda_y As Single
        flow_calcular_cono_ang_variable = True
        ' Center of the apex column, because cell k spans (k-1)*lado to k*lado; with ladox = 10,
        ' ppx = 3 gives 25.
        xxpos = ppx * ladox - ladox / 2
        yypos = ppy * ladoy - ladoy / 2
        ' Starts a new geometry-cache epoch, since cached azimuths and distances are relative to
        ' this apex.
        BeginConeGeometryCache()
        inicial_blkdist()
        ' A non-positive angle would give a zero or negative tangent step, so it falls back to
        ' DefaultAngle, and then to 45 if that is also not positive.
        If blkang(ppx - ininumblkx, ppy - ininumblky, ppz - ininumblkz) <= 0 Then
            blkang(ppx - ininumblkx, ppy - ininumblky, ppz - ininumblkz) = DefaultAngle
        End If
        If blkang(ppx - ininumblkx, ppy - ininumblky, ppz - ininumblkz) <= 0 Then
            blkang(ppx - ininumblkx, ppy - ininumblky, ppz - ininumblkz) = 45
        End If


        contador_existe = False


        angulo_actual = 0
        distanc1 = 0
        For angulo_actual = 0 To 359 Step 5
            ' Seeds the current radius with the half-cell starting radius and every azimuth with
            ' the apex slope, so the first level grows from the edge of the apex cell.
            blkdist(angulo_actual, 2) = blkdist(angulo_actual, 1)
            BLKang_last(angulo_actual) = blkang(ppx - ininumblkx, ppy - ininumblky, ppz - ininumblkz)
        Next
        'por cada nivel
        punto.X = ppx - ininumblkx
        punto.y = ppy - ininumblky
        punto.z = ppz - ininumblkz
        punto.blks = BLK_ID(punto.X, punto.y, punto.z)
        punto.blkc = BLK_ID(punto.X, punto.y, punto.z)
        num_reg_conos += 1
        list_posiciones_cono_add.Clear()
        list_posiciones_cono_add.Add(punto)
        ' Restarts column tracking with the apex column already accepted, so blocks above the apex
        ' never become cone arcs; the vertical chain covers them instead.
        BeginConeTraversal()
        AcceptConeColumn(ppx, ppy)
        ' The level bounds start at the apex center and widen with each azimuth endpoint below.
        Dim minx As Single = ppx * ladox - ladox / 2
        Dim miny As Single = ppy * ladoy - ladoy / 2
        Dim maxx As Single = ppx * ladox - ladox / 2
        Dim maxy As Single = ppy * ladoy - ladoy / 2
        For z = ppz + 1 To finnumblkz
            _token.ThrowIfCancellationRequested()
            contador_existe = False
            ' Reset per level, so min_x..max_y and maxdia describe this level's ring only.
            min_x = minx
            min_y = miny
            max_x = maxx
            max_y = maxy
            maxdia = 0
            'pintar circulo
            For angulo_actual = 0 To 359 Step 5
                ' The previous level's radius is the starting point for this level.
                blkdist(angulo_actual, 1) = blkdist(angulo_actual, 2)
                angulo_avanzar = BLKang_last(angulo_actual)
                'alto del bloque
                blk_actual = ladoz / Math.Tan(Math.PI * angulo_avanzar / 180)
                ' Point the ray would reach at its last slope, used only to find the block it
                ' lands on; with ladoz = 10 at 45 degrees the step is 10, so a starting radius of
                ' 5 at azimuth 90 lands 15 east of the center.
                x = xxpos + (blkdist(angulo_actual, 1) + blk_actual) * coneSin(angulo_actual)
                y = yypos + (blkdist(angulo_actual, 1) + blk_actual) * coneCos(angulo_actual)

                'pos x
                xx = Int(x / ladox) + 1
                ' Converts a coordinate to a 1-based cell index: x = 15 with ladox = 10 gives
                ' Int(1.5) + 1 = 2.
                yy = Int(y / ladoy) + 1

                'si esta fuera de la malla continura y no guarda
                If xx < ininumblkx Or xx > finnumblkx Or yy < ininumblky Or yy > finnumblky Then
                    ' Off the grid or on an empty cell, the slope carries over unchanged.
                    angulo_topview1 = BLKang_last(angulo_actual)
                ElseIf blk_EXISTE(xx - ininumblkx, yy - ininumblky, z - ininumblkz) <> 1 Then
                    angulo_topview1 = BLKang_last(angulo_actual)
                Else
                    angulo_topview1 = blkang(xx - ininumblkx, yy - ininumblky, z - ininumblkz)
                End If
                ' When the landed block's slope differs, the step uses the mean of both, so 45 and
                ' 55 advance at 50 degrees.
                If angulo_topview1 <> angulo_avanzar Then
                    angulo_avanzar = (angulo_avanzar + angulo_topview1) / 2
                    blk_actual = ladoz / Math.Tan(Math.PI * angulo_avanzar / 180)
                End If
                ' The next level starts from the landed block's own slope, not from the average.
                BLKang_last(angulo_actual) = angulo_topview1
                'distancia acumulada que debe recorrer el cono
                blkdist(angulo_actual, 2) = blkdist(angulo_actual, 1) + blk_actual

                'determina el circulo
                centrocelda_x = ppx * ladox - ladox / 2 + (blkdist(angulo_actual, 2)) * coneSin(angulo_actual)
                ' Endpoint of this azimuth at the new radius, which extends the level's bounding
                ' values below.
                centrocelda_y = ppy * ladoy - ladoy / 2 + (blkdist(angulo_actual, 2)) * coneCos(angulo_actual)

                ' Largest absolute x or y offset over all azimuths; flow_calcular_blk_in turns it
                ' into a half-width in cells.
                xtt = Math.Abs(blkdist(angulo_actual, 2) * coneSin(angulo_actual))
                If xtt > maxdia Then
                    maxdia = xtt
                End If

                ytt = Math.Abs(blkdist(angulo_actual, 2) * coneCos(angulo_actual))
                If ytt > maxdia Then
                    maxdia = ytt
                End If

                If centrocelda_x < min_x Then
                    min_x = centrocelda_x
                End If
                If centrocelda_y < min_y Then
                    min_y = centrocelda_y
                End If
                If centrocelda_x > max_x Then
                    max_x = centrocelda_x
                End If
                If centrocelda_y > max_y Then
                    max_y = centrocelda_y
                End If
            Next
            ' Links every block of level z that lies inside the new radii to the apex.
            flow_calcular_blk_in(ppx, ppy, z, ppz)
        Next
    End Function

    ''' <summary>
    ''' Scans the rectangle of columns around the apex that can hold the ring at level ppz1,
    ''' skipping columns already accepted for this cone. It adds an arc from the apex block at apexZ
    ''' to each existing block whose distance from the apex center is within blkdist for its rounded
    ''' azimuth. Accepted columns are skipped at higher levels because the vertical chain built
    ''' later links the blocks above them. Returns True if any arc was added.
    ''' </summary>
    Private Function flow_calcular_blk_in(ppx1 As Integer, ppy1 As Integer, ppz1 As Integer, apexZ As Integer) As Boolean
        'get columna
        'si es ang var de toda la col tomo el ang de la posx,posy
        'si es constante los angulos de todos los bloques de la posx,posy
        'apartir de ang,dist y distx e disty
        'obtener las posiciones x e y de los bloques que cumplen
        Dim xx, yy, zz As Integer
        Dim angulo_xy As Single
        Dim distxy As Integer
        Dim distancia_cuadrado_cono As Single
        Dim xxpos, yypos As Single 'posicion del centro del bloque
        Dim puntu As punto_cono
        Dim nm1, nm2 As (Integer, Integer)
        Dim ax, ay As Single
        Dim dis1 As Single
        Dim xval As Integer, halfWidthCells As Single

        flow_calcular_blk_in = False
        xxpos = ppx1 * ladox - ladox / 2
        yypos = ppy1 * ladoy - ladoy / 2
        ' Half-width in cells plus one for the partial cell: maxdia = 23 with ladox = 10 gives 3,
        ' so x runs from ppx1 - 3 to ppx1 + 3 before clipping.
        halfWidthCells = Int(maxdia / ladox) + 1

        poli_numblkx1 = ppx1 - halfWidthCells
        poli_numblkx2 = ppx1 + halfWidthCells
        halfWidthCells = Int(maxdia / ladoy) + 1

        poli_numblky1 = ppy1 - halfWidthCells
        poli_numblky2 = ppy1 + halfWidthCells

        '   validacion de los velores
        If poli_numblkx1 < ininumblkx Then
            ' Clips the rectangle to the grid so every local index stays in range.
            poli_numblkx1 = ininumblkx
        End If
        If poli_numblky1 < ininumblky Then
            poli_numblky1 = ininumblky
        End If
        If poli_numblkx2 > finnumblkx Then
            poli_numblkx2 = finnumblkx
        End If
        If poli_numblky2 > finnumblky Then
            poli_numblky2 = finnumblky
        End If

        For yy = poli_numblky1 To poli_numblky2 'recorrido de los bloques que estan dentro del rectangulo
            _token.ThrowIfCancellationRequested()
            ' NextPendingConeX jumps over columns accepted at earlier levels or earlier rows of
            ' this cone.
            xx = NextPendingConeX(poli_numblkx1, yy)
            While xx <= poli_numblkx2
                'para cada posicion de x e y dentro del rectangulo miro si existe
                If blk_EXISTE(xx - ininumblkx, yy - ininumblky, ppz1 - ininumblkz) = 1 Then
                    ' Azimuth rounded to 5 degrees and distance of this column from the apex
                    ' center, cached per cell for the current cone.
                    GetConeGeometry(xx, yy, xxpos, yypos, distxy, distancia_cuadrado_cono)

                    nm1 = (xx - ininumblkx, yy - ininumblky)
                    'ESTA EN EL RANGO DE DISTANCIA DENTRO DEL CONO EE IGUALLLLLLLLLLL
                    If distancia_cuadrado_cono <= blkdist(distxy, 2) Then
                        ' Inside the ring for that azimuth, with the boundary counted as inside:
                        ' record the arc from the apex to this block.
                        puntu.X = xx - ininumblkx
                        puntu.y = yy - ininumblky
                        puntu.z = ppz1 - ininumblkz
                        puntu.blks = BLK_ID(puntu.X, puntu.y, puntu.z)
                        puntu.blkc = BLK_ID(ppx1 - ininumblkx, ppy1 - ininumblky, apexZ - ininumblkz)
                        nm1.Item1 = puntu.blkc
                        nm1.Item2 = puntu.blks
                        ADD_arco(nm1)
                        ' Accepting the column here makes every higher level of this cone skip it.
                        AcceptConeColumn(xx, yy)
                        flow_calcular_blk_in = True 'lo guardo en el conocg
                        num_reg_conos += 1
                    End If
                End If
                ' Moves past xx to the next column still pending in this row.
                xx = NextPendingConeX(xx + 1, yy)
            End While
        Next
    End Function

    ''' <summary>
    ''' Builds a constant-slope cone from block (ppx, ppy, ppz) as a circle whose radius starts at
    ''' (ladox + ladoy) / 4 and grows by ladoz / tan(angulo_constante) per level above the apex.
    ''' Each level is handed to flow_calcular_blk_in_ang_constante. It uses neither the geometry
    ''' cache nor blkdist, and it always returns True.
    ''' </summary>
    Private Function flow_calcular_cono_ang_constante(ppx As Integer, ppy As Integer, ppz As Integer) As Boolean
        Dim xy_maxdist As Single
        Dim xxpos, yypos As Single
        Dim altura_aumento_bloques As Single

        flow_calcular_cono_ang_constante = True
        xy_maxdist = ladox
        xxpos = ppx * ladox - ladox / 2
        yypos = ppy * ladoy - ladoy / 2
        ' The starting radius is the mean half-side, so 10 by 20 cells give 7.5.
        blkdist_ang_constante = (ladox + ladoy) / 4

        Dim punt2 As punto_cono
        punt2.X = ppx - ininumblkx
        punt2.y = ppy - ininumblky
        punt2.z = ppz - ininumblkz
        punt2.blks = BLK_ID(punt2.X, punt2.y, punt2.z)
        punt2.blkc = BLK_ID(punt2.X, punt2.y, punt2.z)

        num_reg_conos += 1
        list_posiciones_cono_add.Clear()
        list_posiciones_cono_add.Add(punt2)
        BeginConeTraversal()
        AcceptConeColumn(ppx, ppy)
        ' Radius step per level: ladoz = 10 at 45 degrees adds 10, and at 60 degrees about 5.77.
        altura_aumento_bloques = ladoz / Math.Tan(Math.PI * angulo_constante / 180)

        For lz = ppz + 1 To finnumblkz
            _token.ThrowIfCancellationRequested()
            ' Radius at level lz: with a start of 5 and a step of 10, level ppz + 1 uses 15 and
            ' ppz + 2 uses 25.
            blkdist_ang_constante = blkdist_ang_constante + altura_aumento_bloques
            flow_calcular_blk_in_ang_constante(ppx, ppy, lz, ppz)
        Next
    End Function

    ''' <summary>
    ''' Same scan as flow_calcular_blk_in but with a plain circle: a column is inside when the
    ''' squared horizontal distance between cell centers is at most the squared radius. Returns True
    ''' if any arc was added.
    ''' </summary>
    Private Function flow_calcular_blk_in_ang_constante(ppx1 As Integer, ppy1 As Integer, ppz1 As Integer, apexZ As Integer) As Boolean
        'get columna
        'si es ang var de toda la col tomo el ang de la posx,posy
        'si es constante los angulos de todos los bloques de la posx,posy
        'apartir de ang,dist y distx e disty
        'obtener las posiciones x e y de los bloques que cumplen
        Dim XX, YY, myZ As Integer
        Dim angulo_xy As Single
        Dim distancia_cuadrado_cono As Single
        Dim xxpos, yypos, distx, disty As Single 'posicion del centro del bloque
        Dim puntu As punto_cono
        Dim existe_valor As Boolean = False
        Dim mm1, mm2 As (Integer, Integer)
        Dim ax, ay As Single
        Dim halfWidthCells As Single

        xxpos = ppx1 * ladox - ladox / 2
        yypos = ppy1 * ladoy - ladoy / 2
        ' Comparing squares avoids a square root per cell.
        distancia_cuadrado_cono = blkdist_ang_constante * blkdist_ang_constante

        ' Half-width in cells from the radius: radius 15 with ladox = 10 gives 2.
        halfWidthCells = Int(blkdist_ang_constante / ladox) + 1
        poli_numblkx1 = ppx1 - halfWidthCells
        poli_numblkx2 = ppx1 + halfWidthCells
        halfWidthCells = Int(blkdist_ang_constante / ladoy) + 1
        poli_numblky1 = ppy1 - halfWidthCells
        poli_numblky2 = ppy1 + halfWidthCells
        '   validacion de los velores
        If poli_numblkx1 < ininumblkx Then
            poli_numblkx1 = ininumblkx
        End If
        If poli_numblky1 < ininumblky Then
            poli_numblky1 = ininumblky
        End If
        If poli_numblkx2 > finnumblkx Then
            poli_numblkx2 = finnumblkx
        End If
        If poli_numblky2 > finnumblky Then
            poli_numblky2 = finnumblky
        End If

        For YY = poli_numblky1 To poli_numblky2 'recorrido de los bloques que estan dentro del rectangulo
            _token.ThrowIfCancellationRequested()
            XX = NextPendingConeX(poli_numblkx1, YY)
            While XX <= poli_numblkx2
                'para cada posicion de x e y dentro del rectangulo miro si existe
                If blk_EXISTE(XX - ininumblkx, YY - ininumblky, ppz1 - ininumblkz) = 1 Then
                    mm1 = (XX - ininumblkx, YY - ininumblky)
                    ' Distance from the apex column: with 10-unit cells and radius 15 (225
                    ' squared), the neighbour at (10, 0) gives 100 and the diagonal 200, both
                    ' inside, while (20, 0) gives 400 and stays out.
                    distx = Math.Abs(XX - ppx1) * ladox
                    disty = Math.Abs(YY - ppy1) * ladoy
                    'ESTA EN EL RANGO DE DISTANCIA DENTRO DEL CONO EE IGUALLLLLLLLLLL
                    If distx * distx + disty * disty <= distancia_cuadrado_cono Then
                        puntu.X = XX - ininumblkx
                        puntu.y = YY - ininumblky
                        puntu.z = ppz1 - ininumblkz
                        puntu.blks = BLK_ID(puntu.X, puntu.y, puntu.z)
                        puntu.blkc = BLK_ID(ppx1 - ininumblkx, ppy1 - ininumblky, apexZ - ininumblkz)
                        mm1.Item1 = puntu.blkc
                        mm1.Item2 = puntu.blks
                        ADD_arco(mm1)
                        AcceptConeColumn(XX, YY)
                        flow_calcular_blk_in_ang_constante = True 'lo guardo en el conocg
                        num_reg_conos += 1
                    End If
                End If
                XX = NextPendingConeX(XX + 1, YY)
            End While
        Next
    End Function

    ''' <summary>
    ''' Sets each azimuth's starting radius to half the cell side it faces. That is ladoy / 2 toward
    ''' 0 and 180 and ladox / 2 toward 90 and 270, interpolated linearly over 1..89 and mirrored
    ''' into the other quadrants. With ladox = 10 and ladoy = 20 this gives 10 at 0, 5 at 90, and 10
    ''' - 45/89*5, about 7.47, at 45.
    ''' </summary>
    Private Sub inicial_blkdist()
        Dim i As Integer
        blkdist(0, 1) = ladoy / 2
        blkdist(90, 1) = ladox / 2
        blkdist(180, 1) = ladoy / 2
        blkdist(270, 1) = ladox / 2
        For i = 1 To 89
            blkdist(i, 1) = ladoy / 2 + (i / 89 * (ladox / 2 - ladoy / 2))
            ' Mirrors into the other three quadrants, so each azimuth and its reflections across
            ' both axes share one radius.
            blkdist(i + 180, 1) = blkdist(i, 1)
            blkdist(180 - i, 1) = blkdist(i, 1)
            blkdist(360 - i, 1) = blkdist(i, 1)
        Next
    End Sub

    ''' <summary>
    ''' Adds block numid as a node and chains it upward through its column. Each existing block
    ''' above becomes a node and gets an arc from the previous existing block below it, so gaps in
    ''' the column are bridged. Calculate calls this with the lowest relevant block of each column.
    ''' </summary>
    Sub flow_add_nodos_y_arcos_verticales_desde(numid As Integer)
        Dim kx, ky, kz, val As Integer
        Dim m1 As (Integer, Integer)
        Dim kzold As Integer
        Dim newnod As nodo_valor
        kx = blkposx(numid) - ininumblkx
        ky = blkposy(numid) - ininumblky
        kz = blkposz(numid) - ininumblkz
        kzold = kz
        newnod.n = BLK_ID(kx, ky, kz)
        newnod.v = valor_inicial(BLK_ID(kx, ky, kz))
        ADD_nodo(newnod)
        ' val is a local level index, so the upper bound subtracts ininumblkz.
        For val = kz + 1 To finnumblkz - ininumblkz
            If blk_EXISTE(kx, ky, val) = 1 Then
                m1.Item1 = BLK_ID(kx, ky, kzold)
                m1.Item2 = BLK_ID(kx, ky, val)
                ADD_arco(m1)
                newnod.n = BLK_ID(kx, ky, val)
                newnod.v = valor_inicial(BLK_ID(kx, ky, val))
                ADD_nodo(newnod)
                kzold = val
            End If
        Next
    End Sub

    ''' <summary>
    ''' Duplicate ids are dropped, so list_nodos holds each block once in first-seen order.
    ''' </summary>
    Private Sub ADD_nodo(nn As nodo_valor)
        If nodeIds.Add(nn.n) Then
            list_nodos.Add(nn)
        End If
    End Sub

    ''' <summary>
    ''' Adds an arc once, ignoring duplicates from overlapping cones; the compact dictionary goes
    ''' through TryAdd and any other IDictionary through ContainsKey.
    ''' </summary>
    Sub ADD_arco(ByVal nuevo As (Integer, Integer))
        If TypeOf arcs Is CompactArcDictionary Then
            DirectCast(arcs, CompactArcDictionary).TryAdd(nuevo)
        ElseIf Not arcs.ContainsKey(nuevo) Then
            arcs(nuevo) = True
        End If
    End Sub

    ''' <summary>
    ''' Starts a new cache epoch for one cone. Grids with no cells or more than 4,000,000 columns
    ''' leave the epoch at 0, which GetConeGeometry reads as cache off. The arrays are reallocated
    ''' only when the grid size changes, and stamps are cleared only when the epoch would overflow.
    ''' </summary>
    Private Sub BeginConeGeometryCache()
        Dim width As Integer = finnumblkx - ininumblkx + 1
        Dim height As Integer = finnumblky - ininumblky + 1
        Dim cellCount As Long = CLng(width) * CLng(height)

        If cellCount <= 0L OrElse cellCount > 4000000L Then
            coneCacheEpoch = 0
            Return
        End If

        If width <> coneCacheWidth OrElse height <> coneCacheHeight OrElse coneCacheStamp.Length <> cellCount Then
            ' Fresh arrays start with every stamp at 0 and the epoch reset to 0, so the increment
            ' below leaves every entry stale.
            ReDim coneCacheStamp(CInt(cellCount - 1))
            ReDim coneCacheAzimuth(CInt(cellCount - 1))
            ReDim coneCacheDistance(CInt(cellCount - 1))
            coneCacheWidth = width
            coneCacheHeight = height
            coneCacheEpoch = 0
        End If

        If coneCacheEpoch = Integer.MaxValue Then
            Array.Clear(coneCacheStamp, 0, coneCacheStamp.Length)
            coneCacheEpoch = 0
        End If

        coneCacheEpoch += 1
    End Sub

    ''' <summary>
    ''' Returns the azimuth of cell (x, y) from the center, rounded to a multiple of 5 in 0..355,
    ''' and the distance between the two cell centers. Both depend on the center, so cached values
    ''' are valid only within one cone epoch.
    ''' </summary>
    Private Sub GetConeGeometry(x As Integer, y As Integer, centerX As Single,
                                centerY As Single, ByRef direction As Integer,
                                ByRef distance As Single)
        Dim index As Integer = -1

        If coneCacheEpoch <> 0 Then
            ' The index is x-major: local x times the column height plus local y.
            index = (x - ininumblkx) * coneCacheHeight + (y - ininumblky)

            If coneCacheStamp(index) = coneCacheEpoch Then
                direction = coneCacheAzimuth(index)
                distance = coneCacheDistance(index)
                Return
            End If
        End If

        Dim cellX As Double = x * ladox - ladox / 2
        Dim cellY As Double = y * ladoy - ladoy / 2

        ' Math.Round rounds half to even by default; 357.6 degrees gives 71.52, which rounds to
        ' 72, that is 360, and the check below wraps it to 0.
        direction = CInt(Math.Round(azimut(cellX - centerX, cellY - centerY) / 5) * 5)

        If direction >= 360 Then
            direction = 0
        End If

        distance = dista(cellX, cellY, centerX, centerY)

        If index >= 0 Then
            coneCacheStamp(index) = coneCacheEpoch
            coneCacheAzimuth(index) = CShort(direction)
            coneCacheDistance(index) = distance
        End If
    End Sub

    ''' <summary>
    ''' Euclidean distance between two points, returned as Single.
    ''' </summary>
    Public Function dista(X0 As Double, Y0 As Double, xpp As Double, ypp As Double) As Single
        dista = Math.Sqrt((X0 - xpp) * (X0 - xpp) + (Y0 - ypp) * (Y0 - ypp))
    End Function

    ''' <summary>
    ''' Bearing of offset (ax1, ay1) in degrees from +y toward +x, in 0..360 and rounded to 3
    ''' decimals. (1, 0) gives 90, (-1, 1) gives -45 + 360 = 315, and (1, -1) gives -45 + 180 = 135.
    ''' A zero offset returns 90.
    ''' </summary>
    Public Function azimut(ax1 As Single, ay1 As Single) As Double
        Dim myVal As Double

        If ay1 = 0 Then
            myVal = 90
        Else
            myVal = Math.Atan(ax1 / ay1) * 180 / Math.PI
        End If

        ' Atan only covers -90..90, so adding 180 for a negative ay moves the result into the
        ' lower half-plane.
        If ay1 < 0 Then
            myVal = myVal + 180
        End If

        If ay1 = 0 And ax1 < 0 Then
            myVal = 270
        End If

        If myVal < 0 Then
            myVal = myVal + 360
        End If

        myVal = Int(myVal * 1000 + 0.5) / 1000
        Return myVal
    End Function

    ''' <summary>
    ''' Fills a 360-slot table with the sine or cosine of every fifth degree; the other slots stay
    ''' 0.
    ''' </summary>
    Private Shared Function BuildConeDirections(sine As Boolean) As Double()
        Dim values(359) As Double

        For angle As Integer = 0 To 359 Step 5
            Dim radians As Double = angle * Math.PI / 180.0
            values(angle) = If(sine, Math.Sin(radians), Math.Cos(radians))
        Next

        Return values
    End Function

    ''' <summary>
    ''' Starts a new visit epoch for one cone, and clears indiceUnico either way. Grids with no
    ''' cells or more than 4,000,000 columns use the indiceUnico set instead of the stamped arrays.
    ''' </summary>
    Private Sub BeginConeTraversal()
        Dim width As Integer = finnumblkx - ininumblkx + 1
        Dim height As Integer = finnumblky - ininumblky + 1
        Dim total As Long = CLng(width) * CLng(height)

        coneVisitEnabled = total > 0L AndAlso total <= 4000000L
        indiceUnico.Clear()

        If Not coneVisitEnabled Then Return

        ' Reallocation resets the stamps and the epoch; here the size check compares width and
        ' height only.
        If width <> coneVisitWidth OrElse height <> coneVisitHeight Then
            ReDim coneVisitStamp(CInt(total - 1))
            ReDim coneNextX(CInt(total - 1))
            coneVisitWidth = width
            coneVisitHeight = height
            coneVisitEpoch = 0
        End If

        If coneVisitEpoch = Integer.MaxValue Then
            Array.Clear(coneVisitStamp, 0, coneVisitStamp.Length)
            coneVisitEpoch = 0
        End If

        coneVisitEpoch += 1
    End Sub

    ''' <summary>
    ''' Returns the first x at or after x in row y whose column is not yet accepted in this cone, or
    ''' a value above finnumblkx if none remains. Accepted cells form chains through coneNextX, and
    ''' after following a chain every cell on it is pointed straight at its end, so repeated skips
    ''' over one accepted run stay cheap. With columns 4, 5 and 6 accepted in that order, a query
    ''' from 4 walks 5, 6, 7 and then points 4, 5 and 6 at 7.
    ''' </summary>
    Private Function NextPendingConeX(x As Integer, y As Integer) As Integer
        If Not coneVisitEnabled Then
            ' Fallback path that steps one column at a time through the hash set.
            While x <= finnumblkx AndAlso indiceUnico.Contains((x - ininumblkx, y - ininumblky))
                x += 1
            End While

            Return x
        End If

        ' row plus an absolute x gives the y-major index (y - ininumblky) * width + (x -
        ' ininumblkx).
        Dim row As Integer = (y - ininumblky) * coneVisitWidth - ininumblkx
        Dim resolved As Integer = x

        While resolved <= finnumblkx AndAlso
              coneVisitStamp(row + resolved) = coneVisitEpoch
            resolved = coneNextX(row + resolved)
        End While

        While x < resolved
            Dim nextValue As Integer = coneNextX(row + x)
            coneNextX(row + x) = resolved
            x = nextValue
        End While

        Return resolved
    End Function

    ''' <summary>
    ''' Marks column (x, y) as accepted for the current cone and points it at the next pending
    ''' column to its right, so NextPendingConeX can jump over it.
    ''' </summary>
    Private Sub AcceptConeColumn(x As Integer, y As Integer)
        If Not coneVisitEnabled Then
            indiceUnico.Add((x - ininumblkx, y - ininumblky))
            Return
        End If

        Dim index As Integer = (y - ininumblky) * coneVisitWidth + x - ininumblkx
        coneVisitStamp(index) = coneVisitEpoch
        coneNextX(index) = NextPendingConeX(x + 1, y)
    End Sub

    ''' <summary>
    ''' Ejecuta el análisis de pit anidados para una malla manteniendo la forma de
    ''' los conos del planificador actual y resolviendo todos los precios en una sola
    ''' solución de pseudoflujo.
    ''' </summary>
    Public Function Calculate(blocks As IReadOnlyList(Of PitBlock),
                              sizeX As Single, sizeY As Single,
                              sizeZ As Single, prices() As Single,
                              defaultSlope As Single, variableSlope As Boolean,
                              cancellation As CancellationToken,
                              Optional progress As IProgress(Of PitProgress) = Nothing,
                              Optional workers As Integer = 0) As PitResult
        ' Validates the inputs, builds the grid and the cone arcs, then solves all prices. prices
        ' must be finite, positive, distinct and descending, so index 0 is the highest price. The
        ' nested solver counts prices the other way, so every call across that boundary maps an
        ' index p to prices.Length - 1 - p.
        Dim watch = Stopwatch.StartNew()
        _token = cancellation
        If blocks.Count = 0 Then Throw New ArgumentException("El modelo no contiene bloques.")
        If prices.Length = 0 OrElse prices.Any(Function(p) Not IsFinite(p) OrElse p <= 0.0F) OrElse
           prices.Distinct().Count() <> prices.Length OrElse
           Not prices.SequenceEqual(prices.OrderByDescending(Function(p) p)) Then _
            Throw New ArgumentException("Los precios deben ser positivos, distintos y estar ordenados de mayor a menor.")
        If Not IsFinite(defaultSlope) OrElse defaultSlope <= 0.0F OrElse defaultSlope >= 90.0F Then _
            Throw New ArgumentException("El talud debe estar entre 0 y 90 grados.")
        If Not IsFinite(sizeX) OrElse Not IsFinite(sizeY) OrElse Not IsFinite(sizeZ) OrElse
           sizeX <= 0.0F OrElse sizeY <= 0.0F OrElse sizeZ <= 0.0F Then _
            Throw New ArgumentException("Dimensiones de bloque incorrectas.")

        ' Both slope settings take defaultSlope; per-block angles live in blkang.
        ladox = sizeX : ladoy = sizeY : ladoz = sizeZ : DefaultAngle = defaultSlope : angulo_constante = defaultSlope
        ininumblkx = blocks.Min(Function(b) b.X) : finnumblkx = blocks.Max(Function(b) b.X)
        ininumblky = blocks.Min(Function(b) b.Y) : finnumblky = blocks.Max(Function(b) b.Y)
        ininumblkz = blocks.Min(Function(b) b.Z) : finnumblkz = blocks.Max(Function(b) b.Z)
        ' Extents are computed in Long so wide index ranges cannot overflow before the size check.
        Dim widthLong As Long = CLng(finnumblkx) - ininumblkx + 1
        Dim heightLong As Long = CLng(finnumblky) - ininumblky + 1
        Dim depthLong As Long = CLng(finnumblkz) - ininumblkz + 1
        ' The product is taken in Decimal for the same reason, and the grid is capped at
        ' 100,000,000 cells.
        If widthLong > Integer.MaxValue OrElse heightLong > Integer.MaxValue OrElse depthLong > Integer.MaxValue OrElse
           CDec(widthLong) * heightLong * depthLong > 100000000L Then _
            Throw New ArgumentException("La malla es demasiado extensa para el cálculo en memoria.")
        ReDim BLK_ID(CInt(widthLong) - 1, CInt(heightLong) - 1, CInt(depthLong) - 1)
        ReDim blk_EXISTE(CInt(widthLong) - 1, CInt(heightLong) - 1, CInt(depthLong) - 1)
        ReDim blkang(CInt(widthLong) - 1, CInt(heightLong) - 1, CInt(depthLong) - 1)
        ' Per-id arrays get Count + 1 slots because ids start at 1.
        ReDim blkposx(blocks.Count), blkposy(blocks.Count), blkposz(blocks.Count), valor_inicial(blocks.Count)
        ' Limpiamos las colecciones globales para la ejecución desacoplada
        arcs = New CompactArcDictionary() : nodeIds.Clear() : list_nodos.Clear()
        ' Índice para mapear la posición (X, Y) del bloque a su ID interno
        Dim dictionaryXY As Dictionary(Of (Integer, Integer), Integer)

        ' True for blocks with a positive initial value; these are the cone apexes, and the arc
        ' filter later uses the flag.
        Dim envelopePositive(blocks.Count) As Boolean
        For i = 1 To blocks.Count
            _token.ThrowIfCancellationRequested()
            Dim b = blocks(i - 1)
            Dim lx = b.X - ininumblkx, ly = b.Y - ininumblky, lz = b.Z - ininumblkz
            ' Ids start at 1, so a non-zero cell means a second block with the same indices.
            If BLK_ID(lx, ly, lz) <> 0 Then _
                Throw New ArgumentException("Hay bloques con índices duplicados.")
            BLK_ID(lx, ly, lz) = i
            blk_EXISTE(lx, ly, lz) = 1
            ' A non-positive block angle falls back to defaultSlope.
            blkang(lx, ly, lz) = If(b.Angle > 0, b.Angle, defaultSlope)
            blkposx(i) = b.X : blkposy(i) = b.Y : blkposz(i) = b.Z : valor_inicial(i) = b.InitialValue
            If Not IsFinite(valor_inicial(i)) Then Throw New ArgumentException("Valor económico no finito.")
            envelopePositive(i) = valor_inicial(i) > 0
        Next

        Report(progress, "Cones", 0, blocks.Count)
        Dim coneProgress = Stopwatch.StartNew()

        For i = 1 To blocks.Count
            _token.ThrowIfCancellationRequested()
            ' Only positive blocks get a cone; the others enter the graph only as cone targets or
            ' through vertical chains.
            If valor_inicial(i) > 0 Then
                If variableSlope Then flow_calcular_cono_ang_variable(blkposx(i), blkposy(i), blkposz(i))
                If variableSlope = False Then flow_calcular_cono_ang_constante(blkposx(i), blkposy(i), blkposz(i))
            End If
            ' Reports at most once every 256 blocks and only after 200 ms, which keeps progress
            ' callbacks infrequent.
            If (i And &HFF) = 0 AndAlso coneProgress.ElapsedMilliseconds >= 200 Then
                Report(progress, "Cones", i, blocks.Count) : coneProgress.Restart()
            End If
        Next
        Report(progress, "Cones", blocks.Count, blocks.Count)
        ' Seal is called once every cone arc has been added.
        DirectCast(arcs, CompactArcDictionary).Seal()

        dictionaryXY = New Dictionary(Of (Integer, Integer), Integer)()
        ' For each (x, y) column this keeps the lowest block that is an end of any arc or is
        ' positive (a cone that reaches no other column adds no arc). The vertical chain is then
        ' built upward from that block.
        For Each arc In arcs.Keys.Concat(Enumerable.Range(1, blocks.Count).Where(Function(i) envelopePositive(i)).Select(Function(i) (i, i)))
            ' Positive blocks enter as self pairs (i, i), so a positive block whose cone reaches
            ' no other column still gets its column chain.
            _token.ThrowIfCancellationRequested()
            For arcN = 0 To 1
                Dim blockId = If(arcN = 0, arc.Item1, arc.Item2)
                Dim column = (blkposx(blockId), blkposy(blockId))
                Dim v As Integer
                ' Keeps the block with the smallest z seen so far for this column.
                If Not dictionaryXY.TryGetValue(column, v) OrElse blkposz(blockId) < blkposz(v) _
                    Then dictionaryXY.Item(column) = blockId
            Next
        Next

        Report(progress, "Vertical", 0, dictionaryXY.Count)
        Dim vertical = 0
        For Each lowestId In dictionaryXY.Values
            _token.ThrowIfCancellationRequested()
            ' Each column's chain starts at its lowest relevant block; blocks below it stay out of
            ' nodeIds and are valued 0.
            flow_add_nodos_y_arcos_verticales_desde(lowestId)
            vertical += 1
            If coneProgress.ElapsedMilliseconds >= 200 Then Report(progress, "Vertical", vertical, dictionaryXY.Count) : coneProgress.Restart()
        Next
        ' The node count is Count + 1 because id 0 is unused.
        Dim graph = PrecedenceGraph.Create(blocks.Count + 1, DirectCast(arcs, CompactArcDictionary), _token)
        ' Snapshot of the initial values, which the highest price uses as its block values.
        Dim initialValue = CType(valor_inicial.Clone(), Single())
        Dim envelope = New Boolean(blocks.Count) {}
        For Each id In nodeIds : envelope(id) = True : Next
        ' Block value as Long for price index priceIndex, where 0 is the highest price. Id 0 and
        ' ids outside the envelope are worth 0, and the highest price uses InitialValue as given.
        ' Other prices take revenue Grade*Weight*Recovery*price minus PlantCost and OreCost when
        ' it exceeds them, else minus WasteCost. For example, 0.01 * 1000 * 0.9 * 500 = 4500
        ' against costs of 3000 gives 1500, while below the costs a WasteCost of 200 gives -200.
        Dim valueFunctionPrice As Func(Of Integer, Integer, Long) = Function(priceIndex, id) As Long
                                                                        If id = 0 OrElse Not envelope(id) Then Return 0
                                                                        If priceIndex = 0 Then Return CLng(initialValue(id))
                                                                        Dim b = blocks(id - 1)
                                                                        Dim value = CDbl(b.Grade * b.Weight * b.Recovery * prices(priceIndex))
                                                                        Dim cost = CDbl(b.PlantCost + b.OreCost)
                                                                        Return CLng(If(value > cost, CSng(value - b.PlantCost - b.OreCost), -b.WasteCost))
                                                                    End Function
        ' Built lazily per price index: which blocks have a positive margin at that price.
        Dim positiveMemo(prices.Length - 1)() As Boolean

        ' Decides whether arc source -> target is kept at a price index, where 0 is the highest
        ' price. It keeps every arc at the highest price, every arc whose source was not positive
        ' initially, and every arc whose target is exactly one level above the source. Any other
        ' arc stays only if its source is profitable at that price, so cones of blocks that lose
        ' value at lower prices drop out.
        Dim combinedArcFilter As Func(Of Integer, Integer, Integer, Boolean) =
            Function(priceIndex, source, target) As Boolean
                If priceIndex = 0 OrElse Not envelopePositive(source) OrElse blkposz(target) = blkposz(source) + 1 _
                    Then Return True
                If positiveMemo(priceIndex) Is Nothing Then
                    Dim values(blocks.Count) As Boolean
                    For id = 1 To blocks.Count
                        _token.ThrowIfCancellationRequested()
                        Dim b = blocks(id - 1)
                        Dim value = CDbl(b.Grade * b.Weight * b.Recovery * prices(priceIndex))
                        values(id) = value > b.PlantCost + b.OreCost AndAlso
                            CSng(value - b.PlantCost - b.OreCost) > 0.0F
                    Next
                    positiveMemo(priceIndex) = values
                End If
                Return positiveMemo(priceIndex)(source)
            End Function

        Report(progress, "Solving", 0, prices.Length)
        ' workers = 0 picks 4 workers for 12 or more prices and 1 otherwise.
        Dim defaultWorkers = If(workers = 0,
                                If(prices.Length >= 12, 4, 1),
                                workers)
        Dim solutions As NestedPitSolution()
        Try
            ' Solver index p means price prices.Length - 1 - p, so the solver's index 0 is the
            ' lowest price; both callbacks translate before calling valueFunctionPrice and
            ' combinedArcFilter.
            solutions = NestedPitSolver.Solve(
                graph,
                prices.Length,
                Function(priceIndex, id) valueFunctionPrice(prices.Length - 1 - priceIndex, id),
                defaultWorkers,
                _token,
                Sub(priceIndex, completed) Report(progress, "Solving", completed, prices.Length),
                Function(priceIndex, source, target) combinedArcFilter(prices.Length - 1 - priceIndex, source, target))
        Catch notNested As InvalidOperationException
            ' Fallback: solve each price alone from highest to lowest. floorBlocks starts with
            ' every block and is then narrowed to the previous pit.
            solutions = New NestedPitSolution(prices.Length - 1) {}
            Dim floorBlocks As New HashSet(Of Integer)(Enumerable.Range(1, blocks.Count))
            For descendingIndex = 0 To prices.Length - 1
                Dim currentPriceIndex = descendingIndex
                ' Graph built only from the arcs the filter keeps at this price.
                Dim nestedGraph = PrecedenceGraph.Create(
                    blocks.Count + 1,
                    Function()
                        Return arcs.Keys.
                            Where(Function(a) combinedArcFilter(currentPriceIndex, a.Item1, a.Item2)).
                            [Select](Function(a) New Precedence(a.Item1, a.Item2))
                    End Function,
                    _token)
                Dim values(blocks.Count) As Long
                For id = 1 To blocks.Count
                    _token.ThrowIfCancellationRequested()
                    ' Blocks outside the higher-price pit get -1000 instead of their value, which
                    ' pushes the lower-price pit to stay inside it.
                    values(id) = If(floorBlocks.Contains(id),
                        valueFunctionPrice(descendingIndex, id),
                        -1000L)
                Next
                Dim singleSolution = PseudoflowSolver.Solve(
                    nestedGraph,
                    values,
                    _token)
                ' Stored at the solver's index, so both branches leave solutions in the same
                ' order.
                solutions(prices.Length - 1 - descendingIndex) = New NestedPitSolution(
                    singleSolution.SelectedBlocks,
                    singleSolution.EconomicValue,
                    nestedGraph.NodeCount,
                    nestedGraph.ArcCount,
                    singleSolution.RootIterations,
                    TimeSpan.Zero,
                    False)
                ' The next, lower price is valued against this pit.
                floorBlocks = singleSolution.SelectedBlocks.ToHashSet()
                Report(progress, "Solving", descendingIndex + 1, prices.Length)
            Next
        End Try

        ' Values holds one code per block in input order (id - 1), and 0 means the block was never
        ' selected.
        Dim result As New PitResult With {.Values = New Single(blocks.Count - 1) {}}
        ' Runs from highest to lowest price and overwrites each time, so a block ends with the
        ' lowest price whose pit contains it; a block in the pits at 500 and 400 but not at 300
        ' gets code 400.
        For descendingIndex = 0 To prices.Length - 1
            Dim code = prices(descendingIndex)
            For Each id In solutions(prices.Length - 1 - descendingIndex).SelectedBlocks
                If id > 0 Then result.Values(id - 1) = code
            Next
        Next
        ' Merges shells that carry no positive margin into the next higher price.
        RefineShells(result.Values, blocks, prices)
        For i = 0 To prices.Length - 1
            Dim statistics As New PitStatistics With {.Price = prices(i),
                .EconomicValue = solutions(prices.Length - 1 - i).EconomicValue}
            For id = 0 To blocks.Count - 1
                _token.ThrowIfCancellationRequested()
                ' A block belongs to the pit at price i when its code is positive and not above
                ' prices(i); with codes 400 and 500, the pit at 450 counts only the 400 block.
                If result.Values(id) <= 0.0F OrElse result.Values(id) > prices(i) Then Continue For
                Dim block = blocks(id)
                statistics.Blocks += 1
                Dim value = block.Grade * block.Weight * block.Recovery * prices(i)
                ' Ore or waste is decided by revenue above PlantCost + OreCost - WasteCost, so a
                ' block counts as ore when processing loses less than wasting it would cost.
                If value > block.PlantCost + block.OreCost - block.WasteCost Then
                    statistics.OreTonnes += block.Weight
                    statistics.Metal += block.Grade * block.Weight
                    statistics.Income += value
                    statistics.Cost += block.PlantCost + block.OreCost
                Else
                    statistics.WasteTonnes += block.Weight : statistics.Cost += block.WasteCost
                End If
            Next
            result.Statistics.Add(statistics)
        Next

        result.Elapsed = watch.Elapsed
        Return result
    End Function

    ''' <summary>
    ''' Walks the shells from the lowest price up to the second highest. A shell whose summed
    ''' positive margin, revenue minus (PlantCost + OreCost - WasteCost), rounds to 0 is relabelled
    ''' with the next higher price. That price is visited next, so merges can cascade upward, and
    ''' the highest-price shell is never merged.
    ''' </summary>
    Private Shared Sub RefineShells(codes() As Single,
                                    blocks As IReadOnlyList(Of PitBlock),
                                    prices() As Single)
        For priceIndex = prices.Length - 1 To 1 Step -1
            Dim code = prices(priceIndex)
            Dim price As Object = code

            Dim positiveAmplitude As Double = 0
            Dim positiveBlocks = 0

            For i = 0 To blocks.Count - 1
                If codes(i) <> code Then
                    Continue For
                End If

                positiveBlocks += 1

                With blocks(i)
                    Dim cost As Double = .PlantCost + .OreCost - .WasteCost
                    Dim value As Double = .Grade * .Weight * .Recovery * price

                    If value > cost Then
                        positiveAmplitude += value - cost
                    End If
                End With
            Next

            ' CLng rounds, so a total below 0.5 counts as zero; a shell whose blocks all have
            ' revenue at or below their cost sums to 0 and merges.
            If CLng(positiveAmplitude) = 0 AndAlso positiveBlocks > 0 Then
                For i = 0 To blocks.Count - 1
                    If codes(i) = prices(priceIndex) Then
                        codes(i) = prices(priceIndex - 1)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Throws on cancellation before reporting, so every progress point is also a cancellation
    ''' check; a Nothing progress only skips the report.
    ''' </summary>
    Private Sub Report(progress As IProgress(Of PitProgress), stage As String,
                       done As Integer, total As Integer)
        _token.ThrowIfCancellationRequested()
        progress?.Report(New PitProgress With {.Stage = stage,
            .Completed = done, .Total = total})
    End Sub
End Class
