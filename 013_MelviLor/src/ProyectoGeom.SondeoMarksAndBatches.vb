' Keeps a single highlighted interval mark on one drill hole, remembered together with the object
' that set it, and raises SondeoIntervalMarkChanged each time it is set or cleared; a search mark
' covers the whole hole and stays visible even when the hole's group is hidden.
' ApplySondeoBatchDatabaseChanges merges a batch snapshot of database edits into the loaded holes.
' It first removes holes whose collar row is gone from the batch, then rebuilds collar values,
' lithology, zones, assays and survey geometry for the batch's holes in groups from the same
' database. Finally it refreshes open information windows and raises the project-modified and
' survey-changed notifications.
Imports RMFreeCore
Imports RMFreeCore.Common
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class ProyectoGeom
    Implements IDisposable

    ''' <summary>
    ''' Current mark, or Nothing when no mark exists; read by the property and by
    ''' IsSondeoIntervalMarkVisible.
    ''' </summary>
    Private _sondeoIntervalMark As SondeoIntervalHighlight
    ''' <summary>
    ''' Compared by reference in ClearSondeoIntervalMark, so only the caller that last set the mark
    ''' can clear it.
    ''' </summary>
    Private _sondeoIntervalMarkOwner As Object
    ''' <summary>
    ''' True only for a mark set by SetSondeoSearchMark, which lets the mark show even when its
    ''' group is hidden.
    ''' </summary>
    Private _sondeoSearchMark As Boolean

    Public Event SondeoIntervalMarkChanged As SondeoIntervalMarkChangedEventHandler

    Public ReadOnly Property SondeoIntervalMark As SondeoIntervalHighlight
        Get
            Return _sondeoIntervalMark
        End Get
    End Property

    ''' <summary>
    ''' Replaces any existing mark whatever its owner, so a later caller takes ownership; calls
    ''' after disposal are ignored.
    ''' </summary>
    Public Sub SetSondeoIntervalMark(owner As Object, hole As Sondeo, intervals As IEnumerable(Of SondeoIntervalHighlight.Interval))
        If _disposed Then
            Return
        End If

        _sondeoIntervalMark = SondeoIntervalHighlight.Create(hole, intervals)
        ' Resets the search flag, so visibility follows the group's Visible setting again.
        _sondeoSearchMark = False
        _sondeoIntervalMarkOwner = owner
        RaiseEvent SondeoIntervalMarkChanged()
    End Sub

    Public Sub SetSondeoSearchMark(owner As Object, hole As Sondeo)
        If _disposed Then
            Return
        End If

        _sondeoIntervalMark = SondeoIntervalHighlight.CreateWholeHole(hole)
        _sondeoIntervalMarkOwner = owner
        _sondeoSearchMark = True
        RaiseEvent SondeoIntervalMarkChanged()
    End Sub

    ''' <summary>
    ''' Does nothing if another owner set the current mark or no mark exists, so one caller cannot
    ''' clear another's highlight.
    ''' </summary>
    Public Sub ClearSondeoIntervalMark(owner As Object)
        If _sondeoIntervalMarkOwner IsNot owner OrElse _sondeoIntervalMark Is Nothing Then
            Return
        End If

        _sondeoIntervalMark = Nothing
        _sondeoIntervalMarkOwner = Nothing
        RaiseEvent SondeoIntervalMarkChanged()
    End Sub

    Public Sub ApplySondeoBatchDatabaseChanges(data As RMFreeCore.Data.Factory.SondeoBatchSnapshot)
        If IsDisposed Then Return

        ' Legend definitions are read from the drawing path on every call.
        Dim legends = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinitions(RMFreeCore.Common.RecMinPaths.AppDrawPath)
        ' Legends are grouped by name ignoring case and the first of each group is kept, so
        ' duplicate names do not break the dictionary.
        Dim legendByName = legends.GroupBy(Function(l) l.Name, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)
        ' Collar draft rows are keyed by idsondeo; each id must appear at most once or
        ' ToDictionary throws.
        Dim batchCollarRows = data.Collar.Draft.Rows.Cast(Of DataRow)().ToDictionary(Function(r) CInt(r(data.Collar.Column("idsondeo"))))

        ' Walks backwards so RemoveAt does not shift holes that have not been visited yet.
        For i = Sondeos.Sondeos.Count - 1 To 0 Step -1
            Dim hole = Sondeos.Sondeos(i)
            Dim group = Sondeos.Groups(hole.GroupIndex)
            Dim holeId As Integer = 0
            ' A hole is removed only when its Id parses as an integer, the batch covers that id,
            ' its group reads the same database, and the batch holds no collar row for it.
            If Integer.TryParse(hole.Id, holeId) AndAlso data.Ids.Contains(holeId) AndAlso SameSondeoDatabase(TryCast(group.DataSourceContext, SondeoDataSourceContext), data.Source) AndAlso Not batchCollarRows.ContainsKey(holeId) Then
                Sondeos.Sondeos.RemoveAt(i)
                group.Count -= 1

                ' Groups starting after the removed index move down one, e.g. removing index 5
                ' turns a start of 8 into 7; a group starting at 5 keeps 5, because its next hole
                ' slides into that slot.
                For Each other In Sondeos.Groups
                    If other.StartIndex > i Then
                        other.StartIndex -= 1
                    End If
                Next
            End If
        Next

        Dim batchTables = data.Tables.Values.ToDictionary(Function(t) t.Name,
                                                          Function(t) t.Draft.Rows.Cast(Of DataRow)().ToLookup(Function(r) CInt(r(t.Column("idsondeo")))),
                                                          StringComparer.OrdinalIgnoreCase)
        ' Scans every draft row of the table on each call and keeps those whose idsondeo equals
        ' the hole id.
        Dim samplesFor = Function(table As RMFreeCore.Data.Factory.SondeoBatchTable, holeId As Integer) table.Draft.Rows.Cast(Of DataRow)().Where(Function(r) CInt(r(table.Column("idsondeo"))) = holeId)

        For groupIndex = 0 To Sondeos.Groups.Count - 1
            Dim group = Sondeos.Groups(groupIndex)
            Dim context = TryCast(group.DataSourceContext, SondeoDataSourceContext)
            If group.Deleted OrElse Not SameSondeoDatabase(context, data.Source) Then
                Continue For
            End If

            ' Assay fields and assay values are touched only when the group's assays table matches
            ' the batch source's table.
            Dim sameAssayTable = String.Equals(context.AssaysTable, data.Source.AssaysTable, StringComparison.OrdinalIgnoreCase)
            If sameAssayTable Then
                For Each assay In RMFreeCore.Data.Factory.SondeoBatchService.Elements(data)
                    ' Elements are matched by SourceElementId; new ones are appended with Order
                    ' equal to the current count, so existing field indexes stay unchanged.
                    If Not group.AssayFields.Any(Function(a) a.SourceElementId.HasValue AndAlso a.SourceElementId.Value = assay.Id) Then
                        group.AssayFields.Add(New SondeoGroup.SondeoAssayFieldDef() With {
                            .Name = assay.Name,
                            .Unit = assay.Unit,
                            .IsNumeric = True,
                            .SourceElementId = assay.Id,
                            .SourceColumnName = assay.Column,
                            .Order = group.AssayFields.Count
                        })
                    End If
                Next
            End If

            For Each hole In Sondeos.GetSondeosOfGroup(groupIndex)
                Dim holeId As Integer = 0
                ' Skips holes the batch does not cover or whose collar row was deleted; the
                ' deleted ones were removed above.
                If Not Integer.TryParse(hole.Id, holeId) OrElse Not data.Ids.Contains(holeId) OrElse Not batchCollarRows.ContainsKey(holeId) Then
                    Continue For
                End If

                Dim collar = batchCollarRows(holeId)
                If data.Collar.Has("sondeo") Then hole.Nombre = Convert.ToString(collar(data.Collar.Column("sondeo")))
                ' Maps collar columns to Sondeo coordinate properties through reflection; a column
                ' the collar table lacks leaves that coordinate unchanged.
                For Each p In {("este", "X0"), ("norte", "Y0"), ("elevacion", "Z0")}
                    If data.Collar.Has(p.Item1) Then GetType(Sondeo).GetProperty(p.Item2).SetValue(hole, RMFreeCore.Data.Factory.SondeoBatchService.Number(collar(data.Collar.Column(p.Item1))))
                Next
                ' A null plan or control value yields False.
                If data.Collar.Has("plan") Then hole.IsPlanned = Not collar.IsNull(data.Collar.Column("plan")) AndAlso Convert.ToBoolean(collar(data.Collar.Column("plan")))
                If data.Collar.Has("control") Then hole.IsGC = Not collar.IsNull(data.Collar.Column("control")) AndAlso Convert.ToBoolean(collar(data.Collar.Column("control")))

                Dim lithTable = data.Get(data.LithologyName)
                ' Lithology is rebuilt from scratch only when the tables match and the batch
                ' includes lithology rows.
                If String.Equals(context.LithologyTable, data.Source.LithologyTable, StringComparison.OrdinalIgnoreCase) AndAlso lithTable IsNot Nothing Then
                    hole.Lithologias.Clear()
                    ' With no lithology legend table configured, the catalog named "idlitologia"
                    ' is used.
                    Dim lithLegendTable = If(String.IsNullOrWhiteSpace(data.Source.LithologyLegendTable), "idlitologia", data.Source.LithologyLegendTable)
                    Dim legendItems As DataTable = Nothing
                    data.Catalogs.TryGetValue(lithLegendTable, legendItems)
                    For Each row In samplesFor(lithTable, holeId)
                        ' Without an idlito column every interval gets id 0.
                        Dim idLito = If(lithTable.Has("idlito"), Convert.ToInt32(row(lithTable.Column("idlito"))), 0)
                        Dim legendItem = If(legendItems Is Nothing, Nothing, legendItems.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) CInt(x("id")) = idLito))
                        ' Valor takes the legend's short name when the id is in the catalog,
                        ' otherwise the id as text; the colour falls back to gray when there is no
                        ' legend row or its colour is null.
                        hole.Lithologias.Add(New SondeoIntervalo() With {.Desde = RMFreeCore.Data.Factory.SondeoBatchService.Number(row(lithTable.Column("desde"))), .Hasta = RMFreeCore.Data.Factory.SondeoBatchService.Number(row(lithTable.Column("hasta"))), .IdItem = idLito, .Valor = If(legendItem Is Nothing, idLito.ToString(), Convert.ToString(legendItem("nombre corto"))), .ColorArgb = If(legendItem IsNot Nothing AndAlso Not legendItem.IsNull("color"), Convert.ToInt32(legendItem("color")), Color.Gray.ToArgb())})
                    Next
                End If

                ' Zones are rebuilt whenever the batch includes the intersecciones table, with no
                ' check on the group's own table.
                Dim zoneTable = data.Get("intersecciones")
                If zoneTable IsNot Nothing Then
                    hole.Zonas.Clear()
                    For Each row In samplesFor(zoneTable, holeId)
                        Dim idZona = Convert.ToInt32(row(zoneTable.Column("idzona")))
                        Dim zone = RMFreeCore.Data.Factory.SondeoBatchService.Choices(data, "zonas", "idzona", "zona").FirstOrDefault(Function(i) i.Id = idZona)
                        ' Unknown zone ids show their number as the name, and the colour is
                        ' derived from that name.
                        Dim zoneName = If(zone?.Name, idZona.ToString())
                        hole.Zonas.Add(New SondeoIntervalo() With {.Desde = RMFreeCore.Data.Factory.SondeoBatchService.Number(row(zoneTable.Column("desde"))), .Hasta = RMFreeCore.Data.Factory.SondeoBatchService.Number(row(zoneTable.Column("hasta"))), .IdItem = idZona, .Valor = zoneName, .ColorArgb = SondeoZoneDisplay.ColorFor(zoneName)})
                    Next
                End If

                Dim assayTable = data.Get(data.SamplesName)
                If sameAssayTable AndAlso assayTable IsNot Nothing Then
                    ' Before clearing, the old assay intervals are indexed by their (Desde, Hasta)
                    ' pair so their per-field colours can serve as fallbacks; for duplicate pairs
                    ' the first interval wins.
                    Dim zonesBySample = hole.Assays.GroupBy(Function(i) (i.Desde, i.Hasta)).ToDictionary(Function(g) g.Key, Function(g) g.First())
                    hole.Assays.Clear()
                    For Each row In samplesFor(assayTable, holeId)
                        Dim assay As New SondeoIntervaloMulti() With {.Desde = RMFreeCore.Data.Factory.SondeoBatchService.Number(row(assayTable.Column("desde"))), .Hasta = RMFreeCore.Data.Factory.SondeoBatchService.Number(row(assayTable.Column("hasta")))}
                        For f = 0 To group.AssayFields.Count - 1
                            Dim fieldDef = group.AssayFields(f)
                            ' A field without a source column reads "elemento " plus its element
                            ' id, e.g. id 12 gives "elemento 12".
                            Dim columnName = If(Not String.IsNullOrWhiteSpace(fieldDef.SourceColumnName), fieldDef.SourceColumnName, "elemento " & fieldDef.SourceElementId.GetValueOrDefault().ToString())
                            ' A missing column or a DBNull cell stores Nothing.
                            Dim value = If(assayTable.Has(columnName) AndAlso Not row.IsNull(assayTable.Column(columnName)), row(assayTable.Column(columnName)), Nothing)
                            Dim zone As SondeoIntervaloMulti = Nothing
                            zonesBySample.TryGetValue((assay.Desde, assay.Hasta), zone)
                            ' The fallback colour comes from the old interval with the same bounds
                            ' at the same field index f, otherwise gray.
                            Dim zoneColor = If(zone Is Nothing OrElse f >= zone.Valores.Count, Color.Gray.ToArgb(), zone.Valores(f).ColorArgb)
                            Dim legendDef As LegendDefinition = Nothing
                            legendByName.TryGetValue(SondeoSampleLegendResolver.GetLegendName(group, fieldDef), legendDef)
                            assay.Valores.Add(New SondeoAssayValue() With {.FieldIndex = f, .Value = value, .ColorArgb = SondeoAssayColorResolver.ResolveColor(value, legendDef, zoneColor)})
                        Next
                        hole.Assays.Add(assay)
                    Next
                End If

                Dim surveyTable = data.Get(data.SurveyName)
                Dim surveyStations As New List(Of RMFreeCore.Data.Factory.SondeoSurveyStation)()
                ' Survey stations are sorted by Distance before the geometry is computed.
                If surveyTable IsNot Nothing Then
                    surveyStations = samplesFor(surveyTable, holeId).
                        Select(Function(row) RMFreeCore.Data.Factory.SondeoBatchService.SurveyStation(surveyTable, row)).
                        OrderBy(Function(i) i.Distance).
                        ToList()
                End If

                ' Survey geometry is computed only when there is at least one station and every
                ' distance, direction and inclination is finite.
                If surveyStations.Count > 0 AndAlso surveyStations.All(Function(station) IsFinite(station.Distance) AndAlso IsFinite(station.Direction) AndAlso IsFinite(station.Inclination)) Then
                    Dim snapshot = SondeoInformationWindow.LocalSurveySnapshot(holeId, New RMFreeCore.Data.Factory.SondeoCollarPosition(hole.X0, hole.Y0, hole.Z0), surveyStations)
                    UpdateSondeoSurveyGeometry(hole, snapshot)
                Else
                    ' Otherwise the hole collapses to its collar: one 3D point, and every
                    ' lithology, zone and assay interval starts and ends there.
                    hole.Desviaciones.Clear()
                    hole.Puntos3D = New List(Of Point3D) From {New Point3D(hole.X0, hole.Y0, hole.Z0)}

                    For Each interval In hole.Lithologias.Concat(hole.Zonas)
                        interval.PuntoInicio = hole.Puntos3D(0)
                        interval.PuntoFin = hole.Puntos3D(0)
                    Next

                    For Each interval In hole.Assays
                        interval.PuntoInicio = hole.Puntos3D(0)
                        interval.PuntoFin = hole.Puntos3D(0)
                    Next
                End If
            Next
        Next

        ' Each open hole information window receives the batch together with the ids that still
        ' have collar rows.
        For Each window In _projectInformationWindows.OfType(Of SondeoInformationWindow)().ToArray()
            window.RefreshBatchInformation(data, batchCollarRows.Keys.ToHashSet())
        Next
        NotifyProyectoModificado()
        RaiseEvent SondeoSurveyChanged()
    End Sub

    ''' <summary>
    ''' Reads the field once into a local. Returns False after disposal, with no mark, with an empty
    ''' Paths list, without loaded holes, or when the hole's group index is out of range. A deleted
    ''' group is never visible, and a search mark ignores the group's Visible flag.
    ''' </summary>
    Public Function IsSondeoIntervalMarkVisible() As Boolean
        Dim mark = _sondeoIntervalMark
        If _disposed OrElse mark Is Nothing OrElse mark.Paths.Count = 0 OrElse Sondeos Is Nothing Then
            Return False
        End If

        Dim groupIndex = mark.Hole.GroupIndex
        If groupIndex < 0 OrElse groupIndex >= Sondeos.Groups.Count Then
            Return False
        End If

        Dim group = Sondeos.Groups(groupIndex)
        Return (group.Visible OrElse _sondeoSearchMark) AndAlso Not group.Deleted
    End Function
End Class
