''' <summary>Transacciones para copiar entidades con nombre único.</summary>
Public NotInheritable Class LineSurfaceCopyOperations
    ''' <summary>Indica si la entidad elegida puede copiarse.</summary>
    Public Shared Function CanCopy(ByVal project As ProyectoGeom, ByVal source As GarmeRen.EntityRef) As Boolean
        ' Only lines and surfaces can be copied. Any other entity type returns False.
        If project Is Nothing OrElse project.IsDisposed OrElse (source.Tipo <> GarmeRen.TipoEntidad.Linea AndAlso source.Tipo <> GarmeRen.TipoEntidad.Superficie) Then Return False
        Dim groups = project.GetGroups(source.Tipo)
        If source.GroupIndex < 0 OrElse source.GroupIndex >= groups.Count Then Return False
        ' The source must be undeleted and active, and must have at least one segment in its own
        ' collection.
        Return Not groups(source.GroupIndex).Deleted AndAlso groups(source.GroupIndex).Active AndAlso
            If(source.Tipo = GarmeRen.TipoEntidad.Linea, project.Lineas.Groups(source.GroupIndex).Count, project.Superficies.Groups(source.GroupIndex).Count) > 0
    End Function

    ''' <summary>Crea la copia en el tipo opuesto con segmentos copiados.</summary>
    Public Shared Function Copy(ByVal project As ProyectoGeom, ByVal source As GarmeRen.EntityRef, ByVal description As String) As GarmeRen.EntityRef
        If Not CanCopy(project, source) Then Throw New ArgumentException("source")
        Dim sourceLine = source.Tipo = GarmeRen.TipoEntidad.Linea
        Dim target = If(sourceLine, GarmeRen.TipoEntidad.Superficie, GarmeRen.TipoEntidad.Linea)
        Dim info = project.GetGroup(source.Tipo, source.GroupIndex)
        Dim groups = project.GetGroups(target)
        ' segCount counts segments in the target collection, because that is the only collection
        ' this method appends to.
        Dim groupStart = groups.Count, drawStart = project.DrawItemCount, segCount = If(sourceLine, project.Superficies.Segments.Count, project.Lineas.Segments.Count)
        ' Names are compared without regard to case. If "Edge" and "Edge (2)" already exist, the
        ' loop tries "Edge (2)" and then settles on "Edge (3)", always building from the original
        ' name.
        Dim names As New HashSet(Of String)(groups.Select(Function(g) g.Name), StringComparer.OrdinalIgnoreCase), name = info.Name, index As Integer = 2
        While names.Contains(name)
            name = info.Name & " (" & index & ")"
            index += 1
        End While
        Dim commandTarget As Integer
        Try
            ' Line to surface copies color, type, width, section flag and Z increment. The closed
            ' and fill attributes of lines are not carried over.
            If sourceLine Then
                Dim sourceGroup = project.Lineas.Groups(source.GroupIndex)
                commandTarget = project.Superficies.AddGroup(name, 0)
                With project.Superficies.Groups(commandTarget)
                    .ColorArgb = sourceGroup.ColorArgb : .LineType = sourceGroup.LineType : .LineWidth = sourceGroup.LineWidth : .IsSection = sourceGroup.IsSection : .ZIncrement = sourceGroup.ZIncrement
                End With
                For Each segment In project.Lineas.GetSegmentsOfGroup(source.GroupIndex)
                    ' Each segment keeps its own endpoints and style, so differences between
                    ' segments survive the copy.
                    project.Superficies.AddSegmentToGroup(commandTarget, New GarmeRen.SurfaceSegment With {.StartPoint = segment.StartPoint, .EndPoint = segment.EndPoint, .ColorArgb = segment.ColorArgb, .LineType = segment.LineType, .LineWidth = segment.LineWidth})
                Next
            Else
                Dim sourceGroup = project.Superficies.Groups(source.GroupIndex)
                commandTarget = project.Lineas.AddGroup(name)
                With project.Lineas.Groups(commandTarget)
                    .ColorArgb = sourceGroup.ColorArgb : .LineType = sourceGroup.LineType : .LineWidth = sourceGroup.LineWidth : .IsSection = sourceGroup.IsSection : .ZIncrement = sourceGroup.ZIncrement
                End With
                For Each segment In project.Superficies.GetSegmentsOfGroup(source.GroupIndex)
                    project.Lineas.AddSegmentToGroup(commandTarget, New GarmeRen.LineSegment With {.StartPoint = segment.StartPoint, .EndPoint = segment.EndPoint, .ColorArgb = segment.ColorArgb, .LineType = segment.LineType, .LineWidth = segment.LineWidth})
                Next
            End If
            ' The draw item is created before the command, so the command already sees the new
            ' group.
            project.EnsureDrawItem(target, commandTarget)
            Dim command As New AddEntitiesCommand(project, {project.GetGroup(target, commandTarget)}, description)
            ' Unlike LineDatabaseOperations.Add, this path calls Execute explicitly before
            ' registering the command.
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            ' Rolls back only the target type's groups and segments, plus the draw items. The
            ' source collection is never modified here.
            If sourceLine Then project.Superficies.Groups.RemoveRange(groupStart, project.Superficies.Groups.Count - groupStart) : project.Superficies.Segments.RemoveRange(segCount, project.Superficies.Segments.Count - segCount) Else project.Lineas.Groups.RemoveRange(groupStart, project.Lineas.Groups.Count - groupStart) : project.Lineas.Segments.RemoveRange(segCount, project.Lineas.Segments.Count - segCount)
            project.RemoveDrawItemsFrom(drawStart)
            Throw
        End Try
        ' The returned reference points to the new copy, which also becomes the only selected
        ' entity.
        Dim result = New GarmeRen.EntityRef With {.Tipo = target, .GroupIndex = commandTarget}
        project.SetSelection({result})
        project.NotifyProyectoModificado()
        Return result
    End Function
End Class
