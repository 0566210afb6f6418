' Turns one block group of a project into grade and weight inputs for an economic algorithm, and
' writes an algorithm result back as a new block group. Snapshot reads the group under the
' project's SyncGeom lock and gives each block its own copy of Values. It then fills missing
' weights by streaming values from the group's data source, keyed by block indexes, and writes the
' grade and weight it used into each block. AddResult, also under the lock, builds a uniquely
' named group, adds the output blocks, records one history command, and on any failure cuts the
' project's lists back to their earlier sizes. Errors are ArgumentException instances whose
' message is a short key.
Imports GalvaRo.Blocks
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Operaciones económicas de bloques: extracción del origen y escritura del resultado
''' como un grupo de bloques nuevo.
''' </summary>
Public NotInheritable Class EconomicBlockOperations
    ''' <summary>
    ''' Lets a caller replace BlockFieldValueReader.Read in Snapshot; an implementation should call
    ''' onValue with each block's x, y and z indexes and the raw field value, and honour the
    ''' cancellation token.
    ''' </summary>
    Public Delegate Sub WeightValueReader(context As BlockDataSourceContext, fieldName As String, onValue As Action(Of Integer, Integer, Integer, Object), cancellation As Threading.CancellationToken)

    ''' <summary>Campo específico de peso económico (priorizado sobre el campo genérico Peso).</summary>
    Public Shared Function WeightField(group As BlockGroup) As BlockFieldDef
        ' Falls back to a case-insensitive "Peso" name only when no field has IsPeso set, and
        ' returns Nothing when neither exists.
        Return If(group.Fields.FirstOrDefault(Function(f) f.IsPeso),
                  group.Fields.FirstOrDefault(Function(f) String.Equals(f.Name, "Peso", StringComparison.OrdinalIgnoreCase)))
    End Function

