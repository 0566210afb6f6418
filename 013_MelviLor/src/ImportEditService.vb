' Turns a file import into one undoable command by comparing two snapshots of the project's group
' collections. The caller takes a snapshot before the import and another after, then passes both
' to BuildImportCommand. For each entity type, the groups present after but not before, compared
' by reference, become an AddEntitiesCommand. Those commands are wrapped in a CompositeCommand
' described with the file name. Descriptions and entity-type names are localized through
' LocalizationService.
Imports MelviLor.ModeloGeometria
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class ImportEditService

    Public Class ImportSnapshot
        ''' <summary>
        ''' Maps each entity type to the non-null groups it held when the snapshot was taken.
        ''' </summary>
        Public ReadOnly Property Groups As New Dictionary(Of TipoEntidad, List(Of IEntityGroup))()
    End Class

    Private Shared Function TranslateImport(key As String, ParamArray arguments() As Object) As String
        Return LocalizationService.T("ImportEditService", key, arguments)
    End Function

    ''' <summary>
    ''' Notes take their title from the Notes resource and the other listed types from this
    ''' service's keys; any other type falls back to the enum name.
    ''' </summary>
    Private Shared Function GetEntityTypeName(entityType As TipoEntidad) As String
        Select Case entityType
            Case TipoEntidad.Nota
                Return LocalizationService.T("Notes", "Title")
            Case TipoEntidad.Linea
                Return TranslateImport("Entity.Lines")
            Case TipoEntidad.Superficie
                Return TranslateImport("Entity.Surfaces")
            Case TipoEntidad.Punto
                Return TranslateImport("Entity.Points")
            Case TipoEntidad.Triangulo
                Return TranslateImport("Entity.Triangles")
            Case TipoEntidad.Bloque
                Return TranslateImport("Entity.Blocks")
            Case TipoEntidad.Sondeo
                Return TranslateImport("Entity.Drillholes")
            Case TipoEntidad.Imagen
                Return TranslateImport("Entity.Rasters")
            Case Else
                Return entityType.ToString()
        End Select
    End Function

    Public Shared Function TakeSnapshot(proj As ProyectoGeom) As ImportSnapshot
        If proj Is Nothing Then
            Throw New ArgumentNullException(NameOf(proj))
        End If

        Dim snapshot As New ImportSnapshot()

        For Each kvp In proj.GetAllGroupCollections()
            ' ToList copies the group references, so groups added to the project later do not
            ' appear in this snapshot.
            snapshot.Groups(kvp.Key) = kvp.Value.Groups.Where(Function(group) group IsNot Nothing).ToList()
        Next

        Return snapshot
    End Function

    Public Shared Function BuildImportCommand(proj As ProyectoGeom, before As ImportSnapshot, after As ImportSnapshot, fileName As String) As IEditCommand
        ' Path.GetFileName strips the directory, so only the file's own name appears in the
        ' description.
        Dim description = TranslateImport("Command.ImportFile", System.IO.Path.GetFileName(fileName))
        Return BuildAddedGroupsCommand(proj, before, after, description)
    End Function

    Public Shared Function BuildAddedGroupsCommand(proj As ProyectoGeom,
                                                   before As ImportSnapshot,
                                                   after As ImportSnapshot,
                                                   description As String) As IEditCommand
        If proj Is Nothing Then
            Throw New ArgumentNullException(NameOf(proj))
        End If

        If before Is Nothing Then
            Throw New ArgumentNullException(NameOf(before))
        End If

        If after Is Nothing Then
            Throw New ArgumentNullException(NameOf(after))
        End If

        Dim commands As New List(Of IEditCommand)()

        ' Only the types in the after snapshot are visited, so groups that disappeared during the
        ' import are not recorded.
        For Each kvp In after.Groups
            Dim entityType = kvp.Key
            Dim afterGroups = kvp.Value
            Dim beforeGroups As List(Of IEntityGroup) = Nothing
            ' A type missing from the before snapshot is treated as empty, so all of its groups
            ' count as added.
            If Not before.Groups.TryGetValue(entityType, beforeGroups) Then
                beforeGroups = New List(Of IEntityGroup)()
            End If

            ' The comparison uses ReferenceEquals rather than Equals, so a new group is counted as
            ' added even if it equals an existing one: before [A, B] and after [A, B, C] give [C].
            Dim addedGroups = afterGroups.
                Where(Function(afterGroup) Not beforeGroups.Any(Function(beforeGroup) ReferenceEquals(beforeGroup, afterGroup))).
                ToList()

            If addedGroups.Count = 0 Then
                Continue For
            End If

            commands.Add(New AddEntitiesCommand(proj, addedGroups, TranslateImport("Command.AddEntities", GetEntityTypeName(entityType))))
        Next

        ' Returns Nothing when the import added no groups at all.
        If commands.Count = 0 Then
            Return Nothing
        End If

        Return New CompositeCommand(commands, description)
    End Function

End Class
