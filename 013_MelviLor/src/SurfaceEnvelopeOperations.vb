' Prepares surface or triangle groups as inputs to an envelope computation and writes the computed
' result back into the project. Sources and Available decide which groups qualify. Capture reads a
' group's geometry on the calling thread and returns a factory that builds projection faces later,
' with optional cleanup, a surface-height check and a constrained triangulation.
' CaptureSurfaceResults likewise returns an action that clips the source surface segments against
' a finished result. AddResult then adds the result as new groups inside one composite undoable
' command, and if anything throws it trims every touched collection back to its recorded size.
Option Strict On
Option Explicit On

Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Models
Imports GarmeRen
Imports MelviLor.ModeloGeometria

Public NotInheritable Class SurfaceEnvelopeOperations

  ''' <summary>
  ''' Largest Z spread allowed among surface points that share a rounded XY position before the
  ''' surface counts as having vertical faces; the same value is passed to
  ''' RetainedSurfaceSegments.Clip.
  ''' </summary>
  Private Const SurfaceHeightNoiseTolerance As Double = 0.00001

  ''' <summary>Lists visible surface/triangulation groups valid for envelope calculation.</summary>
  Public Shared Function Sources(project As ProyectoGeom) As List(Of EntityRef)
    ' Surface groups are listed first, then triangle groups, each kind in index order.
    Dim result As New List(Of EntityRef)()
    For Each kind In {TipoEntidad.Superficie, TipoEntidad.Triangulo}
      For idx As Integer = 0 To project.GetGroups(kind).Count - 1
        Dim ref = New EntityRef() With {.Tipo = kind, .GroupIndex = idx}
        ' A group is listed only when it passes Available and is also visible.
        If Available(project, ref) AndAlso project.GetGroup(kind, idx).Visible Then result.Add(ref)
      Next
    Next
    Return result
  End Function

  ''' <summary>Validates a source reference without changing the project.</summary>
  Public Shared Function Available(project As ProyectoGeom, reference As EntityRef) As Boolean
    ' Only Superficie and Triangulo references can be sources; every other kind is rejected.
    If reference.Tipo <> TipoEntidad.Superficie AndAlso reference.Tipo <> TipoEntidad.Triangulo Then Return False
    ' A missing or deleted group is rejected before its collection is indexed below.
    If project.GetGroup(reference.Tipo, reference.GroupIndex) Is Nothing OrElse project.GetGroup(reference.Tipo, reference.GroupIndex).Deleted Then Return False
    ' An existing group with no elements still fails, so empty groups never reach the
    ' triangulation.
    If reference.Tipo = TipoEntidad.Superficie Then Return project.Superficies.Groups(reference.GroupIndex).Count > 0
    Return project.Triangulos.Groups(reference.GroupIndex).Count > 0
  End Function

  ''' <summary>Captures source geometry on the UI thread and returns a CPU-only factory.</summary>
  Public Shared Function Capture(project As ProyectoGeom, reference As EntityRef,
                                 Optional clean As Boolean = False, Optional report As Action(Of GeometryCleanupReport) = Nothing,
                                 Optional cancellation As Threading.CancellationToken = Nothing,
                                 Optional progress As IProgress(Of TriangulationProgress) = Nothing) As Func(Of ProjectionFace())
    ' Invalid sources fail here on the calling thread, before any factory is returned.
    If Not Available(project, reference) Then Throw New ArgumentException("EmptySource")
    If reference.Tipo = TipoEntidad.Triangulo Then
      Dim faces As New List(Of ProjectionFace)()
      Dim invalidFaces As Integer = 0
      ' The project lock is held only while reading vertex positions, so the returned factory
      ' works on its own list of faces.
      SyncLock project.SyncGeom
        For Each tri In project.Triangulos.GetTrianglesOfGroup(reference.GroupIndex)
          Dim vertices = {tri.V0, tri.V1, tri.V2}
          ' A triangle whose vertex index is out of range throws when clean is False; with clean
          ' on it is skipped and counted instead.
          If vertices.Any(Function(i) i < 0 OrElse i >= project.Triangulos.Vertices.Count) Then
            If Not clean Then Throw New ArgumentException("InvalidGeometry")
            invalidFaces += 1
          Else
            faces.Add(New ProjectionFace(project.Triangulos.Vertices(tri.V0).Position, project.Triangulos.Vertices(tri.V1).Position, project.Triangulos.Vertices(tri.V2).Position))
          End If
        Next
      End SyncLock
      ' The array is captured by the closure, so the factory does not read the project again.
      Dim rawFaces = faces.ToArray()
      Return Function()
               cancellation.ThrowIfCancellationRequested()
               ' Progress is reported before the clean check, so it is sent even when the raw
               ' faces are returned unchanged.
               progress?.Report(New TriangulationProgress("Cleaning", 0, rawFaces.Length))
               If Not clean Then Return rawFaces
               ' The count of skipped faces is passed in so the cleanup report can include them;
               ' 1e-8 is the cleanup tolerance.
               Dim result As CleanedSurfaceFaces = SurfaceGeometryCleanup.Faces(rawFaces, cancellation, invalidFaces, 0.00000001, Nothing, Nothing)
               report?.Invoke(result.Report)
               Return result.Faces
             End Function
    End If

    ' For surfaces the segments are fetched here, before the factory runs, and the closure reuses
    ' this list.
    Dim segments As List(Of TriSegment) = ProyectoTriangulationSource.GetSegmentsFromSurfaceGroup(project, reference.GroupIndex)
    Return Function()
      ' The worker has no UI; it converts the snapshot, cleans it, keeps unique edge points,
      ' validates surface height and builds one projected constrained triangulation.
             cancellation.ThrowIfCancellationRequested()
             progress?.Report(New TriangulationProgress("Cleaning", 0, segments.Count))

             ' Optionally clean near-coincident segment endpoints before extracting boundary points.
             ' Clean the raw edge graph before extracting boundary points. Deduplication is useful
             ' for adjacent surfaces that share edges, but it must not preempt graph cleanup.
             Dim workSegments = segments
             ' Cleanup works on LineSegment and Point3D, so segments are converted before the call
             ' and converted back to TriSegment afterwards.
             If clean Then
               Dim cleaned As CleanedSurfaceSegments = SurfaceGeometryCleanup.Segments(
                   segments.Select(Function(s) New LineSegment() With {
                     .StartPoint = New Point3D(s.P0.X, s.P0.Y, s.P0.Z),
                     .EndPoint = New Point3D(s.P1.X, s.P1.Y, s.P1.Z)}),
                   cancellation, 0.00000001)
               report?.Invoke(cleaned.Report)
               workSegments = cleaned.Segments _
                   .Select(Function(s) New TriSegment(
                       New TriPoint(s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z),
                       New TriPoint(s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z))) _
                   .ToList()
             End If

             ' Maps each XY position, rounded to 8 decimals, to the lowest and highest Z seen
             ' there, so shared edge endpoints become one key.
             Dim points As New Dictionary(Of (Double, Double), (Double, Double))()
             Dim processed As Integer = 0
             For Each seg In workSegments
               cancellation.ThrowIfCancellationRequested()
               ' Because processed starts at 0 and 8191 is a bit mask, progress is sent at
               ' segments 0, 8192, 16384 and so on.
               If (processed And 8191) = 0 Then progress?.Report(New TriangulationProgress("Bounds", processed, workSegments.Count))
               processed += 1
               For Each p In {seg.P0, seg.P1}
                 ' Any coordinate that fails IsFinite stops the run, whether or not clean is set.
                 If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) OrElse Not IsFinite(p.Z) Then Throw New ArgumentException("InvalidGeometry")
                 ' Example: (1.000000001, 2, 5.0) and (1.0, 2, 5.00002) both round to key (1.0,
                 ' 2.0).
                 Dim key = (Math.Round(p.X, 8), Math.Round(p.Y, 8))
                 Dim zRange As (Double, Double)
                 Dim lo = p.Z, hi = p.Z
                 If points.TryGetValue(key, zRange) Then
                   lo = Math.Min(lo, zRange.Item1)
                   hi = Math.Max(hi, zRange.Item2)
                 End If
                 ' In that example the spread is 0.00002, which exceeds 0.00001, so the surface is
                 ' rejected as VerticalFaces.
                 If hi - lo > SurfaceHeightNoiseTolerance Then Throw New ArgumentException("VerticalFaces")
                 points(key) = (lo, hi)
               Next
             Next
             ' Fewer than three distinct XY positions cannot form a triangle, so the source is
             ' reported as empty.
             If points.Count < 3 Then Throw New ArgumentException("EmptySource")

             ' The segments returned by the source already contain every group vertex,
             ' including isolated and non-contiguous vertices. Constrain the projected point set
             ' to those segments so invalid long-gap triangles cannot cross vertex islands.
             Dim result As TriangulationResult = New PointCloudTriangulator().TriangulateSurfaceConstrained(
             workSegments, New TriangulationOptions() With {.Mode = TriangulationMode.SurfaceConstrained},
             cancellation, progress)
             ' Triangle index triples are mapped back to vertex positions to build one
             ' ProjectionFace per triangle.
             Dim toPoint As Func(Of TriPoint, Point3D) = Function(pt) New Point3D(pt.X, pt.Y, pt.Z)
             Dim faces As ProjectionFace() = result.Triangles _
              .Select(Function(t) New ProjectionFace(toPoint(result.Vertices(t.Item1)),
                                                     toPoint(result.Vertices(t.Item2)),
                                                     toPoint(result.Vertices(t.Item3)))).ToArray()
             ' Without clean the triangulated faces are returned unchanged.
             If Not clean Then Return faces

             ' Apply the shared degenerate-face policy after triangulation.
             Dim cleanedFaces As CleanedSurfaceFaces = SurfaceGeometryCleanup.Faces(faces, cancellation, 0, 0.00000001, Nothing, Nothing)
             report?.Invoke(cleanedFaces.Report)
             Return cleanedFaces.Faces
           End Function
  End Function

  ''' <summary>Returns the deferred result-clipping action for the two selected sources.</summary>
  Public Shared Function CaptureSurfaceResults(project As ProyectoGeom, first As EntityRef, second As EntityRef) As Action(Of SurfaceEnvelopeResult, Threading.CancellationToken)
    ' Keyed by slot, 0 for first and 1 for second; triangle sources get no entry and so are never
    ' clipped.
    Dim segments As New Dictionary(Of Integer, SurfaceSegment())()
    SyncLock project.SyncGeom
      For i As Integer = 0 To 1
        Dim ref = If(i = 0, first, second)
        ' Segments are copied to arrays while the lock is held, so the returned action does not
        ' read the project's lists.
        If ref.Tipo = TipoEntidad.Superficie Then segments.Add(i, project.Superficies.GetSegmentsOfGroup(ref.GroupIndex).ToArray())
      Next
    End SyncLock
    ' The action fills result.SourceSurfaceSegments, and AddResult later uses those entries
    ' instead of clipping again.
    Return Sub(result, cancellation)
             For Each kv In segments
               result.SourceSurfaceSegments(kv.Key) = RetainedSurfaceSegments.Clip(result, kv.Key, kv.Value, cancellation, SurfaceHeightNoiseTolerance)
             Next
           End Sub
  End Function

  ''' <summary>Commits the result groups as one undoable command, optionally hiding the sources.</summary>
  Public Shared Function AddResult(project As ProyectoGeom, result As SurfaceEnvelopeResult,
                                   first As EntityRef, second As EntityRef,
                                   name As String, contactName As String, hideSources As Boolean, description As String,
                                   Optional modelColorArgb As Integer? = Nothing) As Integer
    ' Both checks run before anything in the project changes, so a failure here needs no rollback.
    If result.Triangles.Count = 0 Then Throw New ArgumentException("EmptyResult")
    If Not Available(project, first) OrElse Not Available(project, second) Then Throw New ArgumentException("EmptySource")
    Dim sources = {project.GetGroup(first.Tipo, first.GroupIndex), project.GetGroup(second.Tipo, second.GroupIndex)}.ToList()
    ' Saved so the catch block can restore source visibility if hiding had already taken effect.
    Dim originalVisibility = sources.Select(Function(g) g.Visible).ToArray()
    Dim tri = project.Triangulos, lines = project.Lineas, surfaces = project.Superficies
    ' These counts mark where each collection ended before this call; rollback removes everything
    ' added after them.
    Dim triGroupCount = tri.Groups.Count
    Dim triVertexCount = tri.Vertices.Count
    Dim triangleCount = tri.Triangles.Count
    Dim lineGroupCount = lines.Groups.Count
    Dim lineSegmentCount = lines.Segments.Count
    Dim drawItemCount = project.DrawItemCount
    Dim surfaceGroupCount = surfaces.Groups.Count
    Dim surfaceSegmentCount = surfaces.Segments.Count

    ' Returned to the caller, and stays -1 if no triangle group is created.
    Dim firstResultGroup = -1
    Dim added As New List(Of EntityRef)()
    Try
      Dim groups As New List(Of IEntityGroup)()
      Dim originals = {first, second}
      For source = 0 To 1
        ' Result triangles carry the slot of the source they came from, so each source gets its
        ' own triangle group.
        Dim triangles = result.Triangles.Where(Function(t) t.Source = source).ToArray()
        If triangles.Length = 0 Then Continue For
        ' For example, name "Env" and source group "Terrain" give "Env — Terrain", and UniqueName
        ' may add " (2)".
        Dim groupName = name & " — " & sources(source).Name
        Dim triIdx = tri.AddGroup(UniqueName(project.GetGroups(TipoEntidad.Triangulo), groupName))
        If firstResultGroup < 0 Then firstResultGroup = triIdx
        Dim g = tri.Groups(triIdx)
        ' An explicit model colour wins; otherwise the colour comes from the group's new index.
        g.ColorArgb = If(modelColorArgb.HasValue, modelColorArgb.GetValueOrDefault(), TriangulationColors.ForGroup(triIdx))
        g.EdgeColorArgb = g.ColorArgb : g.IsSection = False : g.Suavizado = False : g.SmoothingMode = TriangleSmoothingMode.None
        ' Maps result vertex indices to new project vertices, so a vertex shared by triangles in
        ' this group is added only once.
        Dim vertices As New Dictionary(Of Integer, Integer)()
        For Each tr In triangles
          For Each v In {tr.A, tr.B, tr.C}
            If Not vertices.ContainsKey(v) Then vertices.Add(v, tri.AddVertex(result.Vertices(v), 0, 0.0F))
          Next
          tri.AddTriangleToGroup(triIdx, vertices(tr.A), vertices(tr.B), vertices(tr.C), g.ColorArgb, -1L, Nothing, 0)
        Next
        project.UpdateTriangleSunShading(triIdx)
        project.EnsureDrawItem(TipoEntidad.Triangulo, triIdx)
        groups.Add(g) : added.Add(New EntityRef() With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = triIdx})
        If originals(source).Tipo = TipoEntidad.Superficie Then
          Dim clipped As List(Of SurfaceSegment) = Nothing
          ' If the deferred clipping action did not run, clipping happens here without
          ' cancellation.
          If Not result.SourceSurfaceSegments.TryGetValue(source, clipped) Then
            clipped = RetainedSurfaceSegments.Clip(result, source, surfaces.GetSegmentsOfGroup(originals(source).GroupIndex), Nothing, SurfaceHeightNoiseTolerance)
          End If
          ' Continue skips only the surface boundary; the triangle group above has already been
          ' added and stays.
          If clipped.Count = 0 Then Continue For

          ' Result boundaries are Surface segments, but persistence clears empty Surface groups.
          ' The Add commands created during this loop must reference those live objects; an
          ' orphan AddSegmentToGroup call would mutate the undone carcass instead.
          Dim surfaceIdx = surfaces.AddGroup(UniqueName(project.GetGroups(TipoEntidad.Superficie), groupName), 0L)
          Dim surfaceGroup = surfaces.Groups(surfaceIdx), surfaceSource = surfaces.Groups(originals(source).GroupIndex)
          ' The new surface group copies line style, section, 2D flag and Cota2D from its source
          ' surface group, and its colour unless a model colour is given.
          surfaceGroup.ColorArgb = If(modelColorArgb.HasValue, modelColorArgb.GetValueOrDefault(), surfaceSource.ColorArgb) : surfaceGroup.LineType = surfaceSource.LineType : surfaceGroup.LineWidth = surfaceSource.LineWidth : surfaceGroup.IsSection = surfaceSource.IsSection : surfaceGroup.Is2D = surfaceSource.Is2D : surfaceGroup.Cota2D = surfaceSource.Cota2D
          For Each s In clipped
            ' A model colour is written onto the clipped segment objects themselves before they
            ' are added.
            If modelColorArgb.HasValue Then s.ColorArgb = modelColorArgb.Value
            surfaces.AddSegmentToGroup(surfaceIdx, s)
          Next
          project.EnsureDrawItem(TipoEntidad.Superficie, surfaceIdx)
          groups.Add(surfaceGroup)
        End If
      Next
      ' Contact segments go into one new line group, drawn magenta at width 2.
      If result.Contact.Count > 0 Then
        Dim contactIdx = lines.AddGroup(UniqueName(project.GetGroups(TipoEntidad.Linea), contactName))
        Dim contact As LineGroup = lines.Groups(contactIdx)
        contact.ColorArgb = Color.Magenta.ToArgb() : contact.LineWidth = 2
        For Each s In result.Contact
          s.ColorArgb = contact.ColorArgb : s.LineWidth = 2
          lines.AddSegmentToGroup(contactIdx, s)
        Next
        project.EnsureDrawItem(TipoEntidad.Linea, contactIdx)
        groups.Add(contact)
      End If

      ' Every created group goes into a single add command, so one undo removes the whole result.
      Dim commands As New List(Of IEditCommand) From {New AddEntitiesCommand(project, groups, description)}
      ' Hiding uses indices 0 and 1 of sources and sets Visible to False; as part of the
      ' composite, undo also makes the sources visible again.
      If hideSources Then commands.Add(New GroupPropertyChangeCommand(Of Boolean)(project, sources, {0, 1},
        Function(g) g.Visible, Sub(g, value) g.Visible = value, False, description))
      ' The composite is executed before it is registered, so a failure in Execute lands in the
      ' catch block and nothing is recorded.
      Dim composite As New CompositeCommand(commands, description) : composite.Execute() : project.RegistrarComandoEjecutado(composite)
    Catch
      ' Rollback restores visibility, truncates every list to its recorded size and removes the
      ' new draw items, then rethrows the original exception.
      For i As Integer = 0 To sources.Count - 1
        sources(i).Visible = originalVisibility(i)
      Next
      tri.Groups.RemoveRange(triGroupCount, tri.Groups.Count - triGroupCount)
      tri.Vertices.RemoveRange(triVertexCount, tri.Vertices.Count - triVertexCount)
      tri.Triangles.RemoveRange(triangleCount, tri.Triangles.Count - triangleCount)
      lines.Groups.RemoveRange(lineGroupCount, lines.Groups.Count - lineGroupCount)
      lines.Segments.RemoveRange(lineSegmentCount, lines.Segments.Count - lineSegmentCount)
      surfaces.Groups.RemoveRange(surfaceGroupCount, surfaces.Groups.Count - surfaceGroupCount)
      surfaces.Segments.RemoveRange(surfaceSegmentCount, surfaces.Segments.Count - surfaceSegmentCount)
      project.RemoveDrawItemsFrom(drawItemCount)
      Throw
    End Try
    ' Only triangle groups are selected; surface and contact groups are added but left out of the
    ' selection.
    project.SetSelection(added) : project.NotifyProyectoModificado() : Return firstResultGroup
  End Function

  ''' <summary>
  ''' Names are compared case-insensitively; if "A" and "a (2)" both exist, "A" becomes "A (3)".
  ''' </summary>
  Private Shared Function UniqueName(groups As IEnumerable(Of IEntityGroup), name As String) As String
    Dim names = groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
    Dim result = name, suffix = 2
    While names.Contains(result)
      result = name & " (" & suffix & ")" : suffix += 1
    End While
    Return result
  End Function
End Class
