''' <summary>
''' Reads a DXF file through OGR and turns its features into project points, surface line segments
''' and triangle faces, grouped by layer name plus entity type. ImportarDXFCompleto opens the file
''' and walks every layer through ImportarOgrLayer, which sends each feature to a per-type importer
''' chosen by its flattened geometry type. One DxfImportContext lives for a single import and is
''' shared by all these calls. It caches the groups created so far by key, and it keeps a vertex map
''' per triangle group so faces reuse coordinates. After all layers are read, the imported points
''' and triangles are reordered so each group occupies one contiguous index range.
''' </summary>
Public Class DxfImporter

    ''' <summary>
    ''' Looks up a localized message under the DxfImporter section, forwarding the arguments for
    ''' placeholders such as the path in Error.CannotOpen.
    ''' </summary>
    Private Shared Function TranslateDxf(key As String, ParamArray arguments() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("DxfImporter", key, arguments)
    End Function
#Region "Vertex extraction"

    ''' <summary>
    ''' Dictionary key for vertex sharing. Coordinates are rounded to 6 decimals, so X = 2.0000004
    ''' and X = 1.9999997 both become 2.0 and map to one vertex. Equality and hashing come from the
    ''' structure's default field-by-field comparison.
    ''' </summary>
    Private Structure Point3DKey
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(p As GarmeRen.Point3D)
            X = Math.Round(p.X, 6)
            Y = Math.Round(p.Y, 6)
            Z = Math.Round(p.Z, 6)
        End Sub
    End Structure

    'Mantiene mapas de puntos para que cada triangulo comparta vertices.
    Private NotInheritable Class DxfImportContext
        ''' <summary>
        ''' Group caches map a trimmed group key to the group index created during this import. Keys
        ''' compare case-insensitively, so "Terreno_LINE" and "TERRENO_LINE" share one group.
        ''' </summary>
        Public ReadOnly TriangleGroups As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly PointGroups As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly SurfaceGroups As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds one vertex map per triangle group index, so the same coordinate used in two groups
        ''' yields two separate vertices.
        ''' </summary>
        Public ReadOnly TriangleVertexMaps As New Dictionary(Of Integer, Dictionary(Of Point3DKey, Integer))()
    End Class

    ''' <summary>
    ''' Returns the vertex map of a triangle group, creating and storing an empty map on first use
    ''' so that later faces of the same group see the same dictionary.
    ''' </summary>
    Private Shared Function GetTriVertexMapForGroup(context As DxfImportContext, groupIndex As Integer) As Dictionary(Of Point3DKey, Integer)
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))

        Dim map As Dictionary(Of Point3DKey, Integer) = Nothing
        If Not context.TriangleVertexMaps.TryGetValue(groupIndex, map) Then
            map = New Dictionary(Of Point3DKey, Integer)()
            context.TriangleVertexMaps(groupIndex) = map
        End If
        Return map
    End Function

    ''' <summary>
    ''' Returns the triangulation vertex index for a point. A new vertex is added only when no
    ''' earlier point of this group rounded to the same key, and the stored position is the
    ''' unrounded first occurrence.
    ''' </summary>
    Private Shared Function GetOrCreateTriVertex(proy As ProyectoGeom,
                                                 vertexMap As Dictionary(Of Point3DKey, Integer),
                                                 point As GarmeRen.Point3D) As Integer
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If vertexMap Is Nothing Then Throw New ArgumentNullException(NameOf(vertexMap))

        Dim key As New Point3DKey(point)
        Dim id As Integer
        If vertexMap.TryGetValue(key, id) Then
            Return id
        End If

        id = proy.Triangulos.AddVertex(point, 0, 0.0F)
        vertexMap(key) = id
        Return id
    End Function
#End Region

    ' Importa todas las capas del DXF usando OGR.
    ' Handles Puntos/ superficies y triangulación.
    Public Shared Sub ImportarDXFCompleto(proy As ProyectoGeom, rutaDxf As String)
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If String.IsNullOrWhiteSpace(rutaDxf) Then Throw New ArgumentException(TranslateDxf("Error.EmptyPath"), NameOf(rutaDxf))
        ' Registers the OGR drivers so that Open can find the DXF driver; this runs on every
        ' import.
        OSGeo.OGR.Ogr.RegisterAll()

        ' Opens with flag 0 (read-only). The Using block disposes the data source even when an
        ' importer throws.
        Using ds As OSGeo.OGR.DataSource = OSGeo.OGR.Ogr.Open(rutaDxf, 0)
            If ds Is Nothing Then
                Throw New InvalidOperationException(TranslateDxf("Error.CannotOpen", rutaDxf))
            End If

            Dim importContext As New DxfImportContext()
            ' These counts, taken before reading, mark where this import's points and triangles
            ' start. The reordering steps below only touch items from these indices onward, so
            ' earlier project data keeps its positions.
            Dim firstImportedPoint As Integer = proy.Puntos.Points.Count
            Dim firstImportedTriangle As Integer = proy.Triangulos.Triangles.Count

            For i As Integer = 0 To ds.GetLayerCount() - 1
                Dim layer As OSGeo.OGR.Layer = ds.GetLayerByIndex(i)

                If layer Is Nothing Then Continue For

                ImportarOgrLayer(proy, layer, importContext)

            Next
            ' Called once after every layer has been read, so it sees all segments of this import
            ' together.
            proy.Superficies.NormalizeSegmentGroups()

            NormalizeImportedPointGroups(proy, importContext, firstImportedPoint)

            ' Faces of different groups also arrive interleaved in file order, so the imported faces
            ' are placed group by group, keeping the file order within a group.
            Dim importedFaces As GarmeRen.Triangle() = proy.Triangulos.Triangles.Skip(firstImportedTriangle).OrderBy(Function(t) t.GroupIndex).ToArray()
            ' The imported tail is replaced by its sorted copy of the same length, so triangle
            ' indices before firstImportedTriangle don't shift. For example, faces in groups 3, 4,
            ' 3 become 3, 3, 4, and the two group-3 faces keep their file order.
            proy.Triangulos.Triangles.RemoveRange(firstImportedTriangle, importedFaces.Length)
            proy.Triangulos.Triangles.AddRange(importedFaces)
            Dim nextFace As Integer = firstImportedTriangle
            ' Start indices are assigned in ascending group index, matching the sort above, so
            ' each group's range begins where the previous group's Count ends. Starting from 10
            ' with counts 2 and 1, the groups start at 10 and 12.
            For Each gi As Integer In importContext.TriangleGroups.Values.OrderBy(Function(value) value)
                proy.Triangulos.Groups(gi).StartIndex = nextFace
                nextFace += proy.Triangulos.Groups(gi).Count
            Next

            ' Render colors are recomputed only if this import created at least one triangle
            ' group.
            If importContext.TriangleGroups.Count > 0 Then
                proy.Triangulos.UpdateRenderColorsFromSun(220, 50, 0.6, True)
            End If
        End Using
    End Sub

    ' Reordena los puntos importados para que cada grupo Sea contiguo.
    Private Shared Sub NormalizeImportedPointGroups(proy As ProyectoGeom,
                                                    context As DxfImportContext,
                                                    first As Integer)

        ' Reorders the imported points with a counting sort. Each group gets a start slot from the
        ' running total of group counts, and then each point is placed at its group's next free
        ' slot.
        Dim importedCount As Integer = proy.Puntos.Points.Count - first
        If importedCount = 0 Then Exit Sub

        Dim nextIndexByGroup As New Dictionary(Of Integer, Integer)()
        Dim [next] As Integer = first

        ' Example: with first = 10, group 5 with Count 2 and group 6 with Count 1 get starts 10
        ' and 12, and the running total ends at 13.
        For Each gi As Integer In context.PointGroups.Values.OrderBy(Function(value) value)
            Dim g As GarmeRen.PointGroup = proy.Puntos.Groups(gi)
            g.StartIndex = [next]
            nextIndexByGroup(gi) = [next]
            [next] += g.Count
        Next

        ' The group counts must add up to exactly the number of imported points; otherwise the
        ' slots would overflow or leave gaps, so the import fails instead.
        If [next] <> proy.Puntos.Points.Count Then Throw New IO.InvalidDataException("Invalid CAD point group ranges")

        Dim ordered As GarmeRen.PointEntity() = New GarmeRen.PointEntity(importedCount - 1) {}

        For i As Integer = first To proy.Puntos.Points.Count - 1

            Dim p As GarmeRen.PointEntity = proy.Puntos.Points(i)
            ' Every imported point's GroupIndex must be one of this import's point groups, or the
            ' lookup throws KeyNotFoundException. Continuing the example, points in groups 5, 6, 5
            ' at indices 10, 11, 12 land in slots 0, 2, 1.
            ordered(nextIndexByGroup(p.GroupIndex) - first) = p
            nextIndexByGroup(p.GroupIndex) += 1
        Next

        ' The sorted points are written back over the same range, so points before first keep
        ' their indices.
        For i As Integer = 0 To ordered.Length - 1
            proy.Puntos.Points(first + i) = ordered(i)
        Next
    End Sub

    ' ======================= LOADERS OGR (FeatureDefn generics) =======================

    Private Shared Sub ImportarOgrLayer(proy As ProyectoGeom, layer As OSGeo.OGR.Layer, context As DxfImportContext)
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If layer Is Nothing Then Exit Sub

        ' Rewinds the layer so that reading starts at its first feature.
        layer.ResetReading()

        Dim feat As OSGeo.OGR.Feature = Nothing

        Do

            feat = layer.GetNextFeature()
            If feat Is Nothing Then Exit Do
            ' The Finally block disposes every fetched feature, including those skipped by
            ' Continue Do because they have no geometry.
            Try

                Dim geom As OSGeo.OGR.Geometry = feat.GetGeometryRef()
                If geom Is Nothing Then Continue Do

                ' The group name comes from the feature's Layer field, falling back to the OGR
                ' layer name when that field is blank or missing.
                Dim layerName As String = GetFieldSafe(feat, "Layer")
                If String.IsNullOrWhiteSpace(layerName) Then layerName = layer.GetName()

                ' The entity type falls back to the OGR_GEOMETRY field and is then trimmed and
                ' upper-cased, so a key reads like "Terreno_3DFACE".
                Dim entity As String = GetFieldSafe(feat, "Entity")
                If String.IsNullOrWhiteSpace(entity) Then entity = GetFieldSafe(feat, "OGR_GEOMETRY")

                entity = (If(entity, String.Empty)).Trim().ToUpperInvariant()

                Dim grupoKey As String = $"{layerName}_{entity}"
                ' Dispatch uses the flattened type, so the Z variants of points, lines and
                ' polygons reach the same importer as their plain forms.
                Dim gt As OSGeo.OGR.wkbGeometryType = FlattenGeomType(geom.GetGeometryType())

                ' Geometry types not listed here are skipped without creating any group.
                Select Case gt
                    Case OSGeo.OGR.wkbGeometryType.wkbPoint
                        ImportarPunto(proy, grupoKey, geom, context)
                    Case OSGeo.OGR.wkbGeometryType.wkbLineString
                        ImportarSuperficieDesdeLineString(proy, grupoKey, geom, context)
                    Case OSGeo.OGR.wkbGeometryType.wkbMultiLineString
                        ImportarMultiLineStringComoSuperficie(proy, grupoKey, geom, context)
                    Case OSGeo.OGR.wkbGeometryType.wkbTriangle
                        ImportarTriangle(proy, grupoKey, geom, context)

                    Case OSGeo.OGR.wkbGeometryType.wkbPolygon,
                         OSGeo.OGR.wkbGeometryType.wkbPolygon25D
                        ' 3DFACE polygons take the face-style path. Other polygons take the
                        ' generic path, which also checks the polygon type before triangulating.
                        If entity = "3DFACE" Then
                            ImportarPolygonComoTriangulos_3DFaceStyle(proy, grupoKey, geom, context)
                        Else
                            ImportarPoligonoComoTriangulos(proy, grupoKey, geom, context)
                        End If

                    Case OSGeo.OGR.wkbGeometryType.wkbMultiPolygon
                        ImportarMultiPolygonComoTriangulos(proy, grupoKey, geom, context)
                End Select

            Finally

                feat.Dispose()
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Returns Nothing when the field doesn't exist, isn't set, or reading it throws, so callers
    ''' only need to test for a blank result.
    ''' </summary>
    Private Shared Function GetFieldSafe(feat As OSGeo.OGR.Feature, fieldName As String) As String
        Try
            Dim iField As Integer = feat.GetFieldIndex(fieldName)
            If iField < 0 Then Return Nothing
            If Not feat.IsFieldSet(iField) Then Return Nothing
            Return feat.GetFieldAsString(iField)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function FlattenGeomType(t As OSGeo.OGR.wkbGeometryType) As OSGeo.OGR.wkbGeometryType
        ' Keeps the low 8 bits of the type code, which drops the 2.5D flag; for example,
        ' wkbPoint25D becomes wkbPoint.
        Return t And CType(255, OSGeo.OGR.wkbGeometryType)
    End Function

    ''' <summary>
    ''' Returns the triangle group for a key, creating it the first time a feature with that key
    ''' appears in this import. A blank key uses the localized default triangle group name.
    ''' </summary>
    Private Shared Function GetOrCreateTriangleGroup(proy As ProyectoGeom, key As String, context As DxfImportContext) As Integer
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        key = If(key, String.Empty).Trim()
        If key.Length = 0 Then key = TranslateDxf("DefaultGroup.Triangles")
        Dim index As Integer
        If context.TriangleGroups.TryGetValue(key, index) Then Return index
        index = proy.Triangulos.AddGroup(key)
        Dim triGroup As GarmeRen.TriangleGroup = proy.Triangulos.Groups(index)
        ' A new group gets both its fill and edge colors from TriangulationColors.ForGroup for its
        ' index, plus a draw item, before it is cached.
        Dim groupArgb As Integer = TriangulationColors.ForGroup(index)
        triGroup.ColorArgb = groupArgb
        triGroup.EdgeColorArgb = groupArgb
        proy.EnsureDrawItem(GarmeRen.TipoEntidad.Triangulo, index)
        context.TriangleGroups(key) = index

        Return index
    End Function

    ''' <summary>
    ''' Uses the same lookup-or-create pattern for point groups, with its own localized default
    ''' name; no color is set here.
    ''' </summary>
    Private Shared Function GetOrCreatePointGroup(proy As ProyectoGeom, key As String, context As DxfImportContext) As Integer
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))

        key = If(key, String.Empty).Trim()
        If key.Length = 0 Then key = TranslateDxf("DefaultGroup.Points")

        Dim index As Integer
        If context.PointGroups.TryGetValue(key, index) Then Return index
        index = proy.Puntos.AddGroup(key)
        proy.EnsureDrawItem(GarmeRen.TipoEntidad.Punto, index)
        context.PointGroups(key) = index
        Return index
    End Function

    ''' <summary>
    ''' Surface groups are created with 0L as AddGroup's second argument and are cached like the
    ''' other group kinds.
    ''' </summary>
    Private Shared Function GetOrCreateSurfaceGroup(proy As ProyectoGeom, key As String, context As DxfImportContext) As Integer
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))

        key = If(key, String.Empty).Trim()
        If key.Length = 0 Then key = TranslateDxf("DefaultGroup.Surfaces")

        Dim index As Integer
        If context.SurfaceGroups.TryGetValue(key, index) Then Return index
        index = proy.Superficies.AddGroup(key, 0L)
        proy.EnsureDrawItem(GarmeRen.TipoEntidad.Superficie, index)
        context.SurfaceGroups(key) = index
        Return index
    End Function
#Region "Triangulos y poligonos"
    ' Importa un triangulo a su grupo de triangulos.
    Private Shared Sub ImportarTriangle(proy As ProyectoGeom,
                                        key As String,
                                        geom As OSGeo.OGR.Geometry,
                                        context As DxfImportContext)
        ' When the triangle has a child ring, its points are read from that ring; otherwise they
        ' are read from the geometry itself.
        Dim ring As OSGeo.OGR.Geometry = geom
        If geom Is Nothing Then Exit Sub
        If geom.GetGeometryCount() > 0 Then
            Dim g = geom.GetGeometryRef(0)
            If Not g Is Nothing Then ring = g
        End If

        ' Fewer than three points can't form a face. Beyond three, only the first three are used,
        ' so a closing repeat of the first point is ignored.
        If ring.GetPointCount() < 3 Then Exit Sub

        Dim groupIndex As Integer = GetOrCreateTriangleGroup(proy, key, context)
        Dim vertexMap As Dictionary(Of Point3DKey, Integer) = GetTriVertexMapForGroup(context, groupIndex)
        Dim vertexIndices(2) As Integer

        For i = 0 To 2
            Dim p As New GarmeRen.Point3D(ring.GetX(i), ring.GetY(i), ring.GetZ(i))
            vertexIndices(i) = GetOrCreateTriVertex(proy, vertexMap, p)
        Next

        ' Vertices are passed as 0, 2, 1, the reverse of the file's point order. The fan importers
        ' below use the same reversed order, so all imported faces share one winding.
        proy.Triangulos.AddTriangleToGroup(groupIndex, vertexIndices(0), vertexIndices(2), vertexIndices(1), proy.Triangulos.Groups(groupIndex).ColorArgb, -1L, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Splits the polygon's first ring into a triangle fan around its first vertex; interior rings
    ''' are not read.
    ''' </summary>
    Private Shared Sub ImportarPolygonComoTriangulos_3DFaceStyle(proy As ProyectoGeom,
                                                           layerKey As String,
                                                           geom As OSGeo.OGR.Geometry,
                                                           context As DxfImportContext)
        If geom Is Nothing Then Exit Sub

        Dim ring As OSGeo.OGR.Geometry = geom.GetGeometryRef(0)
        If ring Is Nothing Then Exit Sub

        Dim n As Integer = ring.GetPointCount()
        If n < 3 Then Exit Sub

        Dim pts As New List(Of GarmeRen.Point3D)()
        For i As Integer = 0 To n - 1
            pts.Add(New GarmeRen.Point3D(ring.GetX(i), ring.GetY(i), ring.GetZ(i)))
        Next
        ' OGR rings usually repeat the first point at the end, and dropping it keeps the fan from
        ' producing a zero-area last face. A closed square ring of 5 points becomes 4 points and
        ' then 2 faces.
        If pts.Count > 1 AndAlso SamePoint(pts(0), pts(pts.Count - 1)) Then
            pts.RemoveAt(pts.Count - 1)
        End If
        If pts.Count < 3 Then Exit Sub

        Dim groupIndex As Integer = GetOrCreateTriangleGroup(proy, layerKey, context)
        Dim vertexMap As Dictionary(Of Point3DKey, Integer) = GetTriVertexMapForGroup(context, groupIndex)
        Dim idx As New List(Of Integer)()

        For Each p As GarmeRen.Point3D In pts
            idx.Add(GetOrCreateTriVertex(proy, vertexMap, p))
        Next

        ' Builds the fan with reversed winding: for 5 points, the faces are (0,2,1), (0,3,2) and
        ' (0,4,3).
        For i As Integer = 1 To idx.Count - 2
            proy.Triangulos.AddTriangleToGroup(groupIndex, idx(0), idx(i + 1), idx(i), proy.Triangulos.Groups(groupIndex).ColorArgb, -1L, Nothing, 0)
        Next
    End Sub


    ''' <summary>
    ''' Compares each axis separately against a strict tolerance, 0.000001 by default.
    ''' </summary>
    Private Shared Function SamePoint(a As GarmeRen.Point3D, b As GarmeRen.Point3D, Optional tol As Double = 0.000001) As Boolean
        Return Math.Abs(a.X - b.X) < tol AndAlso
               Math.Abs(a.Y - b.Y) < tol AndAlso
               Math.Abs(a.Z - b.Z) < tol
    End Function

    ''' <summary>
    ''' Turns an n-point line into n − 1 consecutive segments of a surface group; for example, 4
    ''' points give 3 segments, and a single point gives none.
    ''' </summary>
    Private Shared Sub ImportarSuperficieDesdeLineString(proy As ProyectoGeom,
                                                     key As String,
                                                     geom As OSGeo.OGR.Geometry,
                                                     context As DxfImportContext)

        If geom Is Nothing Then Exit Sub
        If FlattenGeomType(geom.GetGeometryType()) <> OSGeo.OGR.wkbGeometryType.wkbLineString Then Exit Sub

        Dim n As Integer = geom.GetPointCount()
        If n < 2 Then Exit Sub

        Dim groupIndex As Integer = GetOrCreateSurfaceGroup(proy, key, context)
        Dim g As GarmeRen.SurfaceGroup = proy.Superficies.Groups(groupIndex)

        For i As Integer = 0 To n - 2
            Dim seg As New GarmeRen.SurfaceSegment()
            seg.StartPoint = New GarmeRen.Point3D(geom.GetX(i), geom.GetY(i), geom.GetZ(i))
            seg.EndPoint = New GarmeRen.Point3D(geom.GetX(i + 1), geom.GetY(i + 1), geom.GetZ(i + 1))
            ' Each segment copies the group's color, width and line type at import time, and Id
            ' and SlopeY are left at 0.
            seg.ColorArgb = g.ColorArgb
            seg.LineWidth = g.LineWidth
            seg.LineType = g.LineType
            seg.Id = 0
            seg.SlopeY = 0
            proy.Superficies.AddSegmentToGroup(groupIndex, seg)
        Next
    End Sub

    ''' <summary>
    ''' Every LineString part goes into the same surface group as the whole feature.
    ''' </summary>
    Private Shared Sub ImportarMultiLineStringComoSuperficie(proy As ProyectoGeom,
                                                         key As String,
                                                         geom As OSGeo.OGR.Geometry,
                                                         context As DxfImportContext)

        If geom Is Nothing Then Exit Sub
        If FlattenGeomType(geom.GetGeometryType()) <> OSGeo.OGR.wkbGeometryType.wkbMultiLineString Then Exit Sub

        For i As Integer = 0 To geom.GetGeometryCount() - 1
            Dim ls As OSGeo.OGR.Geometry = geom.GetGeometryRef(i)
            If ls Is Nothing Then Continue For

            If FlattenGeomType(ls.GetGeometryType()) = OSGeo.OGR.wkbGeometryType.wkbLineString Then
                ImportarSuperficieDesdeLineString(proy, key, ls, context)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Triangulates with the same fan as the 3DFACE-style path, but first checks that the geometry
    ''' is a polygon.
    ''' </summary>
    Private Shared Sub ImportarPoligonoComoTriangulos(proy As ProyectoGeom,
                                                  layerKey As String,
                                                  geom As OSGeo.OGR.Geometry,
                                                  context As DxfImportContext)
        If geom Is Nothing Then Exit Sub

        Dim gt As OSGeo.OGR.wkbGeometryType = FlattenGeomType(geom.GetGeometryType())
        If gt <> OSGeo.OGR.wkbGeometryType.wkbPolygon AndAlso gt <> OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then Exit Sub

        Dim ring As OSGeo.OGR.Geometry = geom.GetGeometryRef(0)
        If ring Is Nothing Then Exit Sub

        Dim n As Integer = ring.GetPointCount()
        If n < 3 Then Exit Sub

        Dim pts As New List(Of GarmeRen.Point3D)()

        For i As Integer = 0 To n - 1
            pts.Add(New GarmeRen.Point3D(ring.GetX(i), ring.GetY(i), ring.GetZ(i)))
        Next

        If pts.Count > 1 AndAlso SamePoint(pts(0), pts(pts.Count - 1)) Then pts.RemoveAt(pts.Count - 1)
        If pts.Count < 3 Then Exit Sub

        Dim groupIndex As Integer = GetOrCreateTriangleGroup(proy, layerKey, context)
        Dim vertexMap As Dictionary(Of Point3DKey, Integer) = GetTriVertexMapForGroup(context, groupIndex)
        Dim idx As New List(Of Integer)()

        For Each p As GarmeRen.Point3D In pts
            idx.Add(GetOrCreateTriVertex(proy, vertexMap, p))
        Next

        For i As Integer = 1 To idx.Count - 2
            proy.Triangulos.AddTriangleToGroup(groupIndex, idx(0), idx(i + 1), idx(i), proy.Triangulos.Groups(groupIndex).ColorArgb, -1L, Nothing, 0)
        Next
    End Sub

    ''' <summary>
    ''' Each polygon part of a multipolygon is triangulated into the same group through the generic
    ''' polygon path.
    ''' </summary>
    Private Shared Sub ImportarMultiPolygonComoTriangulos(proy As ProyectoGeom,
                                                      key As String,
                                                      geom As OSGeo.OGR.Geometry,
                                                      context As DxfImportContext)
        If geom Is Nothing Then Exit Sub
        If FlattenGeomType(geom.GetGeometryType()) <> OSGeo.OGR.wkbGeometryType.wkbMultiPolygon Then Exit Sub

        For i As Integer = 0 To geom.GetGeometryCount() - 1
            Dim g As OSGeo.OGR.Geometry = geom.GetGeometryRef(i)
            If g Is Nothing Then Continue For

            Dim gt As OSGeo.OGR.wkbGeometryType = FlattenGeomType(g.GetGeometryType())
            If gt = OSGeo.OGR.wkbGeometryType.wkbPolygon OrElse gt = OSGeo.OGR.wkbGeometryType.wkbPolygon25D Then
                ImportarPoligonoComoTriangulos(proy, key, g, context)
            End If
        Next
    End Sub
#End Region
    ''' <summary>
    ''' Adds one point entity from the geometry's first coordinate, taking color and size from its
    ''' group. Empty points with no coordinates are skipped before any group is created.
    ''' </summary>
    Private Shared Sub ImportarPunto(proy As ProyectoGeom, layerKey As String, geom As OSGeo.OGR.Geometry, context As DxfImportContext)
        If geom Is Nothing Then Exit Sub

        Dim gt As OSGeo.OGR.wkbGeometryType = FlattenGeomType(geom.GetGeometryType())
        If gt <> OSGeo.OGR.wkbGeometryType.wkbPoint Then Exit Sub
        If geom.GetPointCount() = 0 Then Exit Sub

        Dim groupIndex As Integer = GetOrCreatePointGroup(proy, layerKey, context)
        Dim g As GarmeRen.PointGroup = proy.Puntos.Groups(groupIndex)

        Dim point As New GarmeRen.PointEntity()
        point.Position = New GarmeRen.Point3D(geom.GetX(0), geom.GetY(0), geom.GetZ(0))
        point.ColorArgb = g.ColorArgb
        point.PointSize = g.PointSize
        point.HasText = False
        point.HasNetText = False
        point.HasData = False

        proy.Puntos.AddPointToGroup(groupIndex, point)
    End Sub


End Class
