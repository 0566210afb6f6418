' Builds a section through the project: a prism clip volume made from a frame's rectangle and
' direction trims the project's geometry. Profile lines are cut from visible triangle meshes and
' from surfaces marked for rendering. SectionCommand computes every result in its constructor: a
' before snapshot, a clipped after state, and new profile line groups. Execute and Undo only swap
' these states into the project. The swap depends on the project's line group and draw item counts
' being the same when the command runs as when it was built.
Imports MelviLor.ModeloGeometria
Imports MelviLor.ModeloGeometria.Clipping
Imports GalvaRo.Sections
Imports RMFreeCore.Contracts
Imports RMFreeCore.Localization
Imports GarmeRen

Public NotInheritable Class SectionOperations

    ''' <summary>
    ''' An invalid volume stops the operation here with a localized error, before any state is
    ''' captured.
    ''' </summary>
    Public Shared Function Prepare(project As ProyectoGeom, frame As SectionFrame) As SectionCommand
        Dim volume As New PrismClipVolume(New ClipDefinition(
            frame.Rectangle,
            New Windows.Media.Media3D.Vector3D(frame.Direction.X, frame.Direction.Y, frame.Direction.Z)))
        If Not volume.IsValid Then
            Throw New ArgumentException(LocalizationService.T("Sections", "Invalid"))
        End If
        Return New SectionCommand(project, frame, volume)
    End Function

End Class

