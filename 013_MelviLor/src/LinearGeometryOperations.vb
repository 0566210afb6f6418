' Turns a linear geometry result into new project groups: an axis line group, a surface group and
' a triangle group, each created only when its part of the result is non-empty. Before any change
' it records the length of every layer list and the draw-item count; on any exception the Catch
' block trims each list back to those lengths and rethrows. On success the groups go into an
' AddEntitiesCommand that is executed and registered, then the new groups are selected and the
' project is flagged as modified.
Imports GalvaRo.Lines
Imports GarmeRen

Public NotInheritable Class LinearGeometryOperations

    ''' <summary>
    ''' Adds a linear operation result to the project as editable line, surface
    ''' and triangle groups, registered as one executed command; on failure every
    ''' layer that grew is rolled back.
    ''' </summary>
    Public Shared Function AddResult(project As ProyectoGeom,
                                     result As LinearGeometryResult,
                                     name As String,
                                     description As String) As List(Of EntityRef)
        Dim created As New List(Of EntityRef)
        Dim groups As New List(Of IEntityGroup)
        ' These counts mark where appended items start; the rollback removes from each index to
        ' the end.
        Dim lineGroups = project.Lineas.Groups.Count, lineSegments = project.Lineas.Segments.Count
        Dim surfaceGroups = project.Superficies.Groups.Count, surfaceSegments = project.Superficies.Segments.Count
        Dim triangleGroups = project.Triangulos.Groups.Count, triangleVertices = project.Triangulos.Vertices.Count,
            triangles = project.Triangulos.Triangles.Count
        Dim drawItems = project.DrawItemCount

        Try
            If result.Axis.Count > 0 Then
                ' Group names get a suffix from UniqueName so they never collide with existing
                ' line groups.
                Dim group = project.Lineas.AddGroup(UniqueName(project.GetGroups(TipoEntidad.Linea), name & " — Eje"))
                Dim lineGroup = project.Lineas.Groups(group)
                For Each segment In result.Axis
                    ' Each segment takes the new group's color, overwriting the color it carried
                    ' in the result.
                    segment.ColorArgb = lineGroup.ColorArgb
                    project.Lineas.AddSegmentToGroup(group, segment)
                Next
                groups.Add(lineGroup)
                created.Add(New EntityRef With {.Tipo = TipoEntidad.Linea, .GroupIndex = group})
            End If

            If result.Surface.Count > 0 Then
                Dim group = project.Superficies.AddGroup(UniqueName(project.GetGroups(TipoEntidad.Superficie), name & " — SUP"), 0L)
                Dim surfaceGroup = project.Superficies.Groups(group)
                ' Unlike axis lines, surface and triangle colors come from the result itself.
                surfaceGroup.ColorArgb = result.SurfaceColorArgb
                surfaceGroup.IsSection = False
                For Each segment In result.Surface
                    segment.ColorArgb = surfaceGroup.ColorArgb
                    project.Superficies.AddSegmentToGroup(group, segment)
                Next
                groups.Add(surfaceGroup)
                created.Add(New EntityRef With {.Tipo = TipoEntidad.Superficie, .GroupIndex = group})
            End If

            If result.Triangles.Count > 0 Then
                Dim group = project.Triangulos.AddGroup(UniqueName(project.GetGroups(TipoEntidad.Triangulo), name & " — T3"))
                Dim triangleGroup = project.Triangulos.Groups(group)
                triangleGroup.ColorArgb = result.TriangleColorArgb
                triangleGroup.Suavizado = True
                triangleGroup.SmoothingMode = TriangleSmoothingMode.Vertex
                triangleGroup.IsSection = False
                For Each vertex In result.Vertices
                    project.Triangulos.AddVertex(vertex, 0, 0.0F)
                Next
                For Each triangle In result.Triangles
                    ' Result triangles index result.Vertices from zero, so each index is shifted
                    ' by the vertex count taken before the add; with 120 existing vertices,
                    ' triangle (0, 1, 2) becomes (120, 121, 122).
                    project.Triangulos.AddTriangleToGroup(
                    group, triangleVertices + triangle.V0,
                    triangleVertices + triangle.V1,
                    triangleVertices + triangle.V2,
                    triangleGroup.ColorArgb, -1L, Nothing, 0)
                Next
                project.UpdateTriangleSunShading(group)
                groups.Add(triangleGroup)
                created.Add(New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = group})
            End If

            ' A result with no axis, surface or triangles throws NoOutput, which passes through
            ' the same Catch block before leaving.
            If groups.Count = 0 Then Throw New ArgumentException("NoOutput")

            ' Draw items are made inside the Try, so RemoveDrawItemsFrom can drop them if the
            ' command step fails.
            For Each ref In created
                project.EnsureDrawItem(ref.Tipo, ref.GroupIndex)
            Next

            ' The command is executed before being registered, so a throw from either still
            ' reaches the rollback.
            Dim command As New AddEntitiesCommand(project, groups, description)
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            ' Each count is current length minus recorded length, so exactly the appended tail
            ' goes; a list that did not grow gets a count of zero and loses nothing.
            project.Lineas.Groups.RemoveRange(lineGroups, project.Lineas.Groups.Count - lineGroups)
            project.Lineas.Segments.RemoveRange(lineSegments, project.Lineas.Segments.Count - lineSegments)
            project.Superficies.Groups.RemoveRange(surfaceGroups, project.Superficies.Groups.Count - surfaceGroups)
            project.Superficies.Segments.RemoveRange(surfaceSegments, project.Superficies.Segments.Count - surfaceSegments)
            project.Triangulos.Groups.RemoveRange(triangleGroups, project.Triangulos.Groups.Count - triangleGroups)
            project.Triangulos.Vertices.RemoveRange(triangleVertices, project.Triangulos.Vertices.Count - triangleVertices)
            project.Triangulos.Triangles.RemoveRange(triangles, project.Triangulos.Triangles.Count - triangles)
            project.RemoveDrawItemsFrom(drawItems)
            ' The rethrow keeps the original exception for the caller after cleanup.
            Throw
        End Try

        ' Reached only on success, so a failed call never changes the selection.
        project.SetSelection(created)
        project.NotifyProyectoModificado()
        Return created
    End Function

    Private Shared Function UniqueName(groups As IEnumerable(Of IEntityGroup), name As String) As String
        ' Names compare case-insensitively: if "Road — Eje" and "road — eje (2)" both exist, the
        ' result is "Road — Eje (3)".
        Dim names = groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
        Dim result = name, index = 2
        While names.Contains(result)
            result = name & " (" & index & ")"
            index += 1
        End While
        Return result
    End Function

End Class
