Imports GalvaRo.Blocks
Imports GarmeRen
Imports MelviLor

Public Class BlockInterpolationTests

    <Fact>
    Public Sub IdwFromTwoHoleCompositesWritesANewGradeFieldThatUndoRemoves()
        Dim project = NewBlockProject()
        ' Both holes lie at y 5, 5 m off the row of blocks: one beside block 1 at x 10, the other
        ' beside block 3 at x 30.
        Dim holes = AddHoles(project, (10, 5, 1.0, "ox"), (30, 5, 3.0, "sf"))
        Assert.True(BlockInterpolationOperations.Available(project, holes, 0))
        Dim snapshot = BlockInterpolationOperations.Capture(project, holes, 0, {0}, True)
        ' A 10 m composite spans each whole hole, so each hole yields a single sample at its
        ' midpoint, z 0.
        Dim composites = AssayComposites.Generate(snapshot.Holes, 1, New CompositeOptions With {.Length = 10}).Samples
        Assert.Equal({(10.0, 0.0, 1.0), (30.0, 0.0, 3.0)}, composites.Select(Function(c) (c.Point.X, c.Point.Z, c.Values(0).Value)))
        ' The expected value weights each hole by the inverse of its squared distance. Block 2, at
        ' x 20, has a squared distance of 125 to both holes, so it gets the plain mean, 2.
        Dim idw = BlockIdwInterpolation.Calculate(composites, snapshot.Centres, 1, New BlockIdwOptions With {.CategoryField = 0, .AnisotropicDistance = False})
        Dim mapping As New BlockInterpolationOperations.FieldMapping With {.SourceIndex = 0, .Target = "CuIdw"}
        BlockInterpolationOperations.Apply(project, snapshot, idw, {mapping}, "", "", "", False, "test", "idw")

        Dim field = project.Bloques.Groups(0).Fields.Single(Function(f) f.Name = "CuIdw")
        ' CuIdw is appended after Au, Peso and Lito, so it takes index 3 and records the hole
        ' group and the method.
        Assert.Equal((3, "Holes", "IDW"), (field.Index, field.CalculationSource, field.CalculationMethod))
        ' Block 1 lies 5 m from hole 1 and sqrt(425) m from hole 3; block 2 halfway.
        Dim expected = (1 / 25.0 + 3 / 425.0) / (1 / 25.0 + 1 / 425.0)
        Dim values = project.Bloques.GetBlocksOfGroup(0).Select(Function(b) CDbl(b.Values(3))).ToArray()
        Assert.Equal(expected, values(0), 9)
        Assert.Equal(2.0, values(1), 9)
        Assert.True(project.Undo())
        Assert.DoesNotContain(project.Bloques.Groups(0).Fields, Function(f) f.Name = "CuIdw")
        ' After Undo the snapshot no longer matches the project, so applying it again is refused
        ' with ChangedSource.
        Assert.Equal("ChangedSource", Assert.Throws(Of ArgumentException)(Sub() BlockInterpolationOperations.Apply(project, snapshot, idw, {mapping}, "", "", "", False, "test", "idw")).Message)
    End Sub

End Class
