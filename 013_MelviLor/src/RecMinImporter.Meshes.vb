' Reads triangle-mesh nodes from a RecMin XML document into the project's shared triangle store.
' It also holds the number, boolean and colour parsers those readers use, and two entry points
' that load point tables from GSLIB or CSV files. Each mesh reader works in two steps: it appends
' vertices to proj.Triangulos.Vertices while a dictionary records which list index each file id
' received, and then it resolves face corners through that dictionary, skipping any face that
' names an unknown id. Because all groups share one vertex list, every triangle stores absolute
' vertex indices plus its group index. Face colours come from the rgba parsers, and the caller's
' default colour is used when a colour cannot be read.
Imports System.Text.Json
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports GarmeRen
Imports GalvaRo.Points

Partial Public Class RecMinImporter

    ' =========================================================================
    ' ImportNode_MeshT3
    ' ---------------------------------------------------------------------------
    ' Imports a <mesh_t3> XElement from a RecMin XML into the project.
    '
    ' -> Every vertex of the new triangle group is shifted by
    '   (increUtmX - addE + tx, increUtmY - addN + ty, tz).
    '
    ' -> When the node carries the EntityState:recoveryState annotation,
    '   vertex and face attributes are recovered via
    '   RecoveryVertexState / RecoveryFaceState instead of being given defaults.
    ' =========================================================================
    Private Shared Sub ImportNode_MeshT3(proj As ProyectoGeom, ns As XNamespace, node As XElement, groupName As String,
                                         visible As Boolean, defaultColorArgb As Integer,
                                         increUtmX As Double, increUtmY As Double,
                                         tx As Double, ty As Double, tz As Double, addE As Double, addN As Double)

        ' Recovery mode changes three things below: Active is read from the file instead of forced
        ' to True, vertices and faces pass through the Recovery*State helpers, and the last
        ' argument of ImportTriangleTextureState is negated.
        Dim hasRecoveryState = node.Attribute(EntityState + "recoveryState") IsNot Nothing

        ' AddGroup returns the new group's index; that index is what EnsureDrawItem and every
        ' AddTriangleToGroup call below use to attach data to this group.
        Dim gi = proj.Triangulos.AddGroup(groupName)
        Dim g = proj.Triangulos.Groups(gi)
        g.ZIncrement = ReadLineSurfaceZIncrement(node)
        g.BenchedSurfaceId = ReadBenchedFamily(node)
        g.Visible = visible
        ' Without a recovery annotation, the group is always active. With one, a missing or
        ' unreadable <active> element still defaults to True through ParseBool.
        g.Active = If(hasRecoveryState, ParseBool(node.Element(ns + "active")?.Value, True), True)
        g.ColorArgb = defaultColorArgb
        proj.EnsureDrawItem(TipoEntidad.Triangulo, gi)

        ' ── Fill / EdgeSameAsFill / EdgeColour / EdgeWidth / Opacity / ShowBackFaces
        '    surface display attributes ─────────────────────────────────────────────
        Dim meshDisp = node.Element(EntityState + "meshDisplay")
        ' Each display attribute is optional and is applied only when it parses, so absent or
        ' malformed attributes leave the group's existing values in place.
        If meshDisp IsNot Nothing Then
            Dim bv As Boolean, iv As Integer, fv As Single, dv As Double
            If Boolean.TryParse(meshDisp.Attribute("fill")?.Value, bv) Then g.FillEnabled = bv
            If Boolean.TryParse(meshDisp.Attribute("edgeSameAsFill")?.Value, bv) Then g.EdgeSameAsFill = bv
            If Integer.TryParse(meshDisp.Attribute("edgeColour")?.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, iv) Then g.EdgeColorArgb = iv
            ' The edge width must be finite and non-negative. For example, "-1" or "NaN" is
            ' ignored, while "2.5" is applied.
            If Single.TryParse(meshDisp.Attribute("edgeWidth")?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, fv) AndAlso IsFinite(fv) AndAlso fv >= 0.0F Then g.EdgeWidth = fv
            ' The opacity is accepted only inside the closed range 0 to 1. For example, "1.2" is
            ' dropped and the group keeps its current opacity.
            If Double.TryParse(meshDisp.Attribute("opacity")?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, dv) AndAlso IsFinite(dv) AndAlso dv >= 0.0 AndAlso dv <= 1.0 Then g.Opacity = dv
            If Boolean.TryParse(meshDisp.Attribute("showBackFaces")?.Value, bv) Then g.ShowBackFaces = bv
        End If

        ' ── Ellipsoid: deserialize JSON and translate coordinates ─────────────────
        Dim ellipsoidElem = node.Element(EntityState + "ellipsoid")
        ' Only a version "1" payload is read; any other version, or a missing attribute, leaves
        ' g.Ellipsoid unset.
        If ellipsoidElem IsNot Nothing AndAlso
           ellipsoidElem.Attribute("version")?.Value = "1" Then
            Try
                Dim defE = JsonSerializer.Deserialize(Of GarmeRen.EllipsoidDefinition)(ellipsoidElem.Value)
                ' Validity is checked both before and after the shift, and the group is assigned
                ' the ellipsoid only if the translated definition still passes IsValid.
                If defE IsNot Nothing AndAlso defE.IsValid Then
                    ' The centre receives the same horizontal offset as the vertices. For example,
                    ' with increUtmX=1000, addE=200 and tx=5, X=10 becomes 815. Z moves by tz
                    ' only.
                    defE.X += increUtmX - addE + tx
                    defE.Y += increUtmY - addN + ty
                    defE.Z += tz
                    ' A JsonException (malformed JSON) is swallowed, so a bad payload simply
                    ' produces no ellipsoid and does not abort the mesh import.
                    If defE.IsValid Then g.Ellipsoid = defE
                End If
            Catch ex As JsonException
            End Try
        End If

        ' ── Triangle display texture state ───────────────────────────────────────
        ImportTriangleTextureState(node, proj, g,
            increUtmX - addE + tx, increUtmY - addN + ty,
            Not hasRecoveryState)

        ' The lookup uses Descendants, so the first <meshGeometry> found at any depth under the
        ' node is used, and any later ones are ignored.
        Dim meshGeo = node.Descendants(ns + "meshGeometry").FirstOrDefault()
        If meshGeo IsNot Nothing Then
            ' This dictionary maps a vertex id from the file to its absolute index in the shared
            ' vertex list. Both face branches below depend on it being fully populated first.
            Dim xIdToVertexIndex As New Dictionary(Of Integer, Integer)

            ' ── Pass 1: vertices ──────────────────────────────────────────────────────
            Dim verticesEl = meshGeo.Element(ns + "vertices")
            If verticesEl IsNot Nothing Then
                ' Vertex elements without an integer id are skipped entirely; they are neither
                ' added nor mappable.
                For Each vEl In verticesEl.Elements()
                    Dim xId As Integer
                    If Integer.TryParse(vEl.Attribute("id")?.Value, xId) Then
                        ' A missing coordinate element reads as 0 before the offset is added. For
                        ' example, a vertex with no <x> lands at increUtmX - addE + tx.
                        Dim vx = ParseDbl(vEl.Element(ns + "x")?.Value, 0) + increUtmX - addE + tx
                        Dim vy = ParseDbl(vEl.Element(ns + "y")?.Value, 0) + increUtmY - addN + ty
                        Dim vz = ParseDbl(vEl.Element(ns + "z")?.Value, 0) + tz
                        ' The current count, read before Add, is the index the new vertex will
                        ' occupy.
                        Dim idx = proj.Triangulos.Vertices.Count
                        proj.Triangulos.Vertices.Add(New TriVertex With {.Position = New Point3D(vx, vy, vz)})
                        ' If the file repeats an id, the later vertex takes over the mapping. The
                        ' earlier vertex stays in the list, but faces can no longer reach it
                        ' through this dictionary.
                        xIdToVertexIndex(xId) = idx
                        If hasRecoveryState Then
                            ' The recovered vertex is stored back into the same slot, so the
                            ' mapping recorded above stays valid.
                            proj.Triangulos.Vertices(idx) = RecoveryVertexState(
                                proj.Triangulos.Vertices(idx), vEl)
                        End If
                    End If
                Next
            End If

            ' The presence of even one <smoothingGroup> switches to the branch that reads faces
            ' only from inside the groups. Any top-level <faces> are then not read.
            Dim smoothingGroups = meshGeo.Elements(ns + "smoothingGroup").ToList()
            If smoothingGroups.Count = 0 Then

                ' ── No smoothing: import all faces without vertex aliasing ───────────────
                For Each face In meshGeo.Descendants(ns + "faces").Elements()
                    ' Missing or unparseable corner ids become -1 (see ParseIntSafe), so such
                    ' faces fail the lookup below unless a vertex was actually given id -1.
                    Dim iv1 = ParseIntSafe(face.Element(ns + "v1")?.Value)
                    Dim iv2 = ParseIntSafe(face.Element(ns + "v2")?.Value)
                    Dim iv3 = ParseIntSafe(face.Element(ns + "v3")?.Value)
                    If Not (xIdToVertexIndex.ContainsKey(iv1) AndAlso
                            xIdToVertexIndex.ContainsKey(iv2) AndAlso
                            xIdToVertexIndex.ContainsKey(iv3)) Then Continue For

                    Dim fColorArgb = defaultColorArgb
                    Dim fColorEl = face.Element(ns + "c")
                    ' A <c> element that is not rgba text leaves the default colour in place (see
                    ' ParseColorRgba).
                    If fColorEl IsNot Nothing Then fColorArgb = ParseColorRgba(fColorEl.Value, defaultColorArgb)
                    Dim newTi = proj.Triangulos.AddTriangleToGroup(gi,
                        xIdToVertexIndex(iv1), xIdToVertexIndex(iv2), xIdToVertexIndex(iv3), fColorArgb, -1L, Nothing, 0)
                    If hasRecoveryState Then
                        ' The triangle index returned by AddTriangleToGroup is where the recovered
                        ' face state is written back.
                        proj.Triangulos.Triangles(newTi) = RecoveryFaceState(
                            proj.Triangulos.Triangles(newTi), face)
                    End If
                Next
            Else
                ' ── smoothingGroup present: only triangles belonging to a smoothing group
                '    are imported. ──
                Dim implicitGroupId As Integer = 1
                ' implicitGroupId tracks the 1-based position of the current group and is
                ' incremented on every path through the loop, including groups with no faces. It
                ' supplies the id for groups whose id is missing, non-integer or negative. For
                ' example, a third group with id="x" gets smoothing id 3.
                For Each sg In smoothingGroups
                    Dim smoothingGroupId As Integer
                    If Not Integer.TryParse(sg.Attribute("id")?.Value, smoothingGroupId) OrElse smoothingGroupId < 0 Then
                        smoothingGroupId = implicitGroupId
                    End If

                    Dim textureVerticesEl = sg.Element(ns + "textureVertices")
                    Dim textureVertexIdToXId As Dictionary(Of Integer, Integer) = Nothing
                    ' When a group lists texture vertices, its faces refer to these local ids
                    ' rather than file vertex ids. Without the list, faces use file vertex ids
                    ' directly.
                    If textureVerticesEl IsNot Nothing Then
                        textureVertexIdToXId = New Dictionary(Of Integer, Integer)()
                        For Each textureVertexEl In textureVerticesEl.Elements()
                            Dim textureVertexId As Integer
                            Dim xId As Integer
                            ' An entry is kept only when both its id attribute and its text are
                            ' integers and the text names a vertex that was read in the first
                            ' pass. Entries that fail any of these checks are dropped, and faces
                            ' using them are skipped.
                            If Integer.TryParse(textureVertexEl.Attribute("id")?.Value, textureVertexId) AndAlso
                               Integer.TryParse(textureVertexEl.Value.Trim(), xId) AndAlso
                               xIdToVertexIndex.ContainsKey(xId) Then
                                ' The value stored here is already the absolute vertex index, not
                                ' the file id. No vertex is duplicated, so groups that reference
                                ' the same file vertex share it.
                                textureVertexIdToXId(textureVertexId) = xIdToVertexIndex(xId)
                            End If
                        Next
                    End If

                    Dim facesEl = sg.Element(ns + "faces")
                    ' The counter still advances before skipping, so later groups keep their
                    ' positional implicit id.
                    If facesEl Is Nothing Then
                        implicitGroupId += 1
                        Continue For
                    End If

                    For Each face In facesEl.Elements()
                        Dim iv1 = ParseIntSafe(face.Element(ns + "v1")?.Value)
                        Dim iv2 = ParseIntSafe(face.Element(ns + "v2")?.Value)
                        Dim iv3 = ParseIntSafe(face.Element(ns + "v3")?.Value)

                        Dim resolvedV1 As Integer
                        Dim resolvedV2 As Integer
                        Dim resolvedV3 As Integer
                        ' Face corners are resolved through exactly one map, chosen per group. A
                        ' face with any corner missing from that map is dropped without error.
                        If textureVertexIdToXId IsNot Nothing Then
                            If Not textureVertexIdToXId.ContainsKey(iv1) OrElse
                               Not textureVertexIdToXId.ContainsKey(iv2) OrElse
                               Not textureVertexIdToXId.ContainsKey(iv3) Then Continue For

                            resolvedV1 = textureVertexIdToXId(iv1)
                            resolvedV2 = textureVertexIdToXId(iv2)
                            resolvedV3 = textureVertexIdToXId(iv3)
                        Else
                            If Not (xIdToVertexIndex.ContainsKey(iv1) AndAlso
                                    xIdToVertexIndex.ContainsKey(iv2) AndAlso
                                    xIdToVertexIndex.ContainsKey(iv3)) Then Continue For

                            resolvedV1 = xIdToVertexIndex(iv1)
                            resolvedV2 = xIdToVertexIndex(iv2)
                            resolvedV3 = xIdToVertexIndex(iv3)
                        End If

                        Dim fColorArgb = defaultColorArgb
                        Dim fColorEl = face.Element(ns + "c")
                        If fColorEl IsNot Nothing Then fColorArgb = ParseColorRgba(fColorEl.Value, defaultColorArgb)

                        Dim ti = proj.Triangulos.AddTriangleToGroup(gi, resolvedV1, resolvedV2, resolvedV3, fColorArgb, -1L, Nothing, 0)
                        Dim addedTriangle = proj.Triangulos.Triangles(ti)
                        addedTriangle.SmoothingGroup = smoothingGroupId
                        If hasRecoveryState Then
                            addedTriangle = RecoveryFaceState(addedTriangle, face)
                        End If
                        proj.Triangulos.Triangles(ti) = addedTriangle
                    Next
                    implicitGroupId += 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts only text that starts with "rgba" (case-insensitive). It takes everything after the
    ''' first "(", trims trailing ")" and splits on commas, so at least four parts are required.
    ''' </summary>
    Private Shared Function ParseColorRgba(text As String, defaultColor As Integer) As Integer
        If String.IsNullOrWhiteSpace(text) OrElse Not text.StartsWith("rgba", StringComparison.OrdinalIgnoreCase) Then
            Return defaultColor
        End If
        Try
            Dim parts = text.Substring(text.IndexOf("(") + 1).TrimEnd(")"c).Split(","c)
            If parts.Length >= 4 Then
                ' Integer.Parse throws on decimal channels such as "12.5", and Color.FromArgb
                ' throws for channels outside 0 to 255. Both exceptions are caught below, and the
                ' default colour is returned.
                Dim r = Integer.Parse(parts(0).Trim())
                Dim g = Integer.Parse(parts(1).Trim())
                Dim b = Integer.Parse(parts(2).Trim())
                ' The fourth component is not read; a is fixed at 1, so the alpha is 255. For
                ' example, "rgba(10,20,30,0.5)" yields 0xFF0A141E.
                Dim a = 1
                Return System.Drawing.Color.FromArgb(Math.Max(0, Math.Min(255, a * 255)), r, g, b).ToArgb()
            End If
        Catch
        End Try
        Return defaultColor
    End Function

    ' =========================================================================
    ' ImportMesh_WithSmoothing
    ' ---------------------------------------------------------------------------
    ' Imports a mesh group that uses smoothing groups (agrupaciones de suavizado).
    ' Every vertex is translated by (increUtmX - addE + tx, increUtmY - addN + ty, tz).
    ' =========================================================================
    Private Shared Sub ImportMesh_WithSmoothing(proj As ProyectoGeom, ns As XNamespace, mesh As XElement,
                                                 gi As Integer, g As TriangleGroup, defaultColorArgb As Integer,
                                                 increUtmX As Double, increUtmY As Double,
                                                 tx As Double, ty As Double, tz As Double, addE As Double, addN As Double)
        ' This map stores translated positions keyed by file vertex id rather than list indices,
        ' because vertices are materialised per smoothing group below.
        Dim globalVertexMap As New Dictionary(Of Integer, Point3D)
        Dim verticesEl = mesh.Element(ns + "vertices")
        If verticesEl IsNot Nothing Then
            For Each vEl In verticesEl.Elements()
                Dim idx As Integer
                If Integer.TryParse(vEl.Attribute("id")?.Value, idx) Then
                    ' Coordinates are taken by position, so the first three child elements are
                    ' read as x, y and z whatever their names are. A missing child reads as 0.
                    Dim px = ParseDbl(vEl.Elements().ElementAtOrDefault(0)?.Value, 0) + increUtmX - addE + tx
                    Dim py = ParseDbl(vEl.Elements().ElementAtOrDefault(1)?.Value, 0) + increUtmY - addN + ty
                    Dim pz = ParseDbl(vEl.Elements().ElementAtOrDefault(2)?.Value, 0) + tz
                    globalVertexMap(idx) = New Point3D(px, py, pz)
                End If
            Next
        End If

        ' Each group builds its own local-id map, so only faces in the same group can share a
        ' vertex.
        For Each sg In mesh.Elements(ns + "smoothingGroup")
            Dim localMap As New Dictionary(Of Integer, Integer)
            Dim tvEl = sg.Element(ns + "textureVertices")
            If tvEl IsNot Nothing Then
                For Each tvEl2 In tvEl.Elements()
                    Dim localId As Integer, globalId As Integer
                    If Integer.TryParse(tvEl2.Attribute("id")?.Value, localId) AndAlso
                       Integer.TryParse(tvEl2.Value.Trim(), globalId) AndAlso
                       globalVertexMap.ContainsKey(globalId) Then
                        Dim newIdx = proj.Triangulos.Vertices.Count
                        ' Each texture-vertex entry appends a new vertex. A file vertex referenced
                        ' by two smoothing groups therefore becomes two separate entries with the
                        ' same position.
                        proj.Triangulos.Vertices.Add(New TriVertex With {.Position = globalVertexMap(globalId)})
                        localMap(localId) = newIdx
                    End If
                Next
            End If

            Dim facesEl = sg.Element(ns + "faces")
            If facesEl IsNot Nothing Then
                For Each ti In facesEl.Elements()
                    Dim v1 = ParseIntSafe(ti.Element(ns + "v1")?.Value)
                    Dim v2 = ParseIntSafe(ti.Element(ns + "v2")?.Value)
                    Dim v3 = ParseIntSafe(ti.Element(ns + "v3")?.Value)
                    ' Faces are resolved only through this group's local map, so a group without
                    ' <textureVertices> imports no faces.
                    If localMap.ContainsKey(v1) AndAlso localMap.ContainsKey(v2) AndAlso localMap.ContainsKey(v3) Then
                        Dim fargb = defaultColorArgb
                        Dim cText = ti.Element(ns + "c")?.Value
                        If Not String.IsNullOrWhiteSpace(cText) Then fargb = ParseRgbaToArgb(cText, defaultColorArgb)
                        ' Triangles are appended directly to the list instead of going through
                        ' AddTriangleToGroup, so the group's Count is kept in step by hand on the
                        ' next line.
                        proj.Triangulos.Triangles.Add(New Triangle() With {.GroupIndex = gi,
                            .V0 = localMap(v1), .V1 = localMap(v2), .V2 = localMap(v3),
                            .ColorArgb = fargb})
                        g.Count += 1
                    End If
                Next
            End If
        Next
    End Sub


    ' =========================================================================
    ' ImportMesh_Simple
    ' ---------------------------------------------------------------------------
    ' Imports a mesh group without smoothing groups (flat face list).
    ' =========================================================================
    Private Shared Sub ImportMesh_Simple(proj As ProyectoGeom, ns As XNamespace, mesh As XElement,
                                          gi As Integer, g As TriangleGroup, defaultColorArgb As Integer,
                                          increUtmX As Double, increUtmY As Double,
                                          tx As Double, ty As Double, tz As Double, addE As Double, addN As Double)
        ' This is the flat counterpart of ImportMesh_WithSmoothing: vertices are added once each,
        ' and faces index them directly by file id.
        Dim xIdToIdx As New Dictionary(Of Integer, Integer)
        ' Descendants gathers <vertices> children from every depth under the mesh, so nested
        ' vertex lists are merged into one id space. A duplicated id maps to the last vertex read.
        For Each vEl In mesh.Descendants(ns + "vertices").Elements()
            Dim xId As Integer
            If Integer.TryParse(vEl.Attribute("id")?.Value, xId) Then
                Dim px = ParseDbl(vEl.Elements().ElementAtOrDefault(0)?.Value, 0) + increUtmX - addE + tx
                Dim py = ParseDbl(vEl.Elements().ElementAtOrDefault(1)?.Value, 0) + increUtmY - addN + ty
                Dim pz = ParseDbl(vEl.Elements().ElementAtOrDefault(2)?.Value, 0) + tz
                Dim idx = proj.Triangulos.Vertices.Count
                proj.Triangulos.Vertices.Add(New TriVertex With {.Position = New Point3D(px, py, pz)})
                xIdToIdx(xId) = idx
            End If
        Next

        For Each ti In mesh.Descendants(ns + "faces").Elements()
            Dim iv1 = ParseIntSafe(ti.Element(ns + "v1")?.Value)
            Dim iv2 = ParseIntSafe(ti.Element(ns + "v2")?.Value)
            Dim iv3 = ParseIntSafe(ti.Element(ns + "v3")?.Value)
            ' A face is added only when all three corners resolve. Otherwise it is dropped, and
            ' g.Count is not incremented.
            If xIdToIdx.ContainsKey(iv1) AndAlso xIdToIdx.ContainsKey(iv2) AndAlso xIdToIdx.ContainsKey(iv3) Then
                Dim fargb = defaultColorArgb
                Dim cEl = ti.Element(ns + "c")?.Value
                If Not String.IsNullOrWhiteSpace(cEl) Then fargb = ParseRgbaToArgb(cEl, defaultColorArgb)
                proj.Triangulos.Triangles.Add(New Triangle() With {.GroupIndex = gi,
                                                    .V0 = xIdToIdx(iv1), .V1 = xIdToIdx(iv2), .V2 = xIdToIdx(iv3),
                                                    .ColorArgb = fargb})
                g.Count += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns -1 for blank or non-numeric text. Decimal text is truncated toward zero, so "3.9"
    ''' gives 3 and "-2.7" gives -2.
    ''' </summary>
    Private Shared Function ParseIntSafe(s As String) As Integer
        If String.IsNullOrWhiteSpace(s) Then Return -1
        Dim result As Integer
        If Integer.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
        Dim dd As Double
        ' CInt raises an OverflowException if the truncated value does not fit in an Integer, for
        ' example for "1e12".
        If Double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, dd) Then Return CInt(Math.Truncate(dd))
        Return -1
    End Function

    ''' <summary>
    ''' Trims the text and parses it with the invariant culture only. It returns the fallback for
    ''' blank or unreadable text; for example, "1,5" gives the fallback rather than 1.5.
    ''' </summary>
    Private Shared Function ParseDbl_t3(s As String, Optional fallback As Double = 0.0) As Double
        If String.IsNullOrWhiteSpace(s) Then Return fallback
        Dim v As Double
        If Double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
        Return fallback
    End Function


    ''' <summary>
    ''' Unlike the other mesh readers, this one applies no coordinate offset, so vertices keep the
    ''' raw values from the file.
    ''' </summary>
    Private Shared Sub ImportMeshFacesWithoutSmoothing(proj As ProyectoGeom, ns As XNamespace, mesh As XElement,
            gi As Integer, g As TriangleGroup, defaultColorArgb As Integer)

        Dim verticesEl = mesh.Element(ns + "vertices")
        If verticesEl IsNot Nothing Then
            Dim globalVertexMap = New Dictionary(Of Integer, Integer)
            For Each vEl In verticesEl.Elements()
                Dim idText = vEl.Attribute("id")?.Value
                ' When "id" is missing or blank, the vertex's first attribute, whatever its name,
                ' is used as the id. A vertex with no attributes at all is skipped.
                If String.IsNullOrWhiteSpace(idText) Then
                    Dim a0 = vEl.Attributes().FirstOrDefault()
                    If a0 IsNot Nothing Then
                        idText = a0.Value
                    Else
                        Continue For
                    End If
                End If
                Dim vid As Integer
                If Integer.TryParse(idText, NumberStyles.Integer, CultureInfo.InvariantCulture, vid) Then
                    Dim ch = vEl.Elements().ToList()
                    ' The first three child elements are taken by position. Any that are absent
                    ' read as 0 through ParseDbl's default.
                    Dim x = ParseDbl(If(ch.Count > 0, ch(0).Value, Nothing))
                    Dim y = ParseDbl(If(ch.Count > 1, ch(1).Value, Nothing))
                    Dim z = ParseDbl(If(ch.Count > 2, ch(2).Value, Nothing))
                    Dim vertexIndex = proj.Triangulos.Vertices.Count
                    proj.Triangulos.Vertices.Add(New TriVertex With {.Position = New Point3D(x, y, z)})
                    globalVertexMap(vid) = vertexIndex
                End If
            Next

            Dim faceElements As List(Of XElement) = mesh.Descendants(ns + "faces").Elements().ToList()
            For Each faceEl In faceElements
                Dim fi1 = ParseIntSafe(faceEl.Element(ns + "v1")?.Value)
                Dim fi2 = ParseIntSafe(faceEl.Element(ns + "v2")?.Value)
                Dim fi3 = ParseIntSafe(faceEl.Element(ns + "v3")?.Value)

                ' Only faces whose three corner ids were all read as vertex ids are added. Each
                ' added face increments g.Count to match the direct list append.
                If globalVertexMap.ContainsKey(fi1) AndAlso
                    globalVertexMap.ContainsKey(fi2) AndAlso
                    globalVertexMap.ContainsKey(fi3) Then

                    Dim colorArgb = defaultColorArgb
                    Dim colorText = faceEl.Element(ns + "c")?.Value
                    If Not String.IsNullOrWhiteSpace(colorText) Then _
                        colorArgb = ParseRgbaToArgb(colorText, defaultColorArgb)

                    ' RenderColorArgb is set explicitly to 0 on every triangle created here.
                    proj.Triangulos.Triangles.Add(New Triangle With {
                        .GroupIndex = gi,
                        .V0 = globalVertexMap(fi1),
                        .V1 = globalVertexMap(fi2),
                        .V2 = globalVertexMap(fi3),
                        .ColorArgb = colorArgb,
                        .RenderColorArgb = 0
                    })
                    g.Count += 1
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' The regex is unanchored, so the rgba(...) pattern may appear anywhere in the text. It
    ''' accepts only unsigned decimal numbers, so a negative channel makes the match fail and
    ''' returns the default.
    ''' </summary>
    Private Shared Function ParseRgbaToArgb(s As String, defaultArgb As Integer) As Integer
        If String.IsNullOrWhiteSpace(s) Then Return defaultArgb
        s = s.Trim()

        Dim m = System.Text.RegularExpressions.Regex.Match(s,
                "rgba\(\s*([0-9]*\.?[0-9]+)\s*,\s*([0-9]*\.?[0-9]+)\s*,\s*([0-9]*\.?[0-9]+)\s*,\s*([0-9]*\.?[0-9]+)\s*\)",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return defaultArgb

        Dim r = Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
        Dim g = Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
        Dim b = Double.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture)
        ' Channels are clamped to 0 to 255 and then rounded by CInt, which rounds halves to even.
        ' For example, "rgba(300, 20.6, 12.5, 0.4)" gives R=255, G=21 and B=12.
        Dim iR = CInt(Math.Max(0, Math.Min(255, r)))
        Dim iG = CInt(Math.Max(0, Math.Min(255, g)))
        Dim iB = CInt(Math.Max(0, Math.Min(255, b)))

        Dim trans = Double.Parse(m.Groups(4).Value, CultureInfo.InvariantCulture)
        trans = Math.Max(0, Math.Min(1, trans))  ' [0..1]
        ' The parsed transparency is replaced by 0, so opacityPct is always 255 and the result is
        ' fully opaque. The example above therefore returns 0xFFFF150C.
        trans = 0
        Dim opacityPct = (1.0 - trans) * 255

        Dim a = CInt(opacityPct)

        ' Because 255 shifted left by 24 sets the sign bit, every result is a negative Integer in
        ' standard ARGB layout.
        Return (a << 24) Or (iR << 16) Or (iG << 8) Or iB
    End Function

    ''' <summary>
    ''' The default of Nothing for a Double is 0. The text is tried first as invariant-culture text
    ''' and then as current-culture text, so "1,5" can parse as 1.5 on a culture that uses a comma
    ''' decimal separator.
    ''' </summary>
    Private Shared Function ParseDbl(s As String, Optional defaultValue As Double = Nothing) As Double
        If String.IsNullOrWhiteSpace(s) Then Return defaultValue
        Dim d As Double
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then Return d
        Return defaultValue
    End Function

    ''' <summary>
    ''' Accepts "true" or "false" in any case. Otherwise, any integer maps to True unless it is
    ''' zero, so "2" gives True and "0" gives False. Anything else returns the default.
    ''' </summary>
    Private Shared Function ParseBool(s As String, defaultValue As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return defaultValue
        s = s.Trim()
        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
        If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim iVal As Integer
        If Integer.TryParse(s, iVal) Then
            Return (iVal <> 0)
        End If

        Dim b As Boolean
        If Boolean.TryParse(s, b) Then
            Return b
        End If

        Return defaultValue
    End Function

    Private Shared Function ParseColorToArgb(colorText As String, defaultArgb As Integer) As Integer
        If String.IsNullOrWhiteSpace(colorText) Then Return defaultArgb
        Dim s = colorText.Trim()
        ' The "#RRGGBB" form gets alpha 255, and "#AARRGGBB" takes alpha from its first byte.
        ' Convert.ToByte throws on a non-hex digit, and nothing here catches that exception.
        If s.StartsWith("#") Then
            s = s.Substring(1)
            If s.Length = 6 Then
                Dim r = Convert.ToByte(s.Substring(0, 2), 16)
                Dim g = Convert.ToByte(s.Substring(2, 2), 16)
                Dim b = Convert.ToByte(s.Substring(4, 2), 16)
                Return (255 << 24) Or (CInt(r) << 16) Or (CInt(g) << 8) Or CInt(b)
            ElseIf s.Length = 8 Then
                Dim a = Convert.ToByte(s.Substring(0, 2), 16)
                Dim r = Convert.ToByte(s.Substring(2, 2), 16)
                Dim g = Convert.ToByte(s.Substring(4, 2), 16)
                Dim b = Convert.ToByte(s.Substring(6, 2), 16)
                Return (CInt(a) << 24) Or (CInt(r) << 16) Or (CInt(g) << 8) Or CInt(b)
            End If
        End If
        ' Hex text of any other length falls through to this comma form with its "#" already
        ' removed. The first three parts must be integers; they are clamped to 0 to 255, and alpha
        ' is set to 255.
        Dim parts = s.Split(","c)
        Dim rr As Integer, gg As Integer, bb As Integer
        If parts.Length >= 3 AndAlso
            Integer.TryParse(parts(0).Trim(), rr) AndAlso
            Integer.TryParse(parts(1).Trim(), gg) AndAlso
            Integer.TryParse(parts(2).Trim(), bb) Then
            rr = Math.Max(0, Math.Min(255, rr))
            gg = Math.Max(0, Math.Min(255, gg))
            bb = Math.Max(0, Math.Min(255, bb))
            Return (255 << 24) Or (rr << 16) Or (gg << 8) Or bb
        End If
        Return defaultArgb
    End Function

    ''' <summary>
    ''' When groupName is omitted, the file name without its extension is used; for example,
    ''' "holes.dat" becomes group "holes". The return value is whatever InstallPointTable reports.
    ''' </summary>
    Public Shared Function ImportarGslibPoints(proj As ProyectoGeom, filePath As String, Optional groupName As String = Nothing, Optional ByVal delimiterChars As Char() = Nothing, Optional selectField As Func(Of IReadOnlyList(Of String), String) = Nothing) As Integer
        Dim table = PointTableReader.Gslib(filePath, delimiterChars)
        Return InstallPointTable(proj, table, If(groupName, IO.Path.GetFileNameWithoutExtension(filePath)), selectField)
    End Function

    ''' <summary>
    ''' The text is trimmed and parsed with the given culture's decimal and group separators. With
    ''' the invariant culture, "1,234.5" becomes 1234.5 and "1e3" becomes 1000. Null returns False.
    ''' </summary>
    Private Shared Function TryParseDouble(s As String, ci As CultureInfo, ByRef v As Double) As Boolean
        If s Is Nothing Then Return False
        s = s.Trim()
        Return Double.TryParse(s,
                            NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                            NumberStyles.AllowLeadingSign Or
                            NumberStyles.AllowDecimalPoint Or
                            NumberStyles.AllowThousands Or
                            NumberStyles.AllowExponent,
                            ci, v)
    End Function

    ''' <summary>
    ''' This is the Single version of TryParseDouble above and uses the same accepted number styles.
    ''' </summary>
    Private Shared Function TryParseSingle(s As String, ci As CultureInfo, ByRef v As Single) As Boolean
        If s Is Nothing Then Return False
        s = s.Trim()
        Return Single.TryParse(s,
                            NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                            NumberStyles.AllowLeadingSign Or
                            NumberStyles.AllowDecimalPoint Or
                            NumberStyles.AllowThousands Or
                            NumberStyles.AllowExponent,
                            ci, v)
    End Function

    ''' <summary>Imports a CSV with numeric coordinates into the active project.</summary>
    ''' <param name="fileName">CSV file path.</param>
    ''' <param name="delimiter">Optional delimiter.</param>
    Public Shared Sub ImportPointsCsvIntoActiveProject(proj As ProyectoGeom, fileName As String, Optional delimiter As Char? = Nothing, Optional selectField As Func(Of IReadOnlyList(Of String), String) = Nothing)
        ' The table is installed under a group named after the file without its extension. Unlike
        ' ImportarGslibPoints, this method discards InstallPointTable's result.
        Dim table = PointTableReader.Csv(fileName, delimiter)
        InstallPointTable(proj, table, IO.Path.GetFileNameWithoutExtension(fileName), selectField)
    End Sub

    ''' <summary>
    ''' This overload normalises a comma decimal separator before the invariant parse. For example,
    ''' "3,5" becomes 3.5, while "1,234.5" is left unchanged and then fails because thousands
    ''' separators are not allowed.
    ''' </summary>
    Private Shared Function TryParseDouble(s As String, ByRef v As Double) As Boolean
        Dim ns = NormalizeNumber(s)
        Return Double.TryParse(ns, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v)
    End Function
    Private Shared Function NormalizeNumber(s As String) As String
        If s Is Nothing Then Return ""
        Dim t = s.Trim()
        ' Commas become dots only when the text has no dot, so "1,234" is read as 1.234 rather
        ' than 1234. Null becomes an empty string, which fails to parse.
        If t.Contains(",") AndAlso Not t.Contains(".") Then t = t.Replace(",", ".")
        Return t
    End Function

End Class
