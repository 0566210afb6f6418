' Builds preview outlines and undoable commands for deleting and moving whole groups of project
' geometry, each chosen by an EntityRef key made of an entity type and a group index. CanEdit is
' the gate that Delete and Move call first, and both return Nothing when it fails. Elements turns
' a selection into point lists for drawing: triangle and surface groups become the twelve edges of
' their bounding box, and other types become their own points, segments or closed outlines. Delete
' sets the Deleted flag for each entity type. Move gathers every affected coordinate as a
' before/after pair with a writer delegate and wraps them, together with a separate command for
' triangle and surface groups, in a GroupMoveBatchCommand.
Imports GalvaRo.Capas
Imports GarmeRen
Imports MelviLor.ModeloGeometria

''' <summary>
''' Holds only shared functions and no state, so each call works directly on the ProyectoGeom passed
''' in.
''' </summary>
Public NotInheritable Class GeometryGroupOperations

    ''' <summary>
    ''' Returns True only when the selection has at least one distinct key and every key names a
    ''' group that exists, is not deleted and is active. Delete needs nothing more. Move also needs
    ''' the group to be visible and its bounding box to report a valid extent (Item3). Any other
    ''' action value makes every key fail, so the result is False.
    ''' </summary>
    Public Shared Function CanEdit(project As ProyectoGeom, selection As IEnumerable(Of EntityRef), action As GeometryEditAction) As Boolean
        If project Is Nothing OrElse project.IsDisposed Then Return False

        ' Duplicate keys are removed first, and the Length check makes an empty selection return
        ' False.
        Dim refs = selection.Distinct().ToArray()
        Return refs.Length > 0 AndAlso refs.All(Function(key)
                                                    Dim group = project.GetGroup(key.Tipo, key.GroupIndex)
                                                    Return group IsNot Nothing AndAlso
                                                           Not group.Deleted AndAlso
                                                           group.Active AndAlso
                                                           (action = GeometryEditAction.Delete OrElse
                                                            (action = GeometryEditAction.Move AndAlso group.Visible AndAlso
                                                             project.GetGroupBoundingBox(key.Tipo, key.GroupIndex).Item3))
                                                End Function)
    End Function

    ''' <summary>
    ''' Produces drawable point lists for a selection without consulting CanEdit. Each key is
    ''' handled on its own, so a key given twice is emitted twice, and every element gets an empty
    ''' Sources array.
    ''' </summary>
    Public Shared Function Elements(project As ProyectoGeom, selection As IEnumerable(Of EntityRef)) As List(Of GeometryEditElement)
        Dim result As New List(Of GeometryEditElement)
        Dim emit As Action(Of Point3D()) = Sub(points) result.Add(New GeometryEditElement() With {.Points = points, .Sources = {}})

        For Each key In selection
            ' Triangle and surface groups are drawn only as a box outline. When the bounding box
            ' reports no valid extent (Item3 False), nothing is emitted for that key.
            If key.Tipo = TipoEntidad.Triangulo OrElse key.Tipo = TipoEntidad.Superficie Then
                Dim box = project.GetGroupBoundingBox(key.Tipo, key.GroupIndex)
                If box.Item3 Then
                    Dim minimum = box.Item1
                    Dim maximum = box.Item2
                    Dim corners As New List(Of Point3D)()
                    ' Corners are ordered with X varying fastest, then Y, then Z, so corner index
                    ' = x + 2y + 4z, where each bit picks min (0) or max (1). For example, index 5
                    ' is (max.X, min.Y, max.Z).
                    For Each z In {minimum.Z, maximum.Z}
                        For Each y In {minimum.Y, maximum.Y}
                            For Each x In {minimum.X, maximum.X}
                                corners.Add(New Point3D(x, y, z))
                            Next
                        Next
                    Next

                    ' Each pair joins two corners whose indices differ in exactly one bit. The
                    ' first four edges form the bottom face (z bit 0), the next four form the top
                    ' face, and the last four, (0,4) through (3,7), are the verticals.
                    Dim edges() As (Integer, Integer) = {
                        (0, 1), (1, 3), (3, 2), (2, 0),
                        (4, 5), (5, 7), (7, 6), (6, 4),
                        (0, 4), (1, 5), (2, 6), (3, 7)}
                    For Each edge In edges
                        ' Each box edge becomes its own two-point element flagged IsGroupBounds,
                        ' unlike the elements that emit produces.
                        result.Add(New GeometryEditElement() With {
                        .Points = {corners(edge.Item1), corners(edge.Item2)},
                        .Sources = {},
                        .IsGroupBounds = True})
                    Next
                End If
            Else
                Select Case key.Tipo
                    Case TipoEntidad.Capa
                        ' Each Capa face is emitted as the closed four-point loop A, B, C, A, so
                        ' it draws as a triangle outline.
                        Dim group = project.Capas.Groups(key.GroupIndex)
                        For Each unit In group.Units
                            For Each face In CapaGeometry.Faces(group, unit)
                                emit(New Point3D() {face.A, face.B, face.C, face.A})
                            Next
                        Next
                    Case TipoEntidad.Linea
                        For Each seg In project.Lineas.GetSegmentsOfGroup(key.GroupIndex)
                            emit(New Point3D() {seg.StartPoint, seg.EndPoint})
                        Next
                    Case TipoEntidad.Superficie
                        For Each seg In project.Superficies.GetSegmentsOfGroup(key.GroupIndex)
                            emit(New Point3D() {seg.StartPoint, seg.EndPoint})
                        Next
                    Case TipoEntidad.Punto
                        ' Points and notes are filtered by GroupIndex from the full list, giving
                        ' one single-point element per item.
                        For Each point In project.Puntos.Points.Where(Function(p) p.GroupIndex = key.GroupIndex)
                            emit(New Point3D() {point.Position})
                        Next
                    Case TipoEntidad.Nota
                        For Each note In project.Notas.Notes.Where(Function(p) p.GroupIndex = key.GroupIndex)
                            emit(New Point3D() {note.Position})
                        Next
                    Case TipoEntidad.Triangulo
                        For Each triangle In project.Triangulos.GetTrianglesOfGroup(key.GroupIndex)
                            ' The first vertex is repeated at the end to close the triangle
                            ' outline.
                            Dim a = project.Triangulos.Vertices(triangle.V0).Position
                            emit(New Point3D() {a,
                                                project.Triangulos.Vertices(triangle.V1).Position,
                                                project.Triangulos.Vertices(triangle.V2).Position,
                                                a})
                        Next
                    Case TipoEntidad.Bloque
                        For Each block In project.Bloques.GetBlocksOfGroup(key.GroupIndex)
                            emit(New Point3D() {block.Center})
                        Next
                    Case TipoEntidad.Sondeo
                        For Each sondeo In project.Sondeos.GetSondeosOfGroup(key.GroupIndex)
                            ' A sondeo with 3D path points is drawn as that polyline. One with no
                            ' path points falls back to a single point at its X0, Y0, Z0.
                            emit(If(sondeo.Puntos3D.Count > 0,
                            sondeo.Puntos3D.ToArray(),
                            New Point3D() {New Point3D(sondeo.X0, sondeo.Y0, sondeo.Z0)}))
                        Next
                    Case TipoEntidad.Imagen
                        For Each image In project.Rasters.Images.Where(Function(p) p.GroupIndex = key.GroupIndex)
                            ' The world corners are followed by the first corner again to close
                            ' the outline. GetWorldCorners is called twice, once for the list and
                            ' once for that closing point.
                            emit(image.GetWorldCorners().Concat(New Point3D() {image.GetWorldCorners()(0)}).ToArray())
                        Next
                End Select
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when CanEdit rejects the selection. Otherwise it creates one
    ''' GroupPropertyChangeCommand per entity type, which sets Deleted to True on that type's
    ''' selected groups, and wraps them all in one CompositeCommand with the same description. For
    ''' example, keys (Linea,2), (Linea,5) and (Punto,1) yield two child commands.
    ''' </summary>
    Public Shared Function Delete(project As ProyectoGeom, selection As IEnumerable(Of EntityRef), description As String) As IEditCommand
        Dim refs = selection.Distinct().ToArray()
        If Not CanEdit(project, refs, GeometryEditAction.Delete) Then Return Nothing

        Dim commands As New List(Of IEditCommand)()
        For Each group In refs.GroupBy(Function(key) key.Tipo)
            commands.Add(New GroupPropertyChangeCommand(Of Boolean)(
                project,
                project.GetGroups(group.Key),
                group.Select(Function(key) key.GroupIndex),
                Function(entity) entity.Deleted,
                Sub(entity, value) entity.Deleted = value,
                True,
                description))
        Next

        Return New CompositeCommand(commands, description)
    End Function

    Public Shared Function Move(project As ProyectoGeom,
                                selection As IEnumerable(Of EntityRef),
                                delta As Point3D,
                                description As String,
                                Optional anchor As Point3D? = Nothing,
                                Optional target As Point3D? = Nothing) As IEditCommand
        ' The HashSet removes duplicates and serves the membership tests in isSelected. It is
        ' trimmed by ExceptWith below, so after that point it no longer holds the whole selection.
        Dim refs As HashSet(Of EntityRef) = selection.Distinct().ToHashSet()
        If Not CanEdit(project, refs, GeometryEditAction.Move) Then Return Nothing
        ' A delta with a component that fails IsFinite is rejected with an ArgumentException. Any
        ' vertical movement is also rejected when an image group is selected, because the image
        ' writer below stores only X and Y.
        If Not IsFinite(delta.X) OrElse Not IsFinite(delta.Y) OrElse Not IsFinite(delta.Z) OrElse
           (delta.Z <> 0 AndAlso refs.Any(Function(key) key.Tipo = TipoEntidad.Imagen)) Then
            Throw New ArgumentException("Edit.InvalidMove")
        End If

        Dim commands As New List(Of IEditCommand)()
        ' Triangle and surface groups move as a whole through WholeGeometryMoveCommand, which also
        ' receives anchor and target. They are then removed from refs, so the per-coordinate pass
        ' below does not handle them.
        Dim wholeGeometry() As EntityRef = refs.Where(Function(key) key.Tipo = TipoEntidad.Triangulo OrElse key.Tipo = TipoEntidad.Superficie).ToArray()
        Dim wholeCommand As IEditCommand = If(wholeGeometry.Length > 0,
                                          New WholeGeometryMoveCommand(project, wholeGeometry, delta, anchor, target, description),
                                          Nothing)
        refs.ExceptWith(wholeGeometry)
        ' An empty refs here means every key was a triangle or surface group, so wholeCommand is
        ' the batch's only child.
        If refs.Count = 0 Then
            Return New GroupMoveBatchCommand(project, {wholeCommand}, description)
        End If

        Dim changes As New List(Of (Write As Action(Of Point3D), Before As Point3D, After As Point3D))
        ' When both anchor and target are given, a point equal to anchor goes exactly to target,
        ' and every other point is shifted by delta. Example: with anchor (1,2,3), target (5,5,5)
        ' and delta (1,0,0), the point (1,2,3) maps to (5,5,5) and (0,0,0) maps to (1,0,0).
        Dim targetPoint = Function(point As Point3D) If(anchor IsNot Nothing AndAlso target IsNot Nothing AndAlso point.Equals(anchor.Value), target.Value, New Point3D(point.X + delta.X, point.Y + delta.Y, point.Z + delta.Z))
        ' Collect writes nothing. It records the writer, the old point and the new point for
        ' GroupCoordinateMoveCommand, and it throws if the new point has a component that fails
        ' IsFinite. None of the gathering loops below writes to the project, so a throw from any
        ' of them leaves the model unchanged.
        Dim collect As Action(Of Point3D, Action(Of Point3D)) = Sub(before, write)
                                                                    Dim after As Point3D = targetPoint(before)
                                                                    If Not IsFinite(after.X) OrElse
                                                                       Not IsFinite(after.Y) OrElse
                                                                       Not IsFinite(after.Z) Then
                                                                        Throw New ArgumentException("Edit.InvalidMove")
                                                                    End If
                                                                    changes.Add((write, before, after))
                                                                End Sub

        ' Membership is tested with a fresh EntityRef built from the type and group index, so it
        ' relies on EntityRef equality covering those two fields.
        Dim isSelected = Function(tipo As TipoEntidad, index As Integer) refs.Contains(New EntityRef() With {
                .Tipo = tipo,
                .GroupIndex = index
            })

        For Each key In refs.Where(Function(r) r.Tipo = TipoEntidad.Capa)
            Dim group = project.Capas.Groups(key.GroupIndex)
            ' OwnerGroup and vertexIndex are per-iteration copies, so each writer targets its own
            ' vertex. The writer replaces the whole vertex and keeps the Id, Normal and Thickness
            ' read at this point.
            For index = 0 To group.Vertices.Count - 1
                Dim ownerGroup = group
                Dim vertexIndex = index
                Dim vertex = ownerGroup.Vertices(vertexIndex)
                collect(vertex.Center, Sub(p) ownerGroup.Vertices(vertexIndex) = New CapaVertex(vertex.Id, p, vertex.Normal, vertex.Thickness))
            Next
        Next

        ' Linea segments are scanned over the whole list and kept when their GroupIndex is
        ' selected. Each writer re-reads the entry when it runs and changes one field. Applying
        ' the start and end writers for one index in turn therefore keeps both changes, rather
        ' than restoring the other endpoint from the snapshot taken here.
        For index = 0 To project.Lineas.Segments.Count - 1
            Dim segmentIndex = index
            Dim segment = project.Lineas.Segments(segmentIndex)
            If Not isSelected(TipoEntidad.Linea, segment.GroupIndex) Then Continue For
            collect(segment.StartPoint, Sub(p)
                                            Dim updated = project.Lineas.Segments(segmentIndex)
                                            updated.StartPoint = p
                                            project.Lineas.Segments(segmentIndex) = updated
                                        End Sub)
            collect(segment.EndPoint, Sub(p)
                                          Dim updated = project.Lineas.Segments(segmentIndex)
                                          updated.EndPoint = p
                                          project.Lineas.Segments(segmentIndex) = updated
                                      End Sub)
        Next

        For index = 0 To project.Superficies.Segments.Count - 1
            Dim segmentIndex = index
            Dim segment = project.Superficies.Segments(segmentIndex)
            If Not isSelected(TipoEntidad.Superficie, segment.GroupIndex) Then Continue For
            collect(segment.StartPoint, Sub(p)
                                            Dim updated = project.Superficies.Segments(segmentIndex)
                                            updated.StartPoint = p
                                            project.Superficies.Segments(segmentIndex) = updated
                                        End Sub)
            collect(segment.EndPoint, Sub(p)
                                          Dim updated = project.Superficies.Segments(segmentIndex)
                                          updated.EndPoint = p
                                          project.Superficies.Segments(segmentIndex) = updated
                                      End Sub)
        Next

        ' Points, notes and block centres follow the same pattern: read the list entry again,
        ' change one field, then store it back.
        For index = 0 To project.Puntos.Points.Count - 1
            Dim pointIndex = index
            Dim point = project.Puntos.Points(pointIndex)
            If Not isSelected(TipoEntidad.Punto, point.GroupIndex) Then Continue For
            collect(point.Position, Sub(p)
                                        Dim updated = project.Puntos.Points(pointIndex)
                                        updated.Position = p
                                        project.Puntos.Points(pointIndex) = updated
                                    End Sub)
        Next

        For index = 0 To project.Notas.Notes.Count - 1
            Dim noteIndex = index
            Dim note = project.Notas.Notes(noteIndex)
            If Not isSelected(TipoEntidad.Nota, note.GroupIndex) Then Continue For
            collect(note.Position, Sub(p)
                                       Dim updated = project.Notas.Notes(noteIndex)
                                       updated.Position = p
                                       project.Notas.Notes(noteIndex) = updated
                                   End Sub)
        Next

        For index = 0 To project.Bloques.Blocks.Count - 1
            Dim blockIndex = index
            Dim block = project.Bloques.Blocks(blockIndex)
            If Not isSelected(TipoEntidad.Bloque, block.GroupIndex) Then Continue For
            collect(block.Center, Sub(p)
                                      Dim updated = project.Bloques.Blocks(blockIndex)
                                      updated.Center = p
                                      project.Bloques.Blocks(blockIndex) = updated
                                  End Sub)
        Next

        ' Each selected block group also has its origin moved. This uses delta alone and skips
        ' targetPoint, so anchor snapping does not apply. The origin is held as Single, so
        ' finiteness is checked after CSng, because a Double sum that fits can still overflow to
        ' infinity as a Single.
        For Each key In refs.Where(Function(r) r.Tipo = TipoEntidad.Bloque)
            Dim group = project.Bloques.Groups(key.GroupIndex)
            Dim old As New Point3D(group.OriginX, group.OriginY, group.OriginZ)
            Dim after As New Point3D(old.X + delta.X, old.Y + delta.Y, old.Z + delta.Z)
            If Not IsFinite(CSng(after.X)) OrElse Not IsFinite(CSng(after.Y)) OrElse Not IsFinite(CSng(after.Z)) Then
                Throw New ArgumentException("Edit.InvalidMove")
            End If
            ' This entry is added directly rather than through collect, and its writer narrows
            ' each component to Single.
            changes.Add((New Action(Of Point3D)(Sub(p)
                                                    group.OriginX = CSng(p.X)
                                                    group.OriginY = CSng(p.Y)
                                                    group.OriginZ = CSng(p.Z)
                                                End Sub), old, after))
        Next

        ' For each selected sondeo, the collar, every 3D path point and the start and end points
        ' of every interval and assay are collected under the same targetPoint rule.
        For Each sondeo In project.Sondeos.Sondeos.Where(Function(s) isSelected(TipoEntidad.Sondeo, s.GroupIndex))
            Dim current = sondeo
            collect(New Point3D(current.X0, current.Y0, current.Z0), Sub(p)
                                                                         current.X0 = p.X
                                                                         current.Y0 = p.Y
                                                                         current.Z0 = p.Z
                                                                     End Sub)
            For index = 0 To current.Puntos3D.Count - 1
                Dim pointIndex = index
                collect(current.Puntos3D(pointIndex), Sub(p) current.Puntos3D(pointIndex) = p)
            Next
            ' Lithologias and Zonas are concatenated and passed through Distinct, so an interval
            ' found in both lists is recorded once.
            For Each interval In current.Lithologias.Concat(current.Zonas).Distinct()
                Dim itemValue = interval
                collect(itemValue.PuntoInicio, Sub(p) itemValue.PuntoInicio = p)
                collect(itemValue.PuntoFin, Sub(p) itemValue.PuntoFin = p)
            Next
            For Each assay In current.Assays
                Dim itemValue = assay
                collect(itemValue.PuntoInicio, Sub(p) itemValue.PuntoInicio = p)
                collect(itemValue.PuntoFin, Sub(p) itemValue.PuntoFin = p)
            Next
        Next

        ' Images move by their GT0 and GT3 values as X and Y. The Z passed in is 0 and the writer
        ' ignores the new Z, which is why a non-zero delta.Z was refused earlier.
        For Each image In project.Rasters.Images.Where(Function(s) isSelected(TipoEntidad.Imagen, s.GroupIndex))
            Dim current = image
            collect(New Point3D(current.GT0, current.GT3, 0), Sub(p)
                                                                  current.GT0 = p.X
                                                                  current.GT3 = p.Y
                                                              End Sub)
        Next

        ' The batch holds the whole-geometry command first and the coordinate command second, both
        ' under the same description.
        Dim children As New List(Of IEditCommand) From {
            wholeCommand,
            New GroupCoordinateMoveCommand(project, changes, description)
        }
        Return New GroupMoveBatchCommand(project, children, description)
    End Function
End Class
