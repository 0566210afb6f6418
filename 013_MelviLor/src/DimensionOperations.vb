Imports GarmeRen
Imports GalvaRo.Annotations
Imports RMFreeCore.Localization

''' <summary>
''' Interactive dimension annotation: turns a finished
''' <see cref="PointMeasurementResult"/> into a persistent dimension. A dimension is a bracket
''' (segments in their own <c>LineGroup</c>) plus a text label with the distance in a <c>NoteGroup</c>.
''' <see cref="Build"/> does the geometry. <see cref="NoteFor"/> builds the note entity.
''' <see cref="PlaceLabel"/> moves the label clear of the dimension line on screen. <see cref="Add"/>
''' commits both groups as a single undoable <see cref="AddEntitiesCommand"/>.
''' </summary>
Public NotInheritable Class DimensionOperations

    ''' <summary>Build the dimension geometry for a finished measured distance on the given view.</summary>
    ''' <param name="result">A finished point-to-point measurement (endpoints in 3D).</param>
    ''' <param name="view">The active view on which the dimension is placed.</param>
    ''' <param name="mode">Linear orientation of the dimension.</param>
    ''' <param name="up">Optional world-space up direction.</param>
    ''' <param name="placement">Optional suggested label position.</param>
    ''' <returns>The <see cref="DimensionGeometry"/>.</returns>
    Public Shared Function Build(result As PointMeasurementResult, view As TipoVista, mode As DimensionMode, Optional up As Nullable(Of GarmeRen.Point3D) = Nothing, Optional placement As Nullable(Of GarmeRen.Point3D) = Nothing) As DimensionGeometry
        Return DimensionGeometry.Build(result.A, result.B, view, mode, up, placement)
    End Function

    ''' <summary>The note entity carrying the dimension's text (value from
    ''' <see cref="DimensionGeometry.Distance"/>); it draws black in Arial 16 without an outline.</summary>
    Public Shared Function NoteFor(geometry As DimensionGeometry) As NoteEntity
        Return New NoteEntity() With {
            .Position = geometry.LabelPosition,
            .Text = geometry.Distance.ToString("F2"),
            .FontFamily = "Arial",
            .FontSize = 16,
            .ColorArgb = System.Drawing.Color.Black.ToArgb(),
            .Outline = NoteOutline.None
        }
    End Function

    ''' <summary>
    ''' Place the label just clear of the dimension line on screen. The label is pushed along the
    ''' screen normal of the dimension line (on the side where it already is) by half its measured text
    ''' size plus a small gap. The screen offset is then mapped back onto the plane spanned by
    ''' <paramref name="horizontal"/> and <paramref name="vertical"/>. Returns <c>Nothing</c> for no
    ''' dimension, and the unchanged dimension when that plane projects to a degenerate screen basis.
    ''' </summary>
    ''' <param name="geometry">The dimension built with <see cref="Build"/>.</param>
    ''' <param name="project">Projects a world point to screen coordinates (pixels).</param>
    ''' <param name="horizontal">World-space horizontal axis of the label plane.</param>
    ''' <param name="vertical">World-space vertical axis of the label plane.</param>
    Public Shared Function PlaceLabel(geometry As DimensionGeometry, project As Func(Of Point3D, System.Drawing.PointF), horizontal As Point3D, vertical As Point3D) As DimensionGeometry
        If geometry Is Nothing Then
            Return Nothing
        End If

        ' The third segment is used as the dimension line, so Segments must hold at least three
        ' entries.
        Dim line = geometry.Segments(2)
        Dim middle = New Point3D((line.StartPoint.X + line.EndPoint.X) / 2, (line.StartPoint.Y + line.EndPoint.Y) / 2, (line.StartPoint.Z + line.EndPoint.Z) / 2)
        Dim middleScreen = project(middle)
        Dim labelScreen = project(geometry.LabelPosition)
        ' Until a usable line normal is found, the push direction runs from the line's screen
        ' midpoint to the label.
        Dim dx As Double = labelScreen.X - middleScreen.X
        Dim dy As Double = labelScreen.Y - middleScreen.Y
        Dim length = Math.Sqrt(dx * dx + dy * dy)

        ' Screen normal of the dimension line, turned towards the current label side.
        Dim startScreen = project(line.StartPoint)
        Dim endScreen = project(line.EndPoint)
        ' This rotates the screen direction of the line by 90 degrees. For example, a line from
        ' (0,0) to (10,0) gives the normal (0,10).
        Dim nx As Double = startScreen.Y - endScreen.Y
        Dim ny As Double = endScreen.X - startScreen.X
        Dim normalLength = Math.Sqrt(nx * nx + ny * ny)
        If IsFinite(normalLength) AndAlso normalLength > 0.000001 Then
            ' Flip the normal so it points to the side the label is already on. A label exactly on
            ' the line keeps the unflipped normal.
            If nx * dx + ny * dy < 0 Then
                nx = -nx
                ny = -ny
            End If
            dx = nx
            dy = ny
            length = normalLength
        End If
        ' If both the normal and the label direction are unusable, the label is pushed straight up
        ' on screen, since screen Y grows downward.
        If length < 0.000001 OrElse Not IsFinite(length) Then
            dx = 0
            dy = -1
            length = 1
        End If
        dx /= length
        dy /= length

        Dim size As System.Drawing.SizeF
        ' The 1x1 bitmap only provides a Graphics object to measure text with.
        Using scratch As New System.Drawing.Bitmap(1, 1)
            Using measure = System.Drawing.Graphics.FromImage(scratch)
                Using labelFont As New System.Drawing.Font("Arial", 16.0F, System.Drawing.GraphicsUnit.Pixel)
                    ' The text and font must match NoteFor so the gap fits the drawn label. An
                    ' unlimited width prevents wrapping, and GenericTypographic leaves out the
                    ' default padding.
                    size = measure.MeasureString(geometry.Distance.ToString("F2"), labelFont, Integer.MaxValue, System.Drawing.StringFormat.GenericTypographic)
                End Using
            End Using
        End Using

        ' This is half the text box measured along the push direction, plus a 6 pixel gap. For
        ' example, a 40x16 label pushed up by (0,-1) gets an offset of 8 + 6 = 14.
        Dim offset = Math.Abs(dx) * size.Width / 2 + Math.Abs(dy) * size.Height / 2 + 6
        ' Subtracting half the size makes the offset describe the corner of the text box rather
        ' than its centre. In the example above, this gives (-20,-22).
        Dim labelX = dx * offset - size.Width / 2
        Dim labelY = dy * offset - size.Height / 2

        ' Map the screen offset back onto the label plane.
        Dim horizontalScreen = project(New Point3D(middle.X + horizontal.X, middle.Y + horizontal.Y, middle.Z + horizontal.Z))
        Dim verticalScreen = project(New Point3D(middle.X + vertical.X, middle.Y + vertical.Y, middle.Z + vertical.Z))
        Dim hx As Double = horizontalScreen.X - middleScreen.X
        Dim hy As Double = horizontalScreen.Y - middleScreen.Y
        Dim vx As Double = verticalScreen.X - middleScreen.X
        Dim vy As Double = verticalScreen.Y - middleScreen.Y
        Dim determinant = hx * vy - hy * vx
        ' A near-zero determinant means the label plane is seen edge-on, so no placement can be
        ' solved and the dimension is returned unchanged.
        If Not IsFinite(determinant) OrElse Math.Abs(determinant) < 0.00000001 Then
            Return geometry
        End If

        ' Cramer's rule solves alongHorizontal*h + alongVertical*v = (labelX, labelY). For
        ' example, with h=(2,0), v=(0,-2) and (-20,-22), the determinant is -4, which gives -10
        ' and 11.
        Dim alongHorizontal = (labelX * vy - labelY * vx) / determinant
        Dim alongVertical = (hx * labelY - hy * labelX) / determinant
        Dim position = New Point3D(middle.X + alongHorizontal * horizontal.X + alongVertical * vertical.X,
                                   middle.Y + alongHorizontal * horizontal.Y + alongVertical * vertical.Y,
                                   middle.Z + alongHorizontal * horizontal.Z + alongVertical * vertical.Z)
        ' The segments are passed on as they are; only the label position changes.
        Return New DimensionGeometry(geometry.Distance, position, geometry.Segments)
    End Function

    ''' <summary>Commit a dimension to the project as a single undoable <see cref="AddEntitiesCommand"/>
    ''' containing both its line (bracket) group and its title-note group. Ensure draw items for both,
    ''' recalculate the 3D bounds and raise <c>NotifyProyectoModificado</c>.</summary>
    Public Shared Sub Add(project As ProyectoGeom, geometry As DimensionGeometry)
        If project Is Nothing OrElse project.IsDisposed Then
            Throw New ArgumentException("project")
        End If

        ' Both groups start from this name, and each is made unique within its own list.
        Dim name = LocalizationService.T("Dimensions", "Title") & " " & geometry.Distance.ToString("F2")
        ' The rollback cuts every list back to these counts. That restores the earlier state only
        ' while the adds append to the end of each list.
        Dim lineCount = project.Lineas.Groups.Count
        Dim segmentCount = project.Lineas.Segments.Count
        Dim noteCount = project.Notas.Groups.Count
        Dim textCount = project.Notas.Notes.Count
        Dim drawItemCount = project.DrawItemCount
        Dim lineIndex As Integer
        Dim noteIndex As Integer
        Try
            ' Dimension line (bracket) segments in their own group.
            lineIndex = project.Lineas.AddGroup(UniqueName(project.Lineas.Groups.Select(Function(g) g.Name), name))
            Dim lineGroup = project.Lineas.Groups(lineIndex)
            lineGroup.ColorArgb = System.Drawing.Color.DarkCyan.ToArgb()
            lineGroup.Closed = False
            lineGroup.LineWidth = 1
            For Each segment In geometry.Segments
                segment.ColorArgb = lineGroup.ColorArgb
                segment.LineWidth = 1
                project.Lineas.AddSegmentToGroup(lineIndex, segment)
            Next

            ' The title note with the distance value.
            noteIndex = project.Notas.AddGroup(UniqueName(project.Notas.Groups.Select(Function(g) g.Name), name))
            ' The note group takes its colour from the note, which is black.
            Dim note = DimensionOperations.NoteFor(geometry)
            project.Notas.Groups(noteIndex).ColorArgb = note.ColorArgb
            project.Notas.AddNoteToGroup(noteIndex, note)
            project.EnsureDrawItem(TipoEntidad.Linea, lineIndex)
            project.EnsureDrawItem(TipoEntidad.Nota, noteIndex)
        Catch
            ' Remove everything added after the recorded counts, then rethrow so the caller still
            ' sees the failure.
            project.Lineas.Groups.RemoveRange(lineCount, project.Lineas.Groups.Count - lineCount)
            project.Lineas.Segments.RemoveRange(segmentCount, project.Lineas.Segments.Count - segmentCount)
            project.Notas.Groups.RemoveRange(noteCount, project.Notas.Groups.Count - noteCount)
            project.Notas.Notes.RemoveRange(textCount, project.Notas.Notes.Count - textCount)
            project.RemoveDrawItemsFrom(drawItemCount)
            Throw
        End Try

        ' Both groups go into one command, so a single undo removes the whole dimension.
        project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, New IEntityGroup() {project.Lineas.Groups(lineIndex), project.Notas.Groups(noteIndex)}, LocalizationService.T("Dimensions", "Title")))
        project.RecalcularLimites3D()
        project.NotifyProyectoModificado()
    End Sub

    Private Shared Function UniqueName(names As IEnumerable(Of String), basis As String) As String
        ' Names are compared case-insensitively. For example, if "Dim 5.00" is taken, the next
        ' candidates are "Dim 5.00 (2)", then "Dim 5.00 (3)".
        Dim used = names.ToHashSet(StringComparer.OrdinalIgnoreCase)
        Dim candidate = basis
        Dim index = 2
        While used.Contains(candidate)
            candidate = basis & " (" & index & ")"
            index += 1
        End While
        Return candidate
    End Function

End Class
