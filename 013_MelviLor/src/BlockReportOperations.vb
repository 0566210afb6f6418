' Takes a detached copy of one block group from a geometry project, fills in missing field values
' from the group's data source on demand, and runs a block report over that copy. Capture builds
' the snapshot while holding the project's SyncGeom lock. ResolveMetadata and Calculate then work
' on the snapshot alone and take no lock. Calculate gathers the report's fields, LoadFields
' fetches those still empty from the source row by row, and BlockReport.Calculate consumes the
' completed blocks. The snapshot's LoadedFields set is shared across calls, so a field already
' fetched is not read again.
Imports System.Linq
Imports System.Text.Json
Imports System.Threading
Imports GalvaRo.Blocks
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class BlockReportOperations

    ''' <summary>
    ''' Streams rows for the named fields from a data source. onRow receives the Idx, Idy and Idz of
    ''' a block and that row's values keyed by field name. Calculate and LoadFields accept one in
    ''' place of BlockFieldValueReader.ReadFields.
    ''' </summary>
    Public Delegate Sub RowsReader(context As BlockDataSourceContext,
                                   fields As String(),
                                   onRow As Action(Of Integer, Integer, Integer, IReadOnlyDictionary(Of String, Object)),
                                   cancellation As CancellationToken)

    ''' <summary>
    ''' Holds one group's state at capture time: cloned field definitions, a copied context, and
    ''' blocks whose Values arrays are copies that LoadFields writes into.
    ''' </summary>
    Public Class SnapshotData
        Public Property Group As BlockGroup
        Public Property Name As String
        Public Property ColorField As String
        Public Property Fields As BlockFieldDef()
        Public Property Blocks As BlockEntity()
        Public Property Context As BlockDataSourceContext
        Public Property Metadata As BlockInfo
        ''' <summary>
        ''' Holds the project's GeometryRevision, read under the lock when the snapshot was taken.
        ''' </summary>
        Public Property Revision As Long
        ''' <summary>
        ''' Holds the indexes of fields already fetched from the data source. LoadFields adds to
        ''' this set only after a read finishes without error, and skips these fields from then on.
        ''' </summary>
        Public ReadOnly Property LoadedFields As New HashSet(Of Integer)()
    End Class

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only for a project that is not disposed and whose group at index exists, is not
    ''' marked deleted and holds at least one block.
    ''' </summary>
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        Return project IsNot Nothing AndAlso Not project.IsDisposed AndAlso index >= 0 AndAlso index < project.Bloques.Groups.Count AndAlso
               Not project.Bloques.Groups(index).Deleted AndAlso project.Bloques.Groups(index).Count > 0
    End Function

    Public Shared Function Capture(project As ProyectoGeom, index As Integer, Optional includeBlocks As Boolean = True) As SnapshotData
        ' The availability check and every read of the group happen inside the same lock, so the
        ' copy matches the state that passed the check.
        SyncLock project.SyncGeom
            If Not Available(project, index) Then Throw New ArgumentException("EmptySource")

            Dim group = project.Bloques.Groups(index)
            Dim context = TryCast(group.DataSourceContext, BlockDataSourceContext)
            Return New SnapshotData With {
                .Group = group,
                .Name = group.Name,
                .ColorField = group.ColorFieldName,
                .Fields = group.Fields.Select(Function(f) f.Clone()).ToArray(),
                .Revision = project.GeometryRevision,
                .Context = If(context Is Nothing, Nothing, JsonSerializer.Deserialize(Of BlockDataSourceContext)(JsonSerializer.Serialize(context))),
                .Blocks = If(includeBlocks, project.Bloques.GetBlocksOfGroup(index).Select(Function(b)
                                                                                               ' Gives each block its own shallow copy of the
                                                                                               ' Values array, so values written by LoadFields land
                                                                                               ' in that copy.
                                                                                               If b.Values IsNot Nothing Then b.Values = CType(b.Values.Clone(), Object())
                                                                                               Return b
                                                                                           End Function).ToArray(),
                            Array.Empty(Of BlockEntity)())
            }
        End SyncLock
    End Function

    Public Shared Function NumericFields(snapshot As SnapshotData) As BlockFieldDef()
        ' Keeps numeric fields but drops the id and coordinate columns. The name match ignores
        ' case, so "IDX" is dropped too.
        Return snapshot.Fields.Where(Function(f) BlockFieldFilter.IsNumeric(f) AndAlso Not {"id", "idx", "idy", "idz"}.Contains(f.Name.ToLowerInvariant())).ToArray()
    End Function

    Public Shared Function ResolveMetadata(snapshot As SnapshotData,
                                           Optional cancellation As CancellationToken = Nothing) As BlockInfo
        cancellation.ThrowIfCancellationRequested()
        ' Metadata comes first from block information stored in the context, then from a read of
        ' the context's database, else from an empty BlockInfo. In the first case the context's
        ' own object is used, so the defaults below are written into it.
        If snapshot.Context?.BlockInformation IsNot Nothing Then
            snapshot.Metadata = snapshot.Context.BlockInformation
        ElseIf BlockDatabaseUpdater.HasSource(snapshot.Context) Then
            Try
                snapshot.Metadata = Factory.BlkTablesService.ReadBlockInformation(snapshot.Context.DatabaseInfo, True)
            Catch ex As Exception
                ' Any read failure surfaces as ArgumentException "MetadataReadFailed", with the
                ' cause as the inner exception.
                Throw New ArgumentException("MetadataReadFailed", ex)
            End Try
        Else
            snapshot.Metadata = New BlockInfo()
        End If
        cancellation.ThrowIfCancellationRequested()
        ' A blank weight field defaults to the first field flagged IsPeso, then to a field named
        ' "Peso" in any case, else to an empty string. For example, fields {Au, PESO} with no flag
        ' give "PESO".
        If String.IsNullOrWhiteSpace(snapshot.Metadata.FieldWeight) Then snapshot.Metadata.FieldWeight = If(snapshot.Fields.FirstOrDefault(Function(f) f.IsPeso)?.Name, If(snapshot.Fields.FirstOrDefault(Function(f) f.Name.Equals("Peso", StringComparison.OrdinalIgnoreCase))?.Name, ""))
        ' Lithology has only one fallback, the first field flagged IsLito.
        If String.IsNullOrWhiteSpace(snapshot.Metadata.FieldLithology) Then snapshot.Metadata.FieldLithology = If(snapshot.Fields.FirstOrDefault(Function(f) f.IsLito)?.Name, "")
        Return snapshot.Metadata
    End Function

    Public Shared Function Calculate(snapshot As SnapshotData,
                                     weight As BlockFieldDef,
                                     factor As BlockFieldDef,
                                     grades As BlockFieldDef(),
                                     cutoff As BlockFieldDef,
                                     threshold As Double,
                                     Optional cancellation As CancellationToken = Nothing,
                                     Optional readRows As RowsReader = Nothing) As BlockReportResult
        If weight Is Nothing Then Throw New ArgumentException("NoWeight")

        ' Merges grades, weight, factor and cutoff and removes duplicates by Index, keeping the
        ' first entry. For example, grades Au(5) and Cu(6) with weight at index 5 select only
        ' Au(5) and Cu(6), so each column is read once.
        Dim selected = grades.Concat({weight}).
                              Concat(If(factor Is Nothing, Array.Empty(Of BlockFieldDef)(), {factor})).
                              Concat(If(cutoff Is Nothing, Array.Empty(Of BlockFieldDef)(), {cutoff})).
                              GroupBy(Function(f) f.Index).Select(Function(g) g.First()).ToArray()
        LoadFields(snapshot, selected, cancellation, readRows)
        Return BlockReport.Calculate(snapshot.Blocks, weight, factor, grades, cutoff, threshold, cancellation)
    End Function

    Public Shared Sub LoadFields(snapshot As SnapshotData,
                                 selected As BlockFieldDef(),
                                 Optional cancellation As CancellationToken = Nothing,
                                 Optional readRows As RowsReader = Nothing)
        If selected.Length = 0 Then Return
        ' Every selected field must still exist in the snapshot under the same Index and name,
        ' ignoring case. Otherwise "FieldChanged" is thrown before any block is touched.
        If selected.Any(Function(f) snapshot.Fields.All(Function(s) s.Index <> f.Index OrElse Not s.Name.Equals(f.Name, StringComparison.OrdinalIgnoreCase))) Then Throw New ArgumentException("FieldChanged")
        Dim maxIndex As Integer = selected.Max(Function(f) f.Index)
        Dim dirty As New HashSet(Of Integer)()
        ' Only fields with a data source, no CalculationSource and not yet in LoadedFields can be
        ' read. weight is the selected field whose name matches the group's colour field, if any.
        Dim fields = If(BlockDatabaseUpdater.HasSource(snapshot.Context), selected.Where(Function(f) String.IsNullOrEmpty(f.CalculationSource) AndAlso Not snapshot.LoadedFields.Contains(f.Index)).ToArray(), Array.Empty(Of BlockFieldDef)()), weight = selected.FirstOrDefault(Function(f) f.Name.Equals(snapshot.ColorField, StringComparison.OrdinalIgnoreCase))

        Dim rows = New Dictionary(Of (Integer, Integer, Integer), Integer)()
        Dim pending = New Dictionary(Of Integer, List(Of Integer))()
        For i As Integer = 0 To snapshot.Blocks.Length - 1
            cancellation.ThrowIfCancellationRequested()
            Dim block = snapshot.Blocks(i), key = (block.Idx, block.Idy, block.Idz)
            ' Grows Values to reach maxIndex, keeping existing entries. For example, maxIndex 7 on
            ' a 5-slot array gives 8 slots, and the three new slots are Nothing, so they count as
            ' missing.
            If block.Values Is Nothing OrElse block.Values.Length <= maxIndex Then ReDim Preserve block.Values(maxIndex)
            ' An empty colour-field slot takes the block's numeric colour value when the block has
            ' one and no text colour, so that slot needs no database read.
            If weight IsNot Nothing AndAlso block.HasColorValue AndAlso block.ColorTextValue Is Nothing AndAlso IsMissing(block.Values(weight.Index)) Then
                block.Values(weight.Index) = block.ColorNumericValue
            End If
            Dim dirtyBlock As Boolean = False
            For Each field In fields
                ' A block is dirty when any readable field is missing for it. dirty collects every
                ' field index that needs reading.
                If IsMissing(block.Values(field.Index)) Then
                    dirty.Add(field.Index)
                    dirtyBlock = True
                End If
            Next
            ' Writes the block back so the grown Values array stays in the snapshot even if the
            ' element was copied on read.
            snapshot.Blocks(i) = block
            If dirtyBlock Then
                ' The first dirty block at each (Idx, Idy, Idz) key owns that key in rows. Later
                ' dirty blocks with the same key are listed in pending under the first block's
                ' position, so one source row fills all of them.
                Dim firstRow As Integer
                If rows.TryGetValue(key, firstRow) Then
                    Dim links As List(Of Integer) = Nothing
                    If Not pending.TryGetValue(firstRow, links) Then
                        links = New List(Of Integer)()
                        pending.Add(firstRow, links)
                    End If
                    links.Add(i)
                Else
                    rows.Add(key, i)
                End If
            End If
        Next
        ' When nothing is missing, no read takes place and LoadedFields stays unchanged.
        If dirty.Count = 0 Then Return

        ' Requests only the fields found missing in some block. keys records source rows that have
        ' already matched.
        Dim loaded = selected.Where(Function(f) dirty.Contains(f.Index)).ToArray(), keys = New HashSet(Of (Integer, Integer, Integer))()
        Dim applied As Action(Of Integer, IReadOnlyDictionary(Of String, Object)) =
                      Sub(i As Integer, values As IReadOnlyDictionary(Of String, Object))
                          For Each field In loaded
                              ' Never overwrites an existing value. A field absent from the row's
                              ' dictionary leaves its slot missing.
                              If Not IsMissing(snapshot.Blocks(i).Values(field.Index)) Then Continue For
                              Dim value As Object = Nothing
                              If values.TryGetValue(field.Name, value) Then snapshot.Blocks(i).Values(field.Index) = value
                          Next
                      End Sub
        Dim applyRow As Action(Of Integer, Integer, Integer, IReadOnlyDictionary(Of String, Object)) =
                       Sub(x As Integer, y As Integer, z As Integer, values As IReadOnlyDictionary(Of String, Object))
                           cancellation.ThrowIfCancellationRequested()
                           Dim key = (x, y, z), first As Integer
                           ' Ignores rows at coordinates with no dirty block. A second row for a
                           ' matched coordinate aborts the load with "DuplicateDatabaseKey".
                           If rows.TryGetValue(key, first) Then
                               If Not keys.Add(key) Then Throw New ArgumentException("DuplicateDatabaseKey")
                               applied(first, values)
                               Dim links As List(Of Integer) = Nothing
                               If pending.TryGetValue(first, links) Then
                                   For Each i In links
                                       applied(i, values)
                                   Next
                               End If
                           End If
                       End Sub

        Try
            ' Without a custom reader, values come from BlockFieldValueReader.ReadFields on the
            ' snapshot's context.
            If readRows Is Nothing Then
                BlockFieldValueReader.ReadFields(snapshot.Context, loaded.Select(Function(f) f.Name).ToArray(), applyRow, cancellation)
            Else
                readRows.Invoke(snapshot.Context, loaded.Select(Function(f) f.Name).ToArray(), applyRow, cancellation)
            End If
            ' Fields are marked as loaded only after the whole read returns, so a failed or
            ' cancelled read is tried again on the next call, and values already written are kept.
            For Each field In loaded
                snapshot.LoadedFields.Add(field.Index)
            Next
        Catch ex As OperationCanceledException
            Throw
        Catch ex As ArgumentException When ex.Message = "DuplicateDatabaseKey"
            Throw
        Catch ex As Exception
            Throw New ArgumentException("DataReadFailed", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Nothing, DBNull and blank or whitespace strings count as missing. Zero and every other value
    ''' count as present.
    ''' </summary>
    Private Shared Function IsMissing(value As Object) As Boolean
        Return value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)))
    End Function
End Class
