' Filters the blocks of one group by a field value in three stages. Capture takes a consistent
' snapshot under SyncGeom; Calculate, CalculateText or GetValues then work on that snapshot
' outside the lock; Apply or Deactivate write the outcome back. Before filtering, ResolveBlocks
' fills each block's missing field value, either from the group's color data or by streaming
' values from the data-source context keyed by block grid indices. Apply and Deactivate first
' check that the group, the project's block list, the field definitions and each block's values
' still match the snapshot, throwing ChangedSource otherwise. They then either remove the flagged
' blocks through a ClipBlocksCommand or deactivate them through a UnitActivityCommand.
Imports System.Threading
Imports GalvaRo.Blocks
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class BlockFieldFilterOperations

    ''' <summary>
    ''' Callback-style source reader: an implementation calls onValue with a block's x, y, z indices
    ''' and its raw value, and ResolveBlocks accepts each index triple at most once; when supplied,
    ''' it replaces BlockFieldValueReader.Read.
    ''' </summary>
    Public Delegate Sub FieldValueReader(ByVal context As BlockDataSourceContext, ByVal fieldName As String, ByVal onValue As Action(Of Integer, Integer, Integer, Object), ByVal cancellation As CancellationToken)

    ''' <summary>
    ''' Holds the state taken by Capture and checked by ApplyMatches: Before holds the project's
    ''' whole block list, Blocks holds only this group's blocks, and FieldsJson holds the serialized
    ''' field definitions used to detect later edits.
    ''' </summary>
    Public Class SnapshotData
        Public Property GroupIndex As Integer
        Public Property Group As BlockGroup
        Public Property Before As BlockEntity()
        Public Property Blocks As BlockEntity()
        Public Property FieldsJson As String
        Public Property FieldIndex As Integer
        Public Property Field As BlockFieldDef
        Public Property Context As BlockDataSourceContext
        Public Property ColorFieldName As String
    End Class

    ' Captura bajo bloqueo una instantanea del grupo, de sus bloques y del campo a filtrar.
    Public Shared Function Capture(ByVal project As ProyectoGeom, ByVal groupIndex As Integer, ByVal fieldIndex As Integer) As SnapshotData
        SyncLock project.SyncGeom
            If Not BlockT3Operations.Sources(project, TipoEntidad.Bloque).Contains(groupIndex) Then
                Throw New ArgumentException("InvalidSource")
            End If
            Dim group = project.Bloques.Groups(groupIndex)
            ' The field must exist in the group and pass BlockFieldFilter.IsFilterable; otherwise
            ' InvalidField is thrown before anything is copied.
            If Not group.Fields.Any(Function(f As BlockFieldDef) f.Index = fieldIndex AndAlso BlockFieldFilter.IsFilterable(f)) Then
                Throw New ArgumentException("InvalidField")
            End If
            Dim blocks = project.Bloques.GetBlocksOfGroup(groupIndex) _
                .Select(Function(b)
                            ' Cloning the Values array keeps the snapshot's arrays apart from the
                            ' ones read at capture, so later writes into one don't show up in the
                            ' other.
                            If b.Values IsNot Nothing Then b.Values = DirectCast(b.Values.Clone(), Object())
                            Return b
                        End Function).ToArray()
            Dim snapshot = New SnapshotData() With {
                .GroupIndex = groupIndex,
                .Group = group,
                .Before = project.Bloques.Blocks.ToArray(),
                .Blocks = blocks,
                .FieldIndex = fieldIndex,
                .Field = group.Fields.First(Function(f As BlockFieldDef) f.Index = fieldIndex).Clone(),
                .Context = TryCast(group.DataSourceContext, BlockDataSourceContext),
                .ColorFieldName = group.ColorFieldName,
                .FieldsJson = Text.Json.JsonSerializer.Serialize(group.Fields)}
            Return snapshot
        End SyncLock
    End Function

    Public Shared Function Calculate(ByVal snapshot As SnapshotData, ByVal comparison As BlockFieldComparison, ByVal threshold As Double, Optional ByVal cancellation As CancellationToken = Nothing, Optional ByVal readValues As FieldValueReader = Nothing) As BlockFieldFilterResult
        ' ResolveBlocks works on a fresh copy of the snapshot's block array on each call, so the
        ' same snapshot can be reused for another comparison.
        Return BlockFieldFilter.Calculate(ResolveBlocks(snapshot, cancellation, readValues), snapshot.FieldIndex, comparison, threshold, cancellation)
    End Function

    ' Variante de texto de Calculate. Reutiliza los mismos valores leidos del origen.
    Public Shared Function CalculateText(ByVal snapshot As SnapshotData, ByVal comparison As BlockTextComparison, ByVal threshold As String, Optional ByVal cancellation As CancellationToken = Nothing, Optional ByVal readValues As FieldValueReader = Nothing) As BlockFieldFilterResult
        Return BlockFieldFilter.CalculateText(ResolveBlocks(snapshot, cancellation, readValues), snapshot.FieldIndex, comparison, threshold, cancellation)
    End Function

    Public Shared Function GetValues(ByVal snapshot As SnapshotData, Optional ByVal cancellation As CancellationToken = Nothing, Optional ByVal readValues As FieldValueReader = Nothing) As BlockFieldValues
        Return BlockFieldFilter.DistinctValues(ResolveBlocks(snapshot, cancellation, readValues), snapshot.Field, cancellation, 1000)
    End Function

    Private Shared Function ResolveBlocks(ByVal snapshot As SnapshotData, ByVal cancellation As CancellationToken, ByVal readValues As FieldValueReader) As BlockEntity()
        Dim blocks = DirectCast(snapshot.Blocks.Clone(), BlockEntity())
        Dim pending As New Dictionary(Of (Integer, Integer, Integer), List(Of Integer))()
        For i = 0 To blocks.Length - 1
            cancellation.ThrowIfCancellationRequested()
            Dim block = blocks(i)
            ' Each block gets its own clone of its Values array before it is filled; a block with
            ' no values starts from an empty array.
            Dim values = If(block.Values Is Nothing, Array.Empty(Of Object)(), DirectCast(block.Values.Clone(), Object()))
            Dim value = If(snapshot.FieldIndex < values.Length, values(snapshot.FieldIndex), Nothing)
            ' A value counts as missing when it is Nothing, DBNull or, for non-Html fields, a
            ' blank string; Html fields keep blank text as a real value.
            If value Is Nothing OrElse value Is DBNull.Value OrElse (snapshot.Field.DataType <> BlockFieldType.Html AndAlso TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value))) Then
                ' For the group's color field, the block's own color value is used: text for Html
                ' fields; for other fields, the text when present and the numeric color otherwise.
                If String.Equals(snapshot.Field.Name, snapshot.ColorFieldName, StringComparison.OrdinalIgnoreCase) AndAlso block.HasColorValue Then
                    ' Cabecera de color del grupo con valor escalar.
                    value = If(snapshot.Field.DataType = BlockFieldType.Html, block.ColorTextValue, If(block.ColorTextValue Is Nothing, CObj(block.ColorNumericValue), block.ColorTextValue))
                ElseIf snapshot.Context IsNot Nothing AndAlso String.IsNullOrEmpty(snapshot.Field.CalculationSource) Then
                    ' Queued only when a data-source context exists and the field has no
                    ' CalculationSource, otherwise the value stays missing; blocks sharing one
                    ' (Idx, Idy, Idz) triple all receive the single value read for it.
                    Dim point = (block.Idx, block.Idy, block.Idz)
                    If Not pending.ContainsKey(point) Then
                        pending.Add(point, New List(Of Integer)())
                    End If
                    pending(point).Add(i)
                End If
            End If
            ' Growing the array guarantees that FieldIndex is a valid slot, which the onValue
            ' callback relies on when it writes read values; with FieldIndex 5 and three values,
            ' the array becomes six long and the new slots are Nothing.
            If values.Length <= snapshot.FieldIndex Then
                Array.Resize(values, snapshot.FieldIndex + 1)
            End If
            values(snapshot.FieldIndex) = value
            block.Values = values
            blocks(i) = block
        Next
        If pending.Count > 0 Then
            Dim found As New HashSet(Of (Integer, Integer, Integer))()
            ' Values for triples that were not queued are ignored; a queued triple delivered a
            ' second time throws, because two source values would claim the same block position.
            Dim onValue As Action(Of Integer, Integer, Integer, Object) = Sub(x, y, z, raw)
                                                                              cancellation.ThrowIfCancellationRequested()
                                                                              Dim point = (x, y, z)
                                                                              Dim matches As List(Of Integer) = Nothing
                                                                              If pending.TryGetValue(point, matches) Then
                                                                                  If Not found.Add(point) Then
                                                                                      Throw New InvalidOperationException("Duplicate block indices in source.")
                                                                                  End If
                                                                                  For Each index In matches
                                                                                      blocks(index).Values(snapshot.FieldIndex) = raw
                                                                                  Next
                                                                              End If
                                                                          End Sub
            If readValues Is Nothing Then
                BlockFieldValueReader.Read(snapshot.Context, snapshot.Field.Name, onValue, Nothing, cancellation)
            Else
                readValues.Invoke(snapshot.Context, snapshot.Field.Name, onValue, cancellation)
            End If
            ' Every queued triple must have been delivered; any left unread fails the whole
            ' resolution instead of filtering with gaps.
            If found.Count <> pending.Count Then Throw New InvalidOperationException("Some block values could not be read from the source.")
        End If
        Return blocks
    End Function

    ''' <summary>
    ''' Apply removes the flagged blocks and Deactivate only switches them off; both return how many
    ''' blocks were affected, 0 when nothing changed.
    ''' </summary>
    Public Shared Function Apply(ByVal project As ProyectoGeom, ByVal snapshot As SnapshotData, ByVal result As BlockFieldFilterResult, ByVal description As String) As Integer
        Return ApplyMatches(project, snapshot, result, description, False)
    End Function

    Public Shared Function Deactivate(ByVal project As ProyectoGeom, ByVal snapshot As SnapshotData, ByVal result As BlockFieldFilterResult, ByVal description As String) As Integer
        Return ApplyMatches(project, snapshot, result, description, True)
    End Function

    Private Shared Function ApplyMatches(ByVal project As ProyectoGeom, ByVal snapshot As SnapshotData, ByVal result As BlockFieldFilterResult, ByVal description As String, ByVal onlyDeactivate As Boolean) As Integer
        SyncLock project.SyncGeom
            ' Guards against changes since Capture: the group must still be a source and the same
            ' object, the project's block list must equal Before, the field definitions must
            ' serialize identically, and the result must have one flag per snapshot block.
            If Not BlockT3Operations.Sources(project, TipoEntidad.Bloque).Contains(snapshot.GroupIndex) OrElse Not Object.ReferenceEquals(project.Bloques.Groups(snapshot.GroupIndex), snapshot.Group) OrElse Not project.Bloques.Blocks.SequenceEqual(snapshot.Before) OrElse snapshot.FieldsJson <> Text.Json.JsonSerializer.Serialize(snapshot.Group.Fields) OrElse result.Remove.Length <> snapshot.Blocks.Length Then Throw New ArgumentException("ChangedSource")
            Dim liveBlocks = project.Bloques.GetBlocksOfGroup(snapshot.GroupIndex).ToArray()
            ' Values are compared position by position with the snapshot, so the group's blocks
            ' must come back in the same order as at Capture.
            For i = 0 To liveBlocks.Length - 1
                If Not If(liveBlocks(i).Values, Array.Empty(Of Object)()).SequenceEqual(If(snapshot.Blocks(i).Values, Array.Empty(Of Object)())) Then Throw New ArgumentException("ChangedSource")
            Next
            If onlyDeactivate Then
                ' Solo desactiva bloques activos del grupo.
                Dim changes As New List(Of ValueTuple(Of Integer, Boolean))()
                Dim matchIndex As Integer = 0
                ' result.Remove is indexed by position within the group, while changes needs
                ' positions in the whole list, so matchIndex counts group blocks only. With Before
                ' = [g0, g1, g1, g0, g1] for group 1 and Remove = [F, T, T], positions 2 and 4 are
                ' queued if those blocks are active.
                For i = 0 To snapshot.Before.Length - 1
                    Dim block = snapshot.Before(i)
                    If block.GroupIndex = snapshot.GroupIndex Then
                        If result.Remove(matchIndex) AndAlso block.Active Then changes.Add(New ValueTuple(Of Integer, Boolean)(i, True))
                        matchIndex += 1
                    End If
                Next
                ' When no flagged block is active, no command is executed and 0 is returned.
                If changes.Count = 0 Then Return 0
                project.EjecutarComando(New UnitActivityCommand(project, changes, New List(Of ValueTuple(Of Sondeo, Boolean))(), New List(Of ValueTuple(Of CapaEntity, Boolean))(), True, description, Nothing))
                Return changes.Count
            End If
            ' Counts the flagged blocks; with none flagged, the project is left untouched.
            Dim removed = result.Remove.Count(Function(value As Boolean) value)
            If removed = 0 Then Return 0
            Dim survivors As New List(Of BlockEntity)(snapshot.Before.Length - removed)
            Dim before = 0
            ' Rebuilds the full block list in its original order, keeping other groups' blocks and
            ' this group's unflagged ones; with five blocks in Before, three of them in the group,
            ' and Remove = [T, F, T], three survivors remain and 2 is returned.
            For Each block In snapshot.Before
                If block.GroupIndex <> snapshot.GroupIndex Then
                    survivors.Add(block)
                Else
                    If Not result.Remove(before) Then survivors.Add(block)
                    before += 1
                End If
            Next
            ' The same captured definitions are passed as both the before and the after fields,
            ' since removing blocks leaves the fields unchanged.
            Dim fieldsBefore = Text.Json.JsonSerializer.Deserialize(Of System.Collections.Generic.List(Of BlockFieldDef))(snapshot.FieldsJson)
            project.EjecutarComando(New MelviLor.ModeloGeometria.Clipping.ClipBlocksCommand(project, snapshot.Before, survivors, description, snapshot.Group, fieldsBefore, fieldsBefore))
            Return removed
        End SyncLock
    End Function

End Class
