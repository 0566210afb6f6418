' Builds an undoable recoloring of one drillhole group's lithologies. Capture reads, under the
' project's geometry lock, every catalog definition and lithology interval into a Snapshot and
' groups them by a case-insensitive display key. Apply takes that Snapshot and one color per key.
' It rejects the Snapshot if the project, group, catalog or any interval color has changed since
' capture. It then builds the new catalog, adding definitions for keys found only on intervals,
' and hands a ColorCommand to the project unless nothing would change.
Imports MelviLor.ModeloGeometria
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class LocalLithologyColorOperations
    ''' <summary>
    ''' One row per distinct lithology key; Intervals counts how many captured intervals resolved to
    ''' this key.
    ''' </summary>
    Public Class Entry
        Public Key As String
        Public Name As String
        Public Description As String
        Public ColorArgb As Integer
        Public Intervals As Integer
    End Class

    ''' <summary>
    ''' Before holds the interval's raw stored color at capture, used both for staleness checks and
    ''' for Undo.
    ''' </summary>
    Public Class IntervalColor
        Public Target As SondeoIntervalo
        Public Key As String
        Public Before As Integer
    End Class

    ''' <summary>
    ''' CatalogReferences keeps the original definition instances so Apply can detect a replaced or
    ''' reordered catalog, while Catalog is a detached copy used as the baseline.
    ''' </summary>
    Public Class Snapshot
        Public Index As Integer
        Public Revision As Long
        Public Group As SondeoGroup
        Public Catalog As List(Of SondeoLithologyDefinition)
        Public CatalogReferences As SondeoLithologyDefinition()
        Public Entries As List(Of Entry)
        Public Intervals As List(Of IntervalColor)
    End Class

    Private NotInheritable Class ColorCommand
        Implements IEditCommand

        Private ReadOnly _snapshot As Snapshot
        Private ReadOnly _catalog As List(Of SondeoLithologyDefinition)
        Private ReadOnly _colors As Dictionary(Of String, Integer)

        Public ReadOnly Property Description As String Implements IEditCommand.Description

        ''' <summary>
        ''' The catalog is cloned and the colors copied into a case-insensitive dictionary, so later
        ''' edits by the caller do not alter what Execute applies.
        ''' </summary>
        Public Sub New(snapshot As Snapshot, catalog As List(Of SondeoLithologyDefinition), colors As IReadOnlyDictionary(Of String, Integer), description As String)
            _snapshot = snapshot
            _catalog = CloneCatalog(catalog)
            _colors = colors.ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
            _Description = description
        End Sub

        Public Sub Execute() Implements IEditCommand.Execute
            ' A fresh clone is assigned on every Execute, so a redo after Undo never shares
            ' definition instances with the command's stored list.
            _snapshot.Group.LithologyCatalog = CloneCatalog(_catalog)

            For Each item In _snapshot.Intervals
                ' When the normalized Before already equals the requested color, the original raw
                ' value is kept, so only intervals whose color really differs get a new stored
                ' value.
                item.Target.ColorArgb = If(SondeoIntervalColor.ToArgb(item.Before) = _colors(item.Key), item.Before, _colors(item.Key))
            Next
        End Sub

        Public Sub Undo() Implements IEditCommand.Undo
            _snapshot.Group.LithologyCatalog = CloneCatalog(_snapshot.Catalog)

            For Each item In _snapshot.Intervals
                item.Target.ColorArgb = item.Before
            Next
        End Sub
    End Class

    Private Shared Function CloneCatalog(values As IEnumerable(Of SondeoLithologyDefinition)) As List(Of SondeoLithologyDefinition)
        Return values.Select(Function(d) New SondeoLithologyDefinition With {.Id = d.Id, .Name = d.Name, .Description = d.Description, .ColorArgb = d.ColorArgb}).ToList()
    End Function

    ''' <summary>
    ''' Blank names fall back to "#" plus the invariant id; other names are trimmed, e.g. (null, 12)
    ''' gives "#12" and (" Sand ", 3) gives "Sand".
    ''' </summary>
    Private Shared Function Key(name As String, id As Integer) As String
        Return If(String.IsNullOrWhiteSpace(name), "#" & id.ToString(Globalization.CultureInfo.InvariantCulture), name.Trim())
    End Function

    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        ' The group must exist, not be deleted, be active, have
        ' SondeoSourceAvailability.IsUnavailable report True for its data source context, and hold
        ' at least one sondeo or catalog definition.
        Return project IsNot Nothing AndAlso Not project.IsDisposed AndAlso index >= 0 AndAlso index < project.Sondeos.Groups.Count AndAlso
               Not project.Sondeos.Groups(index).Deleted AndAlso project.Sondeos.Groups(index).Active AndAlso
               SondeoSourceAvailability.IsUnavailable(TryCast(project.Sondeos.Groups(index).DataSourceContext, SondeoDataSourceContext)) AndAlso
               (project.Sondeos.Groups(index).Count > 0 OrElse project.Sondeos.Groups(index).LithologyCatalog.Count > 0)
    End Function

    Public Shared Function Capture(project As ProyectoGeom, index As Integer) As Snapshot
        SyncLock project.SyncGeom
            If Not Available(project, index) Then Throw New ArgumentException("MissingSource")

            Dim group = project.Sondeos.Groups(index)
            Dim map = New Dictionary(Of String, Entry)(StringComparer.OrdinalIgnoreCase)
            ' Duplicate ids keep only their first definition for the name fallback below.
            Dim catalog = group.LithologyCatalog.GroupBy(Function(d) d.Id).ToDictionary(Function(g) g.Key, Function(g) g.First())

            For Each definition In group.LithologyCatalog
                Dim item = Key(definition.Name, definition.Id)
                ' Catalog definitions are registered first, so an interval whose key matches a
                ' definition reuses that entry and its color.
                If Not map.ContainsKey(item) Then map.Add(item, New Entry With {
                                                          .Key = item,
                                                          .Name = item,
                                                          .Description = definition.Description,
                                                          .ColorArgb = SondeoIntervalColor.ToArgb(definition.ColorArgb)
                                                      })
            Next

            Dim intervals As New List(Of IntervalColor)()

            For Each sondeo In project.Sondeos.GetSondeosOfGroup(index)
                For Each item In sondeo.Lithologias
                    Dim value As String = item.Valor
                    Dim definition As SondeoLithologyDefinition = Nothing
                    ' An interval with a blank value borrows its catalog name by IdItem; without a
                    ' match it keys as "#IdItem".
                    If String.IsNullOrWhiteSpace(value) AndAlso catalog.TryGetValue(item.IdItem, definition) Then value = definition.Name
                    Dim entryKey = Key(value, item.IdItem)
                    Dim entryItem As Entry = Nothing
                    If Not map.TryGetValue(entryKey, entryItem) Then
                        entryItem = New Entry With {
                            .Key = entryKey,
                            .Name = entryKey,
                            .Description = item.Descripcion,
                            .ColorArgb = SondeoIntervalColor.ToArgb(item.ColorArgb)
                        }
                        map.Add(entryKey, entryItem)
                    End If
                    entryItem.Intervals += 1
                    intervals.Add(New IntervalColor With {.Target = item, .Key = entryItem.Key, .Before = item.ColorArgb})
                Next
            Next

            ' Entries are sorted by name in current-culture order for display; Apply only looks
            ' them up by key, so the order is not relied on.
            Return New Snapshot With {.Index = index, .Revision = project.GeometryRevision, .Group = group,
                                      .Catalog = CloneCatalog(group.LithologyCatalog), .CatalogReferences = group.LithologyCatalog.ToArray(),
                                      .Entries = map.Values.OrderBy(Function(e) e.Name, StringComparer.CurrentCultureIgnoreCase).ToList(), .Intervals = intervals}
        End SyncLock
    End Function

    Public Shared Function Apply(project As ProyectoGeom, snapshot As Snapshot, colors As IReadOnlyDictionary(Of String, Integer), description As String) As Boolean
        ' Any difference since Capture throws "SourceChanged": a new geometry revision, a
        ' different group instance, catalog instances that are not the same or not in the same
        ' order, or an interval whose color no longer equals Before.
        If Not Available(project, snapshot.Index) OrElse project.GeometryRevision <> snapshot.Revision OrElse Not ReferenceEquals(project.Sondeos.Groups(snapshot.Index), snapshot.Group) OrElse
           Not snapshot.Group.LithologyCatalog.SequenceEqual(snapshot.CatalogReferences) OrElse snapshot.Intervals.Any(Function(i) i.Target.ColorArgb <> i.Before) Then
            Throw New ArgumentException("SourceChanged")
        End If
        ' Colors must hold exactly one value per entry key, checked with the dictionary's own key
        ' comparer.
        If colors.Count <> snapshot.Entries.Count OrElse snapshot.Entries.Any(Function(e) Not colors.ContainsKey(e.Key)) Then Throw New ArgumentException("InvalidColors")

        Dim after = CloneCatalog(snapshot.Catalog)
        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim reserved = after.Select(Function(d) d.Id).ToHashSet()

        For Each definition In after
            Dim definitionKey = Key(definition.Name, definition.Id)
            ' Every catalog definition's key was registered as an entry in Capture, so this lookup
            ' is expected to succeed; an unchanged normalized color leaves the raw value
            ' untouched.
            If SondeoIntervalColor.ToArgb(definition.ColorArgb) <> colors(definitionKey) Then definition.ColorArgb = colors(definitionKey)
            keys.Add(definitionKey)
        Next

        ' Keys that came only from intervals get new definitions with the smallest unused ids from
        ' 1 upward; with ids {1, 2, 4} reserved, two new keys receive 3 and 5.
        Dim nextId = 1
        For Each entryItem In snapshot.Entries
            If keys.Add(entryItem.Key) Then
                Do While reserved.Contains(nextId) : nextId += 1 : Loop
                after.Add(New SondeoLithologyDefinition With {.Id = nextId, .Name = entryItem.Name, .Description = entryItem.Description, .ColorArgb = colors(entryItem.Key)})
                reserved.Add(nextId)
                nextId += 1
            End If
        Next

        ' No definition added, no catalog color changed and every interval already showing its
        ' requested color means a no-op: no command is issued and False is returned.
        If after.Count = snapshot.Catalog.Count AndAlso Not after.Where(Function(d, i) i < snapshot.Catalog.Count AndAlso d.ColorArgb <> snapshot.Catalog(i).ColorArgb).Any() AndAlso
           snapshot.Intervals.All(Function(i) SondeoIntervalColor.ToArgb(i.Before) = colors(i.Key)) Then Return False

        project.EjecutarComando(New ColorCommand(snapshot, after, colors, description))
        Return True
    End Function
End Class
