''' <summary>Transacciones sincronizadas para importar líneas de base de datos en el proyecto de trabajo.</summary>
Public NotInheritable Class LineDatabaseOperations
    ''' <summary>
    ''' Converts an OLE color value from the database record into the ARGB integer that the project
    ''' groups store. Capture performs the reverse conversion when saving, with ToOle.
    ''' </summary>
    Private Shared Function Argb(ByVal color As Integer) As Integer
        Return ColorTranslator.FromOle(color).ToArgb()
    End Function

    ''' <summary>Crea grupos de línea o superficie y segmentos en una operación sincronizada.</summary>
    Public Shared Function Add(ByVal project As ProyectoGeom,
                                ByVal data As IReadOnlyList(Of RMFreeCore.Data.Factory.DatabaseLineData),
                                ByVal asSurfaces As Boolean,
                                ByVal description As String) As Integer
        SyncLock project.SyncGeom
            If project.IsDisposed Then Throw New ObjectDisposedException("project")
            ' Records the size of every list before anything is added. If an exception occurs, the
            ' Catch block trims each list back to these counts, so a failed import leaves the
            ' project as it was.
            Dim groupStart = project.Lineas.Groups.Count, segmentStart = project.Lineas.Segments.Count
            Dim surfaceGroupStart = project.Superficies.Groups.Count, surfaceSegmentStart = project.Superficies.Segments.Count
            Dim drawStart = project.DrawItemCount
            Dim groups As New List(Of GarmeRen.IEntityGroup)()
            Dim drawItems As New List(Of GarmeRen.EntityRef)()

            Try
                ' Skips records that have no segments, then groups the rest by header name using
                ' ordinal (case-sensitive) comparison. For example, "Road" and "road" become two
                ' separate groups.
                For Each nameGroup In data.Where(
                    Function(d) d.Segments.Count > 0).GroupBy(
                    Function(d) d.Header.Name, StringComparer.Ordinal)

                    ' polylineIndex numbers the records within one name (1, 2, 3…). A
                    ' sharedTargetIndex of -1 means no surface group has been created yet for this
                    ' name.
                    Dim polylineIndex = 0, sharedTargetIndex As Integer = -1
                    For Each item In nameGroup
                        polylineIndex += 1
                        ' The header width is raised to at least 1. The line type goes through
                        ' Clamp with bounds 0 and 6.
                        Dim header = item.Header, color = Argb(header.Color), width = Math.Max(1, header.Width),
                        lineType = Clamp(header.LineType, 0, 6)
                        Dim groupIndex As Integer
                        If asSurfaces Then
                            ' In surface mode, every record that shares a name is merged into a
                            ' single surface group. That group is created on the first record and
                            ' takes its color, width and line type from that record.
                            If sharedTargetIndex < 0 Then
                                sharedTargetIndex = project.Superficies.AddGroup(nameGroup.Key, 0)
                                With project.Superficies.Groups(sharedTargetIndex)
                                    .ColorArgb = color : .LineWidth = width : .LineType = lineType : .IsSection = False
                                    groups.Add(project.Superficies.Groups(sharedTargetIndex))
                                End With
                                drawItems.Add(New GarmeRen.EntityRef With {.Tipo = GarmeRen.TipoEntidad.Superficie, .GroupIndex = sharedTargetIndex})
                                project.EnsureDrawItem(GarmeRen.TipoEntidad.Superficie, sharedTargetIndex)
                            End If
                            groupIndex = sharedTargetIndex
                        Else
                            ' In line mode, each record gets its own group. Three records named
                            ' "A" produce "A (1)", "A (2)" and "A (3)".
                            groupIndex = project.Lineas.AddGroup($"{nameGroup.Key} ({polylineIndex})")
                            With project.Lineas.Groups(groupIndex)
                                .ColorArgb = color : .LineWidth = width : .LineType = lineType : .Closed = header.Closed
                                .FillMode = header.FillMode : .FillColorArgb = Argb(header.FillColor) : .IsSection = False
                                .Normalize()
                                groups.Add(project.Lineas.Groups(groupIndex))
                                drawItems.Add(New GarmeRen.EntityRef With {.Tipo = GarmeRen.TipoEntidad.Linea, .GroupIndex = groupIndex})
                                project.EnsureDrawItem(GarmeRen.TipoEntidad.Linea, groupIndex)
                            End With
                        End If

                        For Each segment In item.Segments
                            Dim start As New GarmeRen.Point3D(segment.X1, segment.Y1, segment.Z1),
                                [end] As New GarmeRen.Point3D(segment.X2, segment.Y2, segment.Z2)
                            ' The coordinates are checked after the group has already been
                            ' created. A non-finite value throws, and the Catch block then removes
                            ' that group and every earlier group from this call.
                            If {segment.X1, segment.Y1, segment.Z1, segment.X2, segment.Y2, segment.Z2}.Any(Function(v) Not IsFinite(v)) Then Throw New ArgumentException("InvalidCoordinates")
                            If asSurfaces Then project.Superficies.AddSegmentToGroup(groupIndex, New GarmeRen.SurfaceSegment() With {.StartPoint = start, .EndPoint = [end], .ColorArgb = color, .LineType = lineType, .LineWidth = width}) _
                            Else project.Lineas.AddSegmentToGroup(groupIndex, New GarmeRen.LineSegment() With {.StartPoint = start, .EndPoint = [end], .ColorArgb = color, .LineType = lineType, .LineWidth = width})
                        Next
                    Next
                Next
                ' Returns 0 when the data is empty or every record lacks segments. In that case no
                ' command is registered, and the selection, bounds and notification are left
                ' untouched.
                If groups.Count = 0 Then Return 0
                ' Registers the command only once every group and segment is in place. A failure
                ' here also triggers the rollback below.
                project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, groups, description))
            Catch
                ' Removes only the items appended since the start of this call. This relies on
                ' AddGroup and AddSegmentToGroup appending to the end of their lists.
                project.Lineas.Groups.RemoveRange(groupStart, project.Lineas.Groups.Count - groupStart)
                project.Lineas.Segments.RemoveRange(segmentStart, project.Lineas.Segments.Count - segmentStart)
                project.Superficies.Groups.RemoveRange(surfaceGroupStart, project.Superficies.Groups.Count - surfaceGroupStart)
                project.Superficies.Segments.RemoveRange(surfaceSegmentStart, project.Superficies.Segments.Count - surfaceSegmentStart)
                project.RemoveDrawItemsFrom(drawStart)
                Throw
            End Try
            ' The selection, 3D bounds and change notification are applied only on success, while
            ' the lock is still held.
            project.SetSelection(drawItems)
            project.RecalcularLimites3D()
            project.NotifyProyectoModificado()
            Return groups.Count
        End SyncLock
    End Function
