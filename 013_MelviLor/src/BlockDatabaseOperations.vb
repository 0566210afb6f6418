' Builds snapshots of a block group's database information so that later update, insert or
' conversion work can run on copied data instead of the live project. Sources decides which groups
' qualify, SourceContext and DestinationContext fetch a group's live context, and the Capture
' methods copy that context through JSON and add block keys, field values or insert rows to a
' SnapshotData. All Capture methods take the project's SyncGeom lock, and several call each other
' while holding it, which works because SyncLock is reentrant on the same thread. A conversion
' with no destination database gets an in-memory source built from a report snapshot, after its
' grid geometry is checked.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Operations that inspect the group database source and the database carried
''' by each block.
''' </summary>
Public NotInheritable Class BlockDatabaseOperations

    ''' <summary>Immutable database information for an update command.</summary>
    Public Class SnapshotData
        ''' <summary>Source or destination database name.</summary>
        Public Property Name As String
        ''' <summary>Serializable database context.</summary>
        Public Property Context As BlockDataSourceContext
        ''' <summary>Group keys to read or update.</summary>
        Public Property Keys() As BlockDatabaseKey()
        ''' <summary>Insertion rows for conversions.</summary>
        Public Property Rows() As BlockDatabaseInsertRow()
        ''' <summary>Field values read or written by the update.</summary>
        Public Property FieldRows() As BlockDatabaseFieldRow()
        ''' <summary>Read-only memory source for database conversion.</summary>
        Public Property MemorySource As BlockDatabaseMemorySource
    End Class

    ''' <summary>Field values for the group blocks.</summary>
    Public Shared Function CaptureFieldValues(project As ProyectoGeom, index As Integer, fieldName As String,
                                              Optional scale As Double = 1.0) As SnapshotData
        ' The lock keeps the group's blocks and field definitions stable while the key snapshot
        ' and the field values are read together.
        SyncLock project.SyncGeom
            ' Capture throws for groups that are not a valid database source, so a field lookup is
            ' only attempted on a qualifying group.
            Dim snapshot = Capture(project, index)

            ' The field name is matched case-insensitively, and the first match wins.
            Dim fieldDef = project.Bloques.Groups(index).Fields.
                FirstOrDefault(Function(f) String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase))

            ' A missing field or one with a negative index is reported as "FieldChanged", which is
            ' the case where the field list no longer matches the requested name.
            If fieldDef Is Nothing OrElse fieldDef.Index < 0 Then
                Throw New ArgumentException("FieldChanged")
            End If

            ' There is one row per block in GetBlocksOfGroup order, and these rows can repeat keys
            ' because no Distinct is applied.
            snapshot.FieldRows = project.Bloques.GetBlocksOfGroup(index).
                Select(Function(b)
                           ' A block whose Values array is Nothing or too short for the field
                           ' index yields Nothing rather than throwing.
                           Dim value As Object = If((b.Values IsNot Nothing AndAlso fieldDef.Index < b.Values.Length),
                                                    b.Values(fieldDef.Index), Nothing)
                           ' With the default scale of 1.0 the stored value keeps its original
                           ' type, and Nothing and DBNull are never scaled.
                           If value IsNot Nothing AndAlso value IsNot DBNull.Value AndAlso scale <> 1.0 Then
                               ' For example, a stored 2.5 with scale 100 becomes the Double 250,
                               ' and a value that cannot be converted to Double throws here.
                               value = Convert.ToDouble(value, CultureInfo.InvariantCulture) * scale
                           End If
                           Return New BlockDatabaseFieldRow(New BlockDatabaseKey(b.Idx, b.Idy, b.Idz), value)
                       End Function).ToArray()
            Return snapshot
        End SyncLock
    End Function

    ''' <summary>Indices of the visible, non-deleted and non-empty groups.</summary>
    Public Shared Function Sources(project As ProyectoGeom) As List(Of Integer)
        ' A Nothing or disposed project yields an empty list, so every Contains check made by
        ' callers fails with "InvalidSource".
        If project Is Nothing OrElse project.IsDisposed Then Return New List(Of Integer)

        ' A group qualifies only if it is visible, not deleted and holds at least one block, and
        ' the returned indices stay in ascending order.
        Return Enumerable.Range(0, project.Bloques.Groups.Count).
            Where(Function(i)
                      Return project.Bloques.Groups(i).Visible AndAlso
                             Not project.Bloques.Groups(i).Deleted AndAlso
                             project.Bloques.Groups(i).Count > 0
                  End Function).ToList()
    End Function

    ''' <summary>The group’s database context.</summary>
    Public Shared Function SourceContext(group As BlockGroup) As BlockDataSourceContext
        ' A context of any other type, or Nothing, becomes Nothing after the cast and is therefore
        ' treated as having no source.
        Dim context = TryCast(group.DataSourceContext, BlockDataSourceContext)
        Return If(BlockDatabaseUpdater.HasSource(context), context, Nothing)
    End Function

    ''' <summary>Formatted information for the update label.</summary>
    Public Shared Function Destination(context As BlockDataSourceContext) As String
        ' The returned text has two lines: the location on the first and the blocks table name on
        ' the second.
        Dim info = context.DatabaseInfo
        If info.TipoDb = BlockDatabaseType.MDB OrElse info.TipoDb = BlockDatabaseType.MDBFREE Then
            ' For the MDB kinds the location is the file path built from the directory and the
            ' database file name.
            Return Path.Combine(info.Directorio, info.NombreDbBlks) & Environment.NewLine & info.NombreTablaBlks
        Else
            ' For other kinds the location is the host, with ":port" added only when a port is
            ' given, followed by the GeodataDb name.
            Dim server = info.Conexion.Host
            If Not String.IsNullOrWhiteSpace(info.Conexion.Port) Then
                server &= ":" & info.Conexion.Port
            End If
            Return server & " / " & info.GeodataDb & Environment.NewLine & info.NombreTablaBlks
        End If
    End Function

    ''' <summary>The group’s database context.</summary>
    Public Shared Function CaptureContext(project As ProyectoGeom, index As Integer) As BlockDataSourceContext
        SyncLock project.SyncGeom
            ' The source check is repeated under the lock, so a group that has been hidden,
            ' deleted or emptied since the caller's check is rejected.
            If Not Sources(project).Contains(index) Then Throw New ArgumentException("InvalidSource")

            Dim context = SourceContext(project.Bloques.Groups(index))
            If context Is Nothing Then Throw New ArgumentException("NoDatabaseSource")

            ' A JSON round trip produces an independent copy built from the serializable public
            ' properties, so later edits to the group's context do not reach the snapshot.
            Return JsonSerializer.Deserialize(Of BlockDataSourceContext)(JsonSerializer.Serialize(context))
        End SyncLock
    End Function

    ''' <summary>Immutable snapshot of the group’s source and keys.</summary>
    Public Shared Function Capture(project As ProyectoGeom, index As Integer) As SnapshotData
        SyncLock project.SyncGeom
            ' Both checks are made under the same lock so that the name, context and keys all
            ' describe one consistent state.
            If Not Sources(project).Contains(index) Then Throw New ArgumentException("InvalidSource")

            Dim group = project.Bloques.Groups(index)
            If SourceContext(group) Is Nothing Then Throw New ArgumentException("NoDatabaseSource")

            ' CaptureContext takes the already-held lock again and repeats the source check before
            ' returning the copied context.
            Dim context = CaptureContext(project, index)
            ' Keys follow block order and are not deduplicated, unlike those from
            ' CaptureConversion.
            Return New SnapshotData With {.Name = group.Name,
                .Context = context,
                .Keys = project.Bloques.GetBlocksOfGroup(index).
                    Select(Function(b) New BlockDatabaseKey(b.Idx, b.Idy, b.Idz)).ToArray()}
        End SyncLock
    End Function

    ''' <summary>The group’s destination.</summary>
    Public Shared Function DestinationContext(project As ProyectoGeom, index As Integer) As BlockDataSourceContext
        ' Unlike Sources, this method accepts hidden or empty groups, requires only a valid,
        ' non-deleted index, returns Nothing instead of throwing, and takes no lock.
        If project Is Nothing OrElse project.IsDisposed OrElse
           index < 0 OrElse index >= project.Bloques.Groups.Count OrElse
           project.Bloques.Groups(index).Deleted Then Return Nothing
        Return SourceContext(project.Bloques.Groups(index))
    End Function

    ''' <summary>The group’s destination context.</summary>
    Public Shared Function CaptureDestination(project As ProyectoGeom, index As Integer) As BlockDataSourceContext
        SyncLock project.SyncGeom
            Dim destination = DestinationContext(project, index)
            ' A missing destination is an error here, while CaptureConversion checks
            ' DestinationContext first and falls back to memory conversion instead.
            If destination Is Nothing Then Throw New ArgumentException("NoDatabaseSource")

            Return JsonSerializer.Deserialize(Of BlockDataSourceContext)(JsonSerializer.Serialize(destination))
        End SyncLock
    End Function

    ''' <summary>Immutable snapshot of the group’s keys.</summary>
    Public Shared Function CaptureConversion(project As ProyectoGeom, index As Integer) As SnapshotData
        SyncLock project.SyncGeom
            ' Axis alignment is enforced before anything else, so both the database path and the
            ' memory path only see aligned blocks.
            BlockSolid.RequireAxisAligned(project.Bloques.GetBlocksOfGroup(index))

            If Not BlockReportOperations.Available(project, index) Then Throw New ArgumentException("InvalidSource")
            ' A group without a database context is converted from memory rather than rejected.
            If DestinationContext(project, index) Is Nothing Then Return CaptureMemoryConversion(project, index)

            Dim destination = CaptureDestination(project, index)

            ' Distinct removes repeated keys here, whereas the memory path throws on duplicates.
            Return New SnapshotData With {.Name = project.Bloques.Groups(index).Name,
                .Context = destination,
                .Keys = project.Bloques.GetBlocksOfGroup(index).
                    Select(Function(b) New BlockDatabaseKey(b.Idx, b.Idy, b.Idz)).Distinct().ToArray()}
        End SyncLock
    End Function

    ''' <summary>Builds a memory source without changing the active database context of the group.</summary>
    Private Shared Function CaptureMemoryConversion(project As ProyectoGeom, index As Integer) As SnapshotData
        ' This runs inside the lock held by CaptureConversion, and the snapshot flag passed here
        ' is the one that report code uses for conversion.
        Dim snapshot = BlockReportOperations.Capture(project, index, True)
        Dim blocks = snapshot.Blocks
        ' The first block defines the grid: its size is the cell size, and its center minus index
        ' times size gives the origin, so a center X of 105 with Idx 10 and size 10 gives an
        ' origin X of 5.
        Dim first = blocks(0)
        Dim sizes As Double() = {first.SizeX, first.SizeY, first.SizeZ}
        Dim origin As Double() = {first.Center.X - first.Idx * sizes(0),
            first.Center.Y - first.Idy * sizes(1),
            first.Center.Z - first.Idz * sizes(2)}

        ' The origin must fit in a Single, because BlockInfo stores the origin coordinates as
        ' Single.
        If sizes.Any(Function(s) Not IsFinite(s) OrElse s <= 0R) OrElse
           origin.Any(Function(o) Not IsFinite(o) OrElse Math.Abs(o) > Single.MaxValue) Then
            Throw New ArgumentException("MemoryGeometry")
        End If

        Dim keys As New HashSet(Of BlockDatabaseKey)
        ' Each block must sit on the grid built from the first block and must have a unique key,
        ' otherwise the whole conversion is rejected.
        For Each block In blocks
            If Not FitsAxis(block.Center.X, block.Idx, block.SizeX, origin(0), sizes(0)) OrElse
               Not FitsAxis(block.Center.Y, block.Idy, block.SizeY, origin(1), sizes(1)) OrElse
               Not FitsAxis(block.Center.Z, block.Idz, block.SizeZ, origin(2), sizes(2)) Then
                Throw New ArgumentException("MemoryGeometry")
            End If
            If Not keys.Add(New BlockDatabaseKey(block.Idx, block.Idy, block.Idz)) Then
                Throw New ArgumentException("MemoryDuplicateKeys")
            End If
        Next

        ' The index extents are the minimum and maximum keys over all blocks, and when no weight
        ' or lithology field is flagged, that field name is set to an empty string.
        Dim info As New BlockInfo With {
            .OrigenX = CType(origin(0), Single),
            .OrigenY = CType(origin(1), Single),
            .OrigenZ = CType(origin(2), Single),
            .SizeX = first.SizeX,
            .SizeY = first.SizeY,
            .SizeZ = first.SizeZ,
            .Type = CType(snapshot.Group.BlockType, Short),
            .IniX = blocks.Min(Function(b) b.Idx),
            .FinX = blocks.Max(Function(b) b.Idx),
            .IniY = blocks.Min(Function(b) b.Idy),
            .FinY = blocks.Max(Function(b) b.Idy),
            .IniZ = blocks.Min(Function(b) b.Idz),
            .FinZ = blocks.Max(Function(b) b.Idz),
            .FieldWeight = If(snapshot.Fields.FirstOrDefault(Function(f) f.IsPeso)?.Name, ""),
            .FieldLithology = If(snapshot.Fields.FirstOrDefault(Function(f) f.IsLito)?.Name, "")
        }
        ' Key-like names are dropped case-insensitively so that they do not duplicate the three
        ' key columns that are added first.
        Dim fields = snapshot.Fields.
            Where(Function(f) Not {"idx", "idy", "idz", "id1"}.Contains(f.Name.ToLowerInvariant())).ToArray()
        Dim columns As New List(Of DbColumnInfo)
        ' The three key columns occupy positions 0 to 2, and this is why the row reader maps
        ' column k to fields(k - 3).
        For Each name In {"idx", "idy", "idz"}
            columns.Add(New DbColumnInfo With {.Name = name, .DataType = GetType(Integer), .IsNullable = False})
        Next
        For Each field In fields
            Dim dataType As Type
            ' Every field type not listed below, including String, maps to a String column.
            Select Case field.DataType
                Case BlockFieldType.Integer
                    dataType = GetType(Integer)
                Case BlockFieldType.[Single]
                    dataType = GetType(Single)
                Case BlockFieldType.[Double]
                    dataType = GetType(Double)
                Case BlockFieldType.[Boolean]
                    dataType = GetType(Boolean)
                Case BlockFieldType.Date
                    dataType = GetType(Date)
                Case Else
                    dataType = GetType(String)
            End Select
            columns.Add(New DbColumnInfo With {.Name = field.Name, .DataType = dataType, .IsNullable = True})
        Next

        Dim source As New BlockDatabaseMemorySource(info,
            columns, blocks.Length,
            Function(row, column)
                ' The row number indexes the blocks array directly, so rows keep the snapshot's
                ' block order.
                Dim block = blocks(row)
                If column = 0 Then Return block.Idx
                If column = 1 Then Return block.Idy
                If column = 2 Then Return block.Idz
                Dim field = fields(column - 3)
                ' A stored non-null value takes priority, and the color value is used only when
                ' the stored one is missing or null.
                If block.Values IsNot Nothing AndAlso field.Index >= 0 AndAlso field.Index < block.Values.Length AndAlso
                   block.Values(field.Index) IsNot Nothing AndAlso block.Values(field.Index) IsNot DBNull.Value Then
                    Return block.Values(field.Index)
                End If
                ' Color values fill the color field only for blocks that carry them, using the
                ' text form for string fields and the numeric form otherwise.
                If block.HasColorValue AndAlso field.Name.Equals(snapshot.ColorField, StringComparison.OrdinalIgnoreCase) Then
                    Return If(field.DataType = BlockFieldType.[String],
                        CType(block.ColorTextValue, Object), block.ColorNumericValue)
                End If
                Return Nothing
            End Function)

        ' The context carries only the grid information and no database settings, so the group's
        ' own context is left untouched.
        Return New SnapshotData With {.Name = snapshot.Name,
            .Context = New BlockDataSourceContext With {.BlockInformation = info},
            .Keys = keys.ToArray(),
            .MemorySource = source}
    End Function

    ''' <summary>Checks that a block fits within the constructed grid.</summary>
    Private Shared Function FitsAxis(coordinate As Double, index As Integer, actualSize As Double,
                                     origin As Double, size As Double) As Boolean
        ' Size must match within one part per million, with a floor of 1e-6, and position within
        ' 1e-4 of size, with a floor of 1e-4; for size 10, a block with Idx 12 and origin 5 passes
        ' if its center is within 0.001 of 125.
        Return IsFinite(coordinate) AndAlso IsFinite(actualSize) AndAlso
               Math.Abs(actualSize - size) <= Math.Max(0.000001, size * 0.000001) AndAlso
               Math.Abs(coordinate - origin - index * size) <= Math.Max(0.0001, size * 0.0001)
    End Function

    ''' <summary>Immutable snapshot of all group rows.</summary>
    Public Shared Function CaptureInsert(project As ProyectoGeom, index As Integer,
                                         destination As Integer,
                                         fields As IEnumerable(Of String)) As SnapshotData
        SyncLock project.SyncGeom
            ' Only the source index is checked here, while the destination index is validated
            ' separately by CaptureDestination.
            If Not Sources(project).Contains(index) Then Throw New ArgumentException("InvalidSource")

            Dim group = project.Bloques.Groups(index)
            Dim fieldNames = fields.ToArray()
            ' ToDictionary throws if two field definitions differ only by case.
            Dim definitions = group.Fields.ToDictionary(Function(f) f.Name, StringComparer.OrdinalIgnoreCase)
            Dim rows As New List(Of BlockDatabaseInsertRow)
            Dim emptyValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

            For Each block In project.Bloques.GetBlocksOfGroup(index)
                ' When no fields are requested, every row shares the same empty dictionary
                ' instance.
                Dim values = If(fieldNames.Length = 0, emptyValues, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))

                For Each field In fieldNames
                    Dim value As Object = Nothing
                    Dim definition As BlockFieldDef = Nothing
                    ' The group's color field comes from the block's color value first, with text
                    ' taking priority over numeric.
                    If String.Equals(field, group.ColorFieldName, StringComparison.OrdinalIgnoreCase) AndAlso block.HasColorValue Then
                        value = If(block.ColorTextValue IsNot Nothing, CType(block.ColorTextValue, Object),
                                                 CType(block.ColorNumericValue, Object))
                    ElseIf definitions.TryGetValue(field, definition) AndAlso block.Values IsNot Nothing AndAlso
                           definition.Index >= 0 AndAlso definition.Index < block.Values.Length Then
                        ' A requested name that is unknown or has an out-of-range index still gets
                        ' an entry, set to Nothing.
                        value = block.Values(definition.Index)
                    End If
                    values(field) = value
                Next

                rows.Add(New BlockDatabaseInsertRow(New BlockDatabaseKey(block.Idx, block.Idy, block.Idz), values))
            Next

            ' The context comes from the destination group, while the name, rows and keys come
            ' from the source group.
            Return New SnapshotData With {.Name = group.Name,
                .Context = CaptureDestination(project, destination),
                .Rows = rows.ToArray(),
                .Keys = rows.Select(Function(r) r.Key).ToArray()}
        End SyncLock
    End Function

End Class
