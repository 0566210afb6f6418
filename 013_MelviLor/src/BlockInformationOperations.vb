' Builds database column descriptions for block fields and applies field-value edits to one
' group's blocks as a clip-blocks command. Each operation takes a group index and an earlier
' snapshot, and first checks that the project, its geometry revision and the group at that index
' still match that snapshot. PrepareUpdate copies the whole block array, rewrites values and
' colour data only for the group's blocks that match the scope, and returns a command holding both
' arrays. CacheFields writes snapshot values into the live blocks, and Detach does so when the
' revision still matches, then unlinks the group's data source.
Imports GalvaRo.Blocks
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Models
Imports GarmeRen
Imports MelviLor.ModeloGeometria.Clipping

Public NotInheritable Class BlockInformationOperations
    ''' <summary>
    ''' Integer fields become Long columns. A field type not in the map throws KeyNotFoundException.
    ''' Every column is nullable, and the key names id, id1, idx, idy and idz, in any letter case,
    ''' are read-only.
    ''' </summary>
    Public Shared Function Column([field] As BlockFieldDef) As DbColumnInfo
        Dim types = New Dictionary(Of BlockFieldType, Type) From {
            {BlockFieldType.Integer, GetType(Long)},
            {BlockFieldType.Single, GetType(Single)},
            {BlockFieldType.Double, GetType(Double)},
            {BlockFieldType.String, GetType(String)},
            {BlockFieldType.Boolean, GetType(Boolean)},
            {BlockFieldType.Date, GetType(Date)}
        }
        Dim item = New DbColumnInfo With {
            .Name = [field].Name,
            .DataType = types([field].DataType),
            .IsNullable = True,
            .IsReadOnly = {"id", "id1", "idx", "idy", "idz"}.Contains([field].Name, StringComparer.OrdinalIgnoreCase)
        }
        Return item
    End Function

    Public Shared Sub CheckCurrent(project As ProyectoGeom, index As Integer, snapshot As BlockReportOperations.SnapshotData)
        ' The group is compared by reference, so an equal but replaced group still counts as
        ' changed. Any failed check throws ArgumentException("ChangedSource").
        If project.IsDisposed OrElse project.GeometryRevision <> snapshot.Revision OrElse index < 0 OrElse index >= project.Bloques.Groups.Count OrElse Not Object.ReferenceEquals(project.Bloques.Groups(index), snapshot.Group) OrElse snapshot.Group.Deleted Then Throw New ArgumentException("ChangedSource")
    End Sub

    Public Shared Function PrepareUpdate(project As ProyectoGeom, index As Integer, snapshot As BlockReportOperations.SnapshotData,
            scope As BlockActivityScope, updates As IReadOnlyList(Of BlockDatabaseFieldUpdate), description As String,
            Optional rowUpdates As IReadOnlyDictionary(Of BlockDatabaseKey, IReadOnlyList(Of BlockDatabaseFieldUpdate)) = Nothing) As ClipBlocksCommand
        CheckCurrent(project, index, snapshot)
        Dim group = snapshot.Group

        ' Two separate copies keep beforeArray unchanged while afterArray is edited, so the
        ' command has both states.
        Dim beforeArray = project.Bloques.Blocks.ToArray
        Dim afterArray = beforeArray.ToArray
        Dim blockIndex = 0
        ' fields lines up with updates by position. Single throws if a column name matches no
        ' field or more than one.
        Dim fields = updates.Select(Function(u) group.Fields.Single(Function(f) f.Name.Equals(u.Column.Name, StringComparison.OrdinalIgnoreCase))).ToArray
        Dim legend = If(String.IsNullOrWhiteSpace(group.ColorLegendName), Nothing, LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, group.ColorLegendName))
        Dim colors = If(legend Is Nothing, Nothing, New LegendColorLookup(legend))
        For i = 0 To afterArray.Length - 1
            If afterArray(i).GroupIndex <> index Then Continue For
            ' blockIndex counts only this group's blocks, so the snapshot must list them in the
            ' same order as the live array.
            Dim block = snapshot.Blocks(blockIndex)
            blockIndex += 1
            If BlockInformation.Matches(block, scope) Then
                ' A per-row list is looked up by Idx/Idy/Idz. A missing key throws, and each list
                ' must be ordered like updates, since entry n is written to fields(n).
                Dim appliedUpdates = If(rowUpdates Is Nothing, updates, rowUpdates(New BlockDatabaseKey(block.Idx, block.Idy, block.Idz)))
                Dim currentValues = block.Values
                ' The length is the larger of the current length and the highest updated index
                ' plus one. For example, 3 current values and field indexes 1 and 5 give 6 slots,
                ' the last three Nothing until set. An empty updates list makes Max throw.
                Dim values(Math.Max(If(currentValues Is Nothing, 0, currentValues.Length), fields.Max(Function(f) f.Index) + 1) - 1) As Object
                If currentValues IsNot Nothing Then Array.Copy(currentValues, values, currentValues.Length)
                For column As Integer = 0 To appliedUpdates.Count - 1
                    Dim field = fields(column)
                    Dim value = appliedUpdates(column).Value
                    values(field.Index) = value
                    ' Editing the colour field resets the colour state and then rebuilds it from
                    ' the new value.
                    If field.Name.Equals(group.ColorFieldName, StringComparison.OrdinalIgnoreCase) Then
                        block.HasColorValue = value IsNot Nothing AndAlso Not value Is DBNull.Value
                        block.ColorTextValue = Nothing
                        block.ColorNumericValue = 0
                        If block.HasColorValue Then
                            If BlockFieldFilter.IsNumeric(field) Then
                                block.ColorNumericValue = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
                            Else
                                block.ColorTextValue = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                            End If
                        End If
                        ' With a legend loaded, a null or DBNull value takes the legend's null
                        ' colour. Otherwise the numeric or text lookup picks the colour according
                        ' to the field type.
                        If colors IsNot Nothing Then block.ColorArgb = If(Not block.HasColorValue, legend.NullColor, If(BlockFieldFilter.IsNumeric(field), colors.Numeric(block.ColorNumericValue), colors.Text(block.ColorTextValue)))
                    End If
                Next
                block.Values = values
            End If
            afterArray(i) = block
        Next
        Return New ClipBlocksCommand(project, beforeArray, afterArray, description, group, group.Fields.Select(Function(f) f.Clone).ToList, group.Fields.Select(Function(f) f.Clone).ToList)
    End Function

    Public Shared Sub CacheFields(project As ProyectoGeom, index As Integer, snapshot As BlockReportOperations.SnapshotData)
        CheckCurrent(project, index, snapshot)
        Dim blockIndex = 0
        For i = 0 To project.Bloques.Blocks.Count - 1
            If project.Bloques.Blocks(i).GroupIndex <> index Then Continue For
            Dim block = project.Bloques.Blocks(i)
            ' Values are taken by position among the group's blocks, as in PrepareUpdate.
            block.Values = snapshot.Blocks(blockIndex).Values
            blockIndex += 1
            project.Bloques.Blocks(i) = block
        Next
    End Sub

    Public Shared Sub Detach(project As ProyectoGeom, index As Integer, snapshot As BlockReportOperations.SnapshotData)
        ' The cache is skipped once the revision has moved, but the group is still unlinked.
        If Not project.IsDisposed AndAlso project.GeometryRevision = snapshot.Revision Then CacheFields(project, index, snapshot)
        snapshot.Group.DataSourceContext = Nothing
        snapshot.Group.ColorFieldHasStatistics = False
        If Not project.IsDisposed Then project.NotifyProyectoModificado()
    End Sub
End Class
