Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports HelixToolkit
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Maths
Imports GarmeRen

Partial Public Class Viewport3DView
    Inherits UserControl
    Implements IDisposable

#Region "Campos privados"

#End Region

#Region "Construcción de mallas por grupo (optimizado)"

    ''' <summary>
    ''' Crea una MeshGeometry3D para los triángulos de un grupo dado.
    ''' 
    ''' Optimizaciones aplicadas:
    '''   1. Capacidades pre-reservadas en FastList para evitar re-allocaciones.
    '''   2. Indexación compartida en los modos suavizados: vértices compartidos
    '''      por índice global.
    '''   3. Coordenadas relativas al centro _center para precisión flotante.
    '''   4. Normales suavizadas con ponderación por ángulo interior (Thürmer & Wüthrich).
    ''' </summary>
    Private Function CrearMallaDeGrupo(triMgr As TriangleManager, gi As Integer, suavizar As Boolean, smoothingMode As TriangleSmoothingMode, smoothingAngleDeg As Double, Optional opacityFactor As Single = 1.0F, Optional textureResult As RasterTextureResult = Nothing, Optional colorSources As List(Of Integer) = Nothing) As MeshGeometry3D
        Dim mesh As New MeshGeometry3D()
        Dim posList As New Vector3Collection()
        Dim normList As New Vector3Collection()
        Dim idxList As New IntCollection()
        Dim colList As New Color4Collection()
        Dim uvList As Vector2Collection = Nothing
        If textureResult IsNot Nothing Then
            uvList = New Vector2Collection()
        End If

        Dim triangles As IEnumerable(Of Triangle) = triMgr.GetTrianglesOfGroup(gi)
        Dim triSrcIdx As Integer = 0

        Dim mode As TriangleSmoothingMode
        ' Without smoothing the flat mode is always used, whatever smoothingMode says.
        If suavizar Then mode = smoothingMode Else mode = TriangleSmoothingMode.None

        Select Case mode
            Case TriangleSmoothingMode.None
                ' Modo por defecto: cada triángulo tiene sus propios 3 vértices
                ' (desconexión total entre triángulos para wireframe, normales y color).
                posList.Capacity = triangles.Count * 3
                normList.Capacity = triangles.Count * 3
                colList.Capacity = triangles.Count * 3
                idxList.Capacity = triangles.Count * 3
                If uvList IsNot Nothing Then uvList.Capacity = triangles.Count * 3

                Dim vi As Integer = 0
                For Each t As Triangle In triangles
                    Dim p0 As Point3D = triMgr.Vertices(t.V0).Position
                    Dim p1 As Point3D = triMgr.Vertices(t.V1).Position
                    Dim p2 As Point3D = triMgr.Vertices(t.V2).Position
                    ' The centre is subtracted while the values are still Double, and only then
                    ' converted to Single. Example: 6500000.25 stored directly as Single loses the
                    ' .25, because spacing at that size is 0.5. With a centre of 6500000 the
                    ' offset 0.25 is kept exactly.
                    Dim v0 As New Vector3(CSng(p0.X - _center.X), CSng(p0.Y - _center.Y), CSng(p0.Z - _center.Z))
                    Dim v1 As New Vector3(CSng(p1.X - _center.X), CSng(p1.Y - _center.Y), CSng(p1.Z - _center.Z))
                    Dim v2 As New Vector3(CSng(p2.X - _center.X), CSng(p2.Y - _center.Y), CSng(p2.Z - _center.Z))

                    posList.Add(v0) : posList.Add(v1) : posList.Add(v2)
                    If uvList IsNot Nothing Then
                        uvList.Add(WorldToUV(p0, Nothing, textureResult))
                        uvList.Add(WorldToUV(p1, Nothing, textureResult))
                        uvList.Add(WorldToUV(p2, Nothing, textureResult))
                    End If

                    Dim faceN As Vector3 = Vector3.Cross(v1 - v0, v2 - v0)
                    ' Squared length at or below 1e-12 is treated as a degenerate face, which gets
                    ' UnitZ instead of dividing by near zero.
                    If faceN.LengthSquared() > 1.0E-12F Then faceN = Vector3.Normalize(faceN) Else faceN = Vector3.UnitZ
                    normList.Add(faceN) : normList.Add(faceN) : normList.Add(faceN)

                    Dim col As Color4 = ArgbToColor4(t.ColorArgb)
                    ' Opacity scales the triangle's own alpha. Example: alpha 0.8 with factor 0.5
                    ' gives 0.4.
                    col.Alpha *= opacityFactor
                    colList.Add(col) : colList.Add(col) : colList.Add(col)

                    idxList.Add(vi) : idxList.Add(vi + 1) : idxList.Add(vi + 2)
                    vi += 3
                Next

            Case TriangleSmoothingMode.Angle, TriangleSmoothingMode.Extended
                ' ════════════════════════════════════════════════════════════
                '  MODOS SUAVIZADOS: vértices compartidos por índice global.
                ' ════════════════════════════════════════════════════════════

                ' ── Mapa de vértices globales (idx en triMgr → idx en mesh) ──
                Dim vertexMap As New Dictionary(Of Integer, Integer)(4096)
                ' ── Acumuladores de normal por vértice de mesh ──
                Dim normalAccum As New List(Of Vector3)(4096)

                ' ── PRIMERA PASADA: construir vértices compartidos + acumular normales ──
                For Each t As Triangle In triangles
                    Dim srcIdxCorner As Integer() = New Integer() {t.V0, t.V1, t.V2}
                    Dim meshIdxCorner As Integer() = New Integer(2) {}

                    ' Registrar/obtener vértice de mesh para cada esquina del triángulo
                    For ci As Integer = 0 To 2
                        Dim gvIdx As Integer = srcIdxCorner(ci)
                        ' The first triangle that references a global vertex creates its mesh
                        ' vertex. Later triangles reuse that index, so colour and UV come from the
                        ' first one.
                        If Not vertexMap.TryGetValue(gvIdx, meshIdxCorner(ci)) Then
                            Dim pt As Point3D = triMgr.Vertices(gvIdx).Position
                            Dim local As New Vector3(CSng(pt.X - _center.X), CSng(pt.Y - _center.Y), CSng(pt.Z - _center.Z))
                            meshIdxCorner(ci) = posList.Count
                            vertexMap.Add(gvIdx, meshIdxCorner(ci))
                            posList.Add(local) : normalAccum.Add(Vector3.Zero)
                            If uvList IsNot Nothing Then uvList.Add(WorldToUV(pt, Nothing, textureResult))
                            ' Color por vértice: lo fija el primer triángulo que lo toca. En
                            ' vértices compartidos lo habitual es colorear todas las caras
                            ' con el mismo color (huecos), así que no es ambiguo.
                            Dim triCol As Color4 = ArgbToColor4(t.ColorArgb)
                            triCol.Alpha *= opacityFactor
                            colList.Add(triCol)
                            ' colorSources receives one entry per new mesh vertex, parallel to
                            ' posList. The value is the index of the triangle in group order that
                            ' fixed the vertex colour.
                            If colorSources IsNot Nothing Then colorSources.Add(triSrcIdx)
                        End If
                    Next

                    idxList.Add(meshIdxCorner(0)) : idxList.Add(meshIdxCorner(1)) : idxList.Add(meshIdxCorner(2))

                    Dim v0 As Vector3 = posList(meshIdxCorner(0))
                    Dim v1 As Vector3 = posList(meshIdxCorner(1))
                    Dim v2 As Vector3 = posList(meshIdxCorner(2))

                    ' ── Ponderación por ángulo interior (Thürmer & Wüthrich 1998) ──
                    ' En cada vértice (corner), el peso es el ángulo del triángulo
                    ' en esa esquina. Así las aristas muy cortas (que pueden estar
                    ' degeneradas) no sesgan el promedio.
                    Dim p0pt As Point3D = triMgr.Vertices(t.V0).Position
                    Dim p1pt As Point3D = triMgr.Vertices(t.V1).Position
                    Dim p2pt As Point3D = triMgr.Vertices(t.V2).Position
                    ' Each call passes the corner being weighted first and the other two in
                    ' rotated order. Rotating preserves the triangle's cyclic order, so all three
                    ' contributions share the face orientation.
                    normalAccum(meshIdxCorner(0)) += CornerWeightedNormal(p0pt, p1pt, p2pt)
                    normalAccum(meshIdxCorner(1)) += CornerWeightedNormal(p1pt, p2pt, p0pt)
                    normalAccum(meshIdxCorner(2)) += CornerWeightedNormal(p2pt, p0pt, p1pt)

                    triSrcIdx += 1
                Next

                ' Finaliza el promedio pesado normalizando los acumuladores
                If smoothingMode = TriangleSmoothingMode.Extended Then
                    normalAccum = ExtendVertexNormals(posList, idxList, normalAccum)
                End If

                ' Normals are emitted one per position, in position order, as the mesh requires.
                normList.Capacity = normalAccum.Count
                For nrm As Integer = 0 To normalAccum.Count - 1
                    Dim nVec As Vector3 = normalAccum(nrm)
                    If nVec.LengthSquared() > 1.0E-12F Then
                        normList.Add(Vector3.Normalize(nVec))
                    Else
                        normList.Add(Vector3.UnitZ) ' fallback
                    End If
                Next

            Case TriangleSmoothingMode.Angle
                ' ════════════════════════════════════════════════════════════
                '  MODO POR ÁNGULO DE ARISTAS
                ' ════════════════════════════════════════════════════════════

                ' Congela el orden del grupo para fusionar aristas con adyacencia estable.
                Dim sw = Stopwatch.StartNew()
                ' Triangle indices are used as stable ids across several passes, so the
                ' enumeration is materialized once. With no triangles every collection stays
                ' empty.
                Dim tris = triangles.ToList()
                Dim tc = tris.Count
                If tc = 0 Then Exit Select

                ' Normales de cara normalizadas en coordenadas locales.
                ' Las caras degeneradas se conservan con un vector unitario de respaldo.
                Dim faceNormals(tc - 1) As Vector3
                For fi0 As Integer = 0 To tc - 1
                    Dim tr = tris(fi0)
                    Dim pA = triMgr.Vertices(tr.V0).Position
                    Dim pB = triMgr.Vertices(tr.V1).Position
                    Dim pC = triMgr.Vertices(tr.V2).Position
                    Dim lvA As New Vector3(CSng(pA.X - _center.X), CSng(pA.Y - _center.Y), CSng(pA.Z - _center.Z))
                    Dim lvB As New Vector3(CSng(pB.X - _center.X), CSng(pB.Y - _center.Y), CSng(pB.Z - _center.Z))
                    Dim lvC As New Vector3(CSng(pC.X - _center.X), CSng(pC.Y - _center.Y), CSng(pC.Z - _center.Z))
                    Dim nn As Vector3 = Vector3.Cross(lvB - lvA, lvC - lvA)
                    faceNormals(fi0) = If(nn.LengthSquared() > 1.0E-12F, Vector3.Normalize(nn), Vector3.UnitZ)
                Next

                ' Cada union-find represente una clase de adyacencia en vertices triangulo
                ' (triangleId * 3 + esquina), no vertices globales.
                Dim totalCorners As Integer = tc * 3
                ' A negative entry marks a root, and its magnitude is the class size. -1 is
                ' therefore a single corner on its own.
                Dim angleParent(totalCorners - 1) As Integer
                For ai As Integer = 0 To totalCorners - 1
                    angleParent(ai) = -1
                Next

                ' Las vecindades se reconstruyen desde la triangulacion original; la
                ' dihedro se evalua sobre normales geometricas reales, no suavizadas.
                Dim angleEdgeOwner As New Dictionary(Of ULong, Integer)(Math.Max(16, tc * 2))
                ' The angle is clamped to 0..180 and turned into a cosine. Example: 30° gives
                ' about 0.866, so faces whose normals differ by more than 30° keep a hard edge. 0°
                ' gives 1, which joins only coplanar faces. 180° gives -1, which joins every
                ' shared edge that the smoothing groups allow.
                Dim angleCosLimit As Double = Math.Cos(Math.Max(0.0, Math.Min(180.0, smoothingAngleDeg)) * Math.PI / 180.0)
                For ti As Integer = 0 To tc - 1
                    Dim tr = tris(ti)
                    ' The first triangle to reach an edge becomes its owner. When three or more
                    ' triangles share an edge, each later one is compared only with that owner, so
                    ' the order of the frozen list affects the result.
                    ProcessAngleEdge(tr.V0, tr.V1, ti, tris, faceNormals, angleCosLimit, angleEdgeOwner, angleParent)
                    ProcessAngleEdge(tr.V1, tr.V2, ti, tris, faceNormals, angleCosLimit, angleEdgeOwner, angleParent)
                    ProcessAngleEdge(tr.V2, tr.V0, ti, tris, faceNormals, angleCosLimit, angleEdgeOwner, angleParent)
                Next

                ' Los vertices se vuelven compartidos solo entre triangulos conectados por
                ' aristas adyacentes aceptadas; cada clase usa el primer color encontrado.
                Dim angleCornerMap As New Dictionary(Of Integer, Integer)(Math.Max(16, totalCorners))
                Dim angleNormalAccum As New List(Of Vector3)(Math.Max(16, totalCorners))
                ' Each corner yields at most one mesh vertex, so totalCorners is an upper bound
                ' for the per-vertex lists.
                posList.Capacity = totalCorners
                normList.Capacity = totalCorners
                colList.Capacity = totalCorners
                idxList.Capacity = totalCorners * 3
                If uvList IsNot Nothing Then uvList.Capacity = totalCorners

                For ti As Integer = 0 To tc - 1
                    Dim tr = tris(ti)
                    Dim triV() As Integer = New Integer() {tr.V0, tr.V1, tr.V2}
                    Dim triM(2) As Integer
                    For ci0 As Integer = 0 To 2
                        ' Example: triangle 5, corner 2 becomes corner id 17.
                        Dim angleCornerId As Integer = ti * 3 + ci0
                        Dim angleRoot As Integer = FindAngleRoot(angleParent, angleCornerId)
                        Dim angleMeshIndex As Integer
                        ' Unions only ever join corners that hold the same global vertex id, so
                        ' every corner in a class has the same position. Whichever corner of the
                        ' class is reached first supplies the position, UV and colour.
                        If Not angleCornerMap.TryGetValue(angleRoot, angleMeshIndex) Then
                            Dim globalVertexIdx As Integer = triV(ci0)
                            Dim pt = triMgr.Vertices(globalVertexIdx).Position
                            angleMeshIndex = posList.Count
                            angleCornerMap.Add(angleRoot, angleMeshIndex)
                            posList.Add(New Vector3(CSng(pt.X - _center.X), CSng(pt.Y - _center.Y), CSng(pt.Z - _center.Z)))
                            angleNormalAccum.Add(Vector3.Zero)
                            If uvList IsNot Nothing Then uvList.Add(WorldToUV(pt, Nothing, textureResult))
                            Dim advancedCol As Color4 = ArgbToColor4(tr.ColorArgb)
                            advancedCol.Alpha *= opacityFactor
                            colList.Add(advancedCol)
                            ' The entry is the triangle index in the frozen list, one per new mesh
                            ' vertex.
                            If colorSources IsNot Nothing Then colorSources.Add(ti)
                        End If
                        triM(ci0) = angleMeshIndex
                    Next
                    idxList.Add(triM(0)) : idxList.Add(triM(1)) : idxList.Add(triM(2))

                    ' Promedia las normales geometricas de las esquinas unidas:
                    ' las aristas rechazadas siguen siendo divisorias.
                    Dim pa = triMgr.Vertices(tr.V0).Position
                    Dim pb = triMgr.Vertices(tr.V1).Position
                    Dim pc = triMgr.Vertices(tr.V2).Position
                    ' Contributions accumulate on the merged vertex, so corners joined across
                    ' accepted edges average together. Rejected edges keep separate vertices.
                    angleNormalAccum(triM(0)) += CornerWeightedNormal(pa, pb, pc)
                    angleNormalAccum(triM(1)) += CornerWeightedNormal(pb, pc, pa)
                    angleNormalAccum(triM(2)) += CornerWeightedNormal(pc, pa, pb)
                Next

                normList.Capacity = angleNormalAccum.Count
                For angleNi As Integer = 0 To angleNormalAccum.Count - 1
                    Dim angleNormal As Vector3 = angleNormalAccum(angleNi)
                    If angleNormal.LengthSquared() > 1.0E-12F Then
                        normList.Add(Vector3.Normalize(angleNormal))
                    Else
                        normList.Add(Vector3.UnitZ)
                    End If
                Next
                sw.Stop()
                Exit Select

            Case Else
                ' ════════════════════════════════════════════════════════════
                '  RESTO DE MODOS: vértices compartidos por índice global;
                '  cada vértice acumula la normal de cara sin normalizar.
                ' ════════════════════════════════════════════════════════════

                ' ── Mapa global → mesh index ──
                Dim vtxMap As New Dictionary(Of Integer, Integer)(4096)
                ' ── Acumuladores globales de normal por vértice de mesh ──
                Dim globalNormAccum As New List(Of Vector3)(4096)

                For Each t As Triangle In triangles
                    Dim srcCorner As Integer() = New Integer() {t.V0, t.V1, t.V2}
                    Dim meshCorner As Integer() = New Integer(2) {}

                    For ci As Integer = 0 To 2
                        Dim gvIdx As Integer = srcCorner(ci)
                        If Not vtxMap.TryGetValue(gvIdx, meshCorner(ci)) Then
                            Dim pt As Point3D = triMgr.Vertices(gvIdx).Position
                            Dim local As New Vector3(CSng(pt.X - _center.X), CSng(pt.Y - _center.Y), CSng(pt.Z - _center.Z))
                            meshCorner(ci) = posList.Count
                            vtxMap.Add(gvIdx, meshCorner(ci))
                            posList.Add(local) : globalNormAccum.Add(Vector3.Zero)
                            If uvList IsNot Nothing Then uvList.Add(WorldToUV(pt, Nothing, textureResult))
                            Dim triCol As Color4 = ArgbToColor4(t.ColorArgb)
                            triCol.Alpha *= opacityFactor
                            colList.Add(triCol)
                        End If
                    Next

                    idxList.Add(meshCorner(0)) : idxList.Add(meshCorner(1)) : idxList.Add(meshCorner(2))

                    ' Normal de cara sin normalizar: su longitud pondera por área.
                    Dim v0 As Vector3 = posList(meshCorner(0))
                    Dim v1 As Vector3 = posList(meshCorner(1))
                    Dim v2 As Vector3 = posList(meshCorner(2))
                    ' The length of the unnormalized cross product is twice the triangle area, so
                    ' larger faces weigh more. Example: legs 2 and 3 give length 6. A degenerate
                    ' face adds zero.
                    Dim faceN As Vector3 = Vector3.Cross(v1 - v0, v2 - v0)
                    globalNormAccum(meshCorner(0)) += faceN
                    globalNormAccum(meshCorner(1)) += faceN
                    globalNormAccum(meshCorner(2)) += faceN
                Next

                normList.Capacity = globalNormAccum.Count
                For ni As Integer = 0 To globalNormAccum.Count - 1
                    Dim nrm As Vector3 = globalNormAccum(ni)
                    If nrm.LengthSquared() > 1.0E-12F Then
                        normList.Add(Vector3.Normalize(nrm))
                    Else
                        normList.Add(Vector3.UnitZ) ' fallback
                    End If
                Next
        End Select

        mesh.Positions = posList
        mesh.Normals = normList
        mesh.Indices = idxList
        mesh.Colors = colList
        ' Texture coordinates are attached only when a texture result was given. Their count then
        ' matches the positions.
        If uvList IsNot Nothing Then mesh.TextureCoordinates = uvList
        Return mesh
    End Function

    ' =========================================================================
    '  Auxiliares del modo por ángulo de aristas
    '
    '  Las esquinas de triángulo (triangleId * 3 + esquina) forman un union-find
    '  con compresión de caminos. Cada arista recuerda el primer triángulo que la
    '  usa; si otro la comparte, ambos tienen grupos de suavizado compatibles y el
    '  ángulo entre sus normales no supera el límite, se unen las esquinas de los
    '  dos extremos de la arista. En caso contrario la arista queda como corte duro.
    ' =========================================================================
    Private Shared Function MakeAngleEdgeKey(vertexA As Integer, vertexB As Integer) As ULong
        Dim firstVertex As Integer
        Dim secondVertex As Integer

        If vertexA <= vertexB Then
            firstVertex = vertexA
            secondVertex = vertexB
        Else
            firstVertex = vertexB
            secondVertex = vertexA
        End If

        ' Vertex ids must be non-negative, because CUInt of a negative Integer raises
        ' OverflowException under the default checked conversions. Example: edge (3,7) or (7,3)
        ' gives 3 << 32 | 7 = 12884901895, so both directions of an edge map to the same key.
        Return (CULng(CUInt(firstVertex)) << 32) Or CUInt(secondVertex)
    End Function

    Private Shared Function FindAngleRoot(parent As Integer(), index As Integer) As Integer
        Dim root As Integer = index
        ' Path compression points every node on the path straight at the root, so later lookups
        ' are shorter. Only the root holds a negative value.
        Do While parent(root) >= 0
            root = parent(root)
        Loop

        Dim current As Integer = index
        Do While current <> root
            Dim nextNode As Integer = parent(current)
            parent(current) = root
            current = nextNode
        Loop

        Return root
    End Function

    Private Shared Function GetTriangleCorner(triangle As Triangle, vertexId As Integer) As Integer
        If triangle.V0 = vertexId Then Return 0
        If triangle.V1 = vertexId Then Return 1
        If triangle.V2 = vertexId Then Return 2
        ' -1 means the vertex is not in the triangle. With a repeated vertex, the first matching
        ' corner wins.
        Return -1
    End Function

    Private Shared Sub ProcessAngleEdge(vertexA As Integer, vertexB As Integer,
                                        triangleIndex As Integer,
                                        triangles As IList(Of Triangle), faceNormals As Vector3(),
                                        cosLimit As Double, edgeMap As Dictionary(Of ULong, Integer),
                                        parent As Integer())
        Dim edgeKey As ULong = MakeAngleEdgeKey(vertexA, vertexB)
        Dim firstTriangleIndex As Integer

        If Not edgeMap.TryGetValue(edgeKey, firstTriangleIndex) Then
            edgeMap.Add(edgeKey, triangleIndex)
            Return
        End If

        ' A triangle with a repeated vertex (V0 = V1, for example) meets its own edge twice under
        ' the same key. Returning here keeps it from being merged with itself.
        If firstTriangleIndex = triangleIndex Then Return

        Dim firstTriangle As Triangle = triangles(firstTriangleIndex)
        Dim secondTriangle As Triangle = triangles(triangleIndex)
        ' Smoothing group 0 is compatible with every group. Two non-zero groups block the merge
        ' only when they differ.
        If firstTriangle.SmoothingGroup <> 0 AndAlso
           secondTriangle.SmoothingGroup <> 0 AndAlso
           firstTriangle.SmoothingGroup <> secondTriangle.SmoothingGroup Then
            Return
        End If

        Dim dot As Double = Vector3.Dot(faceNormals(firstTriangleIndex), faceNormals(triangleIndex))
        ' Clamping keeps rounding in the dot product of unit normals from stepping outside [-1, 1]
        ' before it is compared with the cosine limit.
        dot = Math.Max(-1.0, Math.Min(1.0, dot))
        If dot < cosLimit Then Return

        Dim firstVertexFirstId As Integer = GetTriangleCorner(firstTriangle, vertexA)
        Dim secondVertexFirstId As Integer = GetTriangleCorner(secondTriangle, vertexA)
        Dim firstVertexSecondId As Integer = GetTriangleCorner(firstTriangle, vertexB)
        Dim secondVertexSecondId As Integer = GetTriangleCorner(secondTriangle, vertexB)

        ' Une las esquinas de los dos extremos compartidos de la arista, de modo
        ' que ambos triángulos compartan vértice en esas esquinas.
        If firstVertexFirstId >= 0 AndAlso secondVertexFirstId >= 0 Then
            ' Both endpoints of the shared edge are joined, so the two triangles share a vertex at
            ' each end.
            UnionAngleCorners(parent, firstTriangleIndex * 3 + firstVertexFirstId, triangleIndex * 3 + secondVertexFirstId)
        End If
        If firstVertexSecondId >= 0 AndAlso secondVertexSecondId >= 0 Then
            UnionAngleCorners(parent, firstTriangleIndex * 3 + firstVertexSecondId, triangleIndex * 3 + secondVertexSecondId)
        End If
    End Sub

    Private Shared Sub UnionAngleCorners(parent As Integer(), first As Integer, second As Integer)
        Dim firstRoot As Integer = FindAngleRoot(parent, first)
        Dim secondRoot As Integer = FindAngleRoot(parent, second)
        If firstRoot = secondRoot Then Return

        ' Unión por tamaño: la raíz del conjunto mayor (valor más negativo) queda como raíz.
        If parent(firstRoot) > parent(secondRoot) Then
            Dim temporary As Integer = firstRoot
            firstRoot = secondRoot
            secondRoot = temporary
        End If
        parent(firstRoot) += parent(secondRoot)
        parent(secondRoot) = firstRoot
    End Sub


#End Region

End Class
