' Computes boundary loops of a surface or triangle group and stores them as new line groups.
' Capture reads the source geometry under the project's SyncGeom lock and returns a deferred
' function, so the boundary computation runs later on that captured data. AddResult takes the
' loops that function produced, validates them, and creates one line group per loop. It registers
' an undoable command, selects the new lines and notifies the project. If any step throws,
' AddResult trims groups, segments and draw items back to their earlier counts.
Imports System.Threading
Imports MelviLor.ModeloGeometria
Imports GalvaRo.Surfaces
Imports GarmeRen

Public NotInheritable Class SurfaceBoundaryOperations
    Public Shared Function Capture(project As ProyectoGeom, source As EntityRef,
            Optional cancellation As CancellationToken = Nothing,
            Optional progress As IProgress(Of BoundaryProgress) = Nothing) As Func(Of List(Of Point3D()))
        If Not SurfaceEnvelopeOperations.Available(project, source) Then Throw New ArgumentException("EmptySource")

        ' Surface groups go through the segment envelope; any other entity kind is read as a
        ' triangle group.
        If source.Tipo = TipoEntidad.Superficie Then
            Dim segmentos() As SurfaceSegment
            SyncLock project.SyncGeom
                ' The segment array is built inside the lock, so the returned function reads this
                ' array rather than the live collection.
                segmentos = project.Superficies.GetSegmentsOfGroup(source.GroupIndex).ToArray()
            End SyncLock
            Return Function() SurfaceBoundary.Envelope(segmentos, cancellation, progress, 0.0, True)
        End If

        SyncLock project.SyncGeom
            ' Every vertex position in the mesh is passed, not only those of the group, because
            ' the triangle tuples refer to vertices by index.
            Dim puntos = project.Triangulos.Vertices.Select(Function(v) v.Position).ToArray()
            Dim triangulos = project.Triangulos.GetTrianglesOfGroup(source.GroupIndex).Select(
                Function(t) (t.V0, t.V1, t.V2)).ToArray()
            ' The lambda is returned from inside SyncLock, which releases the lock; the lock is
            ' not held while the function runs.
            Return Function() SurfaceBoundary.Generate(puntos, triangulos, cancellation, progress)
        End SyncLock
    End Function

    Public Shared Function AddResult(project As ProyectoGeom, source As EntityRef, loops As IReadOnlyList(Of Point3D()),
                                     name As String, description As String, Optional allowOpen As Boolean = False) As List(Of Integer)
        If Not SurfaceEnvelopeOperations.Available(project, source) Then Throw New ArgumentException("EmptySource")
        ' Each loop needs at least 2 points and finite X, Y and Z. Unless allowOpen is set, it
        ' also needs at least 4 points with the last equal to the first. For example, a closed
        ' triangle A,B,C,A passes, while A,B,A is rejected.
        If loops.Count = 0 OrElse loops.Any(Function(p) p.Length < 2 OrElse
                                            Not (allowOpen OrElse (p.Length >= 4 AndAlso p(0).Equals(p(p.Length - 1)))) OrElse
                                            p.Any(Function(point) Not IsFinite(point.X) OrElse
                                                  Not IsFinite(point.Y) OrElse
                                                  Not IsFinite(point.Z))) Then Throw New ArgumentException("NoBoundary")

        Dim lineas = project.Lineas
        Dim fuente = project.GetGroup(source.Tipo, source.GroupIndex)

        ' Remember state before touching the record.
        Dim groupsCount = lineas.Groups.Count, segCount = lineas.Segments.Count, itemCount = project.DrawItemCount

        Dim indices As New List(Of Integer)()
        Try
            ' The set is case-insensitive, and names created in this loop are added to it, so two
            ' new groups never share a name.
            Dim existingNames = lineas.Groups.Select(Function(g) g.Name) _
                .ToHashSet(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To loops.Count - 1
                ' For example, name "Edge" with 3 loops gives "Edge 1" to "Edge 3". If "Edge 2"
                ' already exists, the second loop becomes "Edge 2 (2)".
                Dim finalBaseName = name & If(loops.Count > 1, " " & (i + 1).ToString(), "")
                Dim finalName = finalBaseName
                Dim duplicateIndex = 2
                While Not existingNames.Add(finalName)
                    finalName = $"{finalBaseName} ({duplicateIndex})"
                    duplicateIndex += 1
                End While

                Dim index = lineas.AddGroup(finalName)
                Dim available = lineas.Groups(index)
                available.ColorArgb = fuente.ColorArgb
                ' Open loops accepted through allowOpen are marked not closed.
                available.Closed = loops(i)(0).Equals(loops(i)(loops(i).Length - 1))

                Dim points = loops(i)
                ' A loop of n points gives n-1 segments, and a closed loop's repeated end point
                ' supplies the closing segment.
                For j As Integer = 0 To points.Length - 2
                    lineas.AddSegmentToGroup(index,
                        New LineSegment() With {.StartPoint = points(j), .EndPoint = points(j + 1),
                                               .ColorArgb = available.ColorArgb, .LineWidth = 1})
                Next
                project.EnsureDrawItem(TipoEntidad.Linea, index)
                indices.Add(index)
            Next
            ' The lines are already added, so the command is registered as executed rather than
            ' run again.
            project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, indices.Select(Function(i) CType(lineas.Groups(i), IEntityGroup)), description))
        Catch
            ' Algo ha fallado: eliminar los grupos y segmentos añadidos
            lineas.Groups.RemoveRange(groupsCount, lineas.Groups.Count - groupsCount)
            ' Segments and draw items are cut back to the recorded counts before the exception is
            ' rethrown, so selection and notification only happen on success.
            lineas.Segments.RemoveRange(segCount, lineas.Segments.Count - segCount)
            project.RemoveDrawItemsFrom(itemCount)
            Throw
        End Try

        project.SetSelection(indices.Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Linea, .GroupIndex = i}))
        project.NotifyProyectoModificado()
        Return indices
    End Function
End Class
