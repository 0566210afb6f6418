' Adds a computed volume mesh to the project as a new triangle group. Its vertices and faces are
' appended to the shared triangle store, an add command is recorded, the group is selected, and
' the modified notification is raised. The counts of groups, vertices, triangles and draw items
' are saved before any change, so a failure partway through truncates each list back to those
' counts and rethrows.
Imports System.Linq
Imports GalvaRo.Surfaces
Imports GarmeRen

Public NotInheritable Class SurfaceVolumeOperations

    Public Shared Function AddMesh(project As ProyectoGeom, result As SurfaceVolumeResult, name As String, description As String) As Integer
        ' An empty result adds nothing and returns -1, so an empty group is never created.
        If result.Triangles.Count = 0 Then Return -1
        Dim triangles = project.Triangulos
        Dim previousGroupCount = triangles.Groups.Count
        Dim previousVertexCount = triangles.Vertices.Count
        Dim previousTriangleCount = triangles.Triangles.Count
        Dim previousDrawItemCount = project.DrawItemCount
        Dim index As Integer

        Try
            ' Names are compared case-insensitively. If "Volume" is taken, the loop tries "Volume
            ' (2)", then "Volume (3)" and so on until it finds a free name.
            Dim used = triangles.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim effectiveName = name
            Dim suffix = 2
            While used.Contains(effectiveName)
                effectiveName = name & " (" & suffix & ")"
                suffix += 1
            End While

            index = triangles.AddGroup(effectiveName)
            Dim group = triangles.Groups(index)
            group.Visible = True
            group.Active = True
            group.ColorArgb = TriangulationColors.ForGroup(index)
            group.EdgeColorArgb = group.ColorArgb
            group.Suavizado = False
            group.SmoothingMode = TriangleSmoothingMode.None
            group.IsSection = False

            ' Result faces index the result's own vertex list from 0, so each index is shifted by
            ' the old vertex count. With 100 existing vertices, face (0,1,2) becomes
            ' (100,101,102).
            For Each v In result.Vertices
                triangles.AddVertex(v, 0, 0.0F)
            Next

            For Each face In result.Triangles
                triangles.AddTriangleToGroup(index,
                                             previousVertexCount + face.V0,
                                             previousVertexCount + face.V1,
                                             previousVertexCount + face.V2,
                                             group.ColorArgb)
            Next

            project.UpdateTriangleSunShading(index)
            project.EnsureDrawItem(TipoEntidad.Triangulo, index)
            ' The group is already fully built here, so the add command is recorded without
            ' Execute being called on it.
            project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, {group}, description))
            project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = index}})
            project.NotifyProyectoModificado()
            Return index
        Catch
            ' Only entries appended after the saved counts are removed; earlier groups, vertices
            ' and triangles are left in place.
            triangles.Groups.RemoveRange(previousGroupCount, triangles.Groups.Count - previousGroupCount)
            triangles.Vertices.RemoveRange(previousVertexCount, triangles.Vertices.Count - previousVertexCount)
            triangles.Triangles.RemoveRange(previousTriangleCount, triangles.Triangles.Count - previousTriangleCount)
            project.RemoveDrawItemsFrom(previousDrawItemCount)
            Throw
        End Try
    End Function
End Class
