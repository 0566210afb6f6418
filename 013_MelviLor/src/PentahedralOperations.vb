' Adds computed geometry to a project as new point and triangle groups, and captures source
' geometry and change guards for later work. Each Add method first records the counts of groups,
' vertices, triangles and draw items. It then appends a group and its vertices, and offsets each
' face's corners by the vertex count recorded before them. It executes and registers an
' AddEntitiesCommand. If anything throws, every collection is cut back to the recorded counts and
' the exception is rethrown, so selection and the modified notification happen only on success.
' CaptureBoundary and CaptureGuard check the source now but return closures: one triangulates the
' boundary when called, and the other reports whether the source still matches its snapshot.
Imports GalvaRo.Lines
Imports GalvaRo.Boreholes
Imports RMFreeCore.Geometry
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class PentahedralOperations

    ''' <summary>
    ''' Creates one triangle group per variant and returns their group indices in variant order.
    ''' Category is used as a 1-based index into names and into the three-entry color table, so
    ''' Category 1 picks names(0) and SteelBlue. A category outside 1 to 3 makes the index throw,
    ''' and the catch then rolls everything back.
    ''' </summary>
    Public Shared Function AddCalculationSurfaces(project As ProyectoGeom,
                                                  result As PentahedralCalculation.Result,
                                                  names As String()) As Integer()
        If project.IsDisposed Then
            Throw New ArgumentException("EmptyResult")
        End If
        ' These counts mark where the manager's lists end before anything is added; the catch
        ' block truncates back to them.
        Dim triangles = project.Triangulos
        Dim groupCount = triangles.Groups.Count
        Dim vertexCount = triangles.Vertices.Count
        Dim triangleCount = triangles.Triangles.Count
        Dim drawCount = project.DrawItemCount
        Dim groups As New List(Of IEntityGroup)()
        Dim indices As New List(Of Integer)()
        Try
            For Each [variant] In result.Variants
                Dim groupIndex = triangles.AddGroup(UniqueName(triangles.Groups, names([variant].Category - 1)))
                Dim group = triangles.Groups(groupIndex)
                ' Face indices in a variant mesh are local to that mesh, so they are shifted by
                ' the vertex count before it was appended. For example, with 100 existing
                ' vertices, face (0, 1, 2) becomes (100, 101, 102).
                Dim vertexBase = triangles.Vertices.Count
                indices.Add(groupIndex)
                groups.Add(group)
                group.IsSection = False
                group.Suavizado = False
                group.SmoothingMode = TriangleSmoothingMode.None
                group.ColorArgb = New Color() {Color.SteelBlue, Color.DarkOrange, Color.MediumSeaGreen}([variant].Category - 1).ToArgb()
                group.EdgeColorArgb = Color.DarkSlateGray.ToArgb()
                ' Every mesh vertex is appended, including those whose faces are skipped below, so
                ' the offset arithmetic stays aligned with the mesh's own numbering.
                For Each vertex In [variant].Mesh.Vertices
                    triangles.AddVertex(vertex, 0, 0.0F)
                Next
                For Each face In [variant].Mesh.Faces
                    ' A face is kept only when all three corners are Calculated and have a nonzero
                    ' Confidence. [variant].Vertices is read with the same indices as
                    ' Mesh.Vertices, so the two must be parallel.
                    If Not {face.A, face.B, face.C}.Any(Function(i) Not [variant].Vertices(i).Calculated OrElse [variant].Vertices(i).Confidence = 0) Then
                        triangles.AddTriangleToGroup(groupIndex, vertexBase + face.A, vertexBase + face.B, vertexBase + face.C, group.ColorArgb, -1L, Nothing, 0)
                    End If
                Next
                ' Shading and the draw item are set up per group before the command runs, so a
                ' failure here is also covered by the rollback.
                project.UpdateTriangleSunShading(groupIndex)
                project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)
            Next

            ' One command covers all the new groups. Its name comes from names(0), whatever the
            ' categories are.
            Dim command = New AddEntitiesCommand(project, groups.ToArray(), names(0))
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            ' RemoveRange from the recorded count removes only entries appended since then. This
            ' relies on each Add call appending at the end of its list.
            triangles.Groups.RemoveRange(groupCount, triangles.Groups.Count - groupCount)
            triangles.Vertices.RemoveRange(vertexCount, triangles.Vertices.Count - vertexCount)
            triangles.Triangles.RemoveRange(triangleCount, triangles.Triangles.Count - triangleCount)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try
        ' Every new group is selected, not just the first.
        project.SetSelection(indices.Select(Function(i) New EntityRef() With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = i}))
        project.NotifyProyectoModificado()
        Return indices.ToArray()
    End Function

    ''' <summary>
    ''' Builds a data-carrying point group and a triangle mesh from the same interpolated vertices
    ''' and returns the point group's index. A result without faces is rejected before anything is
    ''' touched.
    ''' </summary>
    Public Shared Function AddInterpolation(project As ProyectoGeom,
                                            result As PentahedralPreparation.InterpolationResult,
                                            pointName As String,
                                            meshName As String) As Integer
        If project.IsDisposed OrElse result.Mesh.Faces.Length = 0 Then
            Throw New ArgumentException("EmptyResult")
        End If
        Dim points = project.Puntos
        Dim triangles = project.Triangulos
        Dim pointGroupCount = points.Groups.Count
        Dim pointCount = points.Points.Count
        Dim triangleGroupCount = triangles.Groups.Count
        Dim vertexCount = triangles.Vertices.Count
        Dim triangleCount = triangles.Triangles.Count
        Dim drawCount = project.DrawItemCount
        Dim pointIndex As Integer
        Try
            pointIndex = points.AddGroup(UniqueName(points.Groups, pointName))
            Dim pointGroup = points.Groups(pointIndex)
            pointGroup.IsSection = False
            pointGroup.PointSize = 3
            pointGroup.ColorArgb = Color.DarkOrange.ToArgb()
            ' The field order here must match the order of the Values array built for each point:
            ' ID1, ID2, the normal's X, Y, Z, then NUM_N.
            For Each field In {"ID1", "ID2", "Nx", "Ny", "Nz", "NUM_N"}
                pointGroup.Fields.Add(New PointFieldDef() With {.Index = pointGroup.Fields.Count, .Name = field})
            Next
            pointGroup.HasData = True
            ' ID1, ID2, MeanNormals and NormalCounts are read with the mesh vertex index, so each
            ' must have at least Mesh.Vertices.Length entries. Point numbers are 1-based.
            For vertex = 0 To result.Mesh.Vertices.Length - 1
                Dim position = result.Mesh.Vertices(vertex)
                Dim normal = result.MeanNormals(vertex)
                points.AddPointToGroup(pointIndex, New PointEntity() With {
                    .Position = position,
                    .Number = vertex + 1,
                    .ColorArgb = pointGroup.ColorArgb,
                    .PointSize = 3,
                    .Values = New Double?() {CDbl(result.ID1(vertex)), CDbl(result.ID2(vertex)), normal.X, normal.Y, normal.Z, CDbl(result.NormalCounts(vertex))}
                })
            Next
            Dim meshIndex = triangles.AddGroup(UniqueName(triangles.Groups, meshName))
            Dim mesh = triangles.Groups(meshIndex)
            mesh.IsSection = False
            mesh.ColorArgb = Color.SteelBlue.ToArgb()
            mesh.Suavizado = False
            mesh.SmoothingMode = TriangleSmoothingMode.None
            mesh.EdgeColorArgb = Color.DarkSlateGray.ToArgb()
            For Each vertex In result.Mesh.Vertices
                triangles.AddVertex(vertex, 0, 0.0F)
            Next
            For Each face In result.Mesh.Faces
                ' Adding points does not change the triangle vertex list, so the recorded
                ' vertexCount is still the base for this mesh's face indices.
                triangles.AddTriangleToGroup(meshIndex, vertexCount + face.A, vertexCount + face.B, vertexCount + face.C, mesh.ColorArgb, -1L, Nothing, 0)
            Next
            project.UpdateTriangleSunShading(meshIndex)
            ' Draw items are ensured for both groups. Only the point group is selected afterwards.
            project.EnsureDrawItem(TipoEntidad.Punto, pointIndex)
            project.EnsureDrawItem(TipoEntidad.Triangulo, meshIndex)

            ' A single command carries both the point group and the mesh, and it takes the point
            ' group's name.
            Dim command = New AddEntitiesCommand(project, New IEntityGroup() {pointGroup, mesh}, pointName)
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            points.Groups.RemoveRange(pointGroupCount, points.Groups.Count - pointGroupCount)
            points.Points.RemoveRange(pointCount, points.Points.Count - pointCount)
            triangles.Groups.RemoveRange(triangleGroupCount, triangles.Groups.Count - triangleGroupCount)
            triangles.Vertices.RemoveRange(vertexCount, triangles.Vertices.Count - vertexCount)
            triangles.Triangles.RemoveRange(triangleCount, triangles.Triangles.Count - triangleCount)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try

        project.SetSelection(New EntityRef() {New EntityRef() With {.Tipo = TipoEntidad.Punto, .GroupIndex = pointIndex}})
        project.NotifyProyectoModificado()
        Return pointIndex
    End Function

    ''' <summary>
    ''' For a triangle source, the work is handed to SurfaceEnvelopeOperations.Capture. Otherwise
    ''' the group's segments are copied now with ToArray, so the returned function always
    ''' triangulates this snapshot, even if the source changes before it is called.
    ''' </summary>
    Public Shared Function CaptureBoundary(project As ProyectoGeom,
                                           reference As EntityRef) As Func(Of GalvaRo.Lines.ProjectionFace())
        ' Besides the envelope availability check, a group that has been set inactive is also
        ' refused.
        If Not SurfaceEnvelopeOperations.Available(project, reference) OrElse
           project.GetGroup(reference.Tipo, reference.GroupIndex).Active = False Then
            Throw New ArgumentException("EmptySource")
        End If
        If reference.Tipo = TipoEntidad.Triangulo Then
            Return SurfaceEnvelopeOperations.Capture(project, reference, False, Nothing, Nothing, Nothing)
        End If
        Dim segments = project.Superficies.GetSegmentsOfGroup(reference.GroupIndex).ToArray()
        Return Function()
                   ' The frame is fitted to both endpoints of every segment. The constrained
                   ' triangulation works in that frame's local coordinates, and the result is
                   ' mapped back through frame.World.
                   Dim frame = PentahedralPreparation.FitFrame(segments.SelectMany(Function(s) New Point3D() {s.StartPoint, s.EndPoint}).ToArray())
                   Dim toTri = Function(p As Point3D)
                                   Dim q = frame.Local(p)
                                   Return New RMFreeCore.Models.TriPoint(q.X, q.Y, q.Z)
                               End Function
                   Dim result = New PointCloudTriangulator().TriangulateSurfaceConstrained(
                       segments.Select(Function(s) New TriSegment(toTri(s.StartPoint), toTri(s.EndPoint))).ToList(),
                       New TriangulationOptions() With {.Mode = TriangulationMode.SurfaceConstrained},
                       Nothing,
                       Nothing)
                   Dim toWorld = Function(i As Integer)
                                     Dim v = result.Vertices(i)
                                     Return frame.World(New Point3D(v.X, v.Y, v.Z))
                                 End Function
                   ' Item1 to Item3 of each triangulated face are vertex indices into
                   ' result.Vertices, and each is converted back to world coordinates to form a
                   ' projection face.
                   Return result.Triangles.Select(Function(f) New GalvaRo.Lines.ProjectionFace(toWorld(f.Item1), toWorld(f.Item2), toWorld(f.Item3))).ToArray()
               End Function
    End Function

    ''' <summary>
    ''' Returns False for a missing, disposed, deleted or inactive source. A borehole group counts
    ''' only if SondeoZoneDisplay reports at least one usable borehole. A triangle group needs at
    ''' least one triangle, and any other entity type is never available.
    ''' </summary>
    Public Shared Function Available(project As ProyectoGeom, source As EntityRef) As Boolean
        If project Is Nothing OrElse project.IsDisposed Then
            Return False
        End If
        Dim candidate = project.GetGroup(source.Tipo, source.GroupIndex)
        If candidate Is Nothing OrElse candidate.Deleted OrElse candidate.Active = False Then
            Return False
        ElseIf source.Tipo = TipoEntidad.Sondeo Then
            Return SondeoZoneDisplay.Available(project.Sondeos.GetSondeosOfGroup(source.GroupIndex)).Length > 0
        Else
            Return source.Tipo = TipoEntidad.Triangulo AndAlso CType(candidate, TriangleGroup).Count > 0
        End If
    End Function

    ''' <summary>
    ''' Rebuilds a triangle group as an indexed surface, merging vertices that have exactly the same
    ''' coordinates. For example, two triangles that use different vertex indices at the same
    ''' position end up sharing one surface vertex. The frame is fitted to the merged vertices only.
    ''' </summary>
    Public Shared Function CaptureSurface(project As ProyectoGeom, index As Integer) As PentahedralPreparation.Surface
        Dim vertices As New List(Of Point3D)()
        Dim faces As New List(Of PentahedralPreparation.Face)()
        ' Keys compare doubles exactly, so positions that differ by any rounding amount stay
        ' separate vertices.
        Dim map As New Dictionary(Of (Double, Double, Double), Integer)()
        For Each triangle In project.Triangulos.GetTrianglesOfGroup(index)
            Dim source As New List(Of Integer)()
            For Each i In {triangle.V0, triangle.V1, triangle.V2}
                ' A triangle pointing outside the vertex list aborts the whole capture instead of
                ' producing a partial surface.
                If i < 0 OrElse i >= project.Triangulos.Vertices.Count Then Throw New ArgumentException("InvalidGeometry")
                Dim position = project.Triangulos.Vertices(i).Position
                Dim key = (position.X, position.Y, position.Z)
                If Not map.ContainsKey(key) Then
                    map.Add(key, vertices.Count)
                    vertices.Add(position)
                End If
                source.Add(map(key))
            Next
            faces.Add(New PentahedralPreparation.Face(source(0), source(1), source(2)))
        Next
        Dim frame = PentahedralPreparation.FitFrame(vertices)
        Return New PentahedralPreparation.Surface(frame, vertices.ToArray(), faces.ToArray(), 0, 0)
    End Function

    ''' <summary>
    ''' Takes a snapshot of the source now and returns a function that reports whether the same
    ''' group still exists, is active and holds identical geometry. Unsupported entity types throw
    ''' right away instead of producing a guard.
    ''' </summary>
    Public Shared Function CaptureGuard(project As ProyectoGeom, reference As EntityRef) As Func(Of Boolean)
        Dim candidate = project.GetGroup(reference.Tipo, reference.GroupIndex)
        If candidate Is Nothing OrElse candidate.Deleted OrElse candidate.Active = False Then
            Throw New ArgumentException("EmptySource")
        End If

        Dim equals As Func(Of Boolean)
        Select Case reference.Tipo
            Case TipoEntidad.Sondeo
                Dim signature = SondeoSnapshotCodec.Write(CType(candidate, SondeoGroup), project.Sondeos.GetSondeosOfGroup(reference.GroupIndex))
                ' Borehole groups are compared through their encoded snapshot string, taken from
                ' both the group and its boreholes.
                equals = Function() signature = SondeoSnapshotCodec.Write(CType(candidate, SondeoGroup), project.Sondeos.GetSondeosOfGroup(reference.GroupIndex))
            Case TipoEntidad.Triangulo
                Dim surface = CaptureSurface(project, reference.GroupIndex)
                equals = Function()
                             Dim current = CaptureSurface(project, reference.GroupIndex)
                             ' The vertex and face sequences must match in order. Because
                             ' CaptureSurface follows the triangle order, reordering triangles
                             ' also counts as a change.
                             Return surface.Vertices.SequenceEqual(current.Vertices) AndAlso
                                    surface.Faces.SequenceEqual(current.Faces)
                         End Function
            Case TipoEntidad.Superficie
                ' Surface segments are compared as ordered pairs of start and end points, so
                ' reversing a segment counts as a change.
                Dim capture As Func(Of (Point3D, Point3D)()) =
                    Function() project.Superficies.GetSegmentsOfGroup(reference.GroupIndex).Select(Function(s) (s.StartPoint, s.EndPoint)).ToArray()
                Dim segments = capture()
                equals = Function() segments.SequenceEqual(capture())
            Case Else
                Throw New ArgumentException("EmptySource")
        End Select

        Return Function()
                   ' ReferenceEquals detects when the group at this index has been replaced by
                   ' another object, even if that object looks the same.
                   If project.IsDisposed OrElse
                      Not Object.ReferenceEquals(candidate, project.GetGroup(reference.Tipo, reference.GroupIndex)) OrElse
                      candidate.Deleted OrElse candidate.Active = False Then
                       Return False
                   End If
                   ' Any exception during the comparison, for example from geometry that has
                   ' become invalid, is reported as a changed source.
                   Try
                       Return equals()
                   Catch
                       Return False
                   End Try
               End Function
    End Function

    ''' <summary>
    ''' Adds a prepared surface as one triangle group, appending its vertices unchanged and
    ''' offsetting faces by the triangle vertex count recorded beforehand. It returns the new group
    ''' index.
    ''' </summary>
    Public Shared Function AddSurface(project As ProyectoGeom,
                                       result As PentahedralPreparation.Surface,
                                       name As String) As Integer
        If project.IsDisposed OrElse result.Faces.Length = 0 Then
            Throw New ArgumentException("EmptyResult")
        End If
        Dim triangles = project.Triangulos
        Dim groupCount = triangles.Groups.Count
        Dim vertexCount = triangles.Vertices.Count
        Dim triangleCount = triangles.Triangles.Count
        Dim drawCount = project.DrawItemCount
        Dim groupIndex As Integer
        Try
            groupIndex = triangles.AddGroup(UniqueName(triangles.Groups, name))
            Dim group = triangles.Groups(groupIndex)
            group.IsSection = False
            group.Suavizado = False
            group.SmoothingMode = TriangleSmoothingMode.None
            group.ColorArgb = Color.SteelBlue.ToArgb()
            group.EdgeColorArgb = Color.DarkSlateGray.ToArgb()
            For Each vertex In result.Vertices
                triangles.AddVertex(vertex, 0, 0.0F)
            Next
            For Each face In result.Faces
                triangles.AddTriangleToGroup(groupIndex, vertexCount + face.A, vertexCount + face.B, vertexCount + face.C, group.ColorArgb, -1L, Nothing, 0)
            Next
            project.UpdateTriangleSunShading(groupIndex)
            project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)

            Dim command = New AddEntitiesCommand(project, New IEntityGroup() {group}, name)
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            triangles.Groups.RemoveRange(groupCount, triangles.Groups.Count - groupCount)
            triangles.Vertices.RemoveRange(vertexCount, triangles.Vertices.Count - vertexCount)
            triangles.Triangles.RemoveRange(triangleCount, triangles.Triangles.Count - triangleCount)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try
        project.SetSelection(New EntityRef() {New EntityRef() With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = groupIndex}})
        project.NotifyProyectoModificado()
        Return groupIndex
    End Function

    ''' <summary>
    ''' Adds plain points with 1-based numbers and no data fields, and returns the new group index.
    ''' An empty array is rejected before any change.
    ''' </summary>
    Public Shared Function AddPoints(project As ProyectoGeom,
                                      points As Point3D(),
                                      name As String) As Integer
        If project.IsDisposed OrElse points.Length = 0 Then
            Throw New ArgumentException("EmptyResult")
        End If
        Dim manager = project.Puntos
        Dim groupCount = manager.Groups.Count
        Dim pointCount = manager.Points.Count
        Dim drawCount = project.DrawItemCount
        Dim groupIndex As Integer
        Try
            groupIndex = manager.AddGroup(UniqueName(manager.Groups, name))
            Dim group = manager.Groups(groupIndex)
            group.IsSection = False
            group.ColorArgb = Color.DarkOrange.ToArgb()
            group.PointSize = 3
            For i = 0 To points.Length - 1
                manager.AddPointToGroup(groupIndex, New PointEntity() With {
                    .Position = points(i),
                    .ColorArgb = group.ColorArgb,
                    .PointSize = 3,
                    .Number = i + 1
                })
            Next
            project.EnsureDrawItem(TipoEntidad.Punto, groupIndex)

            Dim command = New AddEntitiesCommand(project, New IEntityGroup() {group}, name)
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            ' Point groups have no triangle lists to undo, so only the groups, points and draw
            ' items are cut back.
            manager.Groups.RemoveRange(groupCount, manager.Groups.Count - groupCount)
            manager.Points.RemoveRange(pointCount, manager.Points.Count - pointCount)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try
        project.SetSelection(New EntityRef() {New EntityRef() With {.Tipo = TipoEntidad.Punto, .GroupIndex = groupIndex}})
        project.NotifyProyectoModificado()
        Return groupIndex
    End Function

    ''' <summary>
    ''' Appends " (2)", " (3)" and so on until the name is free, ignoring case. For example, if
    ''' "Mesh" and "mesh (2)" already exist, the result is "Mesh (3)".
    ''' </summary>
    Private Shared Function UniqueName(groups As IEnumerable(Of IEntityGroup), name As String) As String
        Dim names = groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
        Dim candidate = name
        Dim i = 2
        While names.Contains(candidate)
            candidate = name & " (" & i & ")"
            i += 1
        End While
        Return candidate
    End Function

End Class