End Class

''' <summary>Validación y captura previa a guardar en base de datos.</summary>
Public NotInheritable Class LineDatabaseSaveOperations
    ''' <summary>Construye las líneas exportables copiando segmentos y cabeceras bajo bloqueo.</summary>
    Public Shared Function Capture(ByVal project As ProyectoGeom, ByVal indices As IEnumerable(Of Integer)) As IReadOnlyList(Of RMFreeCore.Data.Factory.DatabaseLineData)
        SyncLock project.SyncGeom
            If project.IsDisposed Then Throw New ObjectDisposedException("project")
            Dim result As New List(Of RMFreeCore.Data.Factory.DatabaseLineData)()
            ' Distinct makes an index that is repeated in the input export only once.
            For Each index In indices.Distinct()
                ' Any invalid, deleted or empty group aborts the whole capture, so the caller
                ' never receives a partial list.
                If index < 0 OrElse index >= project.Lineas.Groups.Count Then Throw New ArgumentException("EmptyLines")
                Dim group = project.Lineas.Groups(index)
                If group.Deleted OrElse group.Count = 0 Then Throw New ArgumentException("EmptyLines")
                ' Reads the segments through a snapshot of the group, while the lock is held.
                Dim segments = project.Lineas.GetSegmentsSnapshot(index)
                Dim databaseSegments = segments.Select(Function(s) New RMFreeCore.Data.Factory.DatabaseLineSegment(
                                                           s.StartPoint.X, s.StartPoint.Y, s.StartPoint.Z, s.EndPoint.X, s.EndPoint.Y, s.EndPoint.Z)).ToArray()
                If databaseSegments.Any(Function(s) {s.X1, s.Y1, s.Z1, s.X2, s.Y2, s.Z2}.Any(Function(v) Not IsFinite(v))) Then Throw New ArgumentException("InvalidCoordinates")
                Dim header = New RMFreeCore.Data.Factory.DatabaseLineHeader(
                    "", group.Name, "GENE", Nothing, ColorTranslator.ToOle(Color.FromArgb(group.ColorArgb)), group.LineType,
                    group.LineWidth, group.Closed, group.FillMode, ColorTranslator.ToOle(Color.FromArgb(group.FillColorArgb)))
                result.Add(New RMFreeCore.Data.Factory.DatabaseLineData(header, databaseSegments))
            Next
            ' Reached only when indices is empty, since every index that passes validation adds
            ' one entry.
            If result.Count = 0 Then Throw New ArgumentException("EmptyLines")
            Return result
        End SyncLock
    End Function
End Class
