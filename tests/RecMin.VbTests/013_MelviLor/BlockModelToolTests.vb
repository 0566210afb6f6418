Imports System.IO
Imports GalvaRo.Blocks
Imports GarmeRen
Imports MelviLor

Public Class BlockModelToolTests

    ''' <summary>
    ''' Collects the X of each triangle's three vertices from the shared vertex list, which V0, V1
    ''' and V2 index into.
    ''' </summary>
    Private Shared Function XRange(project As ProyectoGeom, group As Integer) As (Double, Double)
        Dim xs = project.Triangulos.GetTrianglesOfGroup(group).SelectMany(Function(t) {t.V0, t.V1, t.V2}).Select(Function(v) project.Triangulos.Vertices(v).Position.X).ToList()
        Return (xs.Min(), xs.Max())
    End Function

    <Fact>
    Public Sub EnvelopeOfTheActiveBlocksBecomesAMeshAndT3RemovesTheBlocksInsideIt()
        Dim project = NewBlockProject()
        Dim blocks = project.Bloques.Blocks
        ' Block 3 is made inactive, so the envelope covers only blocks 1 and 2.
        Dim last = blocks(2) : last.Active = False : blocks(2) = last
        Dim snapshot = BlockEnvelopeOperations.Snapshot(project, 0)
        Assert.Equal({1, 2}, snapshot.Select(Function(b) b.Idx))
        Dim mesh = BlockEnvelopeOperations.AddMesh(project, BlockEnvelopeGenerator.Generate(snapshot), "Shell", "envelope")
        Assert.Equal("Shell", project.Triangulos.Groups(mesh).Name)
        ' The envelope runs along the outer faces of those blocks: centres 10 and 20 with a
        ' half-width of 5 give 5 to 25.
        Assert.Equal((5.0, 25.0), XRange(project, mesh))

        Dim t3 = BlockT3Operations.Capture(project, 0, mesh)
        ' Blocks 1 and 2 lie inside the mesh and are marked; block 3, centred at 30, lies outside
        ' it.
        Dim result = BlockT3Filter.Calculate(t3.Blocks, t3.Mesh, True)
        Assert.Equal({True, True, False}, result.Remove)
        ' Apply returns the number of blocks removed, here 2, and leaves block 3 in place even
        ' though it is inactive.
        Assert.Equal(2, BlockT3Operations.Apply(project, t3, result, "t3"))
        Assert.Equal({3}, project.Bloques.GetBlocksOfGroup(0).Select(Function(b) b.Idx))
        ' Each operation is its own undo step, undone in reverse order: the first Undo restores
        ' the blocks, the second removes the envelope mesh.
        Assert.True(project.Undo())
        Assert.Equal(3, project.Bloques.GetBlocksOfGroup(0).Count())
        Assert.True(project.Undo())
        Assert.True(project.Triangulos.Groups(mesh).Deleted)
    End Sub

    <Fact>
    Public Sub EconomicBlocksAndTheirMiningBoxAreAddedAsOneUndoStep()
        Dim project = NewBlockProject()
        Dim source = project.Bloques.Groups(0)
        source.ColorFieldName = "Au"
        Dim input = EconomicBlockOperations.Snapshot(project, 0)
        ' Tonnes are read from Peso: 10, 20 and 30.
        Assert.Equal({10.0, 20.0, 30.0}, input.Select(Function(i) i.Tonnes))
        Dim grouping = EconomicBlockGrouping.Generate(input, 1.5, 0)
        Dim boxes = EconomicMiningBoxes.Generate(input, grouping, 1.5, New EconomicBlockMinimums(), New EconomicBoxOptions(20, 20, 10, 10, 10, 1))
        Dim index = EconomicBlockOperations.AddResult(project, source, grouping, "Economic", "economic", boxes)
        ' The new group holds blocks 2 and 3, with Au 2 and 3; block 1, with Au 1, is left out.
        Assert.Equal({2, 3}, project.Bloques.GetBlocksOfGroup(index).Select(Function(b) b.Idx))
        Dim box = Assert.Single(project.Triangulos.Groups)
        ' One box has six faces of two triangles each; its X range, 15 to 35, matches the outer
        ' faces of blocks 2 and 3.
        Assert.Equal(12, project.Triangulos.GetTrianglesOfGroup(0).Count())
        Assert.Equal((15.0, 35.0), XRange(project, 0))
        Assert.True(project.Undo())
        ' The group and the box were added together, so one Undo deletes both.
        Assert.True(project.Bloques.Groups(index).Deleted AndAlso box.Deleted)
        source.ColorFieldName = ""
        ' Snapshot takes its grade from ColorFieldName, so with no colour field it throws NoGrade.
        Assert.Equal("NoGrade", Assert.Throws(Of ArgumentException)(Sub() EconomicBlockOperations.Snapshot(project, 0)).Message)
    End Sub

    <Fact>
    Public Sub ImportedBlockTableBecomesANewGroupThatNeedsWeightAndLithology()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "Modelo" & Guid.NewGuid().ToString("N") & ".csv")
        ' Fields are separated by ';' and grades use a decimal comma, as in 1,5.
        File.WriteAllText(path, "x;y;z;dx;dy;dz;peso;lito;au" & vbLf & "5;5;5;10;10;10;26;ox;1,5" & vbLf & "15;5;5;10;10;10;27;sf;0,5" & vbLf)
        Try
            Dim table = BlockImportFile.Read(path)
            Dim analysis = BlockTableImport.Analyze(table)
            Dim settings = analysis.Settings
            settings.Name = "Imported"
            settings.WeightField = "peso" : settings.LithologyField = "lito"
            Dim result = BlockTableImport.Build(table, analysis.Columns, settings)
            Dim project = NewBlockProject()
            ' NewBlockProject already holds group 0, so the import becomes group 1.
            Dim index = BlockTableImportOperations.Add(project, result, settings, path, "", New BlockImportMetadata(), "import")
            Assert.Equal((1, "Imported"), (index, project.Bloques.Groups(index).Name))
            Dim imported = project.Bloques.GetBlocksOfGroup(index).ToList()
            Assert.Equal({5.0, 15.0}, imported.Select(Function(b) b.Center.X))
            ' Doubled backslashes in ImportInformation are turned back into single ones before the
            ' path is looked for.
            Assert.Contains(path, project.Bloques.Groups(index).ImportInformation.Replace("\\", "\"))
            Assert.True(project.Undo())
            Assert.Equal(3, project.Bloques.Blocks.Where(Function(b) b.GroupIndex = 0).Count())

            settings.WeightField = "" : settings.LithologyField = ""
            ' Build still accepts a table without weight and lithology; it is Add that refuses it
            ' with RequiredModelFields.
            Dim plain = BlockTableImport.Build(table, analysis.Columns, settings)
            Assert.Equal("RequiredModelFields", Assert.Throws(Of ArgumentException)(Sub() BlockTableImportOperations.Add(project, plain, settings, path, "", New BlockImportMetadata(), "import")).Message)
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class