#Region "Origen"

    ''' <summary>
    ''' Extrae del grupo de bloques <paramref name="index"/> los datos necesarios para el
    ''' algoritmo económico. Si faltan leyes numéricas o peso positivo se lanza
    ''' <see cref="ArgumentException"/> con una clave de mensaje.
    ''' Devuelve la colección con los bloques del grupo (solo activos, o también inactivos
    ''' con <paramref name="includeInactive"/>) en su orden natural. Los pesos que faltan en
    ''' los valores se leen del origen de datos, con <paramref name="readWeights"/> si se indica.
    ''' </summary>
    Public Shared Function Snapshot(project As ProyectoGeom, index As Integer,
                                    Optional cancellation As Threading.CancellationToken = Nothing,
                                    Optional readWeights As WeightValueReader = Nothing,
                                    Optional includeInactive As Boolean = False) As List(Of EconomicBlockInput)
        Dim blocks As List(Of BlockEntity)
        Dim gradeField, weightDef As BlockFieldDef
        Dim context As BlockDataSourceContext
        Dim valueCount As Integer
        ' Group lookup, field checks and the copying of each block's Values all happen under
        ' SyncGeom; reading missing weights from the data source later runs outside the lock.
        SyncLock project.SyncGeom
            ' A deleted group is rejected the same way as an index outside the list.
            If index < 0 OrElse index >= project.Bloques.Groups.Count OrElse
               project.Bloques.Groups(index).Deleted Then
                Throw New ArgumentException("InvalidSource")
            End If
            Dim source = project.Bloques.Groups(index)
            ' The grade is the field named by ColorFieldName, ignoring case; it and the weight
            ' field must be Integer, Double or Boolean and have a non-negative Index.
            gradeField = source.Fields.FirstOrDefault(Function(f) String.Equals(f.Name, source.ColorFieldName, StringComparison.OrdinalIgnoreCase))
            If Not IsNumericField(gradeField) Then Throw New ArgumentException("NoGrade")
            weightDef = WeightField(source)
            If Not IsNumericField(weightDef) Then Throw New ArgumentException("NoWeight")
            context = TryCast(source.DataSourceContext, BlockDataSourceContext)
            ' Highest field Index plus one, so indexes 0, 3 and 5 give 6; Fields cannot be empty
            ' here because the grade field was found in it.
            valueCount = source.Fields.Max(Function(f) f.Index) + 1
            ' ToList runs the query while the lock is held; each entry is the same BlockEntity
            ' instance the manager returned.
            blocks = project.Bloques.GetBlocksOfGroup(index).
                Where(Function(b) includeInactive OrElse b.Active).
                Select(Function(b)
                           cancellation.ThrowIfCancellationRequested()
                           ' Values is replaced by a copy while the lock is held, so the grade and
                           ' weight written later, under the lock again, go into that copy and not
                           ' the array read here.
                           If b.Values IsNot Nothing Then b.Values = CType(b.Values.Clone(), Object())
                           Return b
                       End Function).ToList()
        End SyncLock
        ' EmptySource also covers a group whose blocks are all inactive when includeInactive is
        ' False.
        If blocks.Count = 0 Then Throw New ArgumentException("EmptySource")

        Dim weights(blocks.Count - 1) As Double
        ' Positions of blocks with no weight, grouped by their (Idx, Idy, Idz) key, so one value
        ' read for a key reaches every block sharing it; blocks 2 and 7 both at (4, 1, 0) map to
        ' the list [2, 7].
        Dim missingByKey As New Dictionary(Of (Integer, Integer, Integer), List(Of Integer))
        For i = 0 To blocks.Count - 1
            cancellation.ThrowIfCancellationRequested()
            Dim raw = ValueAt(blocks(i), weightDef.Index)
            If IsMissing(raw) Then
                Dim key = (blocks(i).Idx, blocks(i).Idy, blocks(i).Idz)
                If Not missingByKey.ContainsKey(key) Then missingByKey.Add(key, New List(Of Integer))
                missingByKey(key).Add(i)
            Else
                ' Weights already present are checked at once, so a zero or non-numeric value
                ' fails here before any data source read.
                weights(i) = ReadWeight(raw)
            End If
        Next
        If missingByKey.Count > 0 Then
            ' Without a data source context there is nowhere to read missing weights from.
            If context Is Nothing Then Throw New ArgumentException("MissingWeight")
            Dim read As New HashSet(Of (Integer, Integer, Integer))
            Try
                Dim onValue = Sub(x As Integer, y As Integer, z As Integer, raw As Object)
                                  cancellation.ThrowIfCancellationRequested()
                                  Dim key = (x, y, z)
                                  Dim owner As List(Of Integer) = Nothing
                                  ' Values for keys whose weight was already present, or that are
                                  ' not in the group, are ignored.
                                  If Not missingByKey.TryGetValue(key, owner) Then Return
                                  ' A key delivered a second time is treated as duplicate blocks
                                  ' rather than overwritten.
                                  If Not read.Add(key) Then Throw New ArgumentException("DuplicateBlocks")
                                  Dim value = ReadWeight(raw)
                                  For Each position In owner
                                      weights(position) = value
                                  Next
                              End Sub
                If readWeights Is Nothing Then
                    BlockFieldValueReader.Read(context, weightDef.Name, onValue, Nothing, cancellation)
                Else
                    readWeights(context, weightDef.Name, onValue, cancellation)
                End If
            Catch ex As OperationCanceledException
                Throw
            Catch ex As ArgumentException When ex.Message = "MissingWeight" OrElse ex.Message = "InvalidWeight" OrElse ex.Message = "DuplicateBlocks"
                Throw
            Catch ex As Exception
                Throw New ArgumentException("WeightReadFailed", ex)
            End Try
            ' Every missing key must have been delivered; with three missing keys and two
            ' delivered, 2 differs from 3 and the snapshot fails.
            If read.Count <> missingByKey.Count Then Throw New ArgumentException("MissingWeight")
        End If

        Dim inputs As New List(Of EconomicBlockInput)(blocks.Count)
        For i = 0 To blocks.Count - 1
            cancellation.ThrowIfCancellationRequested()
            Dim block = blocks(i)
            Dim grade = 0.0
            Dim rawGrade = ValueAt(block, gradeField.Index)
            ' A numeric colour value takes precedence over the raw grade field; a block with
            ' neither keeps grade 0.0.
            If block.HasColorValue AndAlso block.ColorTextValue Is Nothing Then
                ' Si el bloque tiene valor numérico de color se usa como ley y se
                ' materializa en Values.
                grade = block.ColorNumericValue
            ElseIf Not IsMissing(rawGrade) Then
                Try
                    grade = Convert.ToDouble(rawGrade, Globalization.CultureInfo.InvariantCulture)
                Catch
                    Throw New ArgumentException("MissingGrade")
                End Try
            End If
            ' NaN or infinity from either path is rejected as a missing grade.
            If Not IsFinite(grade) Then Throw New ArgumentException("MissingGrade")

            ' Se materializan en Values la ley y el peso usados.
            SyncLock project.SyncGeom
                ' The array is grown to valueCount so both indexes fit; Array.Resize keeps
                ' existing entries and pads with Nothing, and the write goes into the copy made in
                ' the first lock.
                Dim values = If(block.Values, Array.Empty(Of Object)())
                If values.Length < valueCount Then Array.Resize(values, valueCount)
                values(gradeField.Index) = grade
                values(weightDef.Index) = weights(i)
                block.Values = values
            End SyncLock
            ' The input keeps a reference to the block itself, alongside the grade and weight just
            ' written into it.
            inputs.Add(New EconomicBlockInput(block, grade, weights(i)))
        Next
        Return inputs
    End Function

    ''' <summary>
    ''' Boolean counts as numeric; a negative Index means the field has no slot in Values.
    ''' </summary>
    Private Shared Function IsNumericField(field As BlockFieldDef) As Boolean
        Return field IsNot Nothing AndAlso field.Index >= 0 AndAlso
               (field.DataType = BlockFieldType.Integer OrElse
                field.DataType = BlockFieldType.Double OrElse
                field.DataType = BlockFieldType.Boolean)
    End Function

    Private Shared Function ValueAt(block As BlockEntity, index As Integer) As Object
        ' Returns Nothing when Values is absent or too short, which IsMissing then treats as a
        ' missing value.
        Return If(block.Values Is Nothing OrElse index >= block.Values.Length, Nothing, block.Values(index))
    End Function

    Private Shared Function IsMissing(value As Object) As Boolean
        ' Blank or whitespace-only strings count as missing, while "0" does not and fails later as
        ' an invalid weight.
        Return value Is Nothing OrElse value Is DBNull.Value OrElse
               (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)))
    End Function
    ''' <summary>
    ''' Converts with the invariant culture, so "12.5" gives 12.5, while "abc", "0" or a negative
    ''' value raise InvalidWeight.
    ''' </summary>
    Private Shared Function ReadWeight(value As Object) As Double
        If IsMissing(value) Then Throw New ArgumentException("MissingWeight")
        Dim result As Double
        Try
            result = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
        Catch
            Throw New ArgumentException("InvalidWeight")
        End Try
        If Not IsFinite(result) OrElse result <= 0 Then Throw New ArgumentException("InvalidWeight")
        Return result
    End Function

#End Region

#Region "Destino"

    ''' <summary>
    ''' Crea un grupo NUEVO con los bloques del resultado (o los de salida de
    ''' <paramref name="population"/>). Los bloques de desecho creados reciben ley cero y su
    ''' tonelaje como peso. Con <paramref name="mining"/> se añaden también las cajas de minado
    ''' en la misma entrada de historial. <paramref name="population"/> aporta los metadatos,
    ''' los campos y los bloques de salida.
    ''' </summary>
    Public Shared Function AddResult(project As ProyectoGeom, source As BlockGroup,
                                     result As EconomicBlockResult, name As String, description As String,
                                     Optional mining As EconomicMiningBoxResult = Nothing,
                                     Optional population As BlockMiningNodePlan = Nothing) As Integer
        If result.Blocks.Count = 0 Then Throw New ArgumentException("EmptyResult")
        SyncLock project.SyncGeom
            Dim manager = project.Bloques
            ' Sizes of every list this method or the mining append may grow, recorded so the Catch
            ' block can truncate each one back.
            Dim groupCount = manager.Groups.Count
            Dim blockCount = manager.Blocks.Count
            Dim drawItemCount = project.DrawItemCount
            Dim triangleGroupCount = project.Triangulos.Groups.Count
            Dim vertexCount = project.Triangulos.Vertices.Count
            Dim triangleCount = project.Triangulos.Triangles.Count
            Try
                Dim names = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
                Dim uniqueName = name : Dim suffix = 2
                ' Appends an increasing suffix until the name is free; with "Pit" and "Pit (2)"
                ' taken, the result is "Pit (3)".
                While names.Contains(uniqueName) : uniqueName = $"{name} ({suffix})" : suffix += 1 : End While
                Dim newGroupIndex = manager.AddGroup(uniqueName, New Point3D(source.OriginX, source.OriginY, source.OriginZ), source.BlockType)
                Dim target = manager.Groups(newGroupIndex)
                target.ColorArgb = source.ColorArgb
                target.Opacity = source.Opacity
                target.DrawSizePercent = source.DrawSizePercent
                target.ColorFieldName = source.ColorFieldName
                target.ColorLegendName = source.ColorLegendName
                ' With a population plan, its metadata supplies origin, fields and data source
                ' context; display settings always come from the source group.
                Dim metadata = If(population?.Metadata, source)
                target.OriginX = metadata.OriginX
                target.OriginY = metadata.OriginY
                target.OriginZ = metadata.OriginZ
                target.Fields = metadata.Fields.Select(Function(f) f.Clone()).ToList()
                target.DataSourceContext = metadata.DataSourceContext

                ' Keyed by block centre; two waste blocks with the same centre make ToDictionary
                ' throw, which triggers the rollback below.
                Dim wasteInputs = result.CreatedWaste.
                                  ToDictionary(Function(b) (b.Block.Center.X, b.Block.Center.Y, b.Block.Center.Z))
                ' Grade and weight slots are located in the source group's fields, not in the
                ' target's cloned fields.
                Dim targetGradeIndex = source.GetFieldIndex(source.ColorFieldName)
                Dim targetWeightField = WeightField(source)
                ' Only checked when waste blocks exist, because only they need these slots.
                If wasteInputs.Count > 0 AndAlso (targetGradeIndex < 0 OrElse targetWeightField Is Nothing) Then Throw New ArgumentException("NoWeight")
                ' When a population plan is given its output blocks are added instead, and the
                ' waste override below is skipped.
                Dim outputBlocks = If(population Is Nothing, result.Blocks, population.Output)
                manager.EnsureBlockCapacity(outputBlocks.Count)
                For Each block In outputBlocks
                    If block.Values IsNot Nothing Then
                        ' Each added block gets its own array, so later edits in the new group do
                        ' not write into the array it was given.
                        block.Values = CType(block.Values.Clone(), Object())
                    End If
                    Dim waste As EconomicBlockInput = Nothing
                    If population Is Nothing AndAlso wasteInputs.TryGetValue((block.Center.X, block.Center.Y, block.Center.Z), waste) Then
                        ' The upper bound is the highest field Index, so a highest index of 5
                        ' gives six slots; all slots except grade and weight stay Nothing.
                        Dim values(source.Fields.Max(Function(f) f.Index)) As Object
                        values(targetGradeIndex) = 0.0
                        values(targetWeightField.Index) = waste.Tonnes
                        block.Values = values
                        block.ColorNumericValue = 0.0
                        block.ColorTextValue = Nothing
                        block.HasColorValue = True
                    End If
                    manager.AddBlockToGroup(newGroupIndex, block)
                Next
                project.EnsureDrawItem(TipoEntidad.Bloque, newGroupIndex)

                ' Ambas adiciones van en una sola entrada de historial.
                Dim addedGroups As New List(Of IEntityGroup) From {target}
                ' Mining boxes are appended to the same group list, so a single undo removes both.
                If mining IsNot Nothing Then addedGroups.AddRange(EconomicMiningBoxOperations.Append(project, source, mining))
                project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, addedGroups, description))
                project.SetSelection({New EntityRef() With {.Tipo = TipoEntidad.Bloque, .GroupIndex = newGroupIndex}})
                project.NotifyProyectoModificado()
                Return newGroupIndex
            Catch
                ' Removes every item added past the recorded sizes in block groups, blocks,
                ' triangle groups, vertices, triangles and draw items, then rethrows the original
                ' exception.
                manager.Groups.RemoveRange(groupCount, manager.Groups.Count - groupCount)
                manager.Blocks.RemoveRange(blockCount, manager.Blocks.Count - blockCount)
                project.Triangulos.Groups.RemoveRange(triangleGroupCount, project.Triangulos.Groups.Count - triangleGroupCount)
                project.Triangulos.Vertices.RemoveRange(vertexCount, project.Triangulos.Vertices.Count - vertexCount)
                project.Triangulos.Triangles.RemoveRange(triangleCount, project.Triangulos.Triangles.Count - triangleCount)
                project.RemoveDrawItemsFrom(drawItemCount)
                Throw
            End Try
        End SyncLock
    End Function

#End Region

End Class
