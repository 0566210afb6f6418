' Removes blocks from one block group against a triangle mesh group, and can store a per-block
' fraction field, in two phases. Capture, under the project's geometry lock, records the group and
' mesh references, the whole block list, the group's blocks, the mesh faces, the field definitions
' as JSON and copies of each block's value arrays. The caller computes a BlockT3FilterResult from
' that snapshot. Apply, again under the lock, throws ChangedSource if any recorded part differs,
' then builds the new block list and runs it as one ClipBlocksCommand.
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GarmeRen
Imports MelviLor.ModeloGeometria.Clipping

Public NotInheritable Class BlockT3Operations
    ''' <summary>
    ''' Holds everything Apply compares against; the order of Blocks is the order that the remove
    ''' mask and the fractions are indexed by.
    ''' </summary>
    Public Class SnapshotData
        Public Property BlockIndex As Integer
        Public Property MeshIndex As Integer
        Public Property BlockGroup As BlockGroup
        Public Property MeshGroup As TriangleGroup
        Public Property Before As BlockEntity()
        Public Property Blocks As BlockEntity()
        Public Property Mesh As ProjectionFace()
        Public Property FieldsJson As String
        Public Property Values As Object()()
    End Class

    ''' <summary>
    ''' Returns indices of groups of the given kind that are visible, not deleted and hold at least
    ''' one element; a null or disposed project gives an empty list rather than an error.
    ''' </summary>
    Public Shared Function Sources(ByVal project As ProyectoGeom, ByVal kind As TipoEntidad) As List(Of Integer)
        If project Is Nothing OrElse project.IsDisposed Then Return New List(Of Integer)()
        Return Enumerable.Range(0, project.GetGroups(kind).Count) _
            .Where(Function(i) project.GetGroup(kind, i).Visible AndAlso Not project.GetGroup(kind, i).Deleted AndAlso
                   If(kind = TipoEntidad.Bloque, project.Bloques.Groups(i).Count, project.Triangulos.Groups(i).Count) > 0) _
            .ToList()
    End Function

    Public Shared Function Capture(ByVal project As ProyectoGeom, ByVal blocks As Integer, ByVal mesh As Integer) As SnapshotData
        SyncLock project.SyncGeom
            ' Both indices must be current sources, so a hidden, deleted or empty group cannot be
            ' captured.
            If Not Sources(project, TipoEntidad.Bloque).Contains(blocks) OrElse
               Not Sources(project, TipoEntidad.Triangulo).Contains(mesh) Then Throw New ArgumentException("InvalidSource")
            Dim snapshot = New SnapshotData With {
            .BlockIndex = blocks, .MeshIndex = mesh, .BlockGroup = project.Bloques.Groups(blocks),
            .MeshGroup = project.Triangulos.Groups(mesh), .Before = project.Bloques.Blocks.ToArray(),
            .Blocks = project.Bloques.GetBlocksOfGroup(blocks).ToArray()}
            snapshot.Mesh = ClosedTriangleVolumeOperations.Capture(project, New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = mesh})
            snapshot.FieldsJson = JsonSerializer.Serialize(project.Bloques.Groups(blocks).Fields)
            ' Value arrays are shallow-cloned so that later in-place edits to a block's values
            ' show up as a difference in Apply; a block with no values stores Nothing.
            snapshot.Values = project.Bloques.GetBlocksOfGroup(blocks).Select(Function(block) TryCast(block.Values?.Clone(), Object())).ToArray()
            Return snapshot
        End SyncLock
    End Function

    Public Shared Function Apply(ByVal project As ProyectoGeom, ByVal snapshot As SnapshotData, ByVal result As BlockT3FilterResult, ByVal description As String,
                                 Optional ByVal fractions As Double?() = Nothing, Optional ByVal fieldName As String = "FRACCION_T3",
                                 Optional ByVal region As BlockT3Region = BlockT3Region.All,
                                 Optional ByVal subdivisions As Integer = 10,
                                 Optional ByVal asPercentage As Boolean = False) As Integer
        SyncLock project.SyncGeom
            ' The reference checks catch a group replaced at the same index, and the whole-list
            ' comparison catches any block added, removed or changed in the project since Capture.
            If Not Sources(project, TipoEntidad.Bloque).Contains(snapshot.BlockIndex) OrElse
               Not Sources(project, TipoEntidad.Triangulo).Contains(snapshot.MeshIndex) OrElse
               Not ReferenceEquals(project.Bloques.Groups(snapshot.BlockIndex), snapshot.BlockGroup) OrElse
               Not ReferenceEquals(project.Triangulos.Groups(snapshot.MeshIndex), snapshot.MeshGroup) OrElse
               Not project.Bloques.Blocks.SequenceEqual(snapshot.Before) Then Throw New ArgumentException("ChangedSource")
            If Not ClosedTriangleVolumeOperations.Capture(project, New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = snapshot.MeshIndex}).SequenceEqual(snapshot.Mesh) OrElse
               result.Remove.Length <> snapshot.Blocks.Length Then Throw New ArgumentException("ChangedSource")
            ' Comparing serialized JSON catches any field definition change; values are compared
            ' block by block, with Nothing treated as an empty array on both sides.
            If snapshot.FieldsJson <> JsonSerializer.Serialize(snapshot.BlockGroup.Fields) OrElse
               project.Bloques.GetBlocksOfGroup(snapshot.BlockIndex).Where(Function(block, i) Not If(block.Values, Array.Empty(Of Object)()).SequenceEqual(If(snapshot.Values(i), Array.Empty(Of Object)()))).Any() Then Throw New ArgumentException("ChangedSource")

            ' Edits go to a fresh copy of the definitions, so the group's own field list is not
            ' changed here.
            Dim fields = JsonSerializer.Deserialize(Of List(Of BlockFieldDef))(snapshot.FieldsJson)
            Dim field As BlockFieldDef = Nothing
            If fractions IsNot Nothing Then
                ' Each fraction lines up with a captured block; Nothing leaves that block's value
                ' empty, and any given value must be finite and between 0 and 1.
                If fractions.Length <> snapshot.Blocks.Length OrElse fractions.Any(Function(v) v.HasValue AndAlso
                   (Not IsFinite(v.Value) OrElse v.Value < 0.0# OrElse v.Value > 1.0#)) Then Throw New ArgumentException("InvalidFractions")
                fieldName = fieldName.Trim()
                ' A letter followed by up to 62 letters, digits or underscores, so names are 1 to
                ' 63 characters long.
                If Not Regex.IsMatch(fieldName, "^[A-Za-z][A-Za-z0-9_]{0,62}$") Then Throw New ArgumentException("InvalidFieldName")
                field = fields.FirstOrDefault(Function(f) String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase))
                ' An existing field is reused only if this same calculation produced it as a
                ' Double, which lets a rerun overwrite its own results.
                If field IsNot Nothing AndAlso (field.CalculationMethod <> "T3ColumnQuadrature" OrElse field.DataType <> BlockFieldType.Double) Then Throw New ArgumentException("FieldExists")
                If field Is Nothing Then
                    ' The new slot lies past both the highest defined field index and the longest
                    ' value array, e.g. fields at indices 0 to 3 and a block with 6 values give
                    ' index 6.
                    Dim index = Math.Max(fields.Select(Function(f) f.Index + 1).DefaultIfEmpty(0).Max(),
                                         snapshot.Blocks.Select(Function(b) If(b.Values Is Nothing, 0, b.Values.Length)).DefaultIfEmpty(0).Max())
                    field = New BlockFieldDef With {.Index = index, .Name = fieldName, .DataType = BlockFieldType.Double}
                    fields.Add(field)
                End If
                field.CalculationSource = snapshot.MeshGroup.Name
                field.CalculationRegion = region.ToString()
                field.CalculationMethod = "T3ColumnQuadrature"
                field.CalculationSubdivisions = subdivisions
                field.CalculationUtc = Date.UtcNow.ToString("O", Globalization.CultureInfo.InvariantCulture)
                field.DisplayAsPercentage = asPercentage
            End If
            If result.Removed = 0 AndAlso fractions Is Nothing Then Return 0

            Dim target = New List(Of BlockEntity)(snapshot.Before.Length - result.Removed)
            Dim removeIndex = 0
            ' Walks the full list in order, keeping other groups' blocks and counting this group's
            ' blocks with removeIndex, which indexes both result.Remove and fractions.
            For Each block In snapshot.Before
                If block.GroupIndex <> snapshot.BlockIndex Then target.Add(block) : Continue For
                If Not result.Remove(removeIndex) Then
                    If field IsNot Nothing Then
                        ' An upper bound of max(field.Index, length - 1) keeps all old values and
                        ' fits the field, e.g. index 5 with 3 values gives a 6-slot array with
                        ' slots 3 and 4 left Nothing.
                        Dim values = New Object(Math.Max(field.Index, If(block.Values Is Nothing, 0, block.Values.Length) - 1)) {}
                        If block.Values IsNot Nothing Then Array.Copy(block.Values, values, block.Values.Length)
                        values(field.Index) = If(fractions(removeIndex).HasValue, CObj(fractions(removeIndex).Value), Nothing)
                        block.Values = values
                        ' When the group is coloured by this field, the block's colour value is
                        ' taken from the fraction, and a missing fraction clears HasColorValue.
                        If String.Equals(snapshot.BlockGroup.ColorFieldName, fieldName, StringComparison.OrdinalIgnoreCase) Then
                            block.HasColorValue = fractions(removeIndex).HasValue
                            block.ColorNumericValue = fractions(removeIndex).GetValueOrDefault()
                            block.ColorTextValue = Nothing
                        End If
                    End If
                    target.Add(block)
                End If
                removeIndex += 1
            Next
            ' Catches a mismatch between the number of group blocks found in Before and the length
            ' of the remove mask.
            If removeIndex <> result.Remove.Length Then Throw New ArgumentException("ChangedSource")
            ' The group is passed only when a field was written, together with the original
            ' definitions read again from the snapshot JSON and the edited list.
            project.EjecutarComando(New ClipBlocksCommand(project, snapshot.Before, target, description, If(field Is Nothing, Nothing, snapshot.BlockGroup), JsonSerializer.Deserialize(Of List(Of BlockFieldDef))(snapshot.FieldsJson), fields))
            Return result.Removed
        End SyncLock
    End Function

End Class
