' Builds an undoable clip of a whole project against a closed line. The line's segments are welded
' into an ordered plan polygon, which becomes a prism volume along Z. Each geometry layer is then
' passed to GeometryClipService with a keep-inside or keep-outside mode. Only layers whose content
' actually changes get a clip command, and these are wrapped in one CompositeCommand so the clip
' undoes as a single step.
Imports GarmeRen
Imports MelviLor.ModeloGeometria
Imports MelviLor.ModeloGeometria.Clipping

Public NotInheritable Class ClosedLineClipOperations
    ''' <summary>
    ''' Looks up localized text under the "ClosedLineClip" section; BuildCommand uses it for the
    ''' command description.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("ClosedLineClip", key)
    End Function

    ''' <summary>
    ''' A line can act as a clip boundary only if the project exists and is not disposed, and the
    ''' index is in range. The group must also be neither deleted nor open.
    ''' </summary>
    Public Shared Function CanClip(project As ProyectoGeom, lineIndex As Integer) As Boolean
        Return project IsNot Nothing AndAlso
               Not project.IsDisposed AndAlso
               lineIndex >= 0 AndAlso
               lineIndex < project.Lineas.Groups.Count AndAlso
               Not project.Lineas.Groups(lineIndex).Deleted AndAlso
               project.Lineas.Groups(lineIndex).Closed
    End Function

    Public Shared Function BuildCommand(project As ProyectoGeom,
                                        lineIndex As Integer,
                                        Optional mode As ClipKeepMode = ClipKeepMode.Inside) As IEditCommand
        ' IsDefined rejects integers cast to ClipKeepMode that match no member.
        If Not [Enum].IsDefined(GetType(ClipKeepMode), mode) Then
            Throw New ArgumentOutOfRangeException(NameOf(mode))
        End If
        ' Throws through CanClip or PlanContour before any layer is examined, so a bad line never
        ' yields a partial command.
        Dim volume = CreateVolume(project, lineIndex)
        Dim description As String = ClosedLineClipOperations.T(If(mode = ClipKeepMode.Outside, "CommandOutside", "Command"))
        Dim commands As New List(Of IEditCommand)()
        ' Capas get a command whenever the service returns any entries, while the other layers
        ' below compare old and new sequences.
        Dim capas = GeometryClipService.BuildClippedCapas(project, volume, mode, True)
        If capas.Count > 0 Then commands.Add(New ClipCapasCommand(project, capas, description))
        Dim points = GeometryClipService.BuildClippedPoints(project, volume, mode, True)
        If Not project.Puntos.Points.SequenceEqual(points) Then commands.Add(New ClipPointsCommand(project, project.Puntos.Points, points, description))

        Dim blocks = GeometryClipService.BuildClippedBlocks(project, volume, mode, True)
        If Not project.Bloques.Blocks.SequenceEqual(blocks) Then commands.Add(New ClipBlocksCommand(project, project.Bloques.Blocks, blocks, description, Nothing, Nothing, Nothing))

        ' This layer call also receives the index of the clipping line itself.
        Dim lines = GeometryClipService.BuildClippedLines(project, volume, mode, True, lineIndex)
        If Not project.Lineas.Segments.SequenceEqual(lines) Then commands.Add(New ClipLinesCommand(project, project.Lineas.Segments, lines, description))

        Dim surfaces = GeometryClipService.BuildClippedSurfaces(project, volume, mode, True)
        If Not project.Superficies.Segments.SequenceEqual(surfaces) Then commands.Add(New ClipSurfacesCommand(project, project.Superficies.Segments, surfaces, description))

        Dim triangles = GeometryClipService.BuildClippedTriangles(project, volume, mode, True)
        ' Triangles count as changed when the triangle sequence differs or when only the vertex
        ' count changed.
        If Not project.Triangulos.Triangles.SequenceEqual(triangles.Triangles) OrElse
           project.Triangulos.Vertices.Count <> triangles.Vertices.Count Then
            commands.Add(New ClipTrianglesCommand(project,
                                                  project.Triangulos.Vertices,
                                                  project.Triangulos.Triangles,
                                                  triangles.Vertices,
                                                  triangles.Triangles,
                                                  description))
        End If

        Dim sondeos = GeometryClipService.BuildClippedSondeos(project, volume, mode, True, False)
        If Not project.Sondeos.Sondeos.SequenceEqual(sondeos) Then commands.Add(New ClipSondeosCommand(project, project.Sondeos.Sondeos, sondeos, description))

        ' Notes in deleted or hidden groups are always kept. Other notes stay when containment
        ' matches the mode: with Inside, a note whose Contains is True gives True = True and is
        ' kept. With Outside, only notes where Contains is False survive.
        Dim notes As List(Of NoteEntity) =
            project.Notas.Notes _
                .Where(Function(note)
                           Dim group = project.Notas.Groups(note.GroupIndex)
                           Return group.Deleted OrElse Not group.Visible OrElse
                                  volume.Contains(note.Position) = (mode = ClipKeepMode.Inside)
                       End Function).ToList()
        If Not project.Notas.Notes.SequenceEqual(notes) Then commands.Add(New ClipNotesCommand(project, project.Notas.Notes, notes, description))

        ' Nothing means the clip would change no layer, so no empty composite is produced.
        If commands.Count = 0 Then Return Nothing
        Return New CompositeCommand(commands, description)
    End Function

    Public Shared Function CreateVolume(project As ProyectoGeom,
                                        lineIndex As Integer) As PrismClipVolume
        If Not CanClip(project, lineIndex) Then Throw New ArgumentException("InvalidLine")
        Return CreateVolume(project.Lineas.GetSegmentsOfGroup(lineIndex).ToList())
    End Function

    Public Shared Function CreateVolume(segments As List(Of LineSegment)) As PrismClipVolume
        Dim contour = PlanContour(segments)
        ' The clip direction is the Z axis, so the prism extends the plan contour vertically and
        ' only X and Y decide containment.
        Dim volume = New PrismClipVolume(New ClipDefinition(contour, New System.Windows.Media.Media3D.Vector3D(0, 0, 1)))
        If Not volume.IsValid Then Throw New ArgumentException("InvalidContour")
        Return volume
    End Function

    ''' <summary>
    ''' Welds segment endpoints that lie within the tolerance in plan and builds an undirected
    ''' vertex-edge graph. It then walks that graph as one cycle and returns the vertices in order
    ''' without repeating the start. Any branch, split or degenerate shape throws ArgumentException.
    ''' </summary>
    Private Shared Function PlanContour(segments As List(Of LineSegment)) As List(Of Point3D)
        If segments.Count = 0 Then Throw New ArgumentException("InvalidContour")
        ' Grid cells are measured from the first start point, which keeps cell numbers small for
        ' coordinates far from zero.
        Dim origin = segments(0).StartPoint
        Dim vertices As New List(Of Point3D)()
        Dim adjacents As New List(Of List(Of Integer))()
        Dim edges As New List(Of (A As Integer, B As Integer))()
        ' Spatial hash of vertex indices keyed by tolerance-sized cells, so welding checks only
        ' nearby vertices instead of all of them.
        Dim cells As New Dictionary(Of (X As Long, Y As Long), List(Of Integer))()
        Const tolerance As Double = 0.000001
        Dim indexOf As Func(Of Point3D, Integer) = Function(p)
                                                       If Not IsFinite(p.X) OrElse
                                                          Not IsFinite(p.Y) OrElse
                                                          Not IsFinite(p.Z) Then
                                                           Throw New ArgumentException("InvalidContour")
                                                       End If
                                                       ' Cell number along X; with tolerance 1e-6, a point
                                                       ' 0.0000025 right of the origin gives Floor(2.5) =
                                                       ' 2.
                                                       Dim x = Math.Floor((p.X - origin.X) / tolerance)
                                                       Dim y = Math.Floor((p.Y - origin.Y) / tolerance)
                                                       If Not IsFinite(x) OrElse
                                                          Not IsFinite(y) OrElse
                                                          Math.Abs(x) > 9.223372036854772E+18 OrElse
                                                          Math.Abs(y) > 9.223372036854772E+18 Then
                                                           Throw New ArgumentException("InvalidContour")
                                                       End If
                                                       Dim cellX = CLng(x)
                                                       Dim cellY = CLng(y)
                                                       ' Two points within tolerance can fall in
                                                       ' neighbouring cells, so all nine cells around the
                                                       ' point are searched.
                                                       For nx = -1 To 1
                                                           For ny = -1 To 1
                                                               Dim bucket As List(Of Integer) = Nothing
                                                               If Not cells.TryGetValue((cellX + nx, cellY + ny), bucket) Then
                                                                   Continue For
                                                               End If
                                                               For Each oldIndex In bucket
                                                                   ' Z is ignored: points differing only in height weld
                                                                   ' together, and new vertices are stored at Z = 0.
                                                                   If Math.Abs(vertices(oldIndex).X - p.X) <= tolerance AndAlso
                                                                      Math.Abs(vertices(oldIndex).Y - p.Y) <= tolerance Then
                                                                       Return oldIndex
                                                                   End If
                                                               Next
                                                           Next
                                                       Next
                                                       Dim index As Integer = vertices.Count
                                                       vertices.Add(New Point3D(p.X, p.Y, 0.0R))
                                                       adjacents.Add(New List(Of Integer)())
                                                       If Not cells.ContainsKey((cellX, cellY)) Then cells((cellX, cellY)) = New List(Of Integer)()
                                                       cells((cellX, cellY)).Add(index)
                                                       Return index
                                                   End Function
        Dim addEdge As Action(Of Integer, Integer) = Sub(a, b)
                                                         ' A segment whose two ends weld to the same vertex
                                                         ' adds no edge.
                                                         If a = b Then Return
                                                         Dim index As Integer = edges.Count
                                                         edges.Add((a, b))
                                                         adjacents(a).Add(index)
                                                         adjacents(b).Add(index)
                                                     End Sub
        For Each segment In segments
            addEdge(indexOf(segment.StartPoint), indexOf(segment.EndPoint))
        Next
        ' More than two edges at a vertex means a branch, which no single cycle can follow.
        If edges.Count < 2 OrElse adjacents.Any(Function(n) n.Count > 2) Then Throw New ArgumentException("InvalidContour")
        Dim openEndpoints = Enumerable.Range(0, vertices.Count) _
                                      .Where(Function(i) adjacents(i).Count = 1) _
                                      .ToArray()
        ' A contour missing one link has exactly two vertices of degree one; these are joined by a
        ' closing edge.
        If openEndpoints.Length = 2 Then addEdge(openEndpoints(0), openEndpoints(1))
        ' Any other nonzero number of open ends means several separate pieces.
        If openEndpoints.Length <> 0 AndAlso openEndpoints.Length <> 2 Then Throw New ArgumentException("InvalidContour")
        ' Sized after the possible closing edge, so that edge is walked too.
        Dim consumed(edges.Count - 1) As Boolean
        Dim start As Integer = edges(0).A
        Dim current As Integer = start
        Dim walked As Integer = 0
        Dim ordered As New List(Of Point3D)()
        Do
            ordered.Add(vertices(current))
            ' Takes the first unused edge at the current vertex; -1 marks a dead end before the
            ' walk has returned to the start.
            Dim nextEdge As Integer = adjacents(current) _
                                        .Where(Function(edgeIndex) Not consumed(edgeIndex)) _
                                        .DefaultIfEmpty(-1) _
                                        .First()
            If nextEdge < 0 Then Throw New ArgumentException("InvalidContour")
            consumed(nextEdge) = True
            walked += 1
            current = If(edges(nextEdge).A = current, edges(nextEdge).B, edges(nextEdge).A)
        Loop While current <> start
        ' A walk that used fewer edges than exist means disjoint loops; for two separate squares
        ' it covers 4 of 8 edges. Fewer than three vertices rejects two edges running between the
        ' same pair of points.
        If walked <> edges.Count OrElse ordered.Count < 3 Then Throw New ArgumentException("InvalidContour")
        Return ordered
    End Function

End Class
