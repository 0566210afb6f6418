' Supplies the shared logic behind the line toolbar: it decides from the current selection whether
' divide and projection are enabled, and it creates or deletes line groups through undoable
' project commands. Divide, AddProjection and AddParallel all pass through AddDerived. It appends
' groups with unique names and styling copied from the source group, and it sets the closed flag
' from segment continuity. It then registers all new groups in a single AddEntitiesCommand, and on
' any exception it truncates groups, segments and draw items back to their earlier counts before
' rethrowing. DeleteAll marks groups deleted through a property command instead of removing them.
' CaptureProjectionTarget snapshots a target's geometry and returns a function that produces
' projection faces on demand.
Imports MelviLor.draw
Imports MelviLor.ModeloGeometria
Imports GalvaRo.Lines
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Models
Imports GarmeRen
Imports System.Threading

Public NotInheritable Class LineToolbarOperations
    ''' <summary>
    ''' Not instantiable; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CanDivide(project As ProyectoGeom) As Boolean
        If project Is Nothing Then Return False
        Dim selected = project.SelectedEntities.ToArray
        Return selected.Length = 1 AndAlso selected(0).Tipo = TipoEntidad.Linea AndAlso Available(project, selected(0))
    End Function

    Public Shared Function CanProject(project As ProyectoGeom) As Boolean
        If project Is Nothing Then Return False
        Dim selected = project.SelectedEntities.ToArray
        ' Requires exactly two selected entities: one line and one surface or triangle group, both
        ' with elements and not deleted.
        Return selected.Length = 2 _
            AndAlso selected.Count(Function(r) r.Tipo = TipoEntidad.Linea) = 1 _
            AndAlso selected.Count(Function(r) r.Tipo = TipoEntidad.Superficie OrElse r.Tipo = TipoEntidad.Triangulo) = 1 _
            AndAlso selected.All(Function(r) Available(project, r))
    End Function

    ''' <summary>
    ''' A reference counts as available when its group exists, is not deleted and holds at least one
    ''' element; Active is not checked here.
    ''' </summary>
    Private Shared Function Available(project As ProyectoGeom, reference As EntityRef) As Boolean
        Dim group = project.GetGroup(reference.Tipo, reference.GroupIndex)
        If group Is Nothing OrElse group.Deleted Then Return False
        Select Case reference.Tipo
            Case TipoEntidad.Linea : Return project.Lineas.Groups(reference.GroupIndex).Count > 0
            Case TipoEntidad.Superficie : Return project.Superficies.Groups(reference.GroupIndex).Count > 0
            Case TipoEntidad.Triangulo : Return project.Triangulos.Groups(reference.GroupIndex).Count > 0
            Case Else : Return False
        End Select
    End Function

    Public Shared Function VisibleLines(project As ProyectoGeom) As List(Of EntityRef)
        Return Enumerable.Range(0, project.Lineas.Groups.Count) _
            .Where(Function(i) project.Lineas.Groups(i).Visible AndAlso Not project.Lineas.Groups(i).Deleted AndAlso project.Lineas.Groups(i).Count > 0) _
            .Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Linea, .GroupIndex = i}).ToList()
    End Function

    Public Shared Function DeleteAll(project As ProyectoGeom, description As String) As Boolean
        Dim groups = project.GetGroups(TipoEntidad.Linea)
        ' Already deleted groups are skipped, and when none remain no command is pushed and False
        ' is returned.
        Dim indices = Enumerable.Range(0, groups.Count).Where(Function(i) Not groups(i).Deleted).ToList()
        If indices.Count = 0 Then Return False
        project.EjecutarComando(New GroupPropertyChangeCommand(Of Boolean)(
            project, groups, indices, Function(group) group.Deleted, Sub(group, value) group.Deleted = value, True, description))
        Return True
    End Function

    Public Shared Function SourceSegments(project As ProyectoGeom, index As Integer) As LineSegment()
        Dim chain As List(Of LineSegment) = Nothing
        Dim errors As LineGeometryValidationError
        ' A closed group is rebuilt as an ordered chain with tolerance 1e-6, and if that fails the
        ' stored segment snapshot is used.
        If project.Lineas.Groups(index).Closed AndAlso project.Lineas.TryBuildSegmentsForClosedState(index, True, chain, errors, 0.000001) Then Return chain.ToArray()
        Return project.Lineas.GetSegmentsSnapshot(index).ToArray()
    End Function

    Public Shared Function Divide(project As ProyectoGeom, index As Integer, namePattern As String, description As String) As IReadOnlyList(Of Integer)
        ' Each continuous chain becomes its own group; namePattern gets the source name as {0} and
        ' a 1-based chain number as {1}, so "{0}-{1}" on group "A" yields "A-1", "A-2".
        Dim chains = LineEditingAlgorithms.SplitContinuous(SourceSegments(project, index), 0.000001)
        Return AddDerived(project, index, chains, Function(i) String.Format(namePattern, project.Lineas.Groups(index).Name, i + 1), True, description)
    End Function

    Public Shared Function CaptureProjectionTarget(project As ProyectoGeom, target As EntityRef) As Func(Of ProjectionFace())
        If target.Tipo = TipoEntidad.Triangulo Then
            Dim vertices = project.Triangulos.Vertices.ToArray()
            ' Faces are built now from the current vertices, so the returned function always
            ' yields this snapshot.
            Dim faces = project.Triangulos.GetTrianglesOfGroup(target.GroupIndex).Select(Function(t) New ProjectionFace(vertices(t.V0).Position, vertices(t.V1).Position, vertices(t.V2).Position)).ToArray()
            Return Function() faces
        End If
        ' Only the segments are captured now; the returned function runs a new constrained
        ' triangulation on every call, without cancellation.
        Dim segments = ProyectoTriangulationSource.GetSegmentsFromSurfaceGroup(project, target.GroupIndex)
        Return Function()
                   Dim triangulator As New PointCloudTriangulator()
                   Dim triangulation = triangulator.TriangulateSurfaceConstrained(segments, New TriangulationOptions With {.Mode = CType(2, TriangulationMode)}, CancellationToken.None, Nothing)
                   Dim toPoint As Func(Of TriPoint, Point3D) = Function(p) New Point3D(p.X, p.Y, p.Z)
                   Return triangulation.Triangles.Select(Function(t) New ProjectionFace(toPoint(triangulation.Vertices(t.Item1)), toPoint(triangulation.Vertices(t.Item2)), toPoint(triangulation.Vertices(t.Item3)))).ToArray()
               End Function
    End Function

    Public Shared Function AddProjection(project As ProyectoGeom, index As Integer, result As LineProjectionResult, name As String, description As String) As Integer
        ' An empty projection adds nothing and reports -1.
        If result.Segments.Count = 0 Then Return -1
        Return AddDerived(project, index, {result.Segments.ToArray()}, Function(i) name, False, description)(0)
    End Function

    Public Shared Function AddParallel(project As ProyectoGeom, index As Integer, segments As LineSegment(), name As String, description As String) As Integer
        Return AddDerived(project, index, {segments}, Function(i) name, False, description)(0)
    End Function

    Private Shared Function AddDerived(project As ProyectoGeom, source As Integer, chains As IEnumerable(Of LineSegment()), name As Func(Of Integer, String), distinctColors As Boolean, description As String) As IReadOnlyList(Of Integer)
        Dim arrays = chains.ToArray()
        Dim sample = project.Lineas.Groups(source)
        ' Names are compared case-insensitively and include deleted groups, so a new group never
        ' reuses any existing name.
        Dim existingNames = project.Lineas.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
        Dim existingColors = project.Lineas.Groups.Select(Function(g) g.ColorArgb).ToHashSet()
        Dim indices As New List(Of Integer)()
        ' Counts taken before any change, so the Catch block can cut the lists back to exactly
        ' this state.
        Dim oldGroupCount = project.Lineas.Groups.Count, oldSegmentCount = project.Lineas.Segments.Count, oldDrawItemCount = project.DrawItemCount
        Try
            For i = 0 To arrays.Length - 1
                Dim baseName = name(i), uniqueName = baseName, suffix = 2
                ' If "A" is taken, it tries "A (2)", "A (3)" and so on; Add also reserves the
                ' chosen name, so later chains in the same call cannot collide with it.
                While Not existingNames.Add(uniqueName) : uniqueName = $"{baseName} ({suffix})" : suffix += 1 : End While
                Dim newIndex = project.Lineas.AddGroup(uniqueName), group = project.Lineas.Groups(newIndex)
                group.ColorArgb = If(distinctColors, NextColor(existingColors), sample.ColorArgb)
                group.LineType = sample.LineType : group.LineWidth = sample.LineWidth
                Dim chain = arrays(i)
                ' Closed only with at least two segments, the first start meeting the last end,
                ' and each consecutive end meeting the next start, all within Near's tolerance.
                group.Closed = chain.Length > 1 AndAlso Near(chain(0).StartPoint, chain.Last.EndPoint) AndAlso Enumerable.Range(0, chain.Length - 1).All(Function(j) Near(chain(j).EndPoint, chain(j + 1).StartPoint))
                For Each segment In chain
                    ' Every segment is restyled to the group's color, line type and width so the
                    ' group draws uniformly.
                    segment.ColorArgb = group.ColorArgb : segment.LineType = group.LineType : segment.LineWidth = group.LineWidth : project.Lineas.AddSegmentToGroup(newIndex, segment)
                Next
                project.EnsureDrawItem(TipoEntidad.Linea, newIndex) : indices.Add(newIndex)
            Next
            ' One command covers all new groups, so a single undo removes the whole result.
            If indices.Count > 0 Then project.EjecutarComando(New AddEntitiesCommand(project, indices.Select(Function(i) project.Lineas.Groups(i)), description))
        Catch
            ' Rollback assumes the new groups and segments were appended at the end of their
            ' lists.
            project.Lineas.Groups.RemoveRange(oldGroupCount, project.Lineas.Groups.Count - oldGroupCount)
            project.Lineas.Segments.RemoveRange(oldSegmentCount, project.Lineas.Segments.Count - oldSegmentCount)
            project.RemoveDrawItemsFrom(oldDrawItemCount)
            Throw
        End Try
        Return indices
    End Function

    ''' <summary>
    ''' Steps hue by 137.508 degrees per attempt and converts it with value 0.8 plus 0.15 offset.
    ''' Attempt 0 (hue 0) gives RGB 242,38,38, and attempt 1 (hue 137.508) gives 38,242,98. It
    ''' returns the first color not already in used and adds it there. It throws after 100001
    ''' collisions.
    ''' </summary>
    Private Shared Function NextColor(used As HashSet(Of Integer)) As Integer
        Dim base = 0
        Do
            Dim hue = (base * 137.508) Mod 360.0, val = 0.8, c = val * (1 - Math.Abs(hue / 60 Mod 2 - 1)), m = 0.15
            Dim r = 0.0, g = 0.0, b = 0.0
            Select Case CInt(Math.Floor(hue / 60))
                Case 0 : r = val : g = c
                Case 1 : r = c : g = val
                Case 2 : g = val : b = c
                Case 3 : g = c : b = val
                Case 4 : r = c : b = val
                Case Else : r = val : b = c
            End Select
            ' The three-argument FromArgb sets alpha to 255, and components stay at most 0.95*255,
            ' so none exceed the byte range.
            Dim argb = Color.FromArgb(CInt((r + m) * 255), CInt((g + m) * 255), CInt((b + m) * 255)).ToArgb()
            If used.Add(argb) Then Return argb
            base += 1
        Loop While base <= 100000
        Throw New InvalidOperationException("No se pudo asignar un color distinto al tramo.")
    End Function

    Private Shared Function Near(a As Point3D, b As Point3D) As Boolean
        ' Squared distance up to 1e-12 means points within 1e-6 of each other, the same tolerance
        ' used for splitting and closing chains.
        Return (a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2 + (a.Z - b.Z) ^ 2 <= 1.0E-12
    End Function
End Class
