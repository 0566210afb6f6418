' Cuts cross-section profiles along a chosen line through every visible surface group and triangle
' group, then stores them as new line groups. Capture reads the project under SyncGeom into a
' Snapshot: the path, the triangle vertices, one Source per qualifying group, and a bounding
' sphere around all their points. Calculate then works only on that Snapshot, so it can run apart
' from the project and be cancelled. AddResult writes the finished profiles back into the project,
' registers an undo command, and rolls back its partial additions if anything throws.
Imports GalvaRo.Sections
Imports GarmeRen

Public NotInheritable Class AlongLineProfileOperations

    ''' <summary>
    ''' One group to cut: Capture fills either Segments (surface groups, name ending " [SUP]") or
    ''' Triangles (triangle groups, " [T3]"), never both, and Calculate picks the cutter by checking
    ''' Segments for Nothing.
    ''' </summary>
    Public Class Source
        Public Name As String
        Public Color As Integer
        Public Segments As SurfaceSegment()
        Public Triangles As Triangle()
    End Class

    ''' <summary>
    ''' Holds everything Calculate needs, so the project lock is not held while cutting; triangle
    ''' sources index into the shared Vertices array.
    ''' </summary>
    Public Class Snapshot
        Public Path As AlongLineSections
        Public Sources As _
            New List(Of Source)
        Public Vertices As TriVertex()
        Public Center As Point3D
        Public Radius As Double
    End Class

    ''' <summary>
    ''' One non-empty cut of one source at one station; Chainage is the first item of the path frame
    ''' it came from.
    ''' </summary>
    Public Class Profile
        Public Source As Source
        Public Chainage As Double
        Public Segments As List(Of LineSegment)
    End Class

    ''' <summary>
    ''' Applies the same visibility filters as Capture, as a cheap precheck; Capture can still throw
    ''' when the groups yield no finite points.
    ''' </summary>
    Public Shared Function HasVisibleSources(project As ProyectoGeom) As Boolean

        If project Is Nothing OrElse project.IsDisposed Then Return False
        Return project.Superficies.Groups.Any(
            Function(g) Not g.Deleted AndAlso g.Visible AndAlso
                        g.RenderFlag AndAlso g.Count > 0) OrElse
               project.Triangulos.Groups.Any(
                   Function(g) Not g.Deleted AndAlso g.Visible AndAlso g.Count > 0)

    End Function

    Public Shared Function Capture(project As ProyectoGeom,
                                   index As Integer) As Snapshot

        ' Every read of project state happens under this lock, so the path, vertices and group
        ' contents come from one consistent state.
        SyncLock project.SyncGeom

            Dim captured As New Snapshot With {
                .Path =
                    New AlongLineSections(
                        LineToolbarOperations.SourceSegments(project, index)),
                .Vertices = project.Triangulos.Vertices.ToArray
            }

            ' A counted loop is used because GetSegmentsOfGroup and GetTrianglesOfGroup take the
            ' group index.
            For i = 0 To project.Superficies.Groups.Count - 1
                Dim group = project.Superficies.Groups(i)
                If group.Deleted OrElse Not group.Visible OrElse
                   Not group.RenderFlag OrElse group.Count < 1 Then Continue For
                captured.Sources.Add(
                    New Source With {
                        .Name = group.Name & " [SUP]",
                        .Color = group.ColorArgb,
                        .Segments = project.Superficies.GetSegmentsOfGroup(i).ToArray
                    }
                )
            Next

            For i = 0 To project.Triangulos.Groups.Count - 1
                Dim group = project.Triangulos.Groups(i)
                If group.Deleted OrElse Not group.Visible OrElse
                   group.Count < 1 Then Continue For
                captured.Sources.Add(
                    New Source With {
                        .Name = group.Name & " [T3]",
                        .Color = group.ColorArgb,
                        .Triangles = project.Triangulos.GetTrianglesOfGroup(i).ToArray
                    }
                )
            Next

            ' These points serve only to bound the data; the sources keep their full geometry.
            Dim points As New List(Of Point3D)
            For Each src In captured.Sources
                If src.Segments IsNot Nothing Then
                    For Each segment In src.Segments
                        points.Add(segment.StartPoint)
                        points.Add(segment.EndPoint)
                    Next
                Else
                    For Each tri In src.Triangles
                        For Each vertexIndex In New Integer() {tri.V0, tri.V1, tri.V2}
                            ' Triangle indices outside Vertices are left out of the bounds, but
                            ' the triangles themselves still go to Calculate unchanged.
                            If vertexIndex >= 0 AndAlso vertexIndex < captured.Vertices.Length Then
                                points.Add(captured.Vertices(vertexIndex).Position)
                            End If
                        Next
                    Next
                End If
            Next

            ' Points that fail IsFinite on any coordinate are dropped, so they cannot distort the
            ' min and max below.
            points = points.Where(
                Function(p) IsFinite(p.X) AndAlso
                            IsFinite(p.Y) AndAlso
                            IsFinite(p.Z)).ToList
            ' Reached when no group qualified, or when every collected point was dropped.
            If points.Count < 1 Then
                Throw New ArgumentException("NoSources")
            End If

            ' Calcula envolvente 3D de puntos de curva 3D de la superficie, 
            ' para obtener el punto caja de suelo, y el punto caja de cielo
            Dim boxPoint1 = New Point3D(
                points.Min(Function(p) p.X),
                points.Min(Function(p) p.Y),
                points.Min(Function(p) p.Z))
            Dim boxPoint2 = New Point3D(
                 points.Max(Function(p) p.X),
                 points.Max(Function(p) p.Y),
                 points.Max(Function(p) p.Z))
            ' Adding the halves keeps the midpoint finite even where the sum of two large
            ' coordinates would overflow; e.g. box (0,0,0)-(6,8,0) gives center (3,4,0).
            captured.Center = New Point3D(
                (boxPoint1.X / 2) + (boxPoint2.X / 2),
                (boxPoint1.Y / 2) + (boxPoint2.Y / 2),
                (boxPoint1.Z / 2) + (boxPoint2.Z / 2)
            )
            ' Half the box diagonal, so the sphere around Center holds every point; the box above
            ' gives sqrt(36+64)/2 = 5.
            captured.Radius = Math.Sqrt((boxPoint2.X - boxPoint1.X) ^ 2 +
                                        (boxPoint2.Y - boxPoint1.Y) ^ 2 +
                                        (boxPoint2.Z - boxPoint1.Z) ^ 2) / 2
            Return captured
        End SyncLock

    End Function

    ''' <summary>
    ''' Results are ordered by frame, then by source order; cancellation is checked before each
    ''' source is cut.
    ''' </summary>
    Public Shared Function Calculate(snapshot As Snapshot,
                                     spacing As Double,
                                     vertical As Boolean,
                                     token As Threading.CancellationToken,
                                     Optional width As Double? = Nothing) As List(Of Profile)

        Dim profiles As New List(Of Profile)
        ' Center and Radius from Capture are passed through to Frames together with spacing,
        ' vertical and the optional width.
        For Each frame In snapshot.Path.Frames(spacing, vertical, snapshot.Center, snapshot.Radius, width)
            For Each src In snapshot.Sources
                token.ThrowIfCancellationRequested()
                Dim segments = If(src.Segments IsNot Nothing,
                                  SectionProfiles.FromSurface(
                                      frame.Item2, src.Segments, token),
                                  SectionProfiles.FromTriangles(
                                      frame.Item2, src.Triangles, snapshot.Vertices, token)
                                 )
                ' Sources the frame does not cross are skipped, so the result may be empty.
                If segments.Count > 0 Then
                    profiles.Add(
                        New Profile With {
                            .Source = src,
                            .Chainage = frame.Item1,
                            .Segments = segments})
                End If
            Next
        Next
        Return profiles

    End Function

    ''' <summary>
    ''' Returns the index of the first new line group, or -1 when profiles is empty.
    ''' </summary>
    Public Shared Function AddResult(project As ProyectoGeom,
                                     profiles As List(Of Profile),
                                     name As String,
                                     description As String) As Integer

        ' These counts mark where the new groups, segments and draw items begin, for the rollback
        ' in Catch.
        Dim lineGroupCount = project.Lineas.Groups.Count
        Dim segmentCount = project.Lineas.Segments.Count
        Dim drawItemCount = project.DrawItemCount
        Dim groups As New List(Of IEntityGroup)
        Dim refs As New List(Of EntityRef)
        ' Seeded with existing names and grown by every name made here, so clashes inside the same
        ' batch are numbered too.
        Dim usedNames = New HashSet(Of String)(
            project.Lineas.Groups.Select(Function(g) g.Name), StringComparer.OrdinalIgnoreCase)
        Try
            For Each item In profiles
                ' E.g. name "P", chainage 12.5 and source "Road [SUP]" give "P — 12.5 m — Road
                ' [SUP]"; at most three decimals, with the current culture's separator.
                Dim baseName = name & " — " &
                    item.Chainage.ToString("0.###", Globalization.CultureInfo.CurrentCulture) &
                    " m — " & item.Source.Name
                Dim profileName = baseName
                Dim suffix = 2
                ' HashSet.Add returns False for a name already present, so the loop tries "(2)",
                ' "(3)"… until one is free.
                Do Until usedNames.Add(profileName)
                    profileName = baseName & " (" & suffix & ")"
                    suffix += 1
                Loop
                Dim i = project.Lineas.AddGroup(profileName)
                Dim g = project.Lineas.Groups(i)
                g.ColorArgb = item.Source.Color
                g.IsSection = True
                g.LineWidth = 2
                For Each segment In item.Segments
                    ' Changes the profile's own segment objects to the group's color and width.
                    segment.ColorArgb = g.ColorArgb
                    segment.LineWidth = 2
                    project.Lineas.AddSegmentToGroup(i, segment)
                Next
                project.EnsureDrawItem(TipoEntidad.Linea, i)
                groups.Add(g)
                refs.Add(New EntityRef With {.Tipo = TipoEntidad.Linea, .GroupIndex = i})
            Next
            If groups.Count = 0 Then Return -1
            Dim command As New AddEntitiesCommand(
                project, groups, description)
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            ' Removes everything appended past the recorded counts, then rethrows. This relies on
            ' new groups and segments being added at the end of their lists.
            project.Lineas.Groups.RemoveRange(lineGroupCount, project.Lineas.Groups.Count - lineGroupCount)
            project.Lineas.Segments.RemoveRange(segmentCount, project.Lineas.Segments.Count - segmentCount)
            project.RemoveDrawItemsFrom(drawItemCount)
            Throw
        End Try
        ' Selection, bounds and change notice happen only after every profile was added and the
        ' command registered.
        project.SetSelection(refs)
        project.RecalcularLimites3D()
        project.NotifyProyectoModificado()
        Return lineGroupCount
    End Function

End Class
