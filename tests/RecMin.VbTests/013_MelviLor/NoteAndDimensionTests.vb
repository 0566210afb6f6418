Imports GarmeRen
Imports GalvaRo.Annotations
Imports MelviLor

''' <summary>
''' Tests note editing with its Undo steps, and the measuring tool feeding a dimension line and
''' label.
''' </summary>
Public Class NoteAndDimensionTests

    <Fact>
    Public Sub NoteIsAddedEditedForTheWholeGroupAndUndone()
        Dim project As New ProyectoGeom()
        Dim note As New NoteEntity With {.Text = "Pit A", .Position = New Point3D(10, 20, 30), .FontFamily = "Arial", .FontSize = 12}
        Dim index = NoteOperations.Add(project, "Labels", note, "add")
        Assert.Equal("Pit A", project.Notas.GetNotesOfGroup(index).Single().Text)
        ' moved starts from note and gets new text and a new position.
        Dim moved = note : moved.Text = "Pit B" : moved.Position = New Point3D(11, 21, 31)
        ' One Update call changes both note 0 and the group name.
        NoteOperations.Update(project, index, 0, "Renamed", moved, "edit")
        Assert.Equal(("Pit B", 11.0, "Renamed"), (project.Notas.Notes(0).Text, project.Notas.Notes(0).Position.X, project.Notas.Groups(index).Name))
        ' UpdateAll applies the common changes, font size 20 and group name "Big".
        NoteOperations.UpdateAll(project, index, 0, moved, New NoteCommonChanges With {.FontSize = 20, .Name = "Big"}, "all")
        Assert.Equal((20.0, "Big"), (CDbl(project.Notas.Notes(0).FontSize), project.Notas.Groups(index).Name))
        ' Two Undo steps reverse UpdateAll and then Update, so the note returns to its state when
        ' it was added.
        Assert.True(project.Undo())
        Assert.True(project.Undo())
        Assert.Equal(("Pit A", "Labels"), (project.Notas.Notes(0).Text, project.Notas.Groups(index).Name))
        moved.Text = " "
        ' Blank text is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() NoteOperations.Update(project, index, 0, "x", moved, "edit"))
    End Sub

    <Fact>
    Public Sub MeasuredDistanceBecomesADimensionLineAndNoteInOneUndoStep()
        Dim tool As New PointMeasurementTool()
        Dim measured As PointMeasurementResult = Nothing
        AddHandler tool.Completed, Sub(r) measured = r
        tool.Begin()
        tool.Hover(New SnapResult With {.IsValid = True, .WorldPoint = New Point3D(0, 0, 0)})
        tool.Pick()
        ' This second pick has no valid snap. The tool does not complete, but its preview still
        ' measures the 3-4-5 distance of 5 from the first point.
        tool.Hover(Nothing, New Point3D(3, 4, 0))
        tool.Pick()
        Assert.Null(measured)
        Assert.Equal(5, tool.Preview.Distance, 9)
        tool.Hover(New SnapResult With {.IsValid = True, .WorldPoint = New Point3D(30, 40, 0)})
        ' The third pick, snapped at (30, 40, 0), completes the measure: distance 50 from the
        ' origin and DeltaZ 0.
        tool.Pick()
        Assert.Equal((50.0, 0.0), (measured.Distance, measured.DeltaZ))

        Dim project As New ProyectoGeom()
        Dim geometry = DimensionOperations.Build(measured, TipoVista.XY, DimensionMode.PointToPoint)
        Assert.Equal(50, geometry.Distance, 9)
        DimensionOperations.Add(project, geometry)
        ' The note text is the distance formatted with "F2" in the current culture.
        Assert.Equal(geometry.Distance.ToString("F2"), project.Notas.Notes.Single().Text)
        Assert.Equal(geometry.Segments.Count, project.Lineas.Segments.Count)
        ' One Undo marks both the line group and the note group deleted.
        Assert.True(project.Undo())
        Assert.True(project.Lineas.Groups(0).Deleted AndAlso project.Notas.Groups(0).Deleted)
    End Sub

End Class
