' Turns a drillhole group into composite inputs, checks them against the project's later state,
' and writes inverse-distance results into a block group as undoable history commands. Capture or
' CaptureComposites reads the holes, the blocks and serialised fingerprints into a Snapshot while
' holding the project's SyncGeom lock. Apply, ApplyToNewNode and CreateCompositeNode take the lock
' again, rebuild the same fingerprints and abort with "ChangedSource" on any difference. ApplyCore
' computes the new field values. It then edits the group in place, copies it into a new group
' through CommitNewNode, or bundles the edit with sample points and category ellipsoids in
' ApplyWithArtifacts.
Imports System.Globalization
Imports GalvaRo.Blocks
Imports RMFreeCore
Imports GarmeRen
Imports MelviLor.ModeloGeometria
Imports MelviLor.ModeloGeometria.Clipping

''' <summary>Logic behind the "Interpolation" commands of a drillhole/block group: capturing the
''' composites (the drillhole group read through its assay fields), validating the inverse-distance-weighted
''' options and targets, and applying the IDW block edit (interpolated values, optional category, count and
''' distance fields) as one undoable command.</summary>
Public NotInheritable Class BlockInterpolationOperations

    ''' <summary>Maps a composite assay column onto a target column of a block group, in block-field units.</summary>
    Public Class FieldMapping
        ''' <summary>Assay column of the hole group; must match the same position of
        ''' <see cref="BlockInterpolationOperations.Snapshot.SourceFields"/>.</summary>
        Public Property SourceIndex As Integer
        ''' <summary>Name of the block field that receives the value.</summary>
        Public Property Target As String = ""
        ''' <summary>Multiplies the interpolated value stored in <see cref="Target"/>.</summary>
        Public Property Multiplier As Double = 1
        ''' <summary>Added after multiplying the interpolated value.</summary>
        Public Property Offset As Double
    End Class

    ''' <summary>Everything an interpolation captures while holding the project lock: the composites
    ''' reduced from the drillhole group (read through its <see cref="SondeoGroup.AssayFields"/>), the
    ''' evaluated block centres and, for applying, the previous versions of the blocks. The interpolation is
    ''' computed between capture and apply; a change of the source in between aborts.
    ''' </summary>
    Public Class Snapshot
        ''' <summary>
        ''' Index of the drillhole group in project.Sondeos.Groups. CaptureComposites stores -1 in
        ''' BlockIndex because it captures no blocks.
        ''' </summary>
        Public Property HoleIndex As Integer
        Public Property BlockIndex As Integer
        ''' <summary>
        ''' HoleGroup and BlockGroup keep the group objects themselves. Applying tests by reference
        ''' that these same objects still sit at HoleIndex and BlockIndex.
        ''' </summary>
        Public Property HoleGroup As SondeoGroup
        Public Property BlockGroup As BlockGroup

        ''' <summary><see cref="ProyectoGeom.GeometryRevision"/> the capture is based on.</summary>
        Public Property Revision As Long
        ''' <summary>Block-field definitions captured with the snapshot.</summary>
        Public Property FieldsJson As String
        ''' <summary>Assay-field source of the captured holes.</summary>
        Public Property HoleFieldsJson As String
        ''' <summary>
        ''' JSON of Holes at capture time. Applying serialises a fresh CaptureHoles with the same
        ''' fields, activity flag and filter, and requires an identical string.
        ''' </summary>
        Public Property SourceJson As String
        Public Property OnlyActive As Boolean
        ''' <summary>Unit filter captured with the reduced holes.</summary>
        Public Property SourceFilter As CompositeFilter
        ''' <summary>Drillhole assay columns that were reduced.</summary>
        Public Property SourceFields As Integer()
        ''' <summary>Reduced holes: the source the composites are always rebuilt and validated from
        ''' (serialised for change detection).</summary>
        Public Property Holes As CompositeHole()
        ''' <summary>Blocks (with copied values) before the interpolation.</summary>
        Public Property Before As BlockEntity()
        ''' <summary>Indices (positions in <see cref="Before"/>) of the evaluated blocks.</summary>
        Public Property Indices As Integer()
        ''' <summary>Centres of the evaluated blocks, in the order of <see cref="Indices"/>.</summary>
        Public Property Centres As Point3D()
    End Class

    ''' <summary>
    ''' Converts a cell value to a finite Double or Nothing. Nothing, DBNull and Boolean give
    ''' Nothing. A JsonElement number is used directly, a JsonElement string is parsed as text, and
    ''' any other JSON kind gives Nothing. Text is tried with the invariant culture first and then
    ''' the current one, so "2.5" always parses and "2,5" parses where the current culture uses a
    ''' comma decimal separator. Results that fail IsFinite give Nothing.
    ''' </summary>
    Private Shared Function Numeric(value As Object) As Double?
        If value Is Nothing OrElse value Is DBNull.Value OrElse TypeOf value Is Boolean Then Return Nothing
        If TypeOf value Is Text.Json.JsonElement Then
            Dim json = CType(value, Text.Json.JsonElement)
            If json.ValueKind = Text.Json.JsonValueKind.Number Then
                Dim d As Double
                Return If(json.TryGetDouble(d) AndAlso IsFinite(d), d, CType(Nothing, Double?))
            End If
            If json.ValueKind <> Text.Json.JsonValueKind.String Then Return Nothing
            value = json.GetString()
        End If
        Dim invariant = Convert.ToString(value, CultureInfo.InvariantCulture)
        Dim number As Double
        If (Double.TryParse(invariant, NumberStyles.Float, CultureInfo.InvariantCulture, number) _
            OrElse Double.TryParse(invariant, NumberStyles.Float, CultureInfo.CurrentCulture, number)) _
            AndAlso IsFinite(number) Then Return number
        Return Nothing
    End Function

    ''' <summary>Display name of one lithological interval: its value, else its description, else its
    ''' item id.</summary>
    Public Shared Function DomainName(interval As SondeoIntervalo) As String
        ' Whitespace-only values and descriptions fall through to the next choice, and the chosen
        ' text is trimmed. For example, Valor "  " with Descripcion " Granite " gives "Granite".
        Return If(Not String.IsNullOrWhiteSpace(interval.Valor), interval.Valor,
            If(Not String.IsNullOrWhiteSpace(interval.Descripcion), interval.Descripcion,
            interval.IdItem.ToString(CultureInfo.InvariantCulture))).Trim()
    End Function

    ''' <summary>Distinct domain names of a group's holes under <paramref name="filter"/> (lithologies or
    ''' zones), ordered ignoring case.</summary>
    Public Shared Function FilterNames(
            project As ProyectoGeom,
            groupIndex As Integer,
            filter As CompositeFilter
        ) As String()
        ' With the zone filter the names come from LithologyModelOperations.ZoneIntervals,
        ' otherwise from each hole's lithologies. Empty names are dropped, and names differing
        ' only in case keep the first spelling met. The result is sorted by the current culture
        ' ignoring case.
        SyncLock project.SyncGeom
            Return project.Sondeos.Sondeos _
                .Where(Function(h) h.GroupIndex = groupIndex) _
                .SelectMany(Function(h) If(filter = CompositeFilter.Zones,
                    LithologyModelOperations.ZoneIntervals(project, h), h.Lithologias.ToArray())) _
                .Select(Function(d) DomainName(d)) _
                .Where(Function(n) n <> "") _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .OrderBy(Function(n) n, StringComparer.CurrentCultureIgnoreCase).ToArray()
        End SyncLock
    End Function

    ''' <summary>Reads the holes of a group (optionally only the active ones) as composite inputs: the assay
    ''' intervals with the numeric values of <paramref name="fields"/>, the along-hole trajectory, the
    ''' lithological domains and, under the zone <paramref name="filter"/>, the zone domains.</summary>
    Private Shared Function CaptureHoles(
            project As ProyectoGeom,
            groupIndex As Integer,
            fields As Integer(),
            onlyActive As Boolean,
            Optional filter As CompositeFilter = CompositeFilter.All
        ) As CompositeHole()
        Dim output = New List(Of CompositeHole)
        ' kept counts every hole that passes the group and activity test, including those later
        ' skipped for having no assays. A hole without an Id therefore gets "@" plus its position
        ' among the matching holes, e.g. "@3" for the third.
        Dim kept = 0
        For Each h In project.Sondeos.Sondeos.Where(Function(s) s.GroupIndex = groupIndex AndAlso (Not onlyActive OrElse s.Active))
            kept += 1
            ' Assays are sorted by start depth. Each interval carries one value per requested
            ' field, in the order of fields, converted by Numeric so missing or non-numeric cells
            ' become Nothing.
            Dim intervals = h.Assays.OrderBy(Function(r) r.Desde).Select(Function(r) New CompositeInterval(r.Desde, r.Hasta,
                fields.Select(Function(f) Numeric(r.GetAssayValue(f)?.Value)).ToArray())).ToArray()
            ' A hole with no assays adds nothing to the output.
            If intervals.Length = 0 Then Continue For
            Dim points = h.Puntos3D.ToArray(), cumulative As Double()
            ' When the stored 3D points number fewer than two, the trajectory is recomputed from
            ' the collar and deviations. Only if that still has under two points are the interval
            ' end points used.
            If points.Length < 2 Then points = SondeoTrajectory.Calculate(
                h.X0, h.Y0, h.Z0, h.Desviaciones, False).ToArray()
            If points.Length >= 2 Then
                ' cumulative holds the along-hole depth of each trajectory vertex, parallel to
                ' points. Deviation distances are used only when there is exactly one per vertex.
                ' Otherwise depths are summed straight-line lengths, e.g. points (0,0,0), (3,4,0)
                ' and (3,4,12) give 0, 5 and 17.
                If h.Desviaciones.Count = points.Length Then
                    ' Deviations supply the along-hole distance of every trajectory vertex.
                    cumulative = h.Desviaciones.Select(Function(d) d.Distancia).ToArray()
                Else
                    cumulative = New Double(points.Length - 1) {}
                    For n = 1 To points.Length - 1
                        Dim previous = points(n - 1), current = points(n)
                        cumulative(n) = cumulative(n - 1) + Math.Sqrt((previous.X - current.X) ^ 2 +
                            (previous.Y - current.Y) ^ 2 + (previous.Z - current.Z) ^ 2)
                    Next
                End If
            Else
                ' No trajectory: depths and points from the interval ends.
                Dim samples = New SortedDictionary(Of Double, Point3D)
                ' Samples are keyed by depth, so the end of one interval and the start of the next
                ' at the same depth become one sample, with the later write winning. The keys come
                ' out sorted, giving increasing depths.
                For Each r In h.Assays.OrderBy(Function(a) a.Desde)
                    samples(r.Desde) = r.PuntoInicio : samples(r.Hasta) = r.PuntoFin
                Next
                cumulative = samples.Keys.ToArray() : points = samples.Values.ToArray()
                ' A trajectory needs at least two distinct positions. A hole whose samples all
                ' share one point makes the whole capture throw.
                If points.Distinct().Count() < 2 Then
                    Throw New ArgumentException("InvalidTrajectory: " & h.Nombre)
                End If
            End If
            ' Lithology domains are always attached. Zone domains are attached only under the zone
            ' filter; otherwise Zones is an empty array.
            Dim domains = h.Lithologias.Select(Function(d) New CompositeDomain(d.Desde, d.Hasta, DomainName(d))).ToArray()
            output.Add(New CompositeHole(If(String.IsNullOrWhiteSpace(h.Id), "@" & kept, h.Id),
                h.Nombre, cumulative, points, intervals, domains) With {
                .Zones = If(filter <> CompositeFilter.Zones, Array.Empty(Of CompositeDomain)(),
                    LithologyModelOperations.ZoneIntervals(project, h).Select(
                    Function(d) New CompositeDomain(d.Desde, d.Hasta, DomainName(d))).ToArray())})
        Next
        Return output.ToArray()
    End Function

    ''' <summary>Captures everything an interpolation between the drillhole group
    ''' <paramref name="holes"/> and the block group <paramref name="blocks"/> needs: the composites and
    ''' the source blocks (with revision tracking).</summary>
    Public Shared Function Capture(
            project As ProyectoGeom,
            holes As Integer,
            blocks As Integer,
            fields As Integer(),
            onlyActive As Boolean,
            Optional filter As CompositeFilter = CompositeFilter.All
        ) As Snapshot
        ' Validation and reading happen under one SyncGeom lock, so the revision, blocks and
        ' composites describe the same project state.
        SyncLock project.SyncGeom
            If Not Available(project, holes, blocks) Then
                Throw New ArgumentException("InvalidSource")
            End If
            ' fields must be non-empty, free of repeats, and each must be an index of a numeric
            ' assay field of the hole group; otherwise "NoFields" is raised.
            If fields.Length = 0 OrElse fields.Distinct().Count() <> fields.Length OrElse
               fields.Any(Function(i) i < 0 OrElse i >= project.Sondeos.Groups(holes).AssayFields.Count OrElse
                                      Not project.Sondeos.Groups(holes).AssayFields(i).IsNumeric) Then
                Throw New ArgumentException("NoFields")
            End If
            Dim composites = CaptureHoles(project, holes, fields, onlyActive, filter)
            ' Every block of the project is captured, not only the target group, so applying can
            ' compare the whole block list position by position. Values arrays in the captured
            ' entries are replaced by shallow clones.
            Dim source = project.Bloques.Blocks.Select(Function(b)
                                                            If b.Values IsNot Nothing Then b.Values = CType(b.Values.Clone(), Object())
                                                            Return b
                                                        End Function).ToArray()
            ' Indices are positions in the whole captured list. For example, with 10 blocks where
            ' group 2 holds positions 4 to 6, Indices is {4, 5, 6}. With onlyActive set, inactive
            ' blocks are skipped.
            Dim indices = Enumerable.Range(0, source.Length).Where(Function(i) source(i).GroupIndex = blocks AndAlso
                                                                                (Not onlyActive OrElse source(i).Active)).ToArray()
            ' An empty block selection or an empty set of composite holes aborts with
            ' "EmptySource".
            If indices.Length = 0 OrElse composites.Length = 0 Then Throw New ArgumentException("EmptySource")
            ' FieldsJson and HoleFieldsJson fingerprint the field definitions, so later edits to
            ' them are detected when applying.
            Return New Snapshot With {
                .HoleIndex = holes, .BlockIndex = blocks,
                .HoleGroup = project.Sondeos.Groups(holes), .BlockGroup = project.Bloques.Groups(blocks),
                .Revision = project.GeometryRevision,
                .Holes = composites,
                .SourceFilter = filter,
                .SourceFields = CType(fields.Clone(), Integer()), .OnlyActive = onlyActive,
                .SourceJson = Text.Json.JsonSerializer.Serialize(composites),
                .Before = source, .Indices = indices,
                .Centres = indices.Select(Function(i) source(i).Center).ToArray(),
                .FieldsJson = Text.Json.JsonSerializer.Serialize(project.Bloques.Groups(blocks).Fields),
                .HoleFieldsJson = Text.Json.JsonSerializer.Serialize(project.Sondeos.Groups(holes).AssayFields)
            }
        End SyncLock
    End Function

    ''' <summary>Whether an interpolation can run from the hole group <paramref name="holes"/> into the
    ''' block group <paramref name="blocks"/>.</summary>
    Public Shared Function Available(project As ProyectoGeom, holes As Integer, blocks As Integer) As Boolean
        ' Adds to CompositesAvailable an in-range, undeleted block group that holds at least one
        ' block.
        Return CompositesAvailable(project, holes) AndAlso blocks >= 0 AndAlso
            blocks < project.Bloques.Groups.Count AndAlso
            Not project.Bloques.Groups(blocks).Deleted AndAlso
            project.Sondeos.Sondeos.Any(Function(h) h.GroupIndex = holes) AndAlso
            project.Bloques.GetBlocksOfGroup(blocks).Any()
    End Function

    ''' <summary>Whether a composite can be created from the hole group <paramref name="holes"/>.</summary>
    Public Shared Function CompositesAvailable(project As ProyectoGeom, holes As Integer) As Boolean
        ' The checks short-circuit in order, so a null or disposed project or an out-of-range
        ' index returns False before any group is indexed. At least one assay field must be
        ' numeric and marked for calculations, although Capture itself accepts any numeric field.
        Return project IsNot Nothing AndAlso Not project.IsDisposed AndAlso holes >= 0 AndAlso
            holes < project.Sondeos.Groups.Count AndAlso
            Not project.Sondeos.Groups(holes).Deleted AndAlso
            project.Sondeos.Sondeos.Any(Function(h) h.GroupIndex = holes) AndAlso
            project.Sondeos.Groups(holes).AssayFields.Any(
                Function(f) f.IsNumeric AndAlso f.UseInCalculations)
    End Function

    ''' <summary>Captures a composite of the hole group <paramref name="holes"/> from the
    ''' <paramref name="fields"/> and the <paramref name="filter"/>-determined unit or zone membership of
    ''' the <paramref name="onlyActive">active</paramref> holes.</summary>
    Public Shared Function CaptureComposites(
            project As ProyectoGeom,
            holes As Integer,
            fields As Integer(),
            onlyActive As Boolean,
            Optional filter As CompositeFilter = CompositeFilter.All
        ) As Snapshot
        ' Uses the same field validation as Capture and also rejects a null fields array. No
        ' blocks are read, so BlockIndex is -1 and Before, Indices, Centres and FieldsJson stay
        ' unset.
        SyncLock project.SyncGeom
            If Not CompositesAvailable(project, holes) Then Throw New ArgumentException("InvalidSource")
            If fields Is Nothing OrElse fields.Length = 0 OrElse
               fields.Distinct().Count() <> fields.Length OrElse
               fields.Any(Function(i) i < 0 OrElse i >= project.Sondeos.Groups(holes).AssayFields.Count OrElse
                                      Not project.Sondeos.Groups(holes).AssayFields(i).IsNumeric) Then
                Throw New ArgumentException("NoFields")
            End If
            Dim source = CaptureHoles(project, holes, fields, onlyActive, filter)
            If source.Length = 0 Then Throw New ArgumentException("EmptySource")
            Return New Snapshot With {
                .HoleIndex = holes, .BlockIndex = -1,
                .HoleGroup = project.Sondeos.Groups(holes), .Revision = project.GeometryRevision,
                .Holes = source, .SourceFilter = filter,
                .SourceFields = CType(fields.Clone(), Integer()), .OnlyActive = onlyActive,
                .SourceJson = Text.Json.JsonSerializer.Serialize(source),
                .HoleFieldsJson = Text.Json.JsonSerializer.Serialize(project.Sondeos.Groups(holes).AssayFields)
            }
        End SyncLock
    End Function

    ''' <summary>Adds the composite <paramref name="samples"/> as a point group in one undoable command.
    ''' The holes and assay fields must still match <paramref name="source"/>; on failure the added points
    ''' and groups are removed.</summary>
    Public Shared Function CreateCompositeNode(
            project As ProyectoGeom,
            source As Snapshot,
            samples As IReadOnlyList(Of AssayComposite),
            description As String
        ) As Integer
        ' The snapshot is rejected unless several conditions hold. The hole group must be the same
        ' object at the same index and the geometry revision unchanged. Both the assay-field
        ' definitions and a fresh capture must serialise to the stored strings.
        SyncLock project.SyncGeom
            If source Is Nothing OrElse Not CompositesAvailable(project, source.HoleIndex) OrElse
               Not ReferenceEquals(source.HoleGroup, project.Sondeos.Groups(source.HoleIndex)) OrElse
               project.GeometryRevision <> source.Revision OrElse
               Text.Json.JsonSerializer.Serialize(source.HoleGroup.AssayFields) <> source.HoleFieldsJson OrElse
               Text.Json.JsonSerializer.Serialize(
                    CaptureHoles(project, source.HoleIndex, source.SourceFields, source.OnlyActive, source.SourceFilter)) _
                    <> source.SourceJson Then Throw New ArgumentException("ChangedSource")
            ' Counts taken before anything is added let the Catch block truncate points, groups
            ' and draw items back to this state.
            Dim points = project.Puntos, groupCount = points.Groups.Count,
                pointCount = points.Points.Count, drawItemCount = project.DrawItemCount, node As Integer
            Try
                node = AppendCompositePoints(project, source, samples, Nothing)
                ' The new point group is first appended to the lists, and the command then records
                ' it. If either step throws, the truncation below removes what was appended and
                ' the exception is rethrown.
                project.EjecutarComando(New AddEntitiesCommand(project,
                    New IEntityGroup() {points.Groups(node)}, description))
            Catch
                points.Points.RemoveRange(pointCount, points.Points.Count - pointCount)
                points.Groups.RemoveRange(groupCount, points.Groups.Count - groupCount)
                project.RemoveDrawItemsFrom(drawItemCount)
                Throw
            End Try
            ' The new point group becomes the selection, and its index is returned.
            project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Punto, .GroupIndex = node}})
            Return node
        End SyncLock
    End Function

    ''' <summary>Appends the samples as a new point group (values, depths and, with options, radius and power
    ''' per sample) and returns its index.</summary>
    Private Shared Function AppendCompositePoints(
            project As ProyectoGeom,
            source As Snapshot,
            samples As IReadOnlyList(Of AssayComposite),
            Optional options As BlockIdwOptions = Nothing
        ) As Integer
        ' Every sample must carry exactly one value slot per source field, finite coordinates and
        ' values, and depths with 0 <= From < To. A single bad sample rejects the whole list
        ' before any group is created.
        If samples Is Nothing OrElse samples.Count = 0 OrElse
           samples.Any(Function(s) s Is Nothing OrElse s.Values Is Nothing OrElse
                            s.Values.Length <> source.SourceFields.Length OrElse
                            Not IsFinite(s.From) OrElse Not IsFinite(s.To) OrElse s.From < 0 OrElse
                            s.To <= s.From OrElse Not IsFinite(s.Point.X) OrElse
                            Not IsFinite(s.Point.Y) OrElse Not IsFinite(s.Point.Z) OrElse
                            s.Values.Any(Function(v) v.HasValue AndAlso Not IsFinite(v.Value))) Then
            Throw New ArgumentException("InvalidComposite")
        End If
        ' The group name is the localised label plus the hole group's name, made unique by
        ' ArtifactName.
        Dim points = project.Puntos, node = points.AddGroup(ArtifactName(points.Groups,
            RMFreeCore.Localization.LocalizationService.T("BlockInterpolation", "CompositeNode") &
            " · " & source.HoleGroup.Name))
        Dim group = points.Groups(node)
        group.PointSize = 4 : group.IsSection = False : group.HasData = True
        Dim fieldNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' With IDW options, two more columns hold each sample's radius and power.
        Dim keys = If(options Is Nothing,
            New String() {"From", "To", "Length"},
            New String() {"From", "To", "Length", "SampleRadius", "SamplePower"})
        ' Columns are the assay field names in SourceFields order, followed by the localised keys.
        ' Repeated names, compared ignoring case, get a numbered suffix: a second "Name" becomes
        ' "Name (2)" and a third "Name (3)".
        For Each label In source.SourceFields.Select(Function(i) source.HoleGroup.AssayFields(i).Name).Concat(
            keys.Select(Function(key) RMFreeCore.Localization.LocalizationService.T("BlockInterpolation", key))).ToArray()
            Dim name = label, suffix = 2
            While Not fieldNames.Add(name)
                name = label & " (" & suffix & ")" : suffix += 1
            End While
            group.Fields.Add(New PointFieldDef With {.Index = group.Fields.Count, .Name = name})
        Next
        ' The header lists number and coordinates, then the final column names, separated by
        ' semicolons.
        group.Header = "N;X;Y;Z;" & String.Join(";", group.Fields.Select(Function(f) f.Name))
        For i = 0 To samples.Count - 1
            ' Each point's Values follow the column order: source values, then From, To and the
            ' length To − From. For example, From 12 and To 15 add 12, 15 and 3.
            Dim s = samples(i),
                extra = s.Values.Concat({New Double?(s.From), New Double?(s.To), New Double?(s.To - s.From)}).ToArray()
            If options IsNot Nothing Then
                ' A sample's own Radius and Power take precedence; when absent, the option
                ' defaults are stored.
                extra = extra.Concat({New Double?(If(s.Radius, options.Radius)), New Double?(If(s.Power, options.Power))}).ToArray()
            End If
            points.AddPointToGroup(node, New PointEntity With {
                .Position = s.Point, .Number = i + 1, .PointSize = group.PointSize, .ColorArgb = group.ColorArgb,
                .Text = s.HoleName, .Text2 = s.Domain, .Values = extra})
        Next
        ' Colouring starts on the first column, which is the first source field.
        group.ColorFieldName = group.Fields(0).Name
        PointDisplay.Statistics(group, points.GetPointsOfGroup(node))
        project.EnsureDrawItem(TipoEntidad.Punto, node)
        Return node
    End Function

    ''' <summary>
    ''' Creates a new block group holding copies of the source group's computed blocks. It records
    ''' the group as one undoable add, or hands it to ApplyWithArtifacts when samples or options are
    ''' present. It returns the new group's index.
    ''' </summary>
    Private Shared Function CommitNewNode(
            project As ProyectoGeom,
            source As Snapshot,
            after As BlockEntity(),
            fields As List(Of BlockFieldDef),
            name As String,
            description As String,
            samples As IReadOnlyList(Of AssayComposite),
            options As BlockIdwOptions
        ) As Integer
        Dim blocks = project.Bloques, groupCount = blocks.Groups.Count,
            count = blocks.Blocks.Count, drawItemCount = project.DrawItemCount
        ' The group is cloned through a JSON round trip, so the new group is a separate object
        ' from the captured one.
        Dim group = Text.Json.JsonSerializer.Deserialize(Of BlockGroup)(Text.Json.JsonSerializer.Serialize(source.BlockGroup))
        If source.BlockGroup.DataSourceContext IsNot Nothing Then
            ' The data-source context is serialised with its runtime type and deserialised to that
            ' type. The clone therefore keeps the same concrete type instead of the declared
            ' Object.
            Dim context As Object = source.BlockGroup.DataSourceContext
            Dim contextType = context.GetType()
            group.DataSourceContext = Text.Json.JsonSerializer.Deserialize(
                Text.Json.JsonSerializer.Serialize(context, contextType), contextType)
        End If
        ' DisplaySlice is assigned directly from the source group rather than taken from the JSON
        ' copy.
        group.DisplaySlice = source.BlockGroup.DisplaySlice
        group.Name = ArtifactName(blocks.Groups, name)
        group.Deleted = False
        group.Fields = fields
        group.ColorFieldHasStatistics = False
        ' The new group's blocks start at the current end of the block list, and its count starts
        ' at zero before the blocks are added one by one.
        group.StartIndex = count
        group.Count = 0
        Dim node = groupCount
        Try
            blocks.Groups.Add(group)
            ' Only blocks of the source group are copied, in list order, each with its Values
            ' array cloned.
            For Each block In after.Where(Function(b) b.GroupIndex = source.BlockIndex)
                If block.Values IsNot Nothing Then block.Values = CType(block.Values.Clone(), Object())
                blocks.AddBlockToGroup(node, block)
            Next
            project.EnsureDrawItem(TipoEntidad.Bloque, node)
            Dim command As IEditCommand = New AddEntitiesCommand(project, New IEntityGroup() {group}, description)
            ' The snapshot handed on carries only what ApplyWithArtifacts and
            ' AppendCompositePoints read. That is the hole group, the new block group for naming,
            ' the source fields and the evaluated centres.
            If samples IsNot Nothing OrElse options IsNot Nothing Then
                ApplyWithArtifacts(project, New Snapshot With {
                    .HoleGroup = source.HoleGroup, .BlockGroup = group,
                    .SourceFields = source.SourceFields, .Centres = source.Centres
                }, samples, options, command, description)
            Else
                project.EjecutarComando(command)
            End If
        Catch
            ' On failure, blocks, groups and draw items are truncated to the counts taken above,
            ' and the exception is rethrown.
            blocks.Blocks.RemoveRange(count, blocks.Blocks.Count - count)
            blocks.Groups.RemoveRange(groupCount, blocks.Groups.Count - groupCount)
            project.RemoveDrawItemsFrom(drawItemCount)
            Throw
        End Try
        project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Bloque, .GroupIndex = node}})
        Return node
    End Function

    ''' <summary>Unique display name inside <paramref name="groups"/>.</summary>
    Private Shared Function ArtifactName(groups As IEnumerable(Of IEntityGroup), name As String) As String
        ' Names are compared ignoring case. The suffix counts up from 2 until it gives an unused
        ' name, e.g. with "Model" and "Model (2)" taken the result is "Model (3)".
        Dim used = groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase),
            result = name, suffix = 2
        While used.Contains(result)
            result = name & " (" & suffix & ")" : suffix += 1
        End While
        Return result
    End Function

    ''' <summary>Assembles the complete interpolation as one history command: the block edit and one closed
    ''' triangulated ellipsoid per enabled category rule (centred on the first evaluated block centre, its radii
    ''' <see cref="BlockCategoryRule.Distance">distance</see> / <c>factor</c>, the block-ellipse
    ''' orientation, its colour enabled) plus the IDW point group. Block, triangulation and drawing changes
    ''' form one command; on failure the artifacts are removed.</summary>
    Private Shared Sub ApplyWithArtifacts(
            project As ProyectoGeom,
            source As Snapshot,
            samples As IReadOnlyList(Of AssayComposite),
            options As BlockIdwOptions,
            blocks As IEditCommand,
            description As String
        )
        ' Samples and options are required here. Each sample must have one value per source field
        ' and finite coordinates and values. After falling back to the option defaults, its radius
        ' and power must be positive and finite.
        If samples Is Nothing OrElse options Is Nothing OrElse samples.Count = 0 Then Throw New ArgumentException("InvalidComposite")
        options.Validate(source.SourceFields.Length)
        If samples.Any(Function(s) s Is Nothing OrElse s.Values.Length <> source.SourceFields.Length OrElse
                           Not IsFinite(s.Point.X) OrElse Not IsFinite(s.Point.Y) OrElse
                           Not IsFinite(s.Point.Z) OrElse
                           s.Values.Any(Function(v) v.HasValue AndAlso Not IsFinite(v.Value)) OrElse
                           Not IsFinite(If(s.Radius, options.Radius)) OrElse If(s.Radius, options.Radius) <= 0 OrElse
                           Not IsFinite(If(s.Power, options.Power)) OrElse If(s.Power, options.Power) <= 0) Then _
            Throw New ArgumentException("InvalidComposite")
        ' The ellipsoids are centred on the first evaluated block and oriented by the axes derived
        ' from azimuth, dip and roll. They are scaled by the three factors only when anisotropic
        ' distance is on.
        Dim center = source.Centres(0), axes = (New LithologyModelParameters With {
                .Azimuth = options.Azimuth, .Dip = options.Dip, .Roll = options.Roll}).Axes(),
            factors = If(options.AnisotropicDistance, {options.FactorA, options.FactorB, options.FactorC}, {1.0R, 1.0R, 1.0R}),
            displayColors = {Color.DodgerBlue, Color.SeaGreen, Color.DarkOrange, Color.MediumOrchid},
            unitVectors As New List(Of Point3D)
        Dim triangles = New List(Of (Integer, Integer, Integer))
        Dim addUnit As Action(Of Double, Double, Double) =
            Sub(x, y, z) unitVectors.Add(New Point3D(x, y, z))
        ' Builds the unit-sphere mesh. It has a pole at (0,0,1) as vertex 0, then 23 rings of 48
        ' vertices at polar angles phi = π·ring/24 (7.5° steps), then the opposite pole: 1 + 23·48
        ' + 1 = 1106 vertices.
        addUnit(0, 0, 1)
        For ring = 1 To 23
            Dim phi = Math.PI * ring / 24
            For sector = 0 To 47
                Dim theta = Math.PI * 2 * sector / 48
                addUnit(Math.Sin(phi) * Math.Cos(theta), Math.Sin(phi) * Math.Sin(theta), Math.Cos(phi))
            Next
        Next
        ' top is 1105, the index of the pole added next at (0, 0, −1).
        Dim top = unitVectors.Count
        addUnit(0, 0, -1)
        ' Each sector gives one fan triangle at vertex 0, two triangles for each of the 22 bands
        ' between consecutive rings, and one fan triangle at the last pole: 48 × 46 = 2208
        ' triangles. next1 wraps sector 47 back to 0 to close each ring. Ring k (0-based) starts
        ' at vertex 1 + 48k, so the last ring starts at 1057.
        For sector = 0 To 47
            Dim next1 = (sector + 1) Mod 48
            triangles.Add((0, 1 + sector, 1 + next1))
            For ring = 0 To 21
                Dim lower = 1 + ring * 48 + sector, lowerNext = 1 + ring * 48 + next1
                triangles.Add((lower, lower + 48, lowerNext))
                triangles.Add((lowerNext, lower + 48, lowerNext + 48))
            Next
            ' The last-pole fan lists its vertices in the reverse order of the fan at vertex 0.
            triangles.Add((top, 1057 + next1, 1057 + sector))
        Next
        ' Counts of points, triangles, vertices, groups and draw items are recorded so the Catch
        ' block can truncate every list back if any step fails.
        Dim pointManager = project.Puntos, triangleManager = project.Triangulos,
            pointGroupCount = pointManager.Groups.Count, pointCount = pointManager.Points.Count,
            triangleGroupCount = triangleManager.Groups.Count, vertexCount = triangleManager.Vertices.Count,
            triangleCount = triangleManager.Triangles.Count, drawItemCount = project.DrawItemCount, node As Integer
        Try
            ' IDW points plus category ellipsoids (triangulated layers).
            node = AppendCompositePoints(project, source, samples, options)
            ' ellipses starts with the point group, so one AddEntitiesCommand records the points
            ' and all ellipsoids together.
            Dim artifacts As IEntityGroup = pointManager.Groups(node), ellipses = New List(Of IEntityGroup) From {artifacts}
            For entry = 0 To options.Categories.Length - 1
                Dim rule = options.Categories(entry)
                If Not rule.Enabled Then Continue For
                ' Radii are the rule's distance divided by each factor. For example, Distance 100
                ' with factors 1, 2 and 4 gives a = 100, b = 50 and c = 25. A zero factor gives an
                ' infinite radius, which is rejected.
                Dim radii = factors.Select(Function(f) rule.Distance / f).ToArray()
                If radii.Any(Function(radius) Not IsFinite(radius) OrElse radius <= 0) _
                    Then Throw New ArgumentException("InvalidIdwOptions")
                ' The group name carries the radii and orientation, formatted in the current
                ' culture with up to six significant digits, and is made unique among triangle
                ' groups.
                Dim solidIndex = triangleManager.AddGroup(ArtifactName(
                    triangleManager.Groups, RMFreeCore.Localization.LocalizationService.T("BlockInterpolation", "CategoryEllipsoidNode", entry + 1, rule.Distance) &
                    " · " & source.BlockGroup.Name &
                    " [a=" & radii(0).ToString("G6", CultureInfo.CurrentCulture) &
                    "; b=" & radii(1).ToString("G6", CultureInfo.CurrentCulture) &
                    "; c=" & radii(2).ToString("G6", CultureInfo.CurrentCulture) &
                    "; Az=" & options.Azimuth.ToString("G6", CultureInfo.CurrentCulture) &
                    "; Dip=" & options.Dip.ToString("G6", CultureInfo.CurrentCulture) &
                    "; Roll=" & options.Roll.ToString("G6", CultureInfo.CurrentCulture) & "]")),
                    solid = triangleManager.Groups(solidIndex),
                    vertexOffset = triangleManager.Vertices.Count
                solid.Ellipsoid = New EllipsoidDefinition With {
                    .X = center.X, .Y = center.Y, .Z = center.Z,
                    .RadiusA = radii(0), .RadiusB = radii(1), .RadiusC = radii(2),
                    .Azimuth = options.Azimuth, .Dip = options.Dip, .Roll = options.Roll}
                ' The colour follows the rule's position in Categories. The fill is translucent,
                ' and the edges use the fill colour.
                solid.ColorArgb = displayColors(entry).ToArgb() : solid.FillEnabled = True : solid.Opacity = 0.18
                solid.ShowBackFaces = False : solid.EdgeSameAsFill = True
                solid.EdgeColorArgb = solid.ColorArgb : solid.EdgeWidth = 0
                ' Each unit-sphere vertex is scaled by the radii and placed along the three axes:
                ' point = centre + axes(0)·a·x + axes(1)·b·y + axes(2)·c·z. vertexOffset turns the
                ' mesh-local triangle indices into indices in the shared vertex list.
                For Each unit In unitVectors
                    Dim dx = unit.X * radii(0), dy = unit.Y * radii(1), dz = unit.Z * radii(2),
                        point = New Point3D(
                            center.X + axes(0).X * dx + axes(1).X * dy + axes(2).X * dz,
                            center.Y + axes(0).Y * dx + axes(1).Y * dy + axes(2).Y * dz,
                            center.Z + axes(0).Z * dx + axes(1).Z * dy + axes(2).Z * dz)
                    ' Any non-finite vertex aborts with "InvalidIdwOptions", and the rollback
                    ' below runs.
                    If Not IsFinite(point.X) OrElse
                       Not IsFinite(point.Y) OrElse
                       Not IsFinite(point.Z) Then _
                        Throw New ArgumentException("InvalidIdwOptions")
                    triangleManager.AddVertex(point, 0, 0.0F)
                Next
                For Each triangle In triangles
                    triangleManager.AddTriangleToGroup(solidIndex,
                        vertexOffset + triangle.Item1,
                        vertexOffset + triangle.Item2,
                        vertexOffset + triangle.Item3,
                        solid.ColorArgb, -1L, Nothing, 0)
                Next
                ellipses.Add(solid)
                project.EnsureDrawItem(TipoEntidad.Triangulo, solidIndex)
            Next
            ' The block edit and the additions are executed as one CompositeCommand under a single
            ' description.
            project.EjecutarComando(New CompositeCommand(New IEditCommand() {blocks,
                New AddEntitiesCommand(project, ellipses, description)}, description))
        Catch
            ' Every list is truncated to the count recorded before the Try, and the exception is
            ' rethrown.
            pointManager.Points.RemoveRange(pointCount, pointManager.Points.Count - pointCount)
            pointManager.Groups.RemoveRange(pointGroupCount, pointManager.Groups.Count - pointGroupCount)
            triangleManager.Triangles.RemoveRange(triangleCount, triangleManager.Triangles.Count - triangleCount)
            triangleManager.Vertices.RemoveRange(vertexCount, triangleManager.Vertices.Count - vertexCount)
            triangleManager.Groups.RemoveRange(triangleGroupCount, triangleManager.Groups.Count - triangleGroupCount)
            project.RemoveDrawItemsFrom(drawItemCount)
            Throw
        End Try
    End Sub

    Public Shared Function ApplyToNewNode(
            project As ProyectoGeom,
            source As Snapshot,
            result As BlockIdwResult,
            mappings As IReadOnlyList(Of FieldMapping),
            category As String,
            count As String,
            distance As String,
            keepUnknown As Boolean,
            metadata As String,
            description As String,
            name As String,
            Optional composites As IReadOnlyList(Of AssayComposite) = Nothing,
            Optional options As BlockIdwOptions = Nothing
        ) As Integer
        ' A blank name is rejected. The trimmed name becomes the new group's base name and selects
        ' the new-group path in ApplyCore.
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("InvalidSource")
        Return ApplyCore(project, source, result, mappings, category, count, distance, keepUnknown,
            metadata, description, composites, options, name.Trim())
    End Function

    ''' <summary>Validates the target columns: they must be unique, valid names other than the id fields,
    ''' not existing non-numeric block fields, and their multipliers and offsets must be finite.</summary>
    Public Shared Sub ValidateTargets(
            group As BlockGroup,
            mappings As IReadOnlyList(Of FieldMapping),
            category As String,
            count As String,
            distance As String
        )
        ' Targets are the mapping targets plus the non-empty category, count and distance names,
        ' and duplicates compared ignoring case are rejected. An empty mapping target stays in the
        ' list and fails the name check below.
        Dim targets = mappings.Select(Function(m) m.Target).
            Concat((New String() {category, count, distance}).Where(Function(n) Not String.IsNullOrEmpty(n))).ToArray()
        If targets.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> targets.Length Then _
            Throw New ArgumentException("DuplicateTargets")
        For Each target In targets
            ' Names must be non-blank, at most 63 characters, free of surrounding whitespace and
            ' control characters, and none of id, id1, idx, idy or idz in any case.
            If String.IsNullOrWhiteSpace(target) OrElse target.Length > 63 OrElse
               target <> target.Trim() OrElse target.Any(Function(c) Char.IsControl(c)) OrElse
               (New String() {"id", "id1", "idx", "idy", "idz"}).Contains(target, StringComparer.OrdinalIgnoreCase) _
                Then Throw New ArgumentException("InvalidFieldName")
            ' A name that matches an existing field is allowed only when that field's type is
            ' Unknown or Double.
            Dim field = group.Fields.FirstOrDefault(Function(f) f.Name.Equals(target, StringComparison.OrdinalIgnoreCase))
            If field IsNot Nothing AndAlso Not (New BlockFieldType() {BlockFieldType.Unknown, BlockFieldType.Double, BlockFieldType.Double}).Contains(field.DataType) Then
                Throw New ArgumentException("NonNumericTarget: " & target)
            End If
        Next
        ' Multipliers and offsets must pass IsFinite for every mapping.
        If mappings.Any(Function(m) Not IsFinite(m.Multiplier) OrElse Not IsFinite(m.Offset)) Then _
            Throw New ArgumentException("InvalidOperation")
    End Sub

    ''' <summary>Validates the snapshot and result, computes the block fields and applies them as an
    ''' undoable edit: each target column receives <c>value * <see cref="FieldMapping.Multiplier"/> +
    ''' <see cref="FieldMapping.Offset"/></c>; blocks without a value are cleared unless
    ''' <paramref name="keepUnknown"/>; optional category, count and distance columns store the assignment.
    ''' New fields are appended after the existing ones. With <paramref name="composites"/> or
    ''' <paramref name="options"/>, the sample points, category ellipsoids and interpolation are one undoable
    ''' command. Raises <see cref="ArgumentException"/> on an invalid result or a changed source.</summary>
    Public Shared Sub Apply(
            project As ProyectoGeom,
            source As Snapshot,
            result As BlockIdwResult,
            mappings As IReadOnlyList(Of FieldMapping),
            category As String,
            count As String,
            distance As String,
            keepUnknown As Boolean,
            metadata As String,
            description As String,
            Optional composites As IReadOnlyList(Of AssayComposite) = Nothing,
            Optional options As BlockIdwOptions = Nothing
        )
        ApplyCore(project, source, result, mappings, category, count, distance, keepUnknown,
            metadata, description, composites, options, Nothing)
    End Sub

    ''' <summary>
    ''' Shared by Apply and ApplyToNewNode. A newNodeName of Nothing edits the source group in
    ''' place, while a name writes the results into a new group. Returns the index of the edited or
    ''' created group.
    ''' </summary>
    Private Shared Function ApplyCore(
            project As ProyectoGeom,
            source As Snapshot,
            result As BlockIdwResult,
            mappings As IReadOnlyList(Of FieldMapping),
            category As String,
            count As String,
            distance As String,
            keepUnknown As Boolean,
            metadata As String,
            description As String,
            composites As IReadOnlyList(Of AssayComposite),
            options As BlockIdwOptions,
            newNodeName As String
        ) As Integer
        SyncLock project.SyncGeom
            ' Any change since capture aborts the apply. This covers missing or replaced groups, a
            ' new geometry revision, altered block or assay field definitions, a different fresh
            ' hole capture, or a different block count.
            If Not Available(project, source.HoleIndex, source.BlockIndex) OrElse
               Not ReferenceEquals(source.HoleGroup, project.Sondeos.Groups(source.HoleIndex)) OrElse
               Not ReferenceEquals(source.BlockGroup, project.Bloques.Groups(source.BlockIndex)) OrElse
               project.GeometryRevision <> source.Revision OrElse
               Text.Json.JsonSerializer.Serialize(source.BlockGroup.Fields) <> source.FieldsJson OrElse
               Text.Json.JsonSerializer.Serialize(source.HoleGroup.AssayFields) <> source.HoleFieldsJson OrElse
               Text.Json.JsonSerializer.Serialize(
                    CaptureHoles(project, source.HoleIndex, source.SourceFields, source.OnlyActive, source.SourceFilter)) _
                    <> source.SourceJson OrElse
               project.Bloques.Blocks.Count <> source.Before.Length Then
                Throw New ArgumentException("ChangedSource")
            End If
            ' Blocks are compared position by position. Values are set aside and cleared on the
            ' compared entries so Equals covers the other members. The value arrays are then
            ' compared element by element, with a null array counting as empty.
            For i = 0 To source.Before.Length - 1
                Dim before = source.Before(i), current = project.Bloques.Blocks(i)
                Dim beforeValues = before.Values, currentValues = current.Values
                before.Values = Nothing : current.Values = Nothing
                If Not before.Equals(current) OrElse
                   Not If(beforeValues, Array.Empty(Of Object)()).SequenceEqual(If(currentValues, Array.Empty(Of Object)())) _
                    Then Throw New ArgumentException("ChangedSource")
            Next
            ValidateTargets(source.BlockGroup, mappings, category, count, distance)
            ' The result must have one entry per evaluated block in each array, and mappings must
            ' line up one to one with SourceFields. For example, SourceFields {3, 5} requires
            ' mappings with SourceIndex 3 then 5.
            If result.Values.Length <> source.Indices.Length OrElse
               result.Categories.Length <> source.Indices.Length OrElse
               result.Counts.Length <> source.Indices.Length OrElse
               result.Nearest.Length <> source.Indices.Length OrElse
               mappings.Count <> source.SourceFields.Length OrElse
               mappings.Where(Function(m, i) m.SourceIndex <> source.SourceFields(i)).Any() Then
                Throw New ArgumentException("InvalidResult")
            End If
            ' fields starts from Clone() of each captured definition. nextIndex is the first value
            ' slot past both the highest field index and the longest value array in the group. For
            ' example, fields at 0–3 and a block with 6 values give 6, so new fields take slots 6,
            ' 7 and onward.
            Dim fields = source.BlockGroup.Fields.Select(Function(f) f.Clone()).ToList(),
                nextIndex = Math.Max(fields.Select(Function(f) f.Index + 1).DefaultIfEmpty(0).Max(),
                    source.Before.Where(Function(b) b.GroupIndex = source.BlockIndex).
                    Select(Function(b) If(b.Values Is Nothing, 0, b.Values.Length)).DefaultIfEmpty(0).Max())
            Dim targetNames = mappings.Select(Function(m) m.Target).ToList()
            targetNames.AddRange((New String() {category, count, distance}).Where(Function(n) Not String.IsNullOrEmpty(n)))
            Dim originalFields As New Dictionary(Of String, BlockFieldDef)(StringComparer.OrdinalIgnoreCase)
            ' A field already carrying the target name is reused; otherwise one is appended at
            ' nextIndex. Each target's type and calculation metadata are rewritten: category and
            ' count become Unknown and the rest Double. IsLey marks mapping targets, and the
            ' timestamp is the current UTC time in round-trip format.
            For Each target In targetNames
                Dim field = fields.FirstOrDefault(Function(f) f.Name.Equals(target, StringComparison.OrdinalIgnoreCase))
                If field Is Nothing Then
                    field = New BlockFieldDef With {.Index = nextIndex, .Name = target}
                    nextIndex += 1
                    fields.Add(field)
                End If
                field.DataType = If(target = category OrElse target = count, BlockFieldType.Unknown, BlockFieldType.Double)
                field.IsLey = mappings.Any(Function(m) m.Target.Equals(target, StringComparison.OrdinalIgnoreCase))
                field.CalculationSource = source.HoleGroup.Name
                field.CalculationMethod = "IDW"
                field.CalculationRegion = metadata
                field.CalculationUtc = DateTime.UtcNow.ToString("O", CultureInfo.InvariantCulture)
                originalFields.Add(target, field)
            Next
            ' after starts as a copy of the captured array. Only the evaluated positions are
            ' replaced below, so blocks of other groups keep their captured entries.
            Dim after = source.Before.ToArray()
            For i = 0 To source.Indices.Length - 1
                ' Each block gets a new array large enough for all target slots and its existing
                ' values, and the existing values are copied in first.
                Dim index = source.Indices(i), block = after(index),
                    values = New Object(Math.Max(nextIndex, If(block.Values Is Nothing, 0, block.Values.Length)) - 1) {}
                If block.Values IsNot Nothing Then _
                    Array.Copy(block.Values, values, block.Values.Length)
                ' Each result row must hold one value per mapping.
                If result.Values(i).Length <> mappings.Count Then Throw New ArgumentException("InvalidResult")
                For fieldIndex = 0 To mappings.Count - 1
                    Dim value = result.Values(i)(fieldIndex)
                    ' Without an interpolated value, the slot is cleared, or left as it was when
                    ' keepUnknown is set.
                    If value.HasValue Then
                        ' Stored value = interpolated × Multiplier + Offset, e.g. 2.5 × 10 + 1 =
                        ' 26. A non-finite result rejects the whole apply.
                        Dim computed = value.Value * mappings(fieldIndex).Multiplier + mappings(fieldIndex).Offset
                        If Double.IsNaN(computed) OrElse Double.IsInfinity(computed) _
                            Then Throw New ArgumentException("InvalidResult")
                        values(originalFields(mappings(fieldIndex).Target).Index) = computed
                    ElseIf Not keepUnknown Then
                        values(originalFields(mappings(fieldIndex).Target).Index) = Nothing
                    End If
                Next
                If Not String.IsNullOrEmpty(category) Then _
                    values(originalFields(category).Index) = result.Categories(i)
                If Not String.IsNullOrEmpty(count) Then _
                    values(originalFields(count).Index) = result.Counts(i)
                ' The distance column stores Nothing for blocks without a nearest sample.
                If Not String.IsNullOrEmpty(distance) Then _
                    values(originalFields(distance).Index) = If(result.Nearest(i).HasValue,
                        CType(result.Nearest(i).Value, Object), Nothing)
                block.Values = values
                ' When the group's colour field is one of the targets, the block's cached colour
                ' value is recomputed from the new slot through Numeric, and its text colour is
                ' cleared.
                Dim colorField = fields.FirstOrDefault(
                        Function(f) f.Name.Equals(source.BlockGroup.ColorFieldName, StringComparison.OrdinalIgnoreCase))
                If colorField IsNot Nothing AndAlso originalFields.ContainsKey(colorField.Name) Then
                    Dim colorValue = Numeric(values(colorField.Index))
                    block.HasColorValue = colorValue.HasValue : block.ColorNumericValue = colorValue.GetValueOrDefault() : block.ColorTextValue = Nothing
                End If
                after(index) = block
            Next
            ' A new-node name diverts to CommitNewNode, which copies the group's blocks from after
            ' into a new group.
            If newNodeName IsNot Nothing Then
                Return CommitNewNode(project, source, after, fields, newNodeName, description, composites, options)
            End If
            ' ClipBlocksCommand receives the full before and after block arrays, plus both the
            ' captured field definitions (deserialised from FieldsJson) and the new ones.
            Dim blocks As IEditCommand = New ClipBlocksCommand(project, source.Before, after, description,
                source.BlockGroup,
                Text.Json.JsonSerializer.Deserialize(Of List(Of BlockFieldDef))(source.FieldsJson), fields)
            If composites IsNot Nothing OrElse options IsNot Nothing Then
                ApplyWithArtifacts(project, source, composites, options, blocks, description)
            Else
                project.EjecutarComando(blocks)
            End If
            Return source.BlockIndex
        End SyncLock
    End Function

End Class
