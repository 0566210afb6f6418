Option Strict On
Option Explicit On

Imports System.Threading
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Converts a captured block report snapshot into a DataTable.
''' The conversion is split into Capture (under project SyncGeom) and Read
''' (works only on the captured snapshot, cancellable).
''' </summary>
Public NotInheritable Class BlockReportTableOperations

    ''' <summary>
    ''' Snapshot of inputs needed for Read, taken under project.SyncGeom during Capture.
    ''' </summary>
    Public Class Source

        ''' <summary>
        ''' Gets or sets the captured report state.
        ''' </summary>
        Public Property Snapshot As BlockReportOperations.SnapshotData

        ''' <summary>
        ''' Gets or sets the empty table whose columns Read copies.
        ''' Capture built the schema under the lock; Read never recomputes it.
        ''' </summary>
        Public Property Schema As DataTable

        ''' <summary>
        ''' Gets or sets the geometric volume column name.
        ''' </summary>
        Public Property VolumeField As String

        ''' <summary>
        ''' Gets or sets display name of database source or report group.
        ''' </summary>
        Public Property Origin As String

        ''' <summary>
        ''' Gets or sets the column designated as weight.
        ''' </summary>
        Public Property WeightField As String

        ''' <summary>
        ''' Gets or sets the volume factor column.
        ''' </summary>
        Public Property FactorField As String

        ''' <summary>
        ''' Gets the number of blocks active at capture time.
        ''' </summary>
        Public ReadOnly Property BlockCount As Integer
            Get
                Return Me.Snapshot.Blocks.Length
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Tests whether active block report has rows.
    ''' </summary>
    Public Shared Function Available(ByVal project As ProyectoGeom, ByVal index As Integer) As Boolean

        Return BlockReportOperations.Available(project, index) AndAlso
            project.Bloques.GetBlocksOfGroup(index).
                Any(Function(b) b.Active)

    End Function

    ''' <summary>
    ''' Captures report state and builds empty table schema, both under
    ''' the project lock for a consistent cut.
    ''' </summary>
    ''' <param name="project">Project whose state is captured.</param>
    ''' <param name="index">Current group report index.</param>
    ''' <param name="cancellation">Optional cancellation observed while copying blocks.</param>
    Public Shared Function Capture(
        ByVal project As ProyectoGeom,
        ByVal index As Integer,
        Optional ByVal cancellation As CancellationToken = Nothing) As Source

        ' Acquire the project geometry lock.
        SyncLock project.SyncGeom

            Dim capa = BlockReportOperations.Capture(project, index, False)

            ' Snapshot active blocks with a copy of their values.
            capa.Blocks =
                project.Bloques.GetBlocksOfGroup(index).
                    Where(Function(b) b.Active).
                    Select(Function(b)
                               ' This lambda runs once per active block while SyncGeom is
                               ' still held, because ToArray forces the query before the
                               ' SyncLock ends. A cancel throws out of Capture and releases
                               ' the lock.
                               cancellation.ThrowIfCancellationRequested()
                               If b.Values IsNot Nothing Then
                                   b.Values = DirectCast(b.Values.Clone(), Object())
                               End If
                               Return b
                           End Function).ToArray

            ' Available takes no lock, so the block count is checked again here under
            ' SyncGeom. Read and BlockCount rely on at least one captured block.
            If capa.Blocks.Length = 0 Then Throw New ArgumentException("NoActiveBlocks")

            Dim table As New DataTable("BloquesActivos") With {
                .Locale = Globalization.CultureInfo.InvariantCulture
            }

            ' Create and verify the field columns.
            For Each campo In capa.Fields

                ' Negative indices are rejected here, so Stored only has to check the upper
                ' bound of Values.
                If String.IsNullOrWhiteSpace(campo.Name) OrElse
                    campo.Index < 0 OrElse
                    table.Columns.Contains(campo.Name) Then
                    Throw New ArgumentException("InvalidFields")
                End If

                Dim columna = table.Columns.Add(campo.Name, BlockInformationOperations.Column(campo).DataType)
                columna.Caption = campo.Name
                columna.ExtendedProperties("Unit") = campo.Unit
            Next

            Dim nombreVolumen As String = "VolumenGeometrico"

            ' Create model columns.
            For Each columna In {"idx", "idy", "idz", "X", "Y", "Z", "SizeX", "SizeY", "SizeZ"}
                ' If a field already uses one of these names, it keeps its own column and
                ' type. Read still fills that column from the block geometry, because it
                ' matches by name.
                If Not table.Columns.Contains(columna) Then _
                    table.Columns.Add(columna, If(columna.StartsWith("id", StringComparison.OrdinalIgnoreCase), GetType(Integer), GetType(Double)))
            Next

            ' Create geometric volume column.
            Do While table.Columns.Contains(nombreVolumen)
                ' The suffix is extended until the name is unique. If a field is named
                ' VolumenGeometrico, the column becomes VolumenGeometrico_.
                nombreVolumen &= "_"
            Loop

            table.Columns.Add(nombreVolumen, GetType(Double))

            ' Context may be Nothing. Then Origin falls back to the snapshot name, and
            ' WeightField and FactorField fall back to "".
            Dim info = capa.Context?.BlockInformation
            Dim infoDb = capa.Context?.DatabaseInfo

            Return New Source With {
                .Snapshot = capa,
                .Schema = table,
                .VolumeField = nombreVolumen,
                .Origin = If(infoDb Is Nothing, capa.Name, $"{infoDb.TipoDb} · {infoDb.NombreProject} · {If(String.IsNullOrWhiteSpace(infoDb.NombreDbBlks), infoDb.GeodataDb, infoDb.NombreDbBlks)} · {infoDb.NombreTablaBlks}"),
                .WeightField = If(capa.Fields.FirstOrDefault(Function(f) f.IsPeso)?.Name, If(info?.FieldWeight, "")),
                .FactorField = If(info?.FieldFactorVolume, "")}
        End SyncLock

    End Function

    ' Reads a block's stored value for a field, or its color value.
    Private Shared Function Stored(ByVal block As BlockEntity, ByVal field As BlockFieldDef, ByVal colorName As String) As Object

        ' A value in Values wins. An index past the array end or a Nothing entry falls through
        ' to the colour value.
        If block.Values IsNot Nothing AndAlso
            field.Index < block.Values.Length AndAlso
            block.Values(field.Index) IsNot Nothing Then

            Return block.Values(field.Index)

        ElseIf block.HasColorValue AndAlso
            field.Name.Equals(colorName, StringComparison.OrdinalIgnoreCase) Then

            ' CObj types the If result as Object, so a numeric colour value is not converted
            ' to text.
            Return If(field.DataType = BlockFieldType.String,
                CObj(block.ColorTextValue),
                block.ColorNumericValue)

        Else : Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Populates captured source with requested fields. The live project is
    ''' not locked here. All writes go to the private table, all reads from the
    ''' captured snapshot and, for missing stored values, the block database.
    ''' </summary>
    ''' <param name="source">Capture result: snapshot and empty schema.</param>
    ''' <param name="names">Requested field names; geometric volume is always included.</param>
    ''' <param name="cancellation">Optional cancellation observed during row load and database reads.</param>
    ''' <param name="reader">Optional database reader; defaults to BlockFieldValueReader.</param>
    Public Shared Function Read(
        ByVal source As Source,
        ByVal names As String(),
        Optional ByVal cancellation As CancellationToken = Nothing,
        Optional ByVal reader As BlockReportOperations.RowsReader = Nothing) As DataTable

        Dim snapshot = source.Snapshot
        Dim scanNames As String()

        ' Always include the geometric volume column.
        scanNames =
            names.Concat({source.VolumeField}).Distinct(StringComparer.OrdinalIgnoreCase).ToArray

        ' Every requested name must exist in the captured schema.
        If scanNames.Any(Function(name) Not source.Schema.Columns.Contains(name)) Then _
            Throw New ArgumentException("FieldChanged")

        ' ToDictionary throws if two snapshot fields differ only by case.
        Dim definitions = snapshot.Fields.
            ToDictionary(Function(field) field.Name, StringComparer.OrdinalIgnoreCase)
        Dim hasSource As Boolean = BlockDatabaseUpdater.HasSource(snapshot.Context)
        Dim storedFieldNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The key is the block indices, and the list holds table row positions. Blocks that
        ' share indices share one entry.
        Dim pending As New Dictionary(Of (Integer, Integer, Integer), List(Of Integer))

        Dim table As New DataTable("BloquesActivos") With {
            .Locale = Globalization.CultureInfo.InvariantCulture
        }

        For Each name In scanNames
            Dim column = source.Schema.Columns(name)
            Dim copy = table.Columns.Add(column.ColumnName, column.DataType)
            copy.Caption = column.Caption
        Next

        Try
            ' Load mode is ended only on success. On any failure the table is disposed in the
            ' Catch.
            table.BeginLoadData()

            ' Exactly one row is added per block, in order. So row i always belongs to
            ' snapshot.Blocks(i), and apply relies on this.
            For i As Integer = 0 To snapshot.Blocks.Length - 1
                cancellation.ThrowIfCancellationRequested()

                Dim block = snapshot.Blocks(i)
                Dim needsDatabaseRead As Boolean = False
                Dim values(0 To table.Columns.Count - 1) As Object

                For Each column As DataColumn In table.Columns
                    Dim value As Object = Nothing
                    Dim assigned As Boolean = True

                    Select Case column.ColumnName.ToUpperInvariant()
                        Case "IDX"
                            value = block.Idx
                        Case "IDY"
                            value = block.Idy
                        Case "IDZ"
                            value = block.Idz
                        Case "X"
                            value = block.Center.X
                        Case "Y"
                            value = block.Center.Y
                        Case "Z"
                            value = block.Center.Z
                        Case "SIZEX"
                            value = CDbl(block.SizeX)
                        Case "SIZEY"
                            value = CDbl(block.SizeY)
                        Case "SIZEZ"
                            value = CDbl(block.SizeZ)
                        Case Else
                            assigned = False
                    End Select

                    ' This check runs after the Select Case, so the volume column always takes
                    ' the computed volume. A non-finite or non-positive volume aborts the
                    ' whole read.
                    If column.ColumnName = source.VolumeField Then
                        value = BlockSolid.Volume(block)
                        assigned = True

                        If Not IsFinite(CDbl(value)) OrElse CDbl(value) <= 0 Then _
                            Throw New ArgumentException("InvalidBlockSize")
                    End If

                    If Not assigned Then
                        ' Every column that is not a model or volume column must be a captured
                        ' field.
                        Dim field = definitions(column.ColumnName)
                        value = Stored(block, field, snapshot.ColorField)

                        ' The database is asked only for fields with no CalculationSource and
                        ' only when a source exists. Otherwise a missing value stays DBNull.
                        If value Is Nothing AndAlso hasSource AndAlso String.IsNullOrEmpty(field.CalculationSource) Then
                            storedFieldNames.Add(field.Name)
                            needsDatabaseRead = True
                        End If

                    End If

                    values(column.Ordinal) = If(value, DBNull.Value)
                Next

                ' The row is added before the block is queued, so the row exists when apply
                ' writes into it.
                table.Rows.Add(values)

                If needsDatabaseRead Then
                    Dim key As (Integer, Integer, Integer) =
                        (block.Idx, block.Idy, block.Idz)
                    Dim rows As List(Of Integer) = Nothing
                    If Not pending.TryGetValue(key, rows) Then
                        rows = New List(Of Integer)()
                        pending.Add(key, rows)
                    End If
                    rows.Add(i)
                End If
            Next

            If pending.Count > 0 Then
                Dim matched As New HashSet(Of (Integer, Integer, Integer))()
                Dim apply As Action(Of Integer, Integer, Integer, IReadOnlyDictionary(Of String, Object)) =
                    Sub(x, y, z, incoming)

                        cancellation.ThrowIfCancellationRequested()

                        Dim blockKey As (Integer, Integer, Integer) =
                            (x, y, z)
                        Dim blockRows As List(Of Integer) = Nothing

                        ' Database rows for blocks that have no missing values are ignored.
                        If Not pending.TryGetValue(blockKey, blockRows) Then
                            Return
                        End If

                        ' If the same block key is reported twice, the read is aborted rather
                        ' than applying the values twice.
                        If Not matched.Add(blockKey) Then
                            Throw New ArgumentException("DuplicateDatabaseKey")
                        End If

                        For Each rowIndex In blockRows

                            ' storedFieldNames is the union over all blocks. A field this
                            ' block already holds is skipped, so database values never
                            ' overwrite captured ones.
                            For Each fieldName In storedFieldNames
                                If Stored(snapshot.Blocks(rowIndex), definitions(fieldName), snapshot.ColorField) IsNot Nothing Then _
                                    Continue For

                                Dim incomingValue As Object = Nothing
                                ' Every requested field must come back in each matched row.
                                ' Otherwise the schema changed and the read fails.
                                If Not incoming.TryGetValue(fieldName, incomingValue) Then _
                                    Throw New ArgumentException("FieldChanged")

                                table.Rows(rowIndex)(fieldName) = If(incomingValue, DBNull.Value)
                            Next

                        Next

                    End Sub

                If reader Is Nothing Then
                    BlockFieldValueReader.ReadFields(snapshot.Context,
                                                     storedFieldNames.ToArray,
                                                     apply,
                                                     cancellation)
                Else
                    reader(snapshot.Context, storedFieldNames.ToArray, apply, cancellation)
                End If

                ' Every pending block must be matched once. For example, 3 pending keys with
                ' only 2 matched throws.
                If matched.Count <> pending.Count Then _
                    Throw New ArgumentException("MissingSourceRows")
            End If

            table.EndLoadData()
            Return table

        Catch
            ' The table is disposed on every failure, cancellation included, and the original
            ' exception is rethrown.
            table.Dispose()
            Throw
        End Try

    End Function

End Class
