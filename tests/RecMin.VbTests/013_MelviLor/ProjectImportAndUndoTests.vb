Imports System.IO
Imports GarmeRen
Imports MelviLor

Public Class ProjectImportAndUndoTests

    ''' <summary>
    ''' Writes the text to a uniquely named file in the temp folder with the given extension and
    ''' returns its path. Each caller deletes the file in its own Finally block.
    ''' </summary>
    Private Shared Function TempFile(extension As String, text As String) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "RecMinImport" & Guid.NewGuid().ToString("N") & extension)
        File.WriteAllText(path, text)
        Return path
    End Function

    <Fact>
    Public Sub CsvPointsLoadIntoAGroupNamedAfterTheFile()
        ' The rows are semicolon-separated and use decimal commas, so "100,5" must read as 100.5
        ' and "1,25" as 1.25. Au is the first column after X, Y and Z.
        Dim path = TempFile(".csv", "ID;X;Y;Z;Au" & vbLf & "1;100,5;200;10;1,25" & vbLf & "2;110;205;12;0,5" & vbLf)
        Try
            Dim project As New ProyectoGeom()
            RecMinImporter.CargarRecMinEnProyecto(project, path, "PTS", 0)
            Assert.Equal(1, project.Puntos.Groups.Count)
            ' The group takes the file name without its extension, and the first value column, Au,
            ' becomes the colour field.
            Assert.Equal(IO.Path.GetFileNameWithoutExtension(path), project.Puntos.Groups(0).Name)
            Assert.Equal("Au", project.Puntos.Groups(0).ColorFieldName)
            Dim read = project.Puntos.GetPointsOfGroup(0).ToList()
            Assert.Equal({(100.5, 200.0, 10.0), (110.0, 205.0, 12.0)}, read.Select(Function(p) (p.Position.X, p.Position.Y, p.Position.Z)))
            ' Values(0) holds the Au column of the first row.
            Assert.Equal(1.25, read(0).Values(0))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub CsvPointsColouredByAFieldAreOfferedTheFieldFilterAndTheEmptyFieldGoesBackToTheGroupColour()
        ' The Cu values 0.2, 0.9 and 0.5 belong to the points at X 1, 2 and 3. These are the
        ' values the filter below works on.
        Dim path = TempFile(".csv", "ID;X;Y;Z;Au;Cu" & vbLf & "1;1;0;0;3;0,2" & vbLf & "2;2;0;0;2;0,9" & vbLf & "3;3;0;0;1;0,5" & vbLf)
        Try
            Dim project As New ProyectoGeom()
            RecMinImporter.ImportPointsCsvIntoActiveProject(project, path, selectField:=Function(fields) "Au")
            ' Right after the import, with Au chosen through selectField, the field filter is not
            ' offered for the group.
            Assert.False(PointFieldFilterOperations.Available(project, 0))
            ' What the tree's colour-field row hands to PointAppearanceCommand through ChangePointDisplay.
            Dim choose = Sub(field As String)
                             Dim settings = PointAppearanceCommand.Clone(project.Puntos.Groups(0))
                             settings.ColorFieldName = field
                             ' An empty field name turns the group colour back on.
                             settings.UseGroupColor = field = ""
                             project.EjecutarComando(New PointAppearanceCommand(project, 0, settings, "Colour"))
                         End Sub
            choose("Cu")
            Assert.True(PointFieldFilterOperations.Available(project, 0))
            Dim source = PointFieldFilterOperations.Capture(project, 0)
            ' Only the point with Cu 0.9 is greater than 0.6. Apply therefore reports one point,
            ' and the group keeps the points at X 1 and 3.
            Dim result = PointFieldFilterOperations.Calculate(source, GalvaRo.Blocks.BlockFieldComparison.Greater, 0.6)
            Assert.Equal(1, PointFieldFilterOperations.Apply(project, source, result, False, "Filter"))
            Assert.Equal({1.0, 3.0}, project.Puntos.GetPointsOfGroup(0).Select(Function(p) p.Position.X))
            choose("")
            Assert.True(project.Puntos.Groups(0).UseGroupColor)
            ' Clearing the colour field withdraws the filter again.
            Assert.False(PointFieldFilterOperations.Available(project, 0))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub GslibPointsSkipTextColumnsAndRowsWithoutCoordinates()
        ' GSLIB layout: a title line, the column count (5), one column name per line, then
        ' space-separated data rows.
        Dim path = TempFile(".dat", "samples" & vbLf & "5" & vbLf & "X" & vbLf & "Y" & vbLf & "Z" & vbLf & "Cu" & vbLf & "Rock" & vbLf &
                            "1 2 3 0.7 granite" & vbLf & "4 5 NA 0.1 schist" & vbLf & "7 8 9 0.3 granite" & vbLf)
        Try
            Dim project As New ProyectoGeom()
            RecMinImporter.CargarRecMinEnProyecto(project, path, "PTS", 0)
            Dim read = project.Puntos.GetPointsOfGroup(0).ToList()
            ' The middle row has NA for Z, so it is skipped and only the first and third rows
            ' remain.
            Assert.Equal({(1.0, 2.0, 3.0), (7.0, 8.0, 9.0)}, read.Select(Function(p) (p.Position.X, p.Position.Y, p.Position.Z)))
            ' The Rock column holds text (granite, schist), so it yields no field, and Cu is the
            ' only field left.
            Assert.Equal({"Cu"}, project.Puntos.Groups(0).Fields.Select(Function(f) f.Name))
            ' read(1) is the third data row, because the middle row was skipped. Its Cu value is
            ' 0.3.
            Assert.Equal(0.3, read(1).Values(0))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub DwgReportsThatItCannotBeReadAndLeavesNoTemporaryFolder()
        ' The file holds only a short header text, not a readable drawing.
        Dim path = TempFile(".dwg", "AC1032")
        Try
            ' The folders are counted before and after rather than expected to be zero, because
            ' folders with this prefix may already exist in the temp folder.
            Dim before = Directory.GetDirectories(IO.Path.GetTempPath(), "RecMin-DWG-*").Length
            Dim project As New ProyectoGeom()
            Assert.Throws(Of NotSupportedException)(Sub() RecMinImporter.CargarRecMinEnProyecto(project, path, "DWG", 0))
            Assert.Equal(before, Directory.GetDirectories(IO.Path.GetTempPath(), "RecMin-DWG-*").Length)
            ' The failed import must not leave a group behind.
            Assert.Equal(0, project.Puntos.Groups.Count)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub MovedPointsGoBackOnUndoAndAgainOnRedo()
        Dim project As New ProyectoGeom()
        EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(1, 2, 3), New Point3D(4, 5, 6)})
        ' A reference with only GroupIndex 0 selects the whole first point group.
        Dim selection = {New EntityRef With {.Tipo = TipoEntidad.Punto, .GroupIndex = 0}}
        Dim command = GeometryGroupOperations.Move(project, selection, New Point3D(10, 0, -1), "Move")
        Assert.NotNull(command)
        project.EjecutarComando(command)
        Dim positions = Function() project.Puntos.GetPointsOfGroup(0).Select(Function(p) (p.Position.X, p.Position.Y, p.Position.Z)).ToList()
        ' The offset (10, 0, -1) moves (1, 2, 3) to (11, 2, 2) and (4, 5, 6) to (14, 5, 5).
        Assert.Equal({(11.0, 2.0, 2.0), (14.0, 5.0, 5.0)}, positions())
        Assert.True(project.Undo())
        Assert.Equal({(1.0, 2.0, 3.0), (4.0, 5.0, 6.0)}, positions())
        ' The move was the only command, so after one undo nothing is left to undo.
        Assert.False(project.CommandManager.CanUndo)
        Assert.True(project.Redo())
        Assert.Equal({(11.0, 2.0, 2.0), (14.0, 5.0, 5.0)}, positions())
    End Sub

    <Fact>
    Public Sub MergingAnOldValuedPointGroupIntoOneWithADatoFieldKeepsTheValuesAndUndoes()
        Dim project As New ProyectoGeom()
        EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(1, 0, 0)})
        EntitiesSaveHelper.GuardarComoPuntos(project, New List(Of Point3D) From {New Point3D(2, 0, 0)})
        ' Only group 0 gets the dato field at index 0, while group 1 has no fields.
        project.Puntos.Groups(0).Fields.Add(New PointFieldDef With {.Name = "dato", .Index = 0})
        ' The point is read out, changed and stored back into the list so that its new Values take
        ' effect.
        Dim kept = project.Puntos.Points(0) : kept.Values = {1.5} : project.Puntos.Points(0) = kept
        ' A point read from an old file: a value but no fields.
        Dim old = project.Puntos.Points(1) : old.HasData = True : old.DataValue = 7 : project.Puntos.Points(1) = old
        project.EjecutarComando(New MergeEntityGroupsCommand(project, TipoEntidad.Punto, {0, 1}, "Merge"))
        ' After the merge into group 0, the fielded value 1.5 and the old single value 7 both
        ' appear under the dato field.
        Assert.Equal({1.5, 7.0}, project.Puntos.GetPointsOfGroup(0).Select(Function(p) p.Values(0).Value))
        Assert.True(project.Undo())
        ' Undo restores group 1 with its own point at X 2.
        Assert.Equal(2.0, project.Puntos.GetPointsOfGroup(1).Single().Position.X)
    End Sub

End Class
