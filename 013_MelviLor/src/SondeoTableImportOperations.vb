' Adds a new borehole group to the project from a table import result and stores a JSON audit of
' the sources, options and counts on the group. The group and holes pass through the snapshot
' codec's Write and Read, and the decoded result is what gets added. The change happens under the
' geometry lock: a unique name is chosen, the group and its holes are appended, and a draw item,
' undo command and selection are set. On any failure, items beyond the sizes captured beforehand
' are removed and the exception is rethrown.
Option Strict On
Option Infer On
Option Explicit On

Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports GalvaRo.Boreholes
Imports GalvaRo.Blocks
Imports RMFreeCore.Configuration
Imports GarmeRen

Public NotInheritable Class SondeoTableImportOperations

    ' Crea el nuevo grupo de sondeos desde una tabla y deja la operación en el
    ' historial del proyecto. Es quien aísla los datos de sondeo del grupo y los
    ' detalles del diseñador de la escritura definitiva del proyecto.
    Public Shared Function Add(project As ProyectoGeom,
                               result As SondeoImportResult,
                               settings As SondeoImportSettings,
                               files As IReadOnlyList(Of SondeoImportFile),
                               description As String,
                               Optional appearancePreferences As SondeoAppearancePreferences = Nothing) As Integer
        If project Is Nothing OrElse project.IsDisposed Then Throw New ObjectDisposedException("project")
        ' An empty result is always rejected; rows with errors are accepted only when the settings
        ' allow skipping them.
        If result.Holes.Count = 0 OrElse (result.ErrorCount > 0 AndAlso Not settings.SkipErrors) Then
            Throw New ArgumentException("InvalidRows")
        End If
        Dim audit = JsonSerializer.Serialize(New With {
            .Sources = files.Select(Function(f) New With {.Kind = f.Kind.ToString(), .File = f.Table.Source, .Rows = f.Table.Rows.Count, f.FirstDataRow, f.Columns, f.Corrections}).ToArray(),
            .Options = settings,
            .Errors = result.ErrorCount,
            .Warnings = result.WarningCount,
            .ExcludedHoles = result.ExcludedHoles
        })
        Dim snapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(result.Group, result.Holes))

        SyncLock project.SyncGeom
            Dim manager = project.Sondeos
            ' These sizes are taken before anything changes, so the Catch block can trim each
            ' collection back to exactly this point.
            Dim groupCount = manager.Groups.Count
            Dim holeCount = manager.Sondeos.Count
            Dim drawCount = project.DrawItemCount
            Try
                ' Names are compared ignoring case, so with "Pozos" and "Pozos (2)" present, a
                ' base name "pozos" becomes "pozos (3)".
                Dim names = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
                ' A blank name falls back to the first file's name without its extension; with no
                ' files, First throws inside the Try and the rollback runs.
                Dim baseName = If(String.IsNullOrWhiteSpace(settings.Name),
                    Path.GetFileNameWithoutExtension(files.First().Table.Source),
                    settings.Name.Trim())
                Dim finalName = baseName
                Dim suffix = 2
                While names.Contains(finalName)
                    finalName = baseName & " (" & suffix & ")"
                    suffix += 1
                End While

                ' The new group is appended below, so its index is the current count.
                Dim groupIndex = manager.Groups.Count
                Dim group = snapshot.Group
                SondeoAppearanceOperations.ApplyDefaults(group, appearancePreferences)
                group.Name = finalName
                group.Description = settings.Description
                group.ImportInformation = audit
                ' Holes are appended at the end of the shared list, so the group starts there with
                ' zero holes before AddSondeoToGroup runs.
                group.StartIndex = manager.Sondeos.Count
                group.Count = 0
                group.Deleted = False
                group.Active = True
                group.Visible = True
                group.DataSourceContext = Nothing
                manager.Groups.Add(group)

                For Each hole In snapshot.Holes
                    manager.AddSondeoToGroup(groupIndex, hole)
                Next

                project.EnsureDrawItem(TipoEntidad.Sondeo, groupIndex)
                project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, {group}, description))
                project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Sondeo, .GroupIndex = groupIndex}})
                project.RecalcularLimites3D()
                project.NotifyProyectoModificado()
                ' Assigning to the function name sets the return value without leaving the Try.
                Add = groupIndex
            Catch
                manager.Sondeos.RemoveRange(holeCount, manager.Sondeos.Count - holeCount)
                manager.Groups.RemoveRange(groupCount, manager.Groups.Count - groupCount)
                project.RemoveDrawItemsFrom(drawCount)
                Throw
            End Try
        End SyncLock
    End Function

End Class
