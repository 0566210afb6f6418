' Provides two toolbar actions over the project's surface groups: it collects references to the
' groups that are visible and not deleted, and it marks every undeleted group as deleted through a
' single command run by the project. A null project gives an empty list or False.
Imports GarmeRen

Public NotInheritable Class SurfaceToolbarOperations

    Private Sub New()
    End Sub

    Public Shared Function VisibleSurfaces(project As ProyectoGeom) As List(Of EntityRef)
        If project Is Nothing Then Return New List(Of EntityRef)()
        Return Enumerable.Range(0, project.Superficies.Groups.Count).Where(Function(i) project.Superficies.Groups(i).Visible AndAlso Not project.Superficies.Groups(i).Deleted).Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Superficie, .GroupIndex = i}).ToList()
    End Function

    Public Shared Function DeleteAllSurfaces(project As ProyectoGeom, description As String) As Boolean
        If project Is Nothing Then Return False
        Dim groups = project.GetGroups(TipoEntidad.Superficie)
        ' Only groups not yet deleted are handed to the command; when none remain, no command is
        ' run and False tells the caller that nothing changed.
        Dim indexes = Enumerable.Range(0, groups.Count).Where(Function(i) Not groups(i).Deleted).ToList()
        If indexes.Count = 0 Then Return False
        project.EjecutarComando(New GroupPropertyChangeCommand(Of Boolean)(project, groups, indexes, Function(group) group.Deleted, Sub(group, value) group.Deleted = value, True, description))
        Return True
    End Function

End Class
