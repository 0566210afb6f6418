' Copies a triangle group into an array of faces, and later turns chosen faces of such an array
' into a new highlighted triangle group. Capture reads vertex positions under the project's
' geometry lock. AddErrors takes the faces named by the failure's indices, drops any with a
' non-finite corner, and writes the rest into a fresh group with an undo command and a selection.
' It records collection counts first, so that a failure part way through removes everything it
' added and rethrows.
Imports GarmeRen
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces

Public NotInheritable Class ClosedTriangleVolumeOperations

    Public Shared Function Capture(project As ProyectoGeom, source As EntityRef) As ProjectionFace()
        SyncLock project.SyncGeom
            If project.IsDisposed OrElse source.Tipo <> TipoEntidad.Triangulo OrElse Not SurfaceEnvelopeOperations.Available(project, source) Then
                Throw New ArgumentException("EmptySource")
            End If

            Dim vertices = project.Triangulos.Vertices
            ' A vertex index out of range gives a NaN point instead of throwing, so every triangle
            ' still yields one face in order; AddErrors later counts such faces as skipped.
            Dim position As Func(Of Integer, Point3D) =
                Function(i) If(i >= 0 AndAlso i < vertices.Count, vertices(i).Position, New Point3D(Double.NaN, Double.NaN, Double.NaN))

            Return project.Triangulos.GetTrianglesOfGroup(source.GroupIndex).
                Select(Function(t) New ProjectionFace(position(t.V0), position(t.V1), position(t.V2))).ToArray()
        End SyncLock
    End Function

    Public Shared Function AddErrors(project As ProyectoGeom, snapshot As IReadOnlyList(Of ProjectionFace), failure As ClosedTriangleVolumeException, name As String, description As String) As (Group As Integer, Triangles As Integer, SkippedNaN As Integer)
        If project.IsDisposed Then Throw New ArgumentException("EmptySource")

        Dim triangles As New List(Of ProjectionFace)
        Dim skippedNaN = 0
        For Each index In failure.FaceIndices
            ' Any index out of range throws here, before the project is changed.
            If index < 0 OrElse index >= snapshot.Count Then Throw New ArgumentException("InvalidGeometry")

            Dim face = snapshot(index)
            If Not Finite(face.A) OrElse Not Finite(face.B) OrElse Not Finite(face.C) Then
                skippedNaN += 1
            Else
                triangles.Add(face)
            End If
        Next
        ' With an empty index list, or when every chosen face had a non-finite corner, the project
        ' is left untouched and the group is -1.
        If triangles.Count = 0 Then Return (-1, 0, skippedNaN)

        Dim manager = project.Triangulos
        ' These counts mark where the new items begin; the Catch block truncates each list back to
        ' them.
        Dim groupCount = manager.Groups.Count
        Dim vertexCount = manager.Vertices.Count
        Dim triangleCount = manager.Triangles.Count
        Dim drawCount = project.DrawItemCount
        Try
            Dim names = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim groupName = name
            Dim suffix = 2
            ' Names are compared ignoring case. If "Errors" and "Errors (2)" already exist, the
            ' group becomes "Errors (3)".
            While names.Contains(groupName)
                groupName = name & " (" & suffix & ")"
                suffix += 1
            End While

            Dim group = manager.AddGroup(groupName)
            Dim definition = manager.Groups(group)
            definition.Visible = True
            definition.Active = True
            definition.ColorArgb = Color.Crimson.ToArgb()
            definition.Suavizado = False
            definition.SmoothingMode = TriangleSmoothingMode.None

            ' Corners are keyed by their exact coordinates, so faces sharing a corner reuse one
            ' vertex; points that differ even slightly get separate vertices.
            Dim pointIndices As New Dictionary(Of (Double, Double, Double), Integer)
            Dim index As Func(Of Point3D, Integer) =
                Function(point As Point3D)
                    Dim key = (point.X, point.Y, point.Z)
                    Dim value = 0
                    If Not pointIndices.TryGetValue(key, value) Then
                        value = manager.AddVertex(point, 0, 0.0F)
                        pointIndices.Add(key, value)
                    End If
                    Return value
                End Function
            For Each face In triangles
                manager.AddTriangleToGroup(group, index(face.A), index(face.B), index(face.C), definition.ColorArgb, -1L, Nothing, 0)
            Next

            project.UpdateTriangleSunShading(group)
            project.EnsureDrawItem(TipoEntidad.Triangulo, group)
            project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, {definition}, description))
            project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = group}})
            project.NotifyProyectoModificado()
            Return (group, triangles.Count, skippedNaN)
        Catch
            ' Rollback works because each add appends at the end of its list.
            manager.Groups.RemoveRange(groupCount, manager.Groups.Count - groupCount)
            manager.Vertices.RemoveRange(vertexCount, manager.Vertices.Count - vertexCount)
            manager.Triangles.RemoveRange(triangleCount, manager.Triangles.Count - triangleCount)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A NaN or infinite value in any coordinate makes the point non-finite.
    ''' </summary>
    Private Shared Function Finite(p As Point3D) As Boolean
        Return IsFinite(p.X) AndAlso IsFinite(p.Y) AndAlso IsFinite(p.Z)
    End Function

End Class
