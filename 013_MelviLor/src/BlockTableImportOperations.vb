' Imports a parsed block table as a new group of the project's block manager and records it for
' undo. Input checks run before the geometry lock. Inside the lock, the method creates a uniquely
' named group, fills it by adopting the imported list outright or by appending copies, then
' registers the draw item, an executed AddEntitiesCommand and the selection. A failure inside the
' lock rolls back the added groups, blocks and draw items and rethrows.
Imports System.IO.Path
Imports System.Text.Json
Imports GalvaRo.Blocks
Imports GarmeRen

Public NotInheritable Class BlockTableImportOperations

    '''<summary>Appends a validated block list to the active block manager/project model.</summary>
    Public Shared Function Add(ByVal project As ProyectoGeom, ByVal result As BlockImportResult, ByVal settings As BlockImportSettings,
                               ByVal source As String, ByVal metadataPath As String, ByVal metadata As BlockImportMetadata,
                               ByVal description As String, Optional ByVal takeOwnership As Boolean = False) As Integer
        If project Is Nothing OrElse project.IsDisposed Then Throw New ObjectDisposedException("project")
        ' An import needs at least one block, and rows that failed parsing are tolerated only when
        ' the settings allow skipping them.
        If result.Blocks.Count = 0 OrElse (result.InvalidRows > 0 AndAlso Not settings.SkipInvalid) Then Throw New ArgumentException("InvalidRows")
        ' At least one field must be flagged IsPeso and at least one IsLito.
        If Not result.Fields.Any(Function(f) f.IsPeso) OrElse Not result.Fields.Any(Function(f) f.IsLito) Then Throw New ArgumentException("RequiredModelFields")
        ' Provenance of the import, stored on the group as JSON text.
        Dim info = JsonSerializer.Serialize(New With {.DataFile = source,
                                                       .MetadataFile = metadataPath,
                                                       .Grid = settings,
                                                       .AppliedOrigin = result.Origin,
                                                       .AppliedSize = result.Size,
                                                       .IrregularAxes = result.ReindexedAxes,
                                                       .IgnoredRows = result.InvalidRows,
                                                       .Metadata = metadata.Properties,
                                                       .FieldInformation = metadata.Fields})
        SyncLock project.SyncGeom
            ' These counts and the list reference are the state the Catch block restores.
            Dim manager = project.Bloques, groups = manager.Groups.Count, previousCount = manager.Blocks.Count, dimension = project.DrawItemCount
            Dim previousBlocks = manager.Blocks
            Try
                Dim names = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
                Dim baseName = If(String.IsNullOrWhiteSpace(settings.Name), GetFileNameWithoutExtension(source), settings.Name.Trim())
                Dim group = baseName
                Dim suffix = 2
                ' Names are compared ignoring case; e.g. with "Model" and "Model (2)" taken, the
                ' group becomes "Model (3)".
                While names.Contains(group)
                    group = baseName & " (" & suffix & ")"
                    suffix += 1
                End While
                Dim index = manager.AddGroup(group, New Point3D(result.Origin(0), result.Origin(1), result.Origin(2)), 1)
                Dim entity = manager.Groups(index)
                entity.Description = settings.Description
                entity.ImportInformation = info
                entity.Fields = result.Fields.Select(Function(f) f.Clone()).ToList()
                ' With ownership and an empty manager, the imported list becomes the manager's
                ' list without copying; each element is read, changed and written back to set its
                ' group and colour.
                If takeOwnership AndAlso previousCount = 0 Then
                    manager.Blocks = result.Blocks
                    For i = 0 To manager.Blocks.Count - 1
                        Dim b = manager.Blocks(i) : b.GroupIndex = index : b.ColorArgb = entity.ColorArgb : manager.Blocks(i) = b
                    Next
                    entity.StartIndex = 0 : entity.Count = manager.Blocks.Count
                Else
                    ' Otherwise blocks are appended one by one, and their value arrays are cloned
                    ' unless the caller handed them over.
                    manager.EnsureBlockCapacity(result.Blocks.Count)
                    For Each block In result.Blocks
                        If Not takeOwnership AndAlso block.Values IsNot Nothing Then block.Values = DirectCast(block.Values.Clone(), Object())
                        block.ColorArgb = entity.ColorArgb
                        manager.AddBlockToGroup(index, block)
                    Next
                End If
                project.EnsureDrawItem(TipoEntidad.Bloque, index)
                ' Registered as already executed, since the group and blocks were added directly
                ' above.
                project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, New IEntityGroup() {entity}, description))
                project.SetSelection(New EntityRef() {New EntityRef With {.Tipo = TipoEntidad.Bloque, .GroupIndex = index}})
                project.RecalcularLimites3D() : project.NotifyProyectoModificado()
                Return index
            Catch
                manager.Groups.RemoveRange(groups, manager.Groups.Count - groups)
                ' If the list was swapped for the imported one, the old reference is put back;
                ' otherwise only the appended tail is cut off.
                If manager.Blocks IsNot previousBlocks Then manager.Blocks = previousBlocks Else manager.Blocks.RemoveRange(previousCount, manager.Blocks.Count - previousCount)
                project.RemoveDrawItemsFrom(dimension) : Throw
            End Try
        End SyncLock
    End Function

End Class
