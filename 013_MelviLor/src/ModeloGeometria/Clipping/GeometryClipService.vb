' Computes clipped copies of each kind of project geometry against a PrismClipVolume, keeping
' either the inside or the outside part according to ClipKeepMode. Groups that are deleted, hidden
' or inactive (unless includeInactiveGroups is set) are passed through whole. The exception is
' BuildClippedCapas, which reports only the groups whose unit set changed. Points, blocks, Sondeo
' items and Capa units are kept or dropped whole by a containment test, while triangles, lines and
' surface segments are cut through the volume's clip routines. Triangle results share one vertex
' table keyed by position rounded to a 1e-6 grid, so pieces from neighbouring triangles reuse
' matching vertices.
Imports System.Collections.Generic
Imports GarmeRen
Imports GalvaRo.Capas
Imports MelviLor.ModeloGeometria

Namespace ModeloGeometria.Clipping

''' <summary>
''' Calcula los resultados recortados por un volumen prismático.
''' No modifica el proyecto.
''' </summary>
Public Class GeometryClipService

    ''' <summary>
    ''' Datos temporales para mostrar el resultado recortado de una capa.
    ''' Incluye estructuras nuevas, no asignadas aun al grupo original.
    ''' </summary>
    Public Class CapaClipResult
        ''' <summary>
        ''' The original group. The Before lists are new lists taken from its vertices and units at
        ''' clip time; the After lists come from the filtered auxiliary group.
        ''' </summary>
        Public Group As CapaGroup
        Public BeforeVertices As List(Of CapaVertex)
        Public AfterVertices As List(Of CapaVertex)
        Public BeforeUnits As List(Of CapaEntity)
        Public AfterUnits As List(Of CapaEntity)
    End Class

    ''' <summary>
    ''' Returns one entry per visible, non-deleted group in which at least one active unit was
    ''' dropped. An empty list means no layer changes, including when project.Capas is Nothing. Each
    ''' active unit is tested by the centroid of its triangle and kept when the test matches mode.
    ''' </summary>
    Public Shared Function BuildClippedCapas(project As ProyectoGeom,
                                             volume As PrismClipVolume,
                                             mode As ClipKeepMode,
                                             Optional includeInactiveGroups As Boolean = False) As List(Of CapaClipResult)
        Dim result As New List(Of CapaClipResult)()
        If project.Capas Is Nothing Then Return result
        For Each group As CapaGroup In project.Capas.Groups
            If group.Deleted OrElse Not group.Visible Then Continue For
            If Not includeInactiveGroups AndAlso Not group.Active Then Continue For
            ' Evalua cada unidad según el centro de su triangulo representativo.
            ' El criterio es: El triángulo de la unidad de Capa se considera dentro, si su
            ' centro cae dentro del volumen de Clipping. En caso contrario se considera fuera.
            ' Las unidades inactivas se conservan.
            Dim keptUnits As New HashSet(Of CapaEntity)()
            For Each unit As CapaEntity In group.Units
                If Not unit.Active Then
                    keptUnits.Add(unit)
                    Continue For
                End If
                ' unit.V0..V2 index into the group's own vertex list, and each vertex contributes
                ' its Center as a triangle corner.
                Dim p0 As Point3D = group.Vertices(unit.V0).Center
                Dim p1 As Point3D = group.Vertices(unit.V1).Center
                Dim p2 As Point3D = group.Vertices(unit.V2).Center
                ' The expression equals the centroid (p0+p1+p2)/3. For example, p0=(0,0,0),
                ' p1=(3,0,0) and p2=(0,3,0) give (0+(3+0)/3, 0+(0+3)/3, 0) = (1,1,0).
                Dim center As New Point3D(
                    p0.X + (p1.X - p0.X + (p2.X - p0.X)) / 3.0,
                    p0.Y + (p1.Y - p0.Y + (p2.Y - p0.Y)) / 3.0,
                    p0.Z + (p1.Z - p0.Z + (p2.Z - p0.Z)) / 3.0)
                Dim inside As Boolean = volume.Contains(center)
                ' Inside mode keeps units whose centroid is contained; any other mode keeps those
                ' outside. A centroid lying on the boundary goes whichever way volume.Contains
                ' decides.
                Dim keepUnit As Boolean = If(mode = ClipKeepMode.Inside, inside, Not inside)
                If keepUnit Then keptUnits.Add(unit)
            Next
            ' Equal counts mean no unit was dropped, so the group needs no change and gets no
            ' result entry.
            If keptUnits.Count = group.Units.Count Then Continue For
            ' Crea un grupo auxiliar que no modifica el original
            Dim clippedGroup As New CapaGroup() With {
                .Vertices = group.Vertices,
                .Units = group.Units
            }
            ' The auxiliary group starts with the same Vertices and Units references as the
            ' original. Retain receives a predicate that admits only units collected in keptUnits.
            CapaSubset.Retain(clippedGroup, Function(unit) keptUnits.Contains(unit))
            ' Asigna los elementos procesados al conjunto temporal.
            result.Add(New CapaClipResult() With {
                .Group = group,
                .BeforeVertices = New List(Of CapaVertex)(group.Vertices),
                .BeforeUnits = New List(Of CapaEntity)(group.Units),
                .AfterVertices = clippedGroup.Vertices,
                .AfterUnits = clippedGroup.Units
                })
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the complete surviving point list across all groups in group order, not just the
    ''' changes. Points of skipped groups and inactive points are copied through. Active points in
    ''' processed groups are kept only when their position test matches mode.
    ''' </summary>
    Public Shared Function BuildClippedPoints(project As ProyectoGeom,
                                              volume As PrismClipVolume,
                                              mode As ClipKeepMode,
                                              Optional includeInactiveGroups As Boolean = False) As List(Of PointEntity)
        Dim result As New List(Of PointEntity)()
        Dim manager As PointsManager = project.Puntos
        If manager Is Nothing Then Return result
        For groupIndex As Integer = 0 To manager.Groups.Count - 1
            Dim group As PointGroup = manager.Groups(groupIndex)
            ' Procesa todos los puntos junto en una lista
            Dim points As List(Of PointEntity) = New List(Of PointEntity)(manager.GetPointsOfGroup(groupIndex))
            If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse (Not includeInactiveGroups AndAlso Not group.Active) Then
                ' Conserva puntos de la capa según cual sea su estado
                result.AddRange(points)
                Continue For
            End If
            ' Procesa los puntos de la capa
            For Each point As PointEntity In points
                ' Si el punto no está activo, se conserva directamente
                If Not point.Active Then
                    result.Add(point)
                    Continue For
                End If
                ' Si el punto está activo, se recorta
                Dim inside As Boolean = volume.Contains(point.Position)
                ' removePoint is the negation of the keep rule. In Inside mode a point outside is
                ' removed; in any other mode a point inside is removed.
                Dim removePoint As Boolean = If(mode = ClipKeepMode.Inside, Not inside, inside)
                ' Y se conserva o no segun el recorte
                If Not removePoint Then result.Add(point)
                ' Queda asi: result contiene solamente los puntos conservados
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same pass-through and keep rules as BuildClippedPoints. Each active block is tested by its
    ''' Center alone, so whether it counts as inside depends on that one point.
    ''' </summary>
    Public Shared Function BuildClippedBlocks(project As ProyectoGeom,
                                              volume As PrismClipVolume,
                                              mode As ClipKeepMode,
                                              Optional includeInactiveGroups As Boolean = False) As List(Of BlockEntity)
        Dim result As New List(Of BlockEntity)()
        Dim manager As BlockManager = project.Bloques
        If manager Is Nothing Then Return result
        For groupIndex As Integer = 0 To manager.Groups.Count - 1
            Dim group As BlockGroup = manager.Groups(groupIndex)
            ' Procesa todos los bloques de la capa juntos en una lista
            Dim blocks As List(Of BlockEntity) = New List(Of BlockEntity)(manager.GetBlocksOfGroup(groupIndex))
            If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse (Not includeInactiveGroups AndAlso Not group.Active) Then
                ' Conserva los bloques solo segun cual sea el estado de la capa
                result.AddRange(blocks)
                Continue For
            End If
            ' Procesa los bloques de la capa
            For Each block As BlockEntity In blocks
                ' Si el bloque no está activo, se conserva directamente
                If Not block.Active Then
                    result.Add(block)
                    Continue For
                End If
                ' Si el bloque está activo, se recorta
                Dim inside As Boolean = volume.Contains(block.Center)
                Dim removeBlock As Boolean = If(mode = ClipKeepMode.Inside, Not inside, inside)
                ' Y se conserva o no segun el resultado del recorte
                If Not removeBlock Then result.Add(block)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Vertices and Triangles form a full replacement state. Vertices begins as the manager's
    ''' vertex list in the same order, so indices of triangles passed through unchanged stay valid,
    ''' and vertices created by clipping are appended after them. VertexMap maps a quantized
    ''' position key to an index in Vertices.
    ''' </summary>
    Public Class TriangleClipResult
        Public Property Vertices As New List(Of TriVertex)
        Public Property Triangles As New List(Of Triangle)
        Public Property VertexMap As New Dictionary(Of String, Integer)
    End Class

    ''' <summary>
    ''' Triangles of skipped groups and triangles with an out-of-range vertex index are copied
    ''' unchanged. Every other triangle is clipped and its pieces are retriangulated. All original
    ''' vertices remain in the result even when no triangle uses them any more.
    ''' </summary>
    Public Shared Function BuildClippedTriangles(project As ProyectoGeom,
                                                 volume As PrismClipVolume,
                                                 mode As ClipKeepMode,
                                                 Optional includeInactiveGroups As Boolean = False) As TriangleClipResult
        Dim Result As New TriangleClipResult()
        Dim Manager As TriangleManager = project.Triangulos
        If Manager Is Nothing Then Return Result
        ' Inicializa la tabla de vértices con los existentes y su mapa de claves
        Result.Vertices.AddRange(Manager.Vertices)
        For i As Integer = 0 To Result.Vertices.Count - 1
            Dim p As Point3D = Result.Vertices(i).Position
            ' Positions are quantized to steps of 1e-6 by dividing and rounding. For example, X =
            ' 2.0000004 gives 2000000.4, which rounds to 2000000, the same key component as X =
            ' 2.0. Math.Round sends exact midpoints to the even neighbour by default.
            Dim qx = Math.Round(p.X / 0.000001)
            Dim qy = Math.Round(p.Y / 0.000001)
            Dim qz = Math.Round(p.Z / 0.000001)
            Dim key = qx.ToString() & "|" & qy.ToString() & "|" & qz.ToString()
            ' When two existing vertices share a key, the first index wins, so clip vertices
            ' landing there reuse the lower index.
            If Not Result.VertexMap.ContainsKey(key) Then
                Result.VertexMap.Add(key, i)
            End If
        Next
        ' Procesa todas las capas de triángulos.
        For GroupIndex As Integer = 0 To Manager.Groups.Count - 1
            Dim Group As TriangleGroup = Manager.Groups(GroupIndex)
            Dim Triangles As List(Of Triangle) = New List(Of Triangle)(Manager.GetTrianglesOfGroup(GroupIndex))
            ' Si el grupo está desactivado, se conserva directamente sin recortar
            If Group Is Nothing OrElse Group.Deleted OrElse Not Group.Visible OrElse
                (Not includeInactiveGroups AndAlso Not Group.Active) Then
                Result.Triangles.AddRange(Triangles)
                Continue For
            End If
            ' Si el grupo está activado procesa los triángulos de la capa conservando solo los no recortados
            For Each Triangle As Triangle In Triangles
                ' Triángulo no valido... Se conserva sin recortar
                If Triangle.V0 < 0 OrElse Triangle.V0 >= Manager.Vertices.Count OrElse
                   Triangle.V1 < 0 OrElse Triangle.V1 >= Manager.Vertices.Count OrElse
                   Triangle.V2 < 0 OrElse Triangle.V2 >= Manager.Vertices.Count Then
                    Result.Triangles.Add(Triangle)
                    Continue For
                End If
                ' Triángulo visible y valido... Procesa
                ' Se recorta el triángulo y se triangulan las piezas resultantes
                Dim Vertice1 As TriVertex = Manager.Vertices(Triangle.V0)
                Dim Vertice2 As TriVertex = Manager.Vertices(Triangle.V1)
                Dim Vertice3 As TriVertex = Manager.Vertices(Triangle.V2)
                ' Each ClipVertex carries the projection from volume.ProjectTo2D together with the
                ' 3D position, color and data value. The pieces ClipTriangle returns therefore
                ' hold the attributes needed to build new TriVertex entries.
                Dim cv0 As New PrismClipVolume.ClipVertex(
                    volume.ProjectTo2D(Vertice1.Position),
                    Vertice1.Position,
                    Vertice1.ColorArgb,
                    Vertice1.DataValue)
                Dim cv1 As New PrismClipVolume.ClipVertex(
                    volume.ProjectTo2D(Vertice2.Position),
                    Vertice2.Position,
                    Vertice2.ColorArgb,
                    Vertice2.DataValue)
                Dim cv2 As New PrismClipVolume.ClipVertex(
                    volume.ProjectTo2D(Vertice3.Position),
                    Vertice3.Position,
                    Vertice3.ColorArgb,
                    Vertice3.DataValue)
                ' Each returned polygon is triangulated on its own. An empty list adds nothing, so
                ' the source triangle drops out of the result.
                Dim Pieces As List(Of List(Of PrismClipVolume.ClipVertex)) = volume.ClipTriangle(
                    cv0,
                    cv1,
                    cv2,
                    mode)
                For Each Piece As List(Of PrismClipVolume.ClipVertex) In Pieces
                    AddTriangulatedPiece(Result, Triangle, Piece)
                Next
            Next
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Fan-triangulates one clipped polygon around its first vertex: n vertices give n-2 triangles.
    ''' For example, a pentagon a..e yields (a,b,c), (a,c,d) and (a,d,e). Nothing is added for a
    ''' polygon that is Nothing or has fewer than 3 vertices. Each new triangle starts from
    ''' sourceTriangle, so its fields other than V0..V2, such as GroupIndex, come from the original.
    ''' </summary>
    Private Shared Sub AddTriangulatedPiece(Result As TriangleClipResult,
                                            sourceTriangle As Triangle,
                                            polygon As List(Of PrismClipVolume.ClipVertex))
        If polygon Is Nothing OrElse polygon.Count < 3 Then Return
        Dim indices As New List(Of Integer)()
        For Each clipVertex As PrismClipVolume.ClipVertex In polygon
            Dim triVertexIndex As Integer = GetOrAddTriangleVertex(Result, clipVertex)
            indices.Add(triVertexIndex)
        Next
        For i As Integer = 1 To indices.Count - 2
            Dim triangle As Triangle = sourceTriangle
            triangle.V0 = indices(0)
            triangle.V1 = indices(i)
            triangle.V2 = indices(i + 1)
            Result.Triangles.Add(triangle)
        Next
    End Sub

    ''' <summary>
    ''' Builds the same 1e-6 quantized key used to seed VertexMap. A clip vertex that matches an
    ''' existing position within rounding returns that index. Otherwise a new TriVertex is appended,
    ''' and its index is the list count before the append.
    ''' </summary>
    Private Shared Function GetOrAddTriangleVertex(Result As TriangleClipResult,
                                                   vertex As PrismClipVolume.ClipVertex) As Integer
        Dim qx As Double = Math.Round(vertex.GeoPoint3D.X / 0.000001)
        Dim qy As Double = Math.Round(vertex.GeoPoint3D.Y / 0.000001)
        Dim qz As Double = Math.Round(vertex.GeoPoint3D.Z / 0.000001)
        Dim key As String = qx.ToString() & "|" & qy.ToString() & "|" & qz.ToString()
        Dim existingIndex As Integer
        If Result.VertexMap.TryGetValue(key, existingIndex) Then
            Return existingIndex
        End If
        Dim triVertex As New TriVertex(vertex.GeoPoint3D, vertex.ColorArgb, vertex.DataValue)
        existingIndex = Result.Vertices.Count
        Result.Vertices.Add(triVertex)
        Result.VertexMap.Add(key, existingIndex)
        Return existingIndex
    End Function

    ''' <summary>
    ''' Sondeo items are never cut, only kept or dropped whole. Items that are Nothing or have fewer
    ''' than two points are kept as they are.
    ''' </summary>
    Public Shared Function BuildClippedSondeos(project As ProyectoGeom,
                                               volume As PrismClipVolume,
                                               mode As ClipKeepMode,
                                               Optional includeInactiveGroups As Boolean = False,
                                               Optional keepIntersecting As Boolean = False) As List(Of Sondeo)
        Dim result As New List(Of Sondeo)()
        Dim manager As SondeoManager = project.Sondeos
        If manager Is Nothing Then Return result
        For groupIndex As Integer = 0 To manager.Groups.Count - 1
            Dim group As SondeoGroup = manager.Groups(groupIndex)
            Dim sondeos As List(Of Sondeo) = New List(Of Sondeo)(manager.GetSondeosOfGroup(groupIndex))
            If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse
               (Not includeInactiveGroups AndAlso Not group.Active) Then
                result.AddRange(sondeos)
                Continue For
            End If
            For Each sondeo As Sondeo In sondeos
                If sondeo Is Nothing OrElse sondeo.Puntos3D Is Nothing OrElse sondeo.Puntos3D.Count < 2 Then
                    result.Add(sondeo)
                    Continue For
                End If
                ' With keepIntersecting, mode is ignored. An item is kept if IntersectsSegment is
                ' true for any pair of consecutive points, and it is added at most once because
                ' the loop exits on the first hit.
                If keepIntersecting Then
                    ' Un sondeo se conserva si alguno de sus segmentos interseca el volumen.
                    For i As Integer = 1 To sondeo.Puntos3D.Count - 1
                        If volume.IntersectsSegment(sondeo.Puntos3D(i - 1), sondeo.Puntos3D(i)) Then
                            result.Add(sondeo)
                            Exit For
                        End If
                    Next
                Else
                    ' Only the first and last points are tested, so the intermediate points never
                    ' change the outcome in this branch.
                    Dim firstInside As Boolean = volume.Contains(sondeo.Puntos3D.First())
                    Dim lastInside As Boolean = volume.Contains(sondeo.Puntos3D.Last())
                    Dim removeSondeo As Boolean
                    ' Inside mode keeps an item only when both ends are inside; any other mode
                    ' keeps it only when both ends are outside. An item with the first point
                    ' inside and the last outside therefore gets removeSondeo = True in either
                    ' mode.
                    If mode = ClipKeepMode.Inside Then
                        removeSondeo = Not firstInside OrElse Not lastInside
                    Else
                        removeSondeo = firstInside OrElse lastInside
                    End If
                    If Not removeSondeo Then result.Add(sondeo)
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' excludedGroupIndex names one group that is passed through without clipping. The default of
    ''' -1 matches no group because the loop starts at 0.
    ''' </summary>
    Public Shared Function BuildClippedLines(project As ProyectoGeom,
                                            volume As PrismClipVolume,
                                            mode As ClipKeepMode,
                                            Optional includeInactiveGroups As Boolean = False,
                                            Optional excludedGroupIndex As Integer = -1) As List(Of LineSegment)
        Dim result As New List(Of LineSegment)()
        Dim manager As LineManager = project.Lineas
        If manager Is Nothing Then Return result
        For groupIndex As Integer = 0 To manager.Groups.Count - 1
            Dim group As LineGroup = manager.Groups(groupIndex)
            Dim segments As List(Of LineSegment) = New List(Of LineSegment)(manager.GetSegmentsOfGroup(groupIndex))
            If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse
               (Not includeInactiveGroups AndAlso Not group.Active) OrElse groupIndex = excludedGroupIndex Then
                result.AddRange(segments)
                Continue For
            End If
            For Each segment As LineSegment In segments
                ' ClipSegment may return no part, one part or several, so one input segment can
                ' become zero, one or many output segments.
                Dim clipped As List(Of PrismClipVolume.ClippedSegment3D) =
                volume.ClipSegment(segment.StartPoint, segment.EndPoint, mode)
                For Each part As PrismClipVolume.ClippedSegment3D In clipped
                    ' Each part starts from the original segment so that its other fields carry
                    ' over. Both the model endpoints and the View endpoints are set to the clipped
                    ' points.
                    Dim newSegment As LineSegment = segment
                    newSegment.StartPoint = part.StartPoint
                    newSegment.EndPoint = part.EndPoint
                    newSegment.ViewStart = part.StartPoint
                    newSegment.ViewEnd = part.EndPoint
                    result.Add(newSegment)
                Next
            Next
        Next
        Return result
    End Function

    ' Superficies
    Public Shared Function BuildClippedSurfaces(project As ProyectoGeom,
                                                volume As PrismClipVolume,
                                                mode As ClipKeepMode,
                                                Optional includeInactiveGroups As Boolean = False) As List(Of SurfaceSegment)
        ' Follows the same flow as BuildClippedLines. There is no excluded group, but a group
        ' whose RenderFlag is False is also passed through unclipped.
        Dim result As New List(Of SurfaceSegment)()
        Dim manager As SurfaceManager = project.Superficies
        If manager Is Nothing Then Return result
        For groupIndex As Integer = 0 To manager.Groups.Count - 1
            Dim group = manager.Groups(groupIndex)
            ' Procesa todos los segmentos enteros
            Dim segments As List(Of SurfaceSegment) = New List(Of SurfaceSegment)(manager.GetSegmentsOfGroup(groupIndex))
            If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse
             ((Not includeInactiveGroups AndAlso Not group.Active) OrElse Not group.RenderFlag) Then
                result.AddRange(segments)
                Continue For
            End If
            For Each segment As SurfaceSegment In segments
                Dim clipped As List(Of PrismClipVolume.ClippedSegment3D) =
                volume.ClipSegment(segment.StartPoint, segment.EndPoint, mode)
                For Each part As PrismClipVolume.ClippedSegment3D In clipped
                    ' As with lines, the other fields come from the original segment, including
                    ' GroupIndex. ClipSurfacesCommand reads GroupIndex to rebuild group ranges.
                    Dim newSegment As SurfaceSegment = segment
                    newSegment.StartPoint = part.StartPoint
                    newSegment.EndPoint = part.EndPoint
                    newSegment.ViewStart = part.StartPoint
                    newSegment.ViewEnd = part.EndPoint
                    result.Add(newSegment)
                Next
            Next
        Next
        Return result
    End Function
End Class

End Namespace
