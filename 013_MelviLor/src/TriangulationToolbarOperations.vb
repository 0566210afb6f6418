Imports GarmeRen

''' <summary>
''' Operaciones de dominio sobre la triangulación que necesita la barra de
''' herramientas 3D.
''' </summary>
Public NotInheritable Class TriangulationToolbarOperations

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Grupos de triángulos que deben mostrarse en la barra de herramientas,
    ''' empaquetados como referencia de entidad. Los grupos ocultos, borrados
    ''' o vacíos se filtran; sin proyecto válido, la colección resulta vacía.
    ''' </summary>
    Public Shared Function VisibleTriangulations(project As ProyectoGeom) As List(Of EntityRef)
        If project Is Nothing Then Return New List(Of EntityRef)

        ' Empty groups are dropped even when visible. The returned GroupIndex is the position
        ' in Groups.
        Dim indexes As IEnumerable(Of Integer) =
            Enumerable.Range(0, project.Triangulos.Groups.Count).Where(
                Function(i) project.Triangulos.Groups(i).Visible AndAlso
                            Not project.Triangulos.Groups(i).Deleted AndAlso
                            project.Triangulos.Groups(i).Count > 0)
        Return indexes.Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = i}).ToList()
    End Function

    ''' <summary>
    ''' Borra todos los grupos de triángulos no borrados vía comando
    ''' deshacible y ascendente por índice de grupo. Devuelve False, sin
    ''' efecto, cuando no hay proyecto o no quedan grupos vivos que borrar.
    ''' </summary>
    Public Shared Function DeleteAll(project As ProyectoGeom, description As String) As Boolean
        If project Is Nothing Then Return False

        ' Conjunto de índices tomado al inicio y ascendente
        Dim groups As IList(Of IEntityGroup) = project.GetGroups(TipoEntidad.Triangulo)
        ' Hidden and empty groups are included, unlike in VisibleTriangulations. Groups
        ' already deleted are left out, so the command only touches groups that are live now.
        Dim indexes As List(Of Integer) =
            Enumerable.Range(0, groups.Count).Where(Function(i) Not groups(i).Deleted).ToList()

        ' Returning here avoids issuing a command that would change nothing.
        If indexes.Count = 0 Then
            Return False
        End If

        ' The same groups list and index set are used for reading and writing, so the indexes
        ' match the snapshot taken above.
        project.EjecutarComando(New GroupPropertyChangeCommand(Of Boolean)(project, groups, indexes,
            Function(g As IEntityGroup) g.Deleted,
            Sub(g As IEntityGroup, value As Boolean) g.Deleted = value,
            True, description))
        Return True
    End Function

End Class
