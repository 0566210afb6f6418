' Manages planned drill holes for the project's hole groups, keeping the shared flat hole list and
' each group's StartIndex/Count range consistent as holes are inserted, replaced or removed.
' Grid-planning windows are opened per group and reuse a per-group session and draft, and saved
' batches are applied, checked for undo and removed through the same index bookkeeping. Survey
' edits rebuild collar, stations, trajectory and interval endpoints, then refresh information
' windows and raise SondeoSurveyChanged. Group data sources are stored as a serialized deposit
' reference plus table names and rebuilt from the deposits file on restore.
Option Strict On
Option Explicit On
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class ProyectoGeom
    Implements IDisposable

    ''' <summary>
    ''' Lazily creates one draft per group and caches it, so later calls and ShowSondeoGridPlanning
    ''' get the same instance and its edits persist.
    ''' </summary>
    Public Function GetSondeoPlanningDraft(group As SondeoGroup) As SondeoPlanningDraft
        Dim draft As SondeoPlanningDraft = Nothing
        If Not _sondeoPlanningDrafts.TryGetValue(group, draft) Then
            draft = New SondeoPlanningDraft()
            _sondeoPlanningDrafts.Add(group, draft)
        End If

        Return draft
    End Function

    Public Sub ApplyPlannedSondeo(groupIndex As Integer, hole As Sondeo)
        ' A hole is replaced only when one with the same Id exists in the same group; otherwise it
        ' is inserted at the end of that group's range.
        Dim existingIndex = Sondeos.Sondeos.FindIndex(Function(item) item.GroupIndex = groupIndex AndAlso item.Id = hole.Id)
        If existingIndex >= 0 Then
            Dim existing = Sondeos.Sondeos(existingIndex)
            ' Intervals are carried over only when the new hole has a usable straight span;
            ' otherwise the replacement keeps whatever intervals it arrived with.
            If hole.Puntos3D.Count >= 2 AndAlso hole.LongitudTotal > 0 Then
                Dim sampleStart = hole.Puntos3D(0)
                Dim sampleFinal = hole.Puntos3D(hole.Puntos3D.Count - 1)
                Dim minorPosition = Function(distance As Double) As Point3D
                                        ' Maps a depth to a fraction of the hole length measured
                                        ' from DesdeDistancia (negative values count as 0), e.g.
                                        ' DesdeDistancia 0, LongitudTotal 100, depth 25 gives
                                        ' 0.25, a quarter of the way from the first to the last
                                        ' trajectory point.
                                        Dim relative = (distance - Math.Max(0, hole.DesdeDistancia)) / hole.LongitudTotal
                                        Return New Point3D(
                                            CoordinateFromPosition(sampleStart.X, sampleFinal.X, relative),
                                            CoordinateFromPosition(sampleStart.Y, sampleFinal.Y, relative),
                                            CoordinateFromPosition(sampleStart.Z, sampleFinal.Z, relative))
                                    End Function
                ' Endpoints of the old hole's lithology, zone and assay intervals are placed
                ' linearly between the new hole's first and last points, then the interval lists
                ' are moved onto the replacement.
                For Each minor In existing.Lithologias.Concat(existing.Zonas)
                    minor.PuntoInicio = minorPosition(minor.Desde)
                    minor.PuntoFin = minorPosition(minor.Hasta)
                Next
                For Each multielement In existing.Assays
                    multielement.PuntoInicio = minorPosition(multielement.Desde)
                    multielement.PuntoFin = minorPosition(multielement.Hasta)
                Next

                hole.Lithologias = existing.Lithologias
                hole.Zonas = existing.Zonas
                hole.Assays = existing.Assays
            End If

            hole.GroupIndex = groupIndex
            Sondeos.Sondeos(existingIndex) = hole
        Else
            Dim group = Sondeos.Groups(groupIndex)
            ' An empty group has no meaningful StartIndex, so its first hole goes at the end of
            ' the list. Example: group A at 0 with 3 holes and group B at 3 with 2 gives
            ' insertIndex 3 for A.
            Dim insertIndex = If(group.Count = 0, Sondeos.Sondeos.Count, group.StartIndex + group.Count)
            For Each existingGroup In Sondeos.Groups
                ' Non-empty groups that begin at or after the insertion point move right by one;
                ' in the example B's StartIndex goes from 3 to 4.
                If existingGroup IsNot group AndAlso existingGroup.Count > 0 AndAlso existingGroup.StartIndex >= insertIndex Then
                    existingGroup.StartIndex += 1
                End If
            Next

            If group.Count = 0 Then
                group.StartIndex = insertIndex
            End If

            hole.GroupIndex = groupIndex
            Sondeos.Sondeos.Insert(insertIndex, hole)
            group.Count += 1
        End If

        EnsureDrawItem(TipoEntidad.Sondeo, groupIndex)
        NotifyProyectoModificado()
    End Sub

    Public Sub ShowSondeoGridPlanning(groupIndex As Integer, ownerHandle As IntPtr)
        ' Out-of-range indexes, deleted groups and unavailable data sources open nothing.
        If _disposed OrElse groupIndex < 0 OrElse groupIndex >= Sondeos.Groups.Count Then
            Return
        End If

        Dim group = Sondeos.Groups(groupIndex)
        Dim source = TryCast(group.DataSourceContext, SondeoDataSourceContext)
        If group.Deleted OrElse SondeoSourceAvailability.IsUnavailable(source) Then
            Return
        End If

        Dim existingWindow As SondeoGridPlanningWindow = Nothing
        ' Only one live window per group; a disposed entry is replaced by a new window below.
        If _gridPlanningWindows.TryGetValue(group, existingWindow) AndAlso Not existingWindow.IsDisposed Then
            existingWindow.Activate()
            Return
        End If

        Dim session As SondeoGridPlanningSession = Nothing
        ' The session outlives its window, so reopening the planner keeps earlier options; its
        ' origin is set only when the session is first created.
        If Not _gridPlanningSessions.TryGetValue(group, session) Then
            session = New SondeoGridPlanningSession()
            Dim draft = GetSondeoPlanningDraft(group)
            ' The draft start point is used only when all three coordinates are set; otherwise the
            ' collar of the group's first hole is used, and an empty group keeps the default
            ' origin.
            If draft.Start.All(Function(value) value.HasValue) Then
                session.Options = session.Options.AtOrigin(New Point3D(draft.Start(0).Value, draft.Start(1).Value, draft.Start(2).Value))
            ElseIf group.Count > 0 Then
                Dim first = Sondeos.GetSondeosOfGroup(groupIndex).First()
                session.Options = session.Options.AtOrigin(New Point3D(first.X0, first.Y0, first.Z0))
            End If
            _gridPlanningSessions.Add(group, session)
        End If

        Dim window As New SondeoGridPlanningWindow(Me, groupIndex, source, session)
        _gridPlanningWindows(group) = window
        TrackInformationWindow(window)
        AddHandler window.FormClosed,
            Sub(sender, e)
                ' Unregisters on close so the next call builds a fresh window instead of
                ' activating a closed one.
                _gridPlanningWindows.Remove(group)
            End Sub

        ' A zero handle shows the window unowned; otherwise it is owned by the given native
        ' window.
        If ownerHandle = IntPtr.Zero Then
            window.Show()
        Else
            window.Show(New InformationOwner(ownerHandle))
        End If
    End Sub

    Public Sub ApplyPlannedSondeoBatch(groupIndex As Integer, batch As SavedSondeoGridBatch)
        If _disposed Then
            Return
        End If

        Dim planned As New List(Of Sondeo)()
        For Each saved In batch.Holes
            Dim hole = saved.Data.Hole
            ' Ids are written with the invariant culture so that CanUndoPlannedSondeoBatch and
            ' RemovePlannedSondeoBatch find the holes again by the same string.
            Dim item As New Sondeo() With {
                .Id = saved.Id.ToString(Globalization.CultureInfo.InvariantCulture),
                .Nombre = hole.Name,
                .IsPlanned = True,
                .IsGC = saved.Data.GradeControl,
                .X0 = hole.East,
                .Y0 = hole.North,
                .Z0 = hole.Elevation,
                .LongitudTotal = hole.Length
            }
            ' Two identical stations at 0 and at full length give a straight hole;
            ' CanUndoPlannedSondeoBatch checks for exactly this shape.
            item.Desviaciones.Add(New SondeoDesviacion() With {.Distancia = 0.0R, .Azimut = hole.Azimuth, .Inclinacion = hole.Inclination})
            item.Desviaciones.Add(New SondeoDesviacion() With {.Distancia = hole.Length, .Azimut = hole.Azimuth, .Inclinacion = hole.Inclination})
            item.Puntos3D = SondeoTrajectory.Calculate(item.X0, item.Y0, item.Z0, item.Desviaciones, False)
            item.GroupIndex = groupIndex
            planned.Add(item)
        Next

        Dim targetGroup = Sondeos.Groups(groupIndex)
        Dim insertIndex = If(targetGroup.Count = 0, Sondeos.Sondeos.Count, targetGroup.StartIndex + targetGroup.Count)
        For Each existingGroup In Sondeos.Groups
            If existingGroup IsNot targetGroup AndAlso existingGroup.Count > 0 AndAlso existingGroup.StartIndex >= insertIndex Then
                ' Same range bookkeeping as ApplyPlannedSondeo, but later groups move by the whole
                ' batch size, since the batch is inserted as one contiguous block.
                existingGroup.StartIndex += planned.Count
            End If
        Next

        If targetGroup.Count = 0 Then
            targetGroup.StartIndex = insertIndex
        End If

        Sondeos.Sondeos.InsertRange(insertIndex, planned)
        targetGroup.Count += planned.Count
        EnsureDrawItem(TipoEntidad.Sondeo, groupIndex)
        NotifyProyectoModificado()
    End Sub

    Public Function CanUndoPlannedSondeoBatch(groupIndex As Integer, batch As SavedSondeoGridBatch) As Boolean
        If _disposed OrElse groupIndex < 0 OrElse groupIndex >= Sondeos.Groups.Count OrElse Sondeos.Groups(groupIndex).Deleted Then
            Return False
        End If

        ' Undo is allowed only if every batch hole is still in the group and unchanged from how
        ' ApplyPlannedSondeoBatch built it.
        Dim existingById = Sondeos.GetSondeosOfGroup(groupIndex).ToDictionary(Function(item) item.Id)
        For Each saved In batch.Holes
            Dim hole = saved.Data.Hole
            Dim existing As Sondeo = Nothing
            If Not existingById.TryGetValue(saved.Id.ToString(Globalization.CultureInfo.InvariantCulture), existing) Then
                Return False
            End If

            ' Exact comparisons work because the stored values were copied straight from the
            ' batch; any edit, added interval or extra survey station blocks undo.
            If existing.Nombre <> hole.Name OrElse
               existing.X0 <> hole.East OrElse
               existing.Y0 <> hole.North OrElse
               existing.Z0 <> hole.Elevation OrElse
               existing.LongitudTotal <> hole.Length OrElse
               Not existing.IsPlanned OrElse
               existing.IsGC <> saved.Data.GradeControl OrElse
               existing.Assays.Count > 0 OrElse
               existing.Lithologias.Count > 0 OrElse
               existing.Zonas.Count > 0 OrElse
               existing.Desviaciones.Count <> 2 Then
                Return False
            End If

            For i = 0 To 1
                Dim deviation = existing.Desviaciones(i)
                Dim expectedDistance = If(i = 0, 0.0R, hole.Length)
                If deviation.Distancia <> expectedDistance OrElse deviation.Azimut <> hole.Azimuth OrElse deviation.Inclinacion <> hole.Inclination Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

    Public Sub RemovePlannedSondeoBatch(groupIndex As Integer, batch As SavedSondeoGridBatch)
        If _disposed Then
            Return
        End If

        Dim ids = batch.Holes.Select(Function(item) item.Id.ToString(Globalization.CultureInfo.InvariantCulture)).ToHashSet()
        Dim group = Sondeos.Groups(groupIndex)
        ' Walks backwards so RemoveAt does not shift the positions still to be visited.
        For i = Sondeos.Sondeos.Count - 1 To 0 Step -1
            Dim item = Sondeos.Sondeos(i)
            If item.GroupIndex <> groupIndex OrElse Not ids.Contains(item.Id) Then
                Continue For
            End If

            Sondeos.Sondeos.RemoveAt(i)
            group.Count -= 1
            For Each existingGroup In Sondeos.Groups
                ' Groups starting after the removed position move left by one to keep their ranges
                ' aligned with the shrunken list.
                If existingGroup IsNot group AndAlso existingGroup.StartIndex > i Then
                    existingGroup.StartIndex -= 1
                End If
            Next
        Next

        NotifyProyectoModificado()
    End Sub

    Public Delegate Sub SondeoSurveyChangedEventHandler()

    Public Event SondeoSurveyChanged As SondeoSurveyChangedEventHandler

    Friend Shared Sub UpdateSondeoSurveyGeometry(hole As Sondeo, saved As SondeoSurveyEditSnapshot)
        Dim position = saved.Position
        hole.X0 = position.East
        hole.Y0 = position.North
        hole.Z0 = position.Elevation

        ' Stations are sorted by depth; the saved snapshot must have at least one station, since
        ' Last throws on an empty list.
        Dim deviations = saved.Stations _
            .OrderBy(Function(s) s.Distance) _
            .Select(Function(s) New SondeoDesviacion() With {
                .Distancia = s.Distance,
                .Azimut = s.Direction,
                .Inclinacion = s.Inclination}).ToList()
        ' The hole keeps a copy of the sorted stations, so the padding stations added below affect
        ' only the trajectory calculation, not the stored survey.
        hole.Desviaciones = deviations.ToList()
        Dim finalDeviation = deviations.Last()

        ' The trajectory must reach the deepest known point. Example: LongitudTotal 120, last
        ' station 100, a lithology ending at 130 gives 130.
        Dim trajectoryLength = Math.Max(hole.LongitudTotal, finalDeviation.Distancia)
        trajectoryLength = Math.Max(trajectoryLength,
            hole.Lithologias.Concat(hole.Zonas).Select(Function(item) item.Hasta).DefaultIfEmpty(0.0R).Max())
        trajectoryLength = Math.Max(trajectoryLength,
            hole.Assays.Select(Function(item) item.Hasta).DefaultIfEmpty(0.0R).Max())

        ' A first station below the collar is extended up to depth 0 with the same angles, so the
        ' trajectory starts at the collar.
        If deviations(0).Distancia > 0.0R Then
            deviations.Insert(0, New SondeoDesviacion() With {.Distancia = 0.0R, .Azimut = deviations(0).Azimut, .Inclinacion = deviations(0).Inclinacion})
        End If

        ' finalDeviation was captured before the insert above and is still the last station; it is
        ' extended to the computed length, 130 in the example.
        If finalDeviation.Distancia < trajectoryLength Then
            deviations.Add(New SondeoDesviacion() With {
                .Distancia = trajectoryLength,
                .Azimut = finalDeviation.Azimut,
                .Inclinacion = finalDeviation.Inclinacion})
        End If

        hole.LongitudTotal = trajectoryLength
        hole.Puntos3D = SondeoTrajectory.Calculate(hole.X0, hole.Y0, hole.Z0, deviations, False)
        For Each interval In hole.Lithologias.Concat(hole.Zonas)
            ' Each interval takes its endpoints from the first path the highlight builds along the
            ' new trajectory; if there is no path or it has no points, the old endpoints are kept.
            Dim points = SondeoIntervalHighlight.Create(hole, {New SondeoIntervalHighlight.Interval(interval.Desde, interval.Hasta)}).Paths.FirstOrDefault()
            If points IsNot Nothing AndAlso points.Count > 0 Then
                interval.PuntoInicio = points.First()
                interval.PuntoFin = points.Last()
            End If
        Next

        For Each multielement In hole.Assays
            Dim points = SondeoIntervalHighlight.Create(hole, {New SondeoIntervalHighlight.Interval(multielement.Desde, multielement.Hasta)}).Paths.FirstOrDefault()
            If points IsNot Nothing AndAlso points.Count > 0 Then
                multielement.PuntoInicio = points.First()
                multielement.PuntoFin = points.Last()
            End If
        Next
    End Sub

    Friend Sub ApplySondeoSurveyEdit(source As SondeoDataSourceContext, edited As Sondeo, saved As SondeoSurveyEditSnapshot)
        If IsDisposed Then
            Return
        End If

        ' Without a data source only the edited object is updated; with one, every matching hole
        ' in groups on the same database is updated, which can be several copies.
        If source Is Nothing Then
            UpdateSondeoSurveyGeometry(edited, saved)
        Else
            For groupIndex = 0 To Sondeos.Groups.Count - 1
                Dim group = Sondeos.Groups(groupIndex)
                If group.Deleted OrElse Not SameSondeoDatabase(source, TryCast(group.DataSourceContext, SondeoDataSourceContext)) Then
                    Continue For
                End If

                For Each hole In Sondeos.GetSondeosOfGroup(groupIndex)
                    Dim holeId As Integer
                    ' Hole Ids that are not integers never match a survey edit.
                    If Integer.TryParse(hole.Id, holeId) AndAlso holeId = saved.HoleId Then
                        UpdateSondeoSurveyGeometry(hole, saved)
                    End If
                Next
            Next
        End If

        ' Loops over an array copy of the filtered windows rather than the live collection.
        For Each window In _projectInformationWindows.OfType(Of SondeoInformationWindow)().ToArray()
            window.RefreshSurveyInformation(source, edited)
        Next

        NotifyProyectoModificado()
        RaiseEvent SondeoSurveyChanged()
    End Sub

    Public Shared Sub RememberSondeoTableSource(group As SondeoGroup)
        Dim source = TryCast(group.DataSourceContext, SondeoDataSourceContext)
        ' Groups without a deposit keep their current TableSelection.
        If source?.Deposit Is Nothing Then
            Return
        End If

        ' Blank table names are stored as the default table names, so the selection always names
        ' all four tables.
        group.TableSelection = New SondeoTableSelection() With {
            .DepositReference = System.Text.Json.JsonSerializer.Serialize(RecMinDepositReference.From(source.Deposit)),
            .Samples = If(String.IsNullOrWhiteSpace(source.AssaysTable), "muestras", source.AssaysTable),
            .Elements = If(String.IsNullOrWhiteSpace(source.AssayFieldsTable), "elementos", source.AssayFieldsTable),
            .Geology = If(String.IsNullOrWhiteSpace(source.LithologyTable), "litologia", source.LithologyTable),
            .Lithologies = If(String.IsNullOrWhiteSpace(source.LithologyLegendTable), "idlitologia", source.LithologyLegendTable)
        }
    End Sub

    Friend Shared Sub RestoreSondeoTableSource(group As SondeoGroup)
        ' Cleared first, so every early return and any exception leaves the group with no data
        ' source.
        group.DataSourceContext = Nothing
        Dim selection = group.TableSelection
        If String.IsNullOrWhiteSpace(selection?.DepositReference) Then
            Return
        End If

        Try
            Dim deposit = System.Text.Json.JsonSerializer.Deserialize(Of RecMinDepositReference)(selection.DepositReference)
            ' The deposits file is reloaded, and the stored reference is matched against it
            ' instead of being used directly.
            Dim matchingDeposit = DepositsXmlReader.LoadDeposits(RecMinPaths.AppDataPath).FirstOrDefault(Function(item) deposit IsNot Nothing AndAlso deposit.Matches(item))
            If matchingDeposit Is Nothing Then
                Return
            End If
            ' Each sample and lithology table must still map to its stored companion table
            ' (compared case-insensitively); a mismatched pair restores nothing.
            If Not SondeoTableSetService.CatalogFor(selection.Samples, SondeoTableSetKind.Samples).Equals(selection.Elements, StringComparison.OrdinalIgnoreCase) OrElse
               Not SondeoTableSetService.CatalogFor(selection.Geology, SondeoTableSetKind.Lithology).Equals(selection.Lithologies, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
            Dim context = SondeoTableSetService.Context(matchingDeposit)
            context.AssaysTable = selection.Samples
            context.AssayFieldsTable = selection.Elements
            context.LithologyTable = selection.Geology
            context.LithologyLegendTable = selection.Lithologies
            context.RequireConfiguredDeposit = True
            ' An Access deposit whose file is missing still gets a context, but it is marked
            ' unavailable, which makes ShowSondeoGridPlanning return early.
            If matchingDeposit.IsAccess AndAlso Not IO.File.Exists(matchingDeposit.FileAccess) Then
                context.SourceAvailable = False
            End If

            group.DataSourceContext = context
        Catch
        End Try
    End Sub

    Public Sub UpdateTriangleSunShading(groupIndex As Integer)
        ' Fixed lighting parameters are passed, so every call shades the group the same way.
        Triangulos.UpdateGroupRenderColorsFromSun(groupIndex, 220.0R, 50.0R, 0.6R, True)
    End Sub

    Private _nombre As String
    Public Property Nombre As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            ' Ordinal comparison: a change in case alone counts as a change, and assigning the
            ' same value does not raise DocumentContentChanged.
            If Not String.Equals(_nombre, value, StringComparison.Ordinal) Then
                _nombre = value
                DocumentContentChanged()
            End If
        End Set
    End Property

    ''' <summary>The coordinate at relative position <paramref name="relative"/> from start (0) to final (1).</summary>
    Private Shared Function CoordinateFromPosition(start As Double, final As Double, relative As Double) As Double
        ' Values outside 0 to 1 extrapolate past the endpoints; e.g. start 10, final 30, relative
        ' 0.25 gives 15.
        Return start + (final - start) * relative
    End Function

End Class
