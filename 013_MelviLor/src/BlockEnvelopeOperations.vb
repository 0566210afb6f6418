' Reads and registers block geometry for an envelope on a ProyectoGeom. Snapshot copies the active
' blocks of one block group while holding the project's SyncGeom lock, and fills an unset color
' from the group's color. AddMesh takes a computed BlockEnvelopeResult and appends it to the
' triangle manager as a new group with its vertices and triangles. It then registers an undoable
' command, selects the new group and notifies the project. If any step throws, the groups,
' vertices, triangles and draw items appended since the call began are trimmed away before the
' exception propagates.
Imports GalvaRo.Blocks
Imports GarmeRen

Public NotInheritable Class BlockEnvelopeOperations

    ' A. Snapshot de los bloques activos del origen (indice mapeado por el consumidor).
    Public Shared Function Snapshot(ByVal project As ProyectoGeom, ByVal index As Integer) As List(Of BlockEntity)
        SyncLock project.SyncGeom
            If index < 0 OrElse index >= project.Bloques.Groups.Count OrElse project.Bloques.Groups(index).Deleted Then
                Throw New ArgumentException("InvalidSource")
            End If
            Dim defaultColor As Integer = project.Bloques.Groups(index).ColorArgb
            ' ToList runs the query while the lock is still held, so the group is read in one
            ' consistent state; a lazy query returned from inside SyncLock would only enumerate
            ' after the lock was released.
            Return project.Bloques.GetBlocksOfGroup(index) _
                   .Where(Function(b As BlockEntity) b.Active) _
                   .Select(Function(b As BlockEntity)
                               ' A ColorArgb of 0 is treated as unset and replaced with the
                               ' group's color, so callers see the group color wherever a block
                               ' has none of its own.
                               If b.ColorArgb = 0 Then b.ColorArgb = defaultColor
                               Return b
                           End Function).ToList()
        End SyncLock
    End Function

    ' B. Registra la envolvente calculada como malla nueva (grupo de triangulos sin
    ' suavizado, color del primer triangulo): grupo + vertices + triangulos, con undo
    ' mediante AddEntitiesCommand. Devuelve el indice del grupo.
    Public Shared Function AddMesh(ByVal project As ProyectoGeom, ByVal result As BlockEnvelopeResult, ByVal name As String, ByVal description As String) As Integer
        If result.Triangles.Count = 0 Then
            Throw New ArgumentException("EmptyResult")
        End If
        Dim triangleManager = project.Triangulos
        ' These counts mark where this call starts appending; the catch block trims each list back
        ' to them.
        Dim groupBase As Integer = triangleManager.Groups.Count
        Dim vertexBase As Integer = triangleManager.Vertices.Count
        Dim triangleBase As Integer = triangleManager.Triangles.Count
        Dim drawItemBase As Integer = project.DrawItemCount
        Try
            Dim name_taken = triangleManager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim candidate = name
            Dim suffix As Integer = 2
            ' Names are compared ignoring case: if "Hull" and "hull (2)" already exist, the loop
            ' tries "Hull (2)" and then settles on "Hull (3)".
            While name_taken.Contains(candidate)
                candidate = name & " (" & suffix & ")"
                suffix += 1
            End While
            Dim groupIndex = triangleManager.AddGroup(candidate)
            Dim grp = triangleManager.Groups(groupIndex)
            grp.Visible = True
            grp.Active = True
            grp.ColorArgb = result.Triangles(0).ColorArgb
            grp.Suavizado = False
            grp.SmoothingMode = TriangleSmoothingMode.None
            For Each vt In result.Vertices
                triangleManager.AddVertex(vt, 0, 0.0F)
            Next
            For Each tri In result.Triangles
                ' Result triangles index the result's own vertex list from 0, so each corner is
                ' shifted by vertexBase; with 120 vertices already present, tri.A = 3 becomes
                ' vertex 123.
                triangleManager.AddTriangleToGroup(groupIndex, _
                                                   vertexBase + tri.A, vertexBase + tri.B, vertexBase + tri.C, _
                                                   tri.ColorArgb, -1L, Nothing, 0)
            Next
            project.UpdateTriangleSunShading(groupIndex)
            project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)
            ' The command is registered only after the group, its geometry and its draw item are
            ' in place, and it receives the finished group.
            project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, New IEntityGroup() {grp}, description))
            project.SetSelection({New EntityRef() With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = groupIndex}})
            project.NotifyProyectoModificado()
            Return groupIndex
        Catch
            ' Rollback best-effort frente a fallo a mitad de registro.
            triangleManager.Groups.RemoveRange(groupBase, triangleManager.Groups.Count - groupBase)
            triangleManager.Vertices.RemoveRange(vertexBase, triangleManager.Vertices.Count - vertexBase)
            triangleManager.Triangles.RemoveRange(triangleBase, triangleManager.Triangles.Count - triangleBase)
            project.RemoveDrawItemsFrom(drawItemBase)
            Throw
        End Try
    End Function

End Class