Public NotInheritable Class SectionCommand
    Implements IEditCommand, ISectionHistoryCommand

    ''' <summary>
    ''' Each field holds one of the project's flat entity lists. Groups address their items by start
    ''' index and count within these lists.
    ''' </summary>
    Private Class State
        Public Lines As List(Of LineSegment)
        Public Surfaces As List(Of SurfaceSegment)
        Public Points As List(Of PointEntity)
        Public Notes As List(Of NoteEntity)
        Public Blocks As List(Of BlockEntity)
        Public Holes As List(Of Sondeo)
        Public Vertices As List(Of TriVertex)
        Public Triangles As List(Of Triangle)
    End Class

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As State
    Private ReadOnly _after As State
    Private ReadOnly _capas As ClipCapasCommand
    ''' <summary>
    ''' The number of line groups at construction time. Profile groups are appended after this
    ''' index, and RemoveProfiles trims back to it.
    ''' </summary>
    Private ReadOnly _lineGroups As Integer
    Private ReadOnly _drawCount As Integer
    Private ReadOnly _profiles As New List(Of LineGroup)
    Private ReadOnly _previousSelection() As EntityRef
    Private ReadOnly _selection As New List(Of EntityRef)

    Public ReadOnly Property SectionProfiles As IReadOnlyCollection(Of IEntityGroup) Implements ISectionHistoryCommand.SectionProfiles
        Get
            ' Each call returns a new array, so callers cannot change the internal list.
            Return _profiles.Cast(Of IEntityGroup)().ToArray()
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return LocalizationService.T("Sections", "Command")
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return _profiles.Count
        End Get
    End Property

    ' Reports whether executing this command actually changes anything (clip or profile generation).
    Public ReadOnly Property HasChanges As Boolean
        Get
            ' The result is true when a layer clip exists, when any profile was produced, or when
            ' any clipped list differs item by item from its snapshot.
            Return _capas IsNot Nothing OrElse _profiles.Count > 0 OrElse
                   Not _before.Lines.SequenceEqual(_after.Lines) OrElse
                   Not _before.Surfaces.SequenceEqual(_after.Surfaces) OrElse
                   Not _before.Points.SequenceEqual(_after.Points) OrElse
                   Not _before.Notes.SequenceEqual(_after.Notes) OrElse
                   Not _before.Blocks.SequenceEqual(_after.Blocks) OrElse
                   Not _before.Holes.SequenceEqual(_after.Holes) OrElse
                   Not _before.Triangles.SequenceEqual(_after.Triangles)
        End Get
    End Property

    Friend Sub New(project As ProyectoGeom, frame As SectionFrame, volume As PrismClipVolume)
        _project = project
        _lineGroups = project.Lineas.Groups.Count
        _drawCount = project.DrawItemCount
        _previousSelection = project.SelectedEntities.ToArray()

        ' A layer clip command is created only when the clip yields at least one layer entry.
        ' Otherwise _capas stays Nothing and Apply skips it.
        Dim capasSnapshot = GeometryClipService.BuildClippedCapas(project, volume, ClipKeepMode.Inside, False)
        If capasSnapshot.Count > 0 Then
            _capas = New ClipCapasCommand(project, capasSnapshot, Description)
        End If

        ' The before state keeps whatever the project's list properties return at this moment.
        _before = New State With {
            .Lines = project.Lineas.Segments,
            .Surfaces = project.Superficies.Segments,
            .Points = project.Puntos.Points,
            .Notes = project.Notas.Notes,
            .Blocks = project.Bloques.Blocks,
            .Holes = project.Sondeos.Sondeos,
            .Vertices = project.Triangulos.Vertices,
            .Triangles = project.Triangulos.Triangles
        }

        Dim triangles = GeometryClipService.BuildClippedTriangles(project, volume, ClipKeepMode.Inside, False)
        _after = New State With {
            .Lines = GeometryClipService.BuildClippedLines(project, volume, ClipKeepMode.Inside, False, -1),
            .Surfaces = GeometryClipService.BuildClippedSurfaces(project, volume, ClipKeepMode.Inside, False),
            .Points = GeometryClipService.BuildClippedPoints(project, volume, ClipKeepMode.Inside, False),
            .Blocks = GeometryClipService.BuildClippedBlocks(project, volume, ClipKeepMode.Inside, False),
            .Holes = GeometryClipService.BuildClippedSondeos(project, volume, ClipKeepMode.Inside, False, True),
            .Vertices = triangles.Vertices,
            .Triangles = triangles.Triangles,
            .Notes = project.Notas.Notes.Where(
                Function(note)
                    ' A note stays when its group is deleted, hidden or inactive, which leaves it
                    ' untouched, or when its position lies inside the volume. Every other note is
                    ' dropped.
                    Dim group = project.Notas.Groups(note.GroupIndex)
                    Return group.Deleted OrElse Not group.Visible OrElse Not group.Active OrElse
                           volume.Contains(note.Position)
                End Function).ToList()
        }

        ' Line profiles come from visible, active triangle groups only.
        Dim seen = project.Lineas.Groups.Select(Function(group) group.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
        ' The name set starts with the existing line group names and is shared by both loops, so
        ' profile names stay unique across meshes, surfaces and current groups.
        For i = 0 To project.Triangulos.Groups.Count - 1
            Dim meshGroup = project.Triangulos.Groups(i)
            If meshGroup.Deleted OrElse Not meshGroup.Visible OrElse Not meshGroup.Active Then Continue For

            AddProfile(GalvaRo.Sections.SectionProfiles.FromTriangles(frame,
                project.Triangulos.GetTrianglesOfGroup(i),
                project.Triangulos.Vertices, Nothing),
                meshGroup.Name, "T3", meshGroup.ColorArgb, seen)
        Next

        ' Surface intersections use surfaces marked for rendering.
        For i = 0 To project.Superficies.Groups.Count - 1
            Dim surface = project.Superficies.Groups(i)
            If surface.Deleted OrElse Not surface.Visible OrElse Not surface.Active OrElse
               Not surface.RenderFlag Then
                Continue For
            End If

            AddProfile(GalvaRo.Sections.SectionProfiles.FromSurface(frame,
                project.Superficies.GetSegmentsOfGroup(i), Nothing),
                surface.Name, "SUP", surface.ColorArgb, seen)
        Next
    End Sub

    Private Sub AddProfile(segments As List(Of LineSegment), source As String, kind As String,
                           argb As Integer, names As HashSet(Of String))
        ' An empty intersection creates no group and adds nothing to the selection.
        If segments.Count = 0 Then Return

        Dim baseName = LocalizationService.T("Sections", "Profile", source, kind)
        Dim name = baseName, n = 2
        ' HashSet.Add returns False for a name already taken, so numbering starts at 2, for
        ' example "X", "X (2)", "X (3)".
        While Not names.Add(name)
            name = baseName & " (" & n & ")" : n += 1
        End While

        ' This index predicts where Execute will place the group, because profiles are appended in
        ' order after _lineGroups existing groups. With 5 line groups, the third profile becomes
        ' group 7.
        Dim groupIndex = _lineGroups + _profiles.Count
        _profiles.Add(New LineGroup With {
            .Name = name,
            .ColorArgb = argb,
            .LineWidth = 2,
            .IsSection = True
        })

        For Each segment In segments
            ' The segments are retargeted to the new group and coloured like their source, then
            ' added to the after state's line list.
            segment.GroupIndex = groupIndex
            segment.ColorArgb = argb
            _after.Lines.Add(segment)
        Next
        _selection.Add(New EntityRef With {.Tipo = TipoEntidad.Linea, .GroupIndex = groupIndex})
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        Try
            ' Profile groups must exist before Apply. Otherwise Reindex would find segments whose
            ' group index exceeds the group count and would fail.
            _project.Lineas.Groups.AddRange(_profiles)
            Apply(_after)
            For Each ref In _selection
                _project.EnsureDrawItem(ref.Tipo, ref.GroupIndex)
            Next
            _project.SetSelection(_selection)
        Catch
            ' A failure part way through restores the before state and selection, then rethrows.
            RemoveProfiles()
            Apply(_before)
            _project.SetSelection(_previousSelection)
            Throw
        End Try
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        ' Profiles are removed before Apply, so the group count again matches the before lines
        ' during reindexing.
        RemoveProfiles()
        Apply(_before)
        _project.SetSelection(_previousSelection)
    End Sub

    Private Sub RemoveProfiles()
        ' This removes every line group and draw item appended since construction, relying on the
        ' counts recorded then.
        _project.Lineas.Groups.RemoveRange(_lineGroups, _project.Lineas.Groups.Count - _lineGroups)
        _project.RemoveDrawItemsFrom(_drawCount)
    End Sub

    Private Sub Apply(state As State)
        ' The layer clip applies its clipped form only when the after state is being applied.
        _capas?.Apply(ReferenceEquals(state, _after), False)

        ' Copies are assigned, so later edits to the project's lists do not alter either stored
        ' state.
        _project.Lineas.Segments = New List(Of LineSegment)(state.Lines)
        _project.Superficies.Segments = New List(Of SurfaceSegment)(state.Surfaces)
        _project.Puntos.Points = New List(Of PointEntity)(state.Points)
        _project.Notas.Notes = New List(Of NoteEntity)(state.Notes)
        _project.Bloques.Blocks = New List(Of BlockEntity)(state.Blocks)
        _project.Sondeos.Sondeos = New List(Of Sondeo)(state.Holes)
        _project.Triangulos.Vertices = New List(Of TriVertex)(state.Vertices)
        _project.Triangulos.Triangles = New List(Of Triangle)(state.Triangles)
        ' Rebuild each group's range in the corresponding flat list.
        Reindex(state.Lines, _project.Lineas.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    _project.Lineas.Groups(i).StartIndex = start
                    _project.Lineas.Groups(i).Count = count
                End Sub)
        Reindex(state.Surfaces, _project.Superficies.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    _project.Superficies.Groups(i).StartIndex = start
                    _project.Superficies.Groups(i).Count = count
                End Sub)
        Reindex(state.Points, _project.Puntos.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    _project.Puntos.Groups(i).StartIndex = start
                    _project.Puntos.Groups(i).Count = count
                End Sub)
        ' Point statistics are recomputed after the point ranges are set.
        For i = 0 To _project.Puntos.Groups.Count - 1
            PointDisplay.Statistics(_project.Puntos.Groups(i), _project.Puntos.GetPointsOfGroup(i))
        Next
        Reindex(state.Notes, _project.Notas.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    _project.Notas.Groups(i).StartIndex = start
                    _project.Notas.Groups(i).Count = count
                End Sub)
        Reindex(state.Blocks, _project.Bloques.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    _project.Bloques.Groups(i).StartIndex = start
                    _project.Bloques.Groups(i).Count = count
                End Sub)
        Reindex(state.Holes, _project.Sondeos.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    _project.Sondeos.Groups(i).StartIndex = start
                    _project.Sondeos.Groups(i).Count = count
                End Sub)
        Reindex(state.Triangles, _project.Triangulos.Groups.Count, Function(s) s.GroupIndex,
                Sub(i, start, count)
                    Dim triangleGroup = _project.Triangulos.Groups(i)
                    triangleGroup.StartIndex = start
                    triangleGroup.Count = count
                    ' Triangle groups also invalidate their mesh, since their ranges may have
                    ' changed.
                    triangleGroup.InvalidateMesh()
                End Sub)
        ' Bounds are recalculated last, once all lists and ranges are current.
        _project.RecalcularLimites3D()
    End Sub

    ''' <summary>
    ''' This assumes each group's items are contiguous in the list. The range starts at the group's
    ''' first item and spans its total count. Groups with no items get start 0 and count 0. For
    ''' example, group indexes [0,0,2,2,2] with 3 groups give (0,2), (0,0) and (2,3). An item whose
    ''' group index is at least the group count throws.
    ''' </summary>
    Private Shared Sub Reindex(Of T)(items As List(Of T), groups As Integer, groupOf As Func(Of T, Integer),
                                    setRange As Action(Of Integer, Integer, Integer))
        Dim starts(groups - 1) As Integer
        Dim counts(groups - 1) As Integer
        For i = 0 To items.Count - 1
            Dim groupIndex = groupOf(items(i))
            If counts(groupIndex) = 0 Then starts(groupIndex) = i
            counts(groupIndex) += 1
        Next

        For groupIndex = 0 To groups - 1
            setRange(groupIndex, starts(groupIndex), counts(groupIndex))
        Next
    End Sub
End Class
