' Prunes every entity collection of an in-memory project against a projected import window, so
' that only what touches the window is left. Each grouped collection goes through the generic
' Filter routine, with a group-index selector, a keep predicate built on the window's Contains,
' Segment, Triangle or Polyline tests, and a callback that writes the new StartIndex and Count
' back into the typed group. Layer groups are pruned unit by unit with CapaSubset.Retain instead.
' The project's 3D limits are recalculated only after all collections have been pruned.
Imports GalvaRo.Capas
Imports GalvaRo.Import
Imports GarmeRen

''' <summary>
''' Filtra las entidades del proyecto en memoria según una ventana de importación proyectada.
''' </summary>
Public NotInheritable Class ViewportImportFilter

    ''' <summary>
    ''' Filtra todas las entidades proyectadas al rectángulo/polígono indicado por la
    ''' ventana. No es idempotente: el proyecto ya no contiene las entidades descartadas.
    ''' </summary>
    ''' <param name="project">Proyecto en memoria.</param>
    ''' <param name="window">Ventana de importación que determina el área.</param>
    ''' <exception cref="System.ArgumentNullException">Alguno de los argumentos es nulo.</exception>
    Public Shared Sub Apply(ByVal project As ProyectoGeom, ByVal window As ProjectedImportWindow)

        ' The check runs before any collection is touched, so a null argument leaves the project
        ' unchanged.
        If project Is Nothing OrElse window Is Nothing Then Throw New ArgumentNullException()

        ' Groups are cast to IEntityGroup so Filter can set Deleted generically. The new range is
        ' written through the lambda into the typed Puntos group, because Filter only sees the
        ' interface. A point is kept when its Position lies inside the window.
        Filter(Of PointEntity)(project.Puntos.Points, project.Puntos.Groups.Cast(Of IEntityGroup)().ToArray(), Function(p) p.GroupIndex, Function(p) window.Contains(p.Position), Sub(i, first, count)
                                                                                                                                                                                         project.Puntos.Groups(i).StartIndex = first
                                                                                                                                                                                         project.Puntos.Groups(i).Count = count
                                                                                                                                                                                     End Sub)

        Filter(Of NoteEntity)(project.Notas.Notes, project.Notas.Groups.Cast(Of IEntityGroup)().ToArray(), Function(p) p.GroupIndex, Function(p) window.Contains(p.Position), Sub(i, first, count)
                                                                                                                                                                                      project.Notas.Groups(i).StartIndex = first
                                                                                                                                                                                      project.Notas.Groups(i).Count = count
                                                                                                                                                                                  End Sub)

        ' A line segment is kept when the window accepts the segment between its two endpoints.
        ' Segment therefore decides how partial overlaps are treated.
        Filter(Of LineSegment)(project.Lineas.Segments, project.Lineas.Groups.Cast(Of IEntityGroup)().ToArray(), Function(s) s.GroupIndex, Function(s) window.Segment(s.StartPoint, s.EndPoint), Sub(i, first, count)
                                                                                                                                                                                                 project.Lineas.Groups(i).StartIndex = first
                                                                                                                                                                                                 project.Lineas.Groups(i).Count = count
                                                                                                                                                                                             End Sub)

        ' Filter evaluates this predicate for every segment before it calls any setRange. The
        ' group read here still holds its values from before the pruning.
        Filter(Of SurfaceSegment)(project.Superficies.Segments, project.Superficies.Groups.Cast(Of IEntityGroup)().ToArray(), Function(s) s.GroupIndex, Function(s)
                                                                                                                                                 Dim group = project.Superficies.Groups(s.GroupIndex)
                                                                                                                                                 Dim start_point = s.StartPoint
                                                                                                                                                 Dim end_point = s.EndPoint

                                                                                                                                                 ' For 2D surface groups, the Z values of the local
                                                                                                                                                 ' endpoint copies are replaced by the group's
                                                                                                                                                 ' Cota2D. The segment is then tested at that
                                                                                                                                                 ' elevation instead of its stored Z.
                                                                                                                                                 If group.Is2D Then
                                                                                                                                                     start_point.Z = group.Cota2D
                                                                                                                                                     end_point.Z = group.Cota2D
                                                                                                                                                 End If

                                                                                                                                                 Return window.Segment(start_point, end_point)
                                                                                                                                             End Function, Sub(i, first, count)
                                                                                                                                                               project.Superficies.Groups(i).StartIndex = first
                                                                                                                                                               project.Superficies.Groups(i).Count = count
                                                                                                                                                           End Sub)

        Filter(Of BlockEntity)(project.Bloques.Blocks, project.Bloques.Groups.Cast(Of IEntityGroup)().ToArray(), Function(b) b.GroupIndex, Function(b) window.Contains(b.Center), Sub(i, first, count)
                                                                                                                                                                                 project.Bloques.Groups(i).StartIndex = first
                                                                                                                                                                                 project.Bloques.Groups(i).Count = count
                                                                                                                                                                             End Sub)

        ' Triangles are tested by looking up V0, V1 and V2 in Triangulos.Vertices. That vertex
        ' list is not pruned here, so these indices still resolve after filtering.
        Filter(Of Triangle)(project.Triangulos.Triangles, project.Triangulos.Groups.Cast(Of IEntityGroup)().ToArray(), Function(t) t.GroupIndex, Function(t) window.Triangle(project.Triangulos.Vertices(t.V0).Position, project.Triangulos.Vertices(t.V1).Position, project.Triangulos.Vertices(t.V2).Position), Sub(i, first, count)
                                                                                                                                                                                                                                                                                                    project.Triangulos.Groups(i).StartIndex = first
                                                                                                                                                                                                                                                                                                    project.Triangulos.Groups(i).Count = count
                                                                                                                                                                                                                                                                                                End Sub)

        Filter(Of Sondeo)(project.Sondeos.Sondeos, project.Sondeos.Groups.Cast(Of IEntityGroup)().ToArray(), Function(h) h.GroupIndex, Function(h)
                                                                                                                                      ' A sondeo with stored Puntos3D is tested along
                                                                                                                                      ' those points. Otherwise its trajectory is computed
                                                                                                                                      ' from X0, Y0, Z0 and Desviaciones, and the window
                                                                                                                                      ' tests it as a polyline.
                                                                                                                                      Dim points = If(h.Puntos3D.Count > 0, h.Puntos3D, SondeoTrajectory.Calculate(h.X0, h.Y0, h.Z0, h.Desviaciones, False))
                                                                                                                                      Return window.Polyline(points)
                                                                                                                                  End Function, Sub(i, first, count)
                                                                                                                                                    project.Sondeos.Groups(i).StartIndex = first
                                                                                                                                                    project.Sondeos.Groups(i).Count = count
                                                                                                                                                End Sub)

        Filter(Of RasterImageEntity)(project.Rasters.Images, project.Rasters.Groups.Cast(Of IEntityGroup)().ToArray(), Function(r) r.GroupIndex, Function(r)
                                                                                                                                               ' The four world corners are covered as two
                                                                                                                                               ' triangles that share the diagonal from corner 0 to
                                                                                                                                               ' corner 2. The image is kept when either triangle
                                                                                                                                               ' touches the window.
                                                                                                                                               Dim ps = r.GetWorldCorners()

                                                                                                                                               Return window.Triangle(ps(0), ps(1), ps(2)) OrElse window.Triangle(ps(0), ps(2), ps(3))
                                                                                                                                           End Function, Sub(i, first, count)
                                                                                                                                                             project.Rasters.Groups(i).StartIndex = first
                                                                                                                                                             project.Rasters.Groups(i).Count = count
                                                                                                                                                         End Sub)

        ' Layer groups are not laid out as contiguous ranges. Each group is pruned in place: a
        ' unit survives when any face produced by CapaGeometry.Faces touches the window. Any stops
        ' at the first matching face.
        For Each group In project.Capas.Groups
            CapaSubset.Retain(group, Function(u) CapaGeometry.Faces(group, u).Any(Function(f) window.Triangle(f.A, f.B, f.C)))

            ' A layer group left with no units is flagged Deleted rather than removed from Groups.
            If group.Units.Count = 0 Then group.Deleted = True
        Next

        ' Runs last so the limits reflect only the entities that survived.
        project.RecalcularLimites3D()
    End Sub

    ''' <summary>
    ''' Poda una lista de entidades y sus grupos. Las entidades conservadas se reescriben
    ''' ordenadas por grupo y cada grupo recibe su nuevo rango; los grupos vacíos se marcan
    ''' como eliminados.
    ''' </summary>
    Private Shared Sub Filter(Of T)(ByVal items As List(Of T), ByVal groups As IEntityGroup(), ByVal groupIndex As Func(Of T, Integer), ByVal keep As Func(Of T, Boolean), ByVal setRange As Action(Of Integer, Integer, Integer))

        ' The predicate is applied and the result materialised before items is cleared. Where is
        ' lazy over items, so clearing first would lose everything. LINQ's OrderBy is stable, so
        ' entities of the same group keep their relative order.
        Dim kept As T() = items.Where(keep).OrderBy(groupIndex).ToArray()

        ' The list object itself is reused, so the collection held by the project sees the pruned
        ' content.
        items.Clear()
        items.AddRange(kept)

        ' A cursor into kept. It moves forward monotonically as the groups are scanned in index
        ' order.
        Dim i As Integer = 0

        ' Every group receives a range, including groups with no surviving entities. The scan
        ' assumes that kept group indices lie within 0 to groups.Length - 1, since only matching
        ' indices advance the cursor.
        For current_group = 0 To groups.Length - 1
            Dim first = i

            ' Because kept is sorted by group, the entities of current_group form one contiguous
            ' run starting at the cursor. For example, kept indices [0,0,2] with three groups give
            ' group 0 the range (0,2), group 1 the range (2,0) and group 2 the range (2,1).
            While i < kept.Length AndAlso groupIndex(kept(i)) = current_group
                i += 1
            End While

            ' The count is the length of the run. It is zero when the cursor did not move, and
            ' then first still points at the next group's start.
            setRange(current_group, first, i - first)
            ' Empty groups are flagged Deleted but kept in the array. Their positions, and so the
            ' GroupIndex values stored in the entities, stay valid.
            If i = first Then groups(current_group).Deleted = True
        Next
    End Sub

End Class
