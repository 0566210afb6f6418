' Checks whether selected line groups can serve as loft sections, captures their segments, and
' writes a generated loft mesh back into the project as a new triangle group. Capture runs
' CanGenerate again before it reads any group index. AddResult appends the mesh to the end of the
' project's shared triangle lists and records it as an undoable command. If any step throws, it
' trims those lists back to their earlier lengths.
Imports GalvaRo.Lines
Imports RMFreeCore.Contracts
Imports GarmeRen

Public NotInheritable Class SectionLoftOperations

    ''' <summary>
    ''' A selection qualifies only when it has 2 to 100 distinct references and each one names an
    ''' existing line group that is not deleted and has segments. A missing or disposed project
    ''' rejects everything.
    ''' </summary>
    Public Shared Function CanGenerate(project As ProyectoGeom, sources As IEnumerable(Of EntityRef)) As Boolean

        If project Is Nothing OrElse project.IsDisposed Then
            Return False
        End If

        ' Duplicates are removed before counting, as judged by EntityRef's equality. Two copies of
        ' one reference therefore count once and fail the minimum of two.
        Dim selected = sources.Distinct().ToArray()
        Return selected.Length >= 2 AndAlso selected.Length <= 100 AndAlso
               selected.All(
                   Function(source)
                       Return source.Tipo = TipoEntidad.Linea AndAlso source.GroupIndex >= 0 AndAlso
                              source.GroupIndex < project.Lineas.Groups.Count AndAlso
                              Not project.Lineas.Groups(source.GroupIndex).Deleted AndAlso
                              project.Lineas.Groups(source.GroupIndex).Count > 0
                   End Function)
    End Function

    Public Shared Function Capture(project As ProyectoGeom, sources As IEnumerable(Of EntityRef)) As LoftSection()
        Dim selected = sources.Distinct().ToArray()
        ' The check runs again on the already distinct array, so an invalid selection fails before
        ' any group index is read.
        If Not CanGenerate(project, selected) Then Throw New ArgumentException("NeedSections")

        ' Each section keeps the group's name and an array of its segments, in selection order.
        Return selected.Select(
            Function(source)
                Return New LoftSection(
                    project.Lineas.Groups(source.GroupIndex).Name,
                    project.Lineas.GetSegmentsOfGroup(source.GroupIndex).ToArray())
            End Function).ToArray()
    End Function

    Public Shared Function AddResult(
        project As ProyectoGeom,
        result As SectionLoftResult,
        name As String,
        color As Integer,
        description As String) As Integer

        If project Is Nothing OrElse project.IsDisposed OrElse result Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentException("InvalidParameters")
        End If

        Dim mesh = result.Mesh
        ' These counts, taken before any change, mark the points the rollback trims each list back
        ' to.
        Dim groupBase = project.Triangulos.Groups.Count
        Dim vertexBase = project.Triangulos.Vertices.Count
        Dim triangleBase = project.Triangulos.Triangles.Count
        Dim drawBase = project.DrawItemCount
        Dim groupIndex As Integer

        Try
            Dim names = project.Triangulos.Groups.Select(
                Function(group) group.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            ' Names are matched ignoring case and include deleted groups. For example, with "Loft"
            ' and "Loft (2)" present, a request for " Loft " becomes "Loft (3)".
            Dim uniqueName = name.Trim()
            Dim suffix = 2
            While names.Contains(uniqueName)
                uniqueName = name.Trim() & " (" & suffix & ")"
                suffix += 1
            End While
            groupIndex = project.Triangulos.AddGroup(uniqueName)
            Dim trianglegroup = project.Triangulos.Groups(groupIndex)
            trianglegroup.ColorArgb = color
            ' Loft meshes are generated model geometry, not cross-section profiles.
            trianglegroup.IsSection = False
            trianglegroup.Suavizado = True
            trianglegroup.SmoothingMode = TriangleSmoothingMode.Angle

            For Each point As Point3D In mesh.Vertices
                project.Triangulos.AddVertex(point, 0, 0F)
            Next

            ' Mesh triangle indices refer to the mesh's own vertex list, so each one is shifted by
            ' vertexBase. With 120 existing vertices, triangle (0,1,2) is stored as (120,121,122).
            For Each triangle As Triangle In mesh.Triangles
                project.Triangulos.AddTriangleToGroup(groupIndex,
                    vertexBase + triangle.V0, vertexBase + triangle.V1, vertexBase + triangle.V2, color, -1L, Nothing, 0)
            Next

            project.UpdateTriangleSunShading(groupIndex)
            project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)

            Dim command As New AddEntitiesCommand(project, New IEntityGroup() {trianglegroup}, description)
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            ' Everything appended past the recorded counts is removed before rethrowing, so the
            ' list lengths match those seen on entry.
            project.Triangulos.Groups.RemoveRange(groupBase, project.Triangulos.Groups.Count - groupBase)
            project.Triangulos.Vertices.RemoveRange(vertexBase, project.Triangulos.Vertices.Count - vertexBase)
            project.Triangulos.Triangles.RemoveRange(triangleBase, project.Triangulos.Triangles.Count - triangleBase)
            project.RemoveDrawItemsFrom(drawBase)
            Throw
        End Try

        ' Selection and change notification happen only after the command has run and been
        ' registered.
        project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = groupIndex}})
        project.NotifyProyectoModificado()
        Return groupIndex
    End Function

End Class
