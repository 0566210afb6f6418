' Turns boreholes and surfaces from the shared project into plain snapshots that lithology
' modelling can work on, and adds the model it produces back into the project as a block group.
' Every read of project data happens under project.SyncGeom, and any hole that fails Available
' aborts the read with an ArgumentException. CaptureUpperLimit records a surface and its geometry,
' and UpperLimitSnapshot.Matches later checks that the surface is unchanged. CaptureTraces,
' Capture and CaptureImplicit turn holes into segments, and AddResult writes the finished blocks
' with an undo command and a rollback if a step fails.
Imports GalvaRo.Blocks
Imports GarmeRen
Public NotInheritable Class LithologyModelOperations
    ''' <summary>
    ''' Holds a limiting surface as it was when captured, so that a later call can tell whether the
    ''' project has changed it since then.
    ''' </summary>
    Public Class UpperLimitSnapshot
        Public Reference As EntityRef
        Public Group As IEntityGroup
        Public Prepare As Func(Of GalvaRo.Lines.ProjectionFace())
        Friend Faces As GalvaRo.Lines.ProjectionFace()
        Friend Edges As (Point3D, Point3D)()
        ''' <summary>
        ''' Returns True only if the project is still open, the same group object is still at that
        ''' index, the surface is still available and visible, and its geometry equals the captured
        ''' geometry element by element and in the same order.
        ''' </summary>
        Public Function Matches(project As ProyectoGeom) As Boolean
            SyncLock project.SyncGeom
                If project.IsDisposed OrElse Not ReferenceEquals(Group, project.GetGroup(Reference.Tipo, Reference.GroupIndex)) OrElse
                        Not SurfaceEnvelopeOperations.Available(project, Reference) OrElse Not Group.Visible Then Return False
                ' Triangle surfaces are compared through their captured faces, and any other kind
                ' through the ordered start and end points of its segments.
                If Faces IsNot Nothing Then Return Faces.SequenceEqual(ClosedTriangleVolumeOperations.Capture(project, Reference))
                Return Edges.SequenceEqual(project.Superficies.GetSegmentsOfGroup(Reference.GroupIndex).Select(Function(s) (s.StartPoint, s.EndPoint)))
            End SyncLock
        End Function
    End Class
    ''' <summary>
    ''' Throws an ArgumentException holding "ChangedUpperSurface" when the surface is gone or
    ''' hidden, and wraps any ArgumentException raised while capturing as "InvalidUpperSurface".
    ''' </summary>
    Public Shared Function CaptureUpperLimit(project As ProyectoGeom,
                                             reference As EntityRef,
                                             cancellation As System.Threading.CancellationToken) As UpperLimitSnapshot
        SyncLock project.SyncGeom
            If project.IsDisposed OrElse Not SurfaceEnvelopeOperations.Available(project, reference) OrElse
                    Not project.GetGroup(reference.Tipo, reference.GroupIndex).Visible Then Throw New ArgumentException("ChangedUpperSurface")
            ' The availability check sits above this Try, so its exception is not wrapped.
            Try
                Dim res As New UpperLimitSnapshot() With {
                    .Reference = reference, .Group = project.GetGroup(reference.Tipo, reference.GroupIndex),
                    .Prepare = SurfaceEnvelopeOperations.Capture(project, reference, False, Nothing, cancellation, Nothing)}
                ' Exactly one of Faces or Edges is filled, and Matches depends on that to pick its
                ' comparison.
                If reference.Tipo = TipoEntidad.Triangulo Then
                    res.Faces = ClosedTriangleVolumeOperations.Capture(project, reference)
                Else
                    res.Edges = project.Superficies.GetSegmentsOfGroup(reference.GroupIndex).Select(
                        Function(s) (s.StartPoint, s.EndPoint)).ToArray()
                End If
                Return res
            Catch ex As ArgumentException
                Throw New ArgumentException("InvalidUpperSurface", ex)
            End Try
        End SyncLock
    End Function
    ''' <summary>
    ''' Builds the drawable path of each distinct hole, coloured by its group, and returns all of
    ''' them in one flat array.
    ''' </summary>
    Public Shared Function CaptureTraces(project As ProyectoGeom, holes As IEnumerable(Of Sondeo)) As LineSegment()
        Dim res As New List(Of LineSegment)
        SyncLock project.SyncGeom
            For Each hole As Sondeo In holes.Distinct()
                If Not Available(project, hole) Then Throw New ArgumentException("ChangedSource")
                Dim g = project.Sondeos.Groups(hole.GroupIndex)
                ' A group colour of zero means none is set, so orange is used in its place.
                Dim defaultColor As Integer = If(g.ColorArgb <> 0, g.ColorArgb, Color.Orange.ToArgb())
                ' Stored 3D points are used when there are at least two of them; otherwise the
                ' path is computed from the collar and the deviations.
                Dim points As List(Of Point3D) = If(hole.Puntos3D.Count >= 2, hole.Puntos3D, SondeoTrajectory.Calculate(hole.X0, hole.Y0, hole.Z0, hole.Desviaciones, False))
                ' Drops any segment that has a non-finite coordinate or whose two end points are
                ' equal, so the result never holds a zero-length segment.
                Dim AddSegment As Action(Of Point3D, Point3D) = Sub(a As Point3D, b As Point3D)
                                                                    If IsFinite(a.X) AndAlso IsFinite(a.Y) AndAlso IsFinite(a.Z) AndAlso IsFinite(b.X) AndAlso IsFinite(b.Y) AndAlso IsFinite(b.Z) AndAlso Not a.Equals(b) Then
                                                                        res.Add(New LineSegment() With {.StartPoint = a, .EndPoint = b, .ColorArgb = defaultColor, .GroupIndex = hole.GroupIndex})
                                                                    End If
                                                                End Sub
                ' For example, 4 path points give up to 3 segments: 0-1, 1-2 and 2-3.
                If points.Count >= 2 Then
                    For i = 1 To points.Count - 1
                        AddSegment(points(i - 1), points(i))
                    Next
                Else
                    ' With no usable path, the start and end points of the lithology, zone and
                    ' assay intervals are drawn instead.
                    For Each iv In hole.Lithologias.Concat(hole.Zonas)
                        AddSegment(iv.PuntoInicio, iv.PuntoFin)
                    Next
                    For Each iv In hole.Assays
                        AddSegment(iv.PuntoInicio, iv.PuntoFin)
                    Next
                End If
            Next
        End SyncLock
        Return res.ToArray()
    End Function
    ''' <summary>
    ''' True only when the project is open and the hole is non-null, active and in the project's
    ''' hole list, and its group index is in range and that group is not deleted, is active and is
    ''' visible.
    ''' </summary>
    Public Shared Function Available(project As ProyectoGeom, hole As Sondeo) As Boolean
        Return project IsNot Nothing AndAlso Not project.IsDisposed AndAlso hole IsNot Nothing AndAlso hole.Active AndAlso
               project.Sondeos.Sondeos.Contains(hole) AndAlso hole.GroupIndex >= 0 AndAlso hole.GroupIndex < project.Sondeos.Groups.Count AndAlso
               Not project.Sondeos.Groups(hole.GroupIndex).Deleted AndAlso project.Sondeos.Groups(hole.GroupIndex).Active AndAlso project.Sondeos.Groups(hole.GroupIndex).Visible
    End Function
    ''' <summary>
    ''' Uses the same hole and group tests as Available but skips the list membership test. Where is
    ''' lazy, so the filter runs when the caller enumerates the result and not under SyncGeom.
    ''' </summary>
    Public Shared Function EligibleHoles(project As ProyectoGeom) As IEnumerable(Of Sondeo)
        If project Is Nothing OrElse project.IsDisposed Then Return Enumerable.Empty(Of Sondeo)()
        Return project.Sondeos.Sondeos.Where(Function(h) h IsNot Nothing AndAlso h.Active AndAlso h.GroupIndex >= 0 AndAlso
                    h.GroupIndex < project.Sondeos.Groups.Count AndAlso Not project.Sondeos.Groups(h.GroupIndex).Deleted AndAlso
                    project.Sondeos.Groups(h.GroupIndex).Active AndAlso project.Sondeos.Groups(h.GroupIndex).Visible)
    End Function
    ''' <summary>
    ''' Zones stored on the hole win. Otherwise they are read from the group's data source, and a
    ''' group with no such source gives an empty array.
    ''' </summary>
    Public Shared Function ZoneIntervals(project As ProyectoGeom, hole As Sondeo) As SondeoIntervalo()
        If hole.Zonas.Count > 0 Then Return hole.Zonas.ToArray()
        Dim ctx = TryCast(project.Sondeos.Groups(hole.GroupIndex).DataSourceContext, RMFreeCore.Models.SondeoDataSourceContext)
        If ctx Is Nothing Then Return New SondeoIntervalo() {}
        Dim holeIndex As Integer
        ' The data source is queried by the hole's Id read as an invariant integer, so an Id that
        ' is not a number is reported as a changed source.
        If Not Integer.TryParse(hole.Id, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, holeIndex) Then Throw New ArgumentException("ChangedSource")
        ' Any failure in the read or the conversion, ArgumentExceptions included, comes out as
        ' "ZoneReadFailed".
        Try
            Return ZoneIntervalsFromTable(RMFreeCore.Data.Factory.SondeoInformationService.ReadZoneIntersections(ctx, holeIndex, False))
        Catch ex As Exception
            Throw New ArgumentException("ZoneReadFailed", ex)
        End Try
    End Function
    ''' <summary>
    ''' Needs the columns DepthFrom, DepthTo and Zone. Every row gets the same fixed colour, and a
    ''' row with a null depth fails to convert.
    ''' </summary>
    Public Shared Function ZoneIntervalsFromTable(table As DataTable) As SondeoIntervalo()
        Return table.Rows.Cast(Of DataRow)().Select(
            Function(row) New SondeoIntervalo() With {
                .Desde = Convert.ToDouble(row("DepthFrom"), Globalization.CultureInfo.InvariantCulture),
                .Hasta = Convert.ToDouble(row("DepthTo"), Globalization.CultureInfo.InvariantCulture),
                .Valor = Convert.ToString(row("Zone"), Globalization.CultureInfo.InvariantCulture),
                .ColorArgb = -3827118}).ToArray()
    End Function
    Public Shared Function IntervalSegments(hole As Sondeo, rows As IEnumerable(Of SondeoIntervalo)) As List(Of LithologySegment)
        Return LithologyModel.FromBorehole(New Sondeo() With {
            .Active = hole.Active, .Id = hole.Id, .Nombre = hole.Nombre,
            .X0 = hole.X0, .Y0 = hole.Y0, .Z0 = hole.Z0,
            .Puntos3D = hole.Puntos3D, .Desviaciones = hole.Desviaciones,
            .Lithologias = rows.ToList()}, -1)
    End Function
    ''' <summary>
    ''' Turns each hole's intervals for the chosen field into segments and then gives every category
    ''' one case-insensitive colour.
    ''' </summary>
    Public Shared Function Capture(project As ProyectoGeom,
                                   holes As IEnumerable(Of Sondeo),
                                   field As String) As LithologySegment()
        Dim res As New List(Of LithologySegment)
        SyncLock project.SyncGeom
            For Each hole As Sondeo In holes.Distinct()
                If Not Available(project, hole) Then Throw New ArgumentException("ChangedSource")
                ' "@lithology" maps to -1 and "@zones" to -2. Any other name becomes -3 until it
                ' is resolved to the index of a non-numeric assay field.
                Dim fieldType = If(field = "@lithology", -1, If(field = "@zones", -2, -3))
                If fieldType = -3 Then
                    Dim tf = project.Sondeos.Groups(hole.GroupIndex).AssayFields.FirstOrDefault(
                        Function(f) Not f.IsNumeric AndAlso String.Equals(f.Name, field, StringComparison.OrdinalIgnoreCase))
                    ' A hole whose group has no such text field is skipped silently and does not
                    ' raise an error.
                    If tf Is Nothing Then Continue For
                    fieldType = project.Sondeos.Groups(hole.GroupIndex).AssayFields.IndexOf(tf)
                End If
                ' The key is the hole's position in the project's hole list, written with
                ' invariant digits, so it is only valid while that list keeps its order.
                Dim boreholeKey As String = project.Sondeos.Sondeos.IndexOf(hole).ToString(Globalization.CultureInfo.InvariantCulture)
                ' Each zone row is turned into segments on its own temporary hole, and the results
                ' are joined.
                Dim segments = If(fieldType = -2,
                    ZoneIntervals(project, hole).SelectMany(Function(row As SondeoIntervalo) IntervalSegments(hole, {row})),
                    LithologyModel.FromBorehole(hole, fieldType))
                res.AddRange(segments.Select(Function(s)
                                                 Dim argb As Integer = s.ColorArgb
                                                 ' A colour with a zero alpha byte is read as an OLE
                                                 ' colour. For example, 255 (&H000000FF) becomes
                                                 ' opaque red. For assay fields, a zero stays zero,
                                                 ' meaning no colour.
                                                 If (argb And &HFF000000) = 0 Then
                                                     If fieldType < 0 OrElse argb <> 0 Then argb = ColorTranslator.FromOle(argb).ToArgb()
                                                 End If
                                                 Return New LithologySegment(s.A, s.B, s.Category, argb, s.Borehole, boreholeKey)
                                             End Function))
            Next
        End SyncLock
        ' Thrown after the lock is released, when no hole gave any segment.
        If res.Count = 0 Then Throw New ArgumentException("NoIntervals")
        Dim colors = New Integer() {-3827118, -10380348, -6309788, -4357987, -7634758, -3109790, -10245732, -3687061}
        Dim palette = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Categories are walked in case-insensitive sorted order, so the fallback colours come out
        ' the same from run to run.
        For Each cat In res.Select(Function(s) s.Category).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase)
            ' The first non-zero colour seen for the category wins.
            Dim categoryColor = res.Where(Function(s) String.Equals(s.Category, cat, StringComparison.OrdinalIgnoreCase)).Select(Function(s) s.ColorArgb).FirstOrDefault(Function(c) c <> 0)
            ' Without a colour, the category takes the fallback at its sorted position modulo 8:
            ' with "clay" and "Sand" both uncoloured, clay gets colors(0) and Sand colors(1). The
            ' Or forces full opacity.
            palette.Add(cat, If(categoryColor = 0, colors(palette.Count Mod colors.Length), categoryColor) Or &HFF000000)
        Next
        Return res.Select(Function(s) New LithologySegment(s.A, s.B, s.Category, palette(s.Category), s.Borehole, s.BoreholeKey)).ToArray()
    End Function
    Public Shared Function CaptureImplicit(project As ProyectoGeom, holes As IEnumerable(Of Sondeo),
                                           field As String, category As String) As LithologySegment()
        ' Only zones take the implicit path, and every other field gets Capture's segments and
        ' palette. Zone segments keep the colours that ZoneSegments gives them, and an empty
        ' result is returned without an error.
        If field <> "@zones" Then Return Capture(project, holes, field)
        Dim res As New List(Of LithologySegment)
        SyncLock project.SyncGeom
            For Each hole In holes.Distinct()
                If Not Available(project, hole) Then Throw New ArgumentException("ChangedSource")
                Dim key = project.Sondeos.Sondeos.IndexOf(hole).ToString(Globalization.CultureInfo.InvariantCulture)
                res.AddRange(GalvaRo.Surfaces.ImplicitLithology.ZoneSegments(hole, ZoneIntervals(project, hole), category).Select(
                    Function(s) New LithologySegment(s.A, s.B, s.Category, s.ColorArgb, s.Borehole, key)))
            Next
        End SyncLock
        Return res.ToArray()
    End Function
    ''' <summary>
    ''' Adds the model as a new block group and returns that group's index. A failure undoes every
    ''' block, group and draw item added by this call.
    ''' </summary>
    Public Shared Function AddResult(project As ProyectoGeom, result As LithologyModelResult,
                                     options As LithologyModelParameters, name As String, description As String) As Integer
        If project.IsDisposed Then Throw New ArgumentException("ChangedSource")
        If result.Blocks.Count = 0 Then Throw New ArgumentException("NoBlocks")
        SyncLock project.SyncGeom
            ' These counts are the rollback marks that the Catch uses to trim each list.
            Dim blocks = project.Bloques, g0 = blocks.Groups.Count, b0 = blocks.Blocks.Count, di0 = project.DrawItemCount
            Try
                Dim existing = blocks.Groups.Select(Function(grp) grp.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
                Dim groupName = name.Trim()
                Dim suffix = 2
                If groupName.Length = 0 Then Throw New ArgumentException("InvalidName")
                ' Name clashes are checked case-insensitively. If "Model" and "Model (2)" both
                ' exist, the loop tries "Model (2)" and then settles on "Model (3)".
                While existing.Contains(groupName)
                    groupName = name.Trim() + " (" + CStr(suffix) + ")"
                    suffix += 1
                End While
                ' The group's origin is the modelling grid's minimum corner.
                Dim groupIndex = blocks.AddGroup(groupName, New Point3D(options.MinX, options.MinY, options.MinZ), 1)
                Dim g = blocks.Groups(groupIndex)
                g.ColorArgb = result.Blocks(0).ColorArgb : g.DrawSizePercent = 100.0R : g.ColorFieldName = "Lithology"
                ' The full options are stored as JSON in the Lithology field's CalculationRegion,
                ' next to the method name.
                Dim optionsJson As String = System.Text.Json.JsonSerializer.Serialize(options, CType(Nothing, System.Text.Json.JsonSerializerOptions))
                g.Fields = New List(Of BlockFieldDef) From {
                    New BlockFieldDef() With {.Index = 0, .Name = "Lithology", .DataType = BlockFieldType.String,
                        .CalculationMethod = If(options.Method = LithologyModelMethod.WeightedVote, "WeightedLithologyVote", "NearestLithologyInterval"),
                        .CalculationRegion = optionsJson},
                    New BlockFieldDef() With {.Index = 1, .Name = "Distance", .DataType = BlockFieldType.Double},
                    New BlockFieldDef() With {.Index = 2, .Name = "Borehole", .DataType = BlockFieldType.String}}
                If options.Method = LithologyModelMethod.WeightedVote Then
                    g.Fields.Add(New BlockFieldDef() With {.Index = 3, .Name = "VoteSupport", .DataType = BlockFieldType.Double})
                    g.Fields.Add(New BlockFieldDef() With {.Index = 4, .Name = "VoteBoreholes", .DataType = BlockFieldType.Integer})
                End If
                ' The weight field takes the next free index: 3 for the nearest-interval method,
                ' and 5 for the weighted vote.
                g.Fields.Add(BlockMass.WeightField(g.Fields.Count, options.AverageDensity))
                blocks.EnsureBlockCapacity(result.Blocks.Count)
                ' Blocks are appended at the end, so the group's range starts at the old block
                ' count b0.
                For Each b In result.Blocks : b.GroupIndex = groupIndex : blocks.Blocks.Add(b) : Next
                g.StartIndex = b0 : g.Count = result.Blocks.Count : project.EnsureDrawItem(TipoEntidad.Bloque, groupIndex)
                ' The command is registered only after the group and blocks are in place, then the
                ' new group is selected and the project is notified.
                project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, New IEntityGroup() {g}, description))
                project.SetSelection(New EntityRef() {New EntityRef() With {.Tipo = TipoEntidad.Bloque, .GroupIndex = groupIndex}})
                project.NotifyProyectoModificado()
                Return groupIndex
            Catch
                ' Removes everything past the marks taken under the lock, then rethrows the
                ' original exception.
                blocks.Blocks.RemoveRange(b0, blocks.Blocks.Count - b0) : blocks.Groups.RemoveRange(g0, blocks.Groups.Count - g0)
                project.RemoveDrawItemsFrom(di0) : Throw
            End Try
        End SyncLock
    End Function
End Class
