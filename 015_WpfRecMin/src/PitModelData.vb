' Prepares and commits a pit optimization for one block group. Read takes a consistent copy of the
' group's blocks, fields and database context under project.SyncGeom, then checks the output
' field, merges block values with database values and turns each active block into a PitBlock with
' an economic value and a SHA-256 fingerprint. EnsureLegend returns the name of a numeric legend
' whose items are the prices plus zero, creating it if needed. Apply takes a PitResult whose
' Values follow the snapshot's Keys order, re-checks the group under the same lock and writes
' values and colors back. SourceKey and LockKey identify a group's database source, so callers can
' compare sources or lock them.
Imports System.IO
Imports System.Text.RegularExpressions
Imports QuavaRex.PitOptimization
Imports MelviLor
Imports RMFreeCore.Common
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class PitModelData
    ''' <summary>Lock key of a block group's source; Access tables in the same database file share one key.</summary>
    Public Shared Function LockKey(ByVal group As BlockGroup) As String
        ' SourceKey returns an empty string when there is no database context, so that group's key
        ' is also empty.
        Dim key As String = SourceKey(group)

        ' For Access, the trailing "|table" part is cut off, so every table in one file gets one
        ' key. For example, "ACCESS|C:\DATA\MINE.MDB|BLOCKS" becomes "ACCESS|C:\DATA\MINE.MDB".
        ' Server keys are returned unchanged.
        Return If(key.StartsWith("ACCESS|", StringComparison.Ordinal), key.Substring(0, key.LastIndexOf("|"c)), key)
    End Function

    ''' <summary>Exact database source of a block group; empty when the group has no database source.</summary>
    Public Shared Function SourceKey(ByVal group As BlockGroup) As String
        Dim context As BlockDataSourceContext = TryCast(group.DataSourceContext, BlockDataSourceContext)

        ' Groups without a BlockDataSourceContext have no database source.
        If context Is Nothing Then Return ""

        Dim database As DbBlkInfo = context.DatabaseInfo

        ' Both MDB types are keyed by the full file path rather than by a server.
        If database.TipoDb = BlockDatabaseType.MDB OrElse database.TipoDb = BlockDatabaseType.MDBFREE Then
            Dim accessPath As String = Path.Combine(database.Directorio, database.NombreDbBlks)

            ' A database name with no extension gets ".mdb", so "MINE" and "MINE.mdb" resolve to
            ' the same key.
            If Path.GetExtension(accessPath) = "" Then accessPath &= ".mdb"
            ' GetFullPath makes relative and absolute spellings of one file match, and
            ' upper-casing makes the key case-insensitive.
            Return $"ACCESS|{Path.GetFullPath(accessPath)}|{database.NombreTablaBlks}".ToUpperInvariant()
        End If

        ' An empty port is replaced by the engine's usual default, 5432 for PostgreSql and 3306
        ' otherwise, so an explicit default port and an empty one give the same key.
        Dim port As String = If(database.Conexion?.Port = "", If(database.TipoDb = BlockDatabaseType.PostgreSql, "5432", "3306"), database.Conexion?.Port)

        ' Any type that is not PostgreSql, and was not caught by the Access branch above, is
        ' labelled MYSQL. The key joins engine, database, table, host and port, all upper-cased.
        Return String.Join("|", {If(database.TipoDb = BlockDatabaseType.PostgreSql, "POSTGRESQL", "MYSQL"), database.GeodataDb, database.NombreTablaBlks, database.Conexion?.Host, port}).ToUpperInvariant()
    End Function

    ''' <summary> Read input values and geometry in a single locked context. </summary>
    Public Shared Function Read(ByVal project As ProyectoGeom, ByVal group As BlockGroup, ByVal index As Integer, ByVal config As PitConfiguration, ByVal token As Threading.CancellationToken) As PitSnapshot
        ' Configuration errors are raised before the project lock is taken.
        config.Validate(group.Fields)

        ' 1) Read active blocks, fields, and database CONTEXT under SyncGeom; output is not read yet
        Dim active() As BlockEntity, geometry() As BlockEntity
        Dim fields As List(Of BlockFieldDef), context As BlockDataSourceContext

        ' Everything that can change in the project is copied while the lock is held. The checks,
        ' the database reads and the value calculations after the lock use only these copies.
        SyncLock project.SyncGeom
            ' The group must still sit at this index and must not be deleted or disposed.
            ' Otherwise the index would point at a different group.
            If project.IsDisposed OrElse index >= project.Bloques.Groups.Count OrElse Not ReferenceEquals(project.Bloques.Groups(index), group) OrElse group.Deleted Then Throw New InvalidOperationException(PitText.T("NodeMissing"))

            geometry = project.Bloques.GetBlocksOfGroup(index).Select(Function(b As BlockEntity) As BlockEntity
                                                                          token.ThrowIfCancellationRequested()
                                                                          ' Values is replaced by a shallow copy of the array.
                                                                          ' Reads after the lock therefore use this copy
                                                                          ' rather than the project's array.
                                                                          If b.Values IsNot Nothing Then b.Values = DirectCast(b.Values.Clone(), Object())
                                                                          Return b
                                                                      End Function).ToArray()
            ' Inactive blocks stay in geometry so that their current output can be kept by Apply.
            ' Only active blocks are optimized.
            active = geometry.Where(Function(b As BlockEntity) b.Active).ToArray()
            ' Field definitions are cloned, so later changes to group.Fields do not affect this
            ' read.
            fields = group.Fields.Select(Function(f As BlockFieldDef) f.Clone).ToList()
            context = TryCast(group.DataSourceContext, BlockDataSourceContext)
        End SyncLock

        If active.Length = 0 Then Throw New ArgumentException(PitText.T("NoActive"))
        ' Blocks for which BlockSolid.IsOriented is true are rejected; every active block must
        ' pass that check.
        If active.Any(AddressOf BlockSolid.IsOriented) Then Throw New ArgumentException(PitText.T("OrientedBlocks"))

        ' 2) Read parent fields that may be parameter inputs
        Dim sourceFields As List(Of String) = config.Parameters.Where(Function(p) p.Field <> "").Select(Function(p) p.Field).ToList()

        Dim expectedFields As List(Of DbColumnInfo)

        If context IsNot Nothing Then
            ' A filter that names the output column as a whole word is rejected, matching
            ' case-insensitively and not inside a longer identifier. Such a filter would depend on
            ' the values being written. For example, output PRICE matches "price > 0" but not
            ' "PRICE_MIN > 0".
            If Not String.IsNullOrWhiteSpace(context.WhereClause) AndAlso Regex.IsMatch(context.WhereClause, "(?i)(?<![A-Za-z0-9_])" & Regex.Escape(config.Output) & "(?![A-Za-z0-9_])") Then Throw New ArgumentException(PitText.T("OutputFiltered"))

            ' This lists the database table's columns. The list is used to check the output column
            ' and to choose which inputs come from the database.
            expectedFields = New BlockDatabaseUpdater(Nothing).ReadFields(context, token)
        End If

        ' 3) Inspect EXISTING output BEFORE active inputs; create never overwrites or calculates
        Dim outputField As BlockFieldDef = fields.FirstOrDefault(Function(f) String.Equals(f.Name, config.Output, StringComparison.OrdinalIgnoreCase))
        ' The output is looked up both in the block fields and in the database columns, because it
        ' may exist in either one.
        Dim outputColumn As DbColumnInfo = expectedFields?.FirstOrDefault(Function(f) String.Equals(f.Name, config.Output, StringComparison.OrdinalIgnoreCase))

        ' Create mode needs a name that exists in neither place. Update mode needs the name in at
        ' least one of them.
        If config.CreateField AndAlso (outputField IsNot Nothing OrElse outputColumn IsNot Nothing) Then Throw New ArgumentException(PitText.T("OutputExists"))
        If Not config.CreateField AndAlso outputField Is Nothing AndAlso outputColumn Is Nothing Then Throw New ArgumentException(PitText.T("OutputMissing"))
        ' An existing database column must be updatable and of Number or Integer kind.
        If outputColumn IsNot Nothing AndAlso (Not BlockDatabaseUpdater.CanUpdateField(outputColumn) OrElse Not {DatabaseFieldKind.Number, DatabaseFieldKind.Integer}.Contains(DatabaseFieldValue.Kind(outputColumn))) Then Throw New ArgumentException(PitText.T("OutputNotEditable"))
        If outputField IsNot Nothing AndAlso Not Numeric(outputField) Then Throw New ArgumentException(PitText.T("OutputNotNumeric"))

        If outputColumn IsNot Nothing Then
            ' Every price and 0 must be storable in the output column. An Integer column rejects a
            ' fractional price such as 12.5, because Truncate(12.5) gives 12.
            For Each value As Single In config.PriceValues().Append(0.0F)
                If DatabaseFieldValue.Kind(outputColumn) = DatabaseFieldKind.Integer AndAlso Math.Truncate(value) <> value Then Throw New ArgumentException(PitText.T("IntegerOutput"))

                ' Each value is converted to the column's .NET type with the invariant culture and
                ' checked by DatabaseFieldValue.Validate.
                DatabaseFieldValue.Validate(outputColumn, Convert.ChangeType(CDbl(value), outputColumn.DataType, Globalization.CultureInfo.InvariantCulture))
            Next
        End If

        ' The output is added to the requested inputs, so its current value is read and
        ' fingerprinted like the other inputs.
        sourceFields.Add(config.Output)

        ' 4) Snapshot all current output values before optimization
        Dim allOutput As New Dictionary(Of BlockDatabaseKey, Object)

        For Each b As BlockEntity In geometry
            Dim existing As Object = Nothing

            ' If a block has no Values array or the array is too short, its existing output stays
            ' Nothing.
            If outputField IsNot Nothing AndAlso b.Values?.Length > outputField.Index AndAlso outputField.Index >= 0 Then existing = b.Values.ToArray()(outputField.Index)

            ' TryAdd keeps the first block when several blocks share a coordinate key.
            allOutput.TryAdd(New BlockDatabaseKey(b.Idx, b.Idy, b.Idz), existing)
        Next

        ' 5) Read requested inputs for all active blocks, from the database when there is one
        Dim requested() As String = sourceFields.Distinct(StringComparer.OrdinalIgnoreCase).ToArray(),
            keys() As BlockDatabaseKey = active.Select(Function(b As BlockEntity) New BlockDatabaseKey(b.Idx, b.Idy, b.Idz)).ToArray()

        ' Coordinate keys index every later dictionary, so duplicate coordinates among the active
        ' blocks are rejected.
        If keys.Distinct().Count() <> keys.Length Then Throw New ArgumentException(PitText.T("DuplicateNode"))

        Dim database As New Dictionary(Of BlockDatabaseKey, Dictionary(Of String, Object))

        For entityIndex As Integer = 0 To active.Length - 1
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), block As BlockEntity = active(entityIndex)

            For Each fieldName As String In requested
                Dim field As BlockFieldDef = fields.FirstOrDefault(Function(f) String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase))

                ' Block values are the default source. A field that is missing from the block, or
                ' beyond the end of its array, gives Nothing.
                row(fieldName) = If(field IsNot Nothing AndAlso block.Values IsNot Nothing AndAlso field.Index < block.Values.Length, block.Values(field.Index), Nothing)
            Next

            database.Add(keys(entityIndex), row)
        Next

        If context IsNot Nothing Then
            ' Only requested names that exist as database columns are read from the database. The
            ' other names keep their block values.
            Dim names() As String = requested.Where(Function(n) expectedFields.Any(Function(f) String.Equals(f.Name, n, StringComparison.OrdinalIgnoreCase))).ToArray(), found As New HashSet(Of BlockDatabaseKey)

            BlockFieldValueReader.ReadFields(context, names, Sub(x As Integer, y As Integer, z As Integer, row As IReadOnlyDictionary(Of String, Object))
                                                                 Dim key As New BlockDatabaseKey(x, y, z)
                                                                 Dim target As Dictionary(Of String, Object) = Nothing

                                                                 ' Database output overrides the block snapshot for
                                                                 ' any geometry block, inactive ones included, when
                                                                 ' the output column exists.
                                                                 If allOutput.ContainsKey(key) AndAlso outputColumn IsNot Nothing Then allOutput(key) = row(config.Output)
                                                                 If database.TryGetValue(key, target) Then
                                                                     ' Rows for keys that are not active blocks are
                                                                     ' ignored here. An active key delivered twice by the
                                                                     ' reader is an error.
                                                                     If Not found.Add(key) Then Throw New ArgumentException(PitText.T("DuplicateDatabase"))

                                                                     For Each pair As KeyValuePair(Of String, Object) In row
                                                                         target(pair.Key) = pair.Value
                                                                     Next
                                                                 End If
                                                             End Sub, token)

            ' Every active block must match exactly one database row.
            If found.Count <> keys.Length Then Throw New ArgumentException(PitText.T("NodeMismatch"))
        End If

        ' 6) Return geometry in an EXACT-ROUND snapshot without reopening project.
        Dim first As BlockEntity = active(0),
            result As New List(Of PitBlock), resultKeys As New List(Of BlockDatabaseKey), resultGeometry As New List(Of BlockEntity), prices() As Single = config.PriceValues()

        ' Geometry, order and inputs are hashed into the FINGERPRINT
        Using buffer As New MemoryStream(), writer As New BinaryWriter(buffer)
            For entityIndex As Integer = 0 To active.Length - 1
                token.ThrowIfCancellationRequested()

                Dim block As BlockEntity = active(entityIndex),
                    key As BlockDatabaseKey = keys(entityIndex),
                    row As Dictionary(Of String, Object) = database(key)

                ' All active blocks must have the first block's size, because the snapshot stores
                ' a single block size.
                If block.SizeX <> first.SizeX OrElse block.SizeY <> first.SizeY OrElse block.SizeZ <> first.SizeZ Then Throw New ArgumentException(PitText.T("UniformGrid"))

                ' Keys, centres, sizes and every requested input, including the output, are
                ' written in block order. Any change to them changes the fingerprint.
                writer.Write(key.X)
                writer.Write(key.Y)
                writer.Write(key.Z)
                writer.Write(block.Center.X)
                writer.Write(block.Center.Y)
                writer.Write(block.Center.Z)
                writer.Write(block.SizeX)
                writer.Write(block.SizeY)
                writer.Write(block.SizeZ)

                For Each fieldName As String In requested
                    writer.Write(fieldName)
                    ' Values are written as invariant strings, so Nothing and DBNull both hash as
                    ' an empty string.
                    writer.Write(Convert.ToString(row(fieldName), Globalization.CultureInfo.InvariantCulture))
                Next

                ' The number function reads parameter k from its configured field. When no field
                ' is configured or the value is null, it uses the parameter's constant Value.
                ' Results that are not finite, or are negative, are rejected together with the
                ' block's key.
                Dim number As Func(Of String, Double) = Function(k As String) As Double
                                                            Dim definition As PitParameter = config.Parameter(k), value As Object = Nothing

                                                            If definition.Field <> "" Then value = row(definition.Field)
                                                            ' A Weight bound to a field must have a value in
                                                            ' every block; the constant is not used as a
                                                            ' fallback.
                                                            If k = "Weight" AndAlso definition.Field <> "" AndAlso (value Is Nothing OrElse value Is DBNull.Value) Then Throw New ArgumentException(PitText.T("MissingWeight"))

                                                            Dim converted As Double = If(value Is Nothing OrElse value Is DBNull.Value, definition.Value, Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))

                                                            If Not IsFinite(converted) OrElse converted < 0 Then Throw New ArgumentException($"{PitText.T("InvalidBlockValue")}{definition.DisplayName}{PitText.T("InBlock")}{key.ToString()}")

                                                            Return converted
                                                        End Function

                Dim weight As Single = number("Weight"),
                    grade As Single = number("Grade"),
                    factor As Single = number("Factor"),
                    recovery As Single = number("Recovery"),
                    angle As Single = number("Angle")

                ' Zero weight is rejected before the factor is applied. Factor 0 can still make
                ' the weight 0 later, which is what the weight > 0 guards below handle.
                If weight <= 0.0F Then Throw New ArgumentException(PitText.T("PositiveWeight"))
                ' Factor is at most 1, recovery is a percentage up to 100, and the angle must lie
                ' strictly between 0 and 90.
                If factor > 1.0F OrElse recovery > 100.0F OrElse angle <= 0.0F OrElse angle >= 90.0F Then Throw New ArgumentException($"{PitText.T("BlockRange")}{key.ToString()}")

                ' Weight from here on is the factored weight. For example, 100 with factor 0.5
                ' becomes 50.
                weight *= factor

                ' Per-volume costs use block volume times factor; other costs use weight. oreBase
                ' and wasteBase express both costs per unit weight. For example, a 10×10×10 block
                ' with factor 1, ore cost 0.5 and weight 2500 gives oreCost 500 and oreBase 0.2.
                Dim wasteCost As Single = If(config.WastePerVolume, CSng(number("Waste") * block.SizeX * block.SizeY * block.SizeZ * factor), CSng(number("Waste") * weight)),
                    oreCost As Single = If(config.OrePerVolume, CSng(number("Ore") * block.SizeX * block.SizeY * block.SizeZ * factor), CSng(number("Ore") * weight)),
                    plantCost As Single = CSng(number("Plant") * weight),
                    oreBase As Single = CSng(If(config.OrePerVolume, If(weight > 0, number("Ore") * block.SizeX * block.SizeY * block.SizeZ * factor / weight, 0R), number("Ore"))),
                    wasteBase As Single = CSng(If(config.WastePerVolume, If(weight > 0, number("Waste") * block.SizeX * block.SizeY * block.SizeZ * factor / weight, 0R), number("Waste"))),
                    farPrice As Double = prices(0),
                    initialValue As Single = -wasteCost

                ' A block is valued as ore when its grade reaches the cutoff at the first price;
                ' otherwise it keeps -wasteCost. For example, plant 10, oreBase 2, wasteBase 2,
                ' price 50 and recovery 80 give a cutoff of 0.25. With weight 100 and grade 0.5,
                ' the value is 2000-1000-200 = 800; without the cutoff it would be -200. A zero
                ' price or recovery gives an infinite or NaN cutoff rather than an exception.
                If grade >= (number("Plant") + oreBase - wasteBase) * 100.0 / (farPrice * recovery) Then initialValue = CSng(farPrice * weight * grade * recovery / 100.0 - plantCost - oreCost)

                ' Recovery is stored as a fraction, so 80 becomes 0.8.
                result.Add(New PitBlock With {.X = block.Idx, .Y = block.Idy, .Z = block.Idz, .Weight = weight, .Grade = grade, .Recovery = recovery / 100.0F, .WasteCost = wasteCost, .OreCost = oreCost, .PlantCost = plantCost, .Angle = angle, .InitialValue = initialValue})
                resultKeys.Add(key)
                resultGeometry.Add(block)
            Next

            ' The writer is flushed so that buffer.ToArray holds every written byte before
            ' hashing.
            writer.Flush()

            Dim expectedRows() As BlockDatabaseExpectedRow = Nothing

            If context IsNot Nothing Then
                ' The expected columns are the database-backed inputs plus the output, without
                ' duplicates.
                Dim columns() As String = requested.Where(Function(n) expectedFields.Any(Function(f) String.Equals(f.Name, n, StringComparison.OrdinalIgnoreCase))).Append(config.Output).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()

                ' One expected row is recorded per active block, in snapshot order, holding the
                ' values read for those columns.
                expectedRows = resultKeys.Select(Function(key As BlockDatabaseKey) New BlockDatabaseExpectedRow(key, columns.ToDictionary(Function(n As String) n, Function(n As String) database(key)(n), StringComparer.OrdinalIgnoreCase))).ToArray()
            End If

            ' Keys, Geometry and Blocks share one order, and the fingerprint is the SHA-256 of the
            ' buffer as hex.
            Return New PitSnapshot With {.Blocks = result, .Keys = resultKeys.ToArray(), .Geometry = resultGeometry.ToArray(),
                                         .Fingerprint = ToHexString(Sha256HashData(buffer.ToArray())), .OutputColumn = outputColumn,
                                         .SizeX = first.SizeX, .SizeY = first.SizeY, .SizeZ = first.SizeZ, .AllOutput = allOutput, .ExpectedRows = expectedRows}
        End Using
    End Function

    ''' <summary>Determine whether a BLOCK field is numeric.</summary>
    Public Shared Function Numeric(ByVal field As BlockFieldDef) As Boolean
        ' Unknown field types count as numeric.
        Return {BlockFieldType.Double, BlockFieldType.Integer, BlockFieldType.Unknown}.Contains(field.DataType)
    End Function

    ''' <summary> Create the custom legend if it is missing. </summary>
    Public Shared Function EnsureLegend(ByVal config As PitConfiguration, Optional ByVal extra As IEnumerable(Of Double) = Nothing, Optional ByVal legendDirectory As String = Nothing) As String
        ' The legend values are the prices, 0 and any extras, with duplicates removed and sorted.
        ' For prices 20 and 10 the name is "PIT 0 · 10 · 20".
        Dim values() As Double = config.PriceValues().Select(Function(v As Single) CDbl(v)).Append(0.0).Concat(If(extra, Enumerable.Empty(Of Double)())).Distinct().
                                                      OrderBy(Function(v As Double) v).ToArray(),
            name As String = $"PIT {String.Join(" · ", values.Select(Function(v As Double) v.ToString("G", Globalization.CultureInfo.InvariantCulture)))}"

        ' Names over 180 characters are replaced by "PIT " and the first 16 hex characters of the
        ' SHA-256 of the long name.
        If name.Length > 180 Then name = "PIT " & ToHexString(Sha256HashData(Text.Encoding.UTF8.GetBytes(name))).Substring(0, 16)

        Dim folder As String = If(legendDirectory, RecMinPaths.AppDrawPath), legend As LegendDefinition = LegendsXmlReader.LoadLegendDefinition(folder, name)

        ' An existing legend is reused only if it is numeric, non-interval, and its item minima
        ' sorted equal these values exactly.
        If legend IsNot Nothing AndAlso legend.IsNumeric AndAlso Not legend.IsInterval AndAlso legend.Items.Select(Function(i As LegendItem) i.MinValue.GetValueOrDefault()).OrderBy(Function(v As Double) v).SequenceEqual(values) Then Return name

        ' A different legend with the same name is kept untouched. The new legend gets a random
        ' 8-character suffix instead.
        If legend IsNot Nothing Then name &= " " & Guid.NewGuid().ToString("N").Substring(0, 8)

        ' Zero (outside the pits) is light gray; the other prices use the library's default colors.
        legend = New LegendDefinition With {.Name = name, .IsNumeric = True, .IsInterval = False, .NullColor = Drawing.Color.Transparent.ToArgb()}

        For i As Integer = 0 To values.Length - 1
            ' Each value becomes an item starting at that value.
            legend.Items.Add(New LegendItem With {.MinValue = values(i), .ColorArgb = If(values(i) = 0, Drawing.Color.LightGray.ToArgb(), LegendLibrary.DefaultColor(i, values.Length, True))})
        Next

        ' The legend is saved to the chosen folder, which defaults to RecMinPaths.AppDrawPath, and
        ' the final name is returned for Apply.
        LegendLibrary.Save(folder, Nothing, legend, LegendLibrary.Fingerprint(folder), 0)

        Return name
    End Function

    ''' <summary> Write the optimization result to the output field. </summary>
    Public Shared Sub Apply(ByVal project As ProyectoGeom, ByVal group As BlockGroup, ByVal index As Integer, ByVal config As PitConfiguration, ByVal snapshot As PitSnapshot, ByVal result As PitResult, ByVal legend As String, Optional ByVal legendDirectory As String = Nothing)
        SyncLock project.SyncGeom
            ' The group is checked again because the project may have changed since Read.
            If project.IsDisposed OrElse index >= project.Bloques.Groups.Count OrElse Not ReferenceEquals(project.Bloques.Groups(index), group) OrElse group.Deleted Then Throw New InvalidOperationException(PitText.T("ProjectMissing"))

            ' Find the output field or create it as a DOUBLE column.
            Dim field As BlockFieldDef = group.Fields.FirstOrDefault(Function(f As BlockFieldDef) String.Equals(f.Name, config.Output, StringComparison.OrdinalIgnoreCase))

            If field Is Nothing Then
                ' A new field takes the next index after the largest existing index, or 0 when the
                ' group has no fields.
                field = New BlockFieldDef With {.Name = config.Output, .Index = group.Fields.Select(Function(f) f.Index).
                                                DefaultIfEmpty(-1).Max() + 1, .DataType = BlockFieldType.Double}
                group.Fields.Add(field)
            End If

            ' Calculation metadata is rewritten on every run, for new and existing fields alike.
            field.CalculationMethod = "Pseudoflow"
            field.CalculationUtc = Date.UtcNow.ToString("O")
            field.CalculationSource = group.Name
            field.CalculationRegion = "Bloques activos del nodo"
            field.Description = $"Precio mínimo de la corta; 0 = fuera de las cortas. {config.Prices}"

            ' PREPARE the complete output BEFORE permanently changing any block.
            Dim outputs As Dictionary(Of BlockDatabaseKey, Single) = snapshot.Keys.Select(
                Function(k As BlockDatabaseKey, i As Integer) (Key:=k, Value:=result.Values(i))).ToDictionary(Function(p) p.Key, Function(p) p.Value)
            ' Apply fails if the legend is missing, so EnsureLegend must run first with the same
            ' directory.
            Dim definition As LegendDefinition = LegendsXmlReader.LoadLegendDefinition(If(legendDirectory, RecMinPaths.AppDrawPath), legend)

            If definition Is Nothing Then Throw New InvalidOperationException(PitText.T("LegendMissing"))

            Dim lookup As New LegendColorLookup(definition)

            ' Active blocks of this node get the result; the other blocks of the node keep their previous output value.
            For i As Integer = group.StartIndex To group.StartIndex + group.Count - 1
                Dim block As BlockEntity = project.Bloques.Blocks(i)

                ' Only blocks in this group's range that still belong to this group index are
                ' changed.
                If block.GroupIndex = index Then
                    Dim key As New BlockDatabaseKey(block.Idx, block.Idy, block.Idz), outputValue As Object = Nothing, value As Single

                    ' outputs pairs each snapshot key with result.Values at the same position, so
                    ' result values must follow snapshot.Keys. Active blocks found there get the
                    ' new value.
                    If block.Active AndAlso outputs.TryGetValue(key, value) Then
                        outputValue = CDbl(value)
                    Else
                        ' Other blocks, including blocks without a snapshot value, get the output
                        ' captured by Read. A missing key leaves Nothing.
                        snapshot.AllOutput.TryGetValue(key, outputValue)
                    End If

                    Dim newValues() As Object = block.Values

                    ' Arrays that are missing or too short are grown to reach the output index.
                    If newValues Is Nothing OrElse newValues.Length <= field.Index Then Array.Resize(newValues, field.Index + 1)

                    newValues(field.Index) = outputValue
                    block.Values = newValues
                    ' Null or DBNull output clears the color value, and the block then takes the
                    ' legend's null color.
                    block.HasColorValue = outputValue IsNot Nothing AndAlso outputValue IsNot DBNull.Value
                    block.ColorNumericValue = If(block.HasColorValue, Convert.ToDouble(outputValue, Globalization.CultureInfo.InvariantCulture), 0.0)
                    block.ColorTextValue = Nothing
                    block.ColorArgb = If(block.HasColorValue, lookup.Numeric(block.ColorNumericValue), definition.NullColor)
                    ' The updated block is stored back at position i.
                    project.Bloques.Blocks(i) = block
                End If
            Next

            ' The group is colored by the output field with a range from 0 to the largest price.
            group.ColorFieldName = field.Name
            group.ColorLegendName = legend
            group.ColorFieldHasStatistics = True
            group.ColorFieldMinimum = 0.0
            group.ColorFieldMaximum = config.PriceValues().Max()
        End SyncLock

        ' The modification notice is raised after the lock is released.
        project.NotifyProyectoModificado()
    End Sub
End Class
