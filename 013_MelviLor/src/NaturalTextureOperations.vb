' Sets or clears the natural texture definition on a set of triangle groups as a single undoable
' command. Indices are filtered first; the command's getter and setter then read and write each
' group's definition through Clone, and the setter invalidates the mesh so the change is rebuilt.
Imports GarmeRen

Public NotInheritable Class NaturalTextureOperations

    ''' <summary>Applies the same natural texture definition to several triangle
    ''' groups as one undoable group-property change. Passing <c>Nothing</c>
    ''' removes the definition from the groups.</summary>
    Public Shared Sub Apply(project As ProyectoGeom, indices As IEnumerable(Of Integer),
                            definition As NaturalTextureDefinition, description As String)
        If definition IsNot Nothing AndAlso Not NaturalTextureCatalog.IsAvailable(definition) Then
            Throw New ArgumentException("definition")
        End If

        Dim groups = project.GetGroups(TipoEntidad.Triangulo)
        ' Duplicates, out-of-range indices and inactive or deleted groups are dropped; if none
        ' remain, no command is issued.
        Dim validIndices = indices.Distinct().Where(
            Function(i) i >= 0 AndAlso i < groups.Count AndAlso
                        groups(i).Active AndAlso Not groups(i).Deleted).ToArray()
        If validIndices.Length = 0 Then Exit Sub

        project.EjecutarComando(New GroupPropertyChangeCommand(Of NaturalTextureDefinition)(
            project, groups, validIndices,
            Function(g) CType(g, TriangleGroup).NaturalTexture?.Clone(),
            Sub(g, value)
                Dim group = CType(g, TriangleGroup)
                group.NaturalTexture = value?.Clone()
                group.InvalidateMesh()
            End Sub, definition?.Clone(), description))
    End Sub

End Class
