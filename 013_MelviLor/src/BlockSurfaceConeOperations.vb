' Reads block groups from a project and writes a cone result back as a new group. Sources lists
' the usable group indices. Snapshot copies one group's blocks under the project's geometry lock.
' AddResult creates a uniquely named group that inherits the source group's settings, adds the
' result and ore blocks, then records a command, sets the selection and sends a notification. If
' any step fails, the collections are cut back to their earlier sizes.
Imports GalvaRo.Blocks
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class BlockSurfaceConeOperations

    Public Shared Function Sources(project As ProyectoGeom) As List(Of Integer)
        ' A null or disposed project yields an empty list rather than an exception.
        If project Is Nothing OrElse project.IsDisposed Then Return New List(Of Integer)
        Return Enumerable.Range(0, project.Bloques.Groups.Count).
            Where(Function(i) Not project.Bloques.Groups(i).Deleted AndAlso
                  project.Bloques.Groups(i).Visible AndAlso project.Bloques.Groups(i).Count > 0).ToList()
    End Function

    Public Shared Function Snapshot(project As ProyectoGeom, index As Integer,
                                    Optional includeValues As Boolean = False) As BlockEntity()
        ' The index is checked against Sources inside the lock, so the group cannot change between
        ' the check and the read.
        SyncLock project.SyncGeom
            If Not Sources(project).Contains(index) Then Throw New ArgumentException("EmptySource")
            Return project.Bloques.GetBlocksOfGroup(index).Select(Function(b)
                ' Each returned block has Values replaced by a cloned array when includeValues is
                ' set and values exist, and by Nothing otherwise.
                b.Values = If(includeValues AndAlso b.Values IsNot Nothing, CType(b.Values.Clone(), Object()), Nothing) : Return b
            End Function).ToArray()
        End SyncLock
    End Function

    Public Shared Function AddResult(project As ProyectoGeom, source As BlockGroup, result As BlockConeResult,
                                     name As String, description As String,
                                     Optional modelColorArgb As Integer? = Nothing,
                                     Optional includeOre As IEnumerable(Of BlockEntity) = Nothing) As Integer
        ' Only active ore blocks are added, and the call fails when neither the result nor the ore
        ' has any blocks.
        Dim oreBlocks = If(includeOre, Enumerable.Empty(Of BlockEntity)()).Where(Function(b) b.Active).ToArray()
        If project.IsDisposed OrElse (result.Blocks.Count = 0 AndAlso oreBlocks.Length = 0) _
            Then Throw New ArgumentException("EmptyResult")
        Dim manager = project.Bloques
        ' These counts mark the rollback point that the Catch block trims back to.
        Dim groupCount = manager.Groups.Count
        Dim blockCount = manager.Blocks.Count
        Dim drawCount = project.DrawItemCount

        Try
            Dim names = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            ' The name match ignores case. If "Cone" exists, the loop tries "Cone (2)", then "Cone
            ' (3)", until it finds a free name.
            Dim resultName = name, suffix = 2
            While names.Contains(resultName)
                resultName = name & " (" & suffix & ")" : suffix += 1
            End While

            Dim index = manager.AddGroup(resultName, New Point3D(source.OriginX, source.OriginY, source.OriginZ),
                                         source.BlockType)
            Dim group = manager.Groups(index)
            group.ColorArgb = If(modelColorArgb, Drawing.Color.Gray.ToArgb())
            group.Opacity = source.Opacity
            group.DrawSizePercent = source.DrawSizePercent
            group.Fields = source.Fields.Select(Function(f) f.Clone()).ToList()
            group.ColorFieldName = source.ColorFieldName
            group.ColorLegendName = source.ColorLegendName
            ' A JSON round trip gives the new group its own copy of the context, separate from the
            ' source group's object.
            If TypeOf source.DataSourceContext Is BlockDataSourceContext Then _
                group.DataSourceContext = System.Text.Json.JsonSerializer.Deserialize(Of BlockDataSourceContext)(
                    System.Text.Json.JsonSerializer.Serialize(CType(source.DataSourceContext, BlockDataSourceContext)))

            manager.EnsureBlockCapacity(result.Blocks.Count + oreBlocks.Length)
            ' The incoming block objects themselves are changed before adding: their Values are
            ' swapped for clones, and their colour is overwritten when a model colour is given.
            For Each block In result.Blocks.Concat(oreBlocks)
                If block.Values IsNot Nothing Then block.Values = CType(block.Values.Clone(), Object())
                If modelColorArgb.HasValue Then block.ColorArgb = modelColorArgb.Value
                manager.AddBlockToGroup(index, block)
            Next

            project.EnsureDrawItem(TipoEntidad.Bloque, index)
            project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, New IEntityGroup() {group}, description))
            project.SetSelection(New EntityRef() {New EntityRef With {.Tipo = TipoEntidad.Bloque, .GroupIndex = index}})
            project.NotifyProyectoModificado()
            Return index
        Catch
            ' Removes everything appended past the recorded counts, including a partly filled
            ' group, then rethrows the original exception.
            manager.Groups.RemoveRange(groupCount, manager.Groups.Count - groupCount)
            manager.Blocks.RemoveRange(blockCount, manager.Blocks.Count - blockCount)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try
    End Function

End Class
