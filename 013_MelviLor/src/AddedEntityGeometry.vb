' Snapshots, at construction, each added group's position in its project list and the items whose
' group index equals that position, then queues one restore action per group. Restore replays
' those actions in the order the groups were supplied and then recalculates the project's 3D
' limits. Each action checks that the group still sits at its recorded position, and re-appends it
' when the list has shrunk to exactly that position. It rebuilds the item list only when the
' group's item count no longer matches the snapshot. Triangle groups also copy their referenced
' vertices, because triangles address vertices by position in a shared list.
Imports GarmeRen

''' <summary>Captures the entity records introduced by one command so they can be restored with stable group indexes.</summary>
Friend NotInheritable Class AddedEntityGeometry
    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' One closure per captured group, run in capture order. EnsureGroup can only append at the
    ''' list's end, so groups of one kind must be supplied in ascending index order: indexes 3 then
    ''' 4 restore into a list of 3 entries, but 4 then 3 throws.
    ''' </summary>
    Private ReadOnly _restore As New List(Of Action)

    Public Sub New(project As ProyectoGeom, added As IEnumerable(Of IEntityGroup))
        _project = project
        For Each group In added
            ' Groups of any other type are skipped. The project must still hold the added items
            ' when this runs, since every snapshot is read here and not in Restore.
            Select Case True
                Case TypeOf group Is LineGroup
                    Me.Retain(Of LineSegment, LineGroup)(_project.Lineas.Groups, DirectCast(group, LineGroup), Function() _project.Lineas.Segments, Sub(value) _project.Lineas.Segments = value, Function(item) item.GroupIndex, TipoEntidad.Linea)
                Case TypeOf group Is SurfaceGroup
                    Me.Retain(Of SurfaceSegment, SurfaceGroup)(_project.Superficies.Groups, DirectCast(group, SurfaceGroup), Function() _project.Superficies.Segments, Sub(value) _project.Superficies.Segments = value, Function(item) item.GroupIndex, TipoEntidad.Superficie)
                Case TypeOf group Is PointGroup
                    Me.Retain(Of PointEntity, PointGroup)(_project.Puntos.Groups, DirectCast(group, PointGroup), Function() _project.Puntos.Points, Sub(value) _project.Puntos.Points = value, Function(item) item.GroupIndex, TipoEntidad.Punto)
                Case TypeOf group Is NoteGroup
                    Me.Retain(Of NoteEntity, NoteGroup)(_project.Notas.Groups, DirectCast(group, NoteGroup), Function() _project.Notas.Notes, Sub(value) _project.Notas.Notes = value, Function(item) item.GroupIndex, TipoEntidad.Nota)
                Case TypeOf group Is BlockGroup
                    Me.Retain(Of BlockEntity, BlockGroup)(_project.Bloques.Groups, DirectCast(group, BlockGroup), Function() _project.Bloques.Blocks, Sub(value) _project.Bloques.Blocks = value, Function(item) item.GroupIndex, TipoEntidad.Bloque)
                Case TypeOf group Is SondeoGroup
                    Me.Retain(Of Sondeo, SondeoGroup)(_project.Sondeos.Groups, DirectCast(group, SondeoGroup), Function() _project.Sondeos.Sondeos, Sub(value) _project.Sondeos.Sondeos = value, Function(item) item.GroupIndex, TipoEntidad.Sondeo)
                Case TypeOf group Is RasterImageGroup
                    Me.Retain(Of RasterImageEntity, RasterImageGroup)(_project.Rasters.Groups, DirectCast(group, RasterImageGroup), Function() _project.Rasters.Images, Sub(value) _project.Rasters.Images = value, Function(item) item.GroupIndex, TipoEntidad.Imagen)
                Case TypeOf group Is TriangleGroup
                    RetainTriangles(DirectCast(group, TriangleGroup))
                Case TypeOf group Is CapaGroup
                    ' Layer groups carry no item list, so only their position and draw item are
                    ' restored.
                    Dim index = _project.Capas.Groups.IndexOf(DirectCast(group, CapaGroup))
                    _restore.Add(Sub()
                                     EnsureGroup(_project.Capas.Groups, DirectCast(group, CapaGroup), index)
                                     _project.EnsureDrawItem(TipoEntidad.Capa, index)
                                 End Sub)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Can be called again; a step whose group already holds the captured number of items only
    ''' re-ensures its draw item.
    ''' </summary>
    Public Sub Restore()
        For Each restoreStep In _restore
            restoreStep()
        Next
        _project.RecalcularLimites3D()
    End Sub

    Private Shared Sub EnsureGroup(Of T As {Class, GarmeRen.IEntityGroup})(groups As List(Of T), group As T, index As Integer)
        ' An index equal to Count means the group was removed from the end, so it is appended
        ' back. An index of -1 (group not found at capture) or a different object in that slot
        ' throws.
        If index = groups.Count Then groups.Add(group)
        If index < 0 OrElse index >= groups.Count OrElse Not Object.ReferenceEquals(groups(index), group) Then
            Throw New InvalidOperationException("The entity history no longer matches the project.")
        End If
    End Sub

    Private Sub Retain(Of T, TGroup As {Class, IEntityGroup})(groups As List(Of TGroup), group As TGroup, read As Func(Of List(Of T)), write As Action(Of List(Of T)), key As Func(Of T, Integer), kind As GarmeRen.TipoEntidad)
        Dim index = groups.IndexOf(group)
        ' ToArray copies the matching items now, so their later removal from the project list does
        ' not empty the snapshot.
        Dim added = read().Where(Function(item) key(item) = index).ToArray()
        _restore.Add(Sub()
                         EnsureGroup(groups, group, index)
                         Dim current = read()
                         ' Only the count is compared: if the group already holds as many items as
                         ' were captured, the list is left untouched.
                         If Enumerable.Count(current, Function(item) key(item) = index) <> added.Length Then
                             ' Items of other groups are kept and the snapshot is added. OrderBy,
                             ' which is stable, then sorts by group index so each group's items
                             ' form one contiguous run before Reindex.
                             Dim merged = current.Where(Function(item) key(item) <> index).Concat(added).OrderBy(key).ToList()
                             write(merged)
                             Reindex(groups, merged, key)
                             ' Point groups also get their statistics recomputed from the rebuilt
                             ' points.
                             If kind = TipoEntidad.Punto Then PointDisplay.Statistics(DirectCast(CObj(group), PointGroup), _project.Puntos.GetPointsOfGroup(index))
                         End If
                         _project.EnsureDrawItem(kind, index)
                     End Sub)
    End Sub

    Private Shared Sub Reindex(Of T, TGroup As IEntityGroup)(groups As List(Of TGroup), items As List(Of T), key As Func(Of T, Integer))
        Dim starts(groups.Count - 1), counts(groups.Count - 1) As Integer
        For i = 0 To items.Count - 1
            Dim index = key(items(i))
            ' Keys outside the group list stay in the item list but count toward no group's range.
            If index < 0 OrElse index >= groups.Count Then Continue For
            ' Assumes each key's items are contiguous, and the first occurrence fixes the start.
            ' Keys 0,0,2,2,2 with three groups give group 0 start 0 count 2, group 1 start 0 count
            ' 0, and group 2 start 2 count 3.
            If counts(index) = 0 Then starts(index) = i
            counts(index) += 1
        Next

        For i = 0 To groups.Count - 1
            SetRange(groups(i), starts(i), counts(i))
        Next
    End Sub

    ''' <summary>
    ''' Group types not listed here, such as layer groups, are left unchanged.
    ''' </summary>
    Private Shared Sub SetRange(group As GarmeRen.IEntityGroup, start As Integer, count As Integer)
        Select Case True
            Case TypeOf group Is LineGroup
                With DirectCast(group, LineGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is SurfaceGroup
                With DirectCast(group, SurfaceGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is PointGroup
                With DirectCast(group, PointGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is NoteGroup
                With DirectCast(group, NoteGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is BlockGroup
                With DirectCast(group, BlockGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is SondeoGroup
                With DirectCast(group, SondeoGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is RasterImageGroup
                With DirectCast(group, RasterImageGroup) : .StartIndex = start : .Count = count : End With
            Case TypeOf group Is TriangleGroup
                With DirectCast(group, TriangleGroup) : .StartIndex = start : .Count = count : End With
        End Select
    End Sub

    Private Sub RetainTriangles(group As TriangleGroup)
        Dim manager = _project.Triangulos
        Dim index = manager.Groups.IndexOf(group)
        Dim triangles = manager.Triangles.Where(Function(item) item.GroupIndex = index).ToArray()
        Dim vertices As New List(Of TriVertex)()
        Dim remapped As New Dictionary(Of Integer, Integer)()
        ' Each distinct vertex index gets a local index in first-seen order. Triangles (5,7,9) and
        ' (7,9,12) yield vertices 5,7,9,12 and become (0,1,2) and (1,2,3).
        For i = 0 To triangles.Length - 1
            Dim current = triangles(i)
            Dim refs = New Integer() {current.V0, current.V1, current.V2}
            For r = 0 To 2
                If Not remapped.ContainsKey(refs(r)) Then remapped(refs(r)) = vertices.Count : vertices.Add(manager.Vertices(refs(r)))
                refs(r) = remapped(refs(r))
            Next
            current.V0 = refs(0) : current.V1 = refs(1) : current.V2 = refs(2)
            triangles(i) = current
        Next

        _restore.Add(Sub()
                         EnsureGroup(manager.Groups, group, index)
                         If Enumerable.Count(manager.Triangles, Function(item) item.GroupIndex = index) <> triangles.Length Then
                             ' Captured vertices are appended after the current ones, and local
                             ' indexes are offset by the old count. With 100 vertices, (0,1,2)
                             ' becomes (100,101,102). Existing vertices are neither removed nor
                             ' reused.
                             Dim vertexFirst = manager.Vertices.Count
                             manager.Vertices.AddRange(vertices)
                             Dim restored As New List(Of Triangle)()
                             For Each copy In triangles
                                 copy.V0 += vertexFirst : copy.V1 += vertexFirst : copy.V2 += vertexFirst
                                 restored.Add(copy)
                             Next
                             manager.Triangles = manager.Triangles.Where(Function(item) item.GroupIndex <> index).Concat(restored).OrderBy(Function(item) item.GroupIndex).ToList()
                             Reindex(manager.Groups, manager.Triangles, Function(item) item.GroupIndex)
                             ' Every triangle group, not only this one, loses its cached bounds
                             ' and mesh, because Reindex may have moved all of their ranges.
                             For Each item In manager.Groups
                                 item.HasBounds = False
                                 item.InvalidateMesh()
                             Next
                         End If
                         _project.EnsureDrawItem(TipoEntidad.Triangulo, index)
                     End Sub)
    End Sub

End Class
