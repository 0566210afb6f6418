Imports GalvaRo.Blocks
Imports GarmeRen
Imports MelviLor

Public Class BlockReportTests

    <Fact>
    Public Sub ReportSplitsTonnesAtTheCutoffWithTheDefaultWeightAndGrade()
        Dim snapshot = BlockReportOperations.Capture(NewBlockProject(), 0)
        BlockReportOperations.ResolveMetadata(snapshot)
        Dim weight = GradeTonnageOperations.DefaultWeight(snapshot), grade = GradeTonnageOperations.DefaultGrade(snapshot)
        Assert.Equal(("Peso", "Au"), (weight.Name, grade.Name))
        ' At cutoff 2.0 the blocks with Au 2 and 3 count as above, so the cutoff value itself
        ' falls above. Their 20 + 30 = 50 t give a mean of (2 x 20 + 3 x 30) / 50 = 2.6, and block
        ' 1 leaves 10 t below. The volume is three 10 m cubes, 3000.
        Dim report = BlockReportOperations.Calculate(snapshot, weight, Nothing, {grade}, grade, 2.0)
        Assert.Equal((3L, 3000.0, 60.0), (report.Total.Blocks, report.Total.Volume, report.Total.Tonnes))
        Assert.Equal((2L, 50.0), (report.Above.Blocks, report.Above.Tonnes))
        Assert.Equal(2.6, report.Above.Grades(0).Mean.Value, 9)
        Assert.Equal(10.0, report.Below.Tonnes)
    End Sub

    <Fact>
    Public Sub GradeTonnageCurveGivesTonnesAndMeanGradeAboveEachCutoff()
        Dim snapshot = BlockReportOperations.Capture(NewBlockProject(), 0)
        Dim curve = GradeTonnageOperations.Prepare(snapshot, snapshot.Fields(0), snapshot.Fields(1))
        Dim points = curve.Calculate(1, 3, 2).Points
        ' The three points match cutoffs 1, 2 and 3, each keeping the blocks at or above it: 60,
        ' 50 and 30 t, with the same mean of 2.6 at cutoff 2.
        Assert.Equal({60.0, 50.0, 30.0}, points.Select(Function(p) p.Tonnes))
        Assert.Equal(2.6, points(1).MeanGrade.Value, 9)
        ' A curve needs a weight field, so Prepare refuses Nothing.
        Assert.Throws(Of ArgumentException)(Sub() GradeTonnageOperations.Prepare(snapshot, snapshot.Fields(0), Nothing))
    End Sub

    <Fact>
    Public Sub ReportTableListsTheActiveBlocksWithTheirGeometricVolume()
        Dim project = NewBlockProject()
        Dim blocks = project.Bloques.Blocks
        ' Block 1 is made inactive, so the table lists only blocks 2 and 3.
        Dim first = blocks(0) : first.Active = False : blocks(0) = first
        Assert.True(BlockReportTableOperations.Available(project, 0))
        Dim source = BlockReportTableOperations.Capture(project, 0)
        Assert.Equal((2, "Peso", "Modelo"), (source.BlockCount, source.WeightField, source.Origin))
        Dim table = BlockReportTableOperations.Read(source, {"Au", "idx"})
        ' VolumenGeometrico is appended after the requested columns, at 10 x 10 x 10 = 1000 per
        ' block.
        Assert.Equal({"Au", "idx", "VolumenGeometrico"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal({(2.0, 2, 1000.0), (3.0, 3, 1000.0)}, table.Rows.Cast(Of DataRow)().Select(Function(r) (CDbl(r(0)), CInt(r(1)), CDbl(r(2)))))
    End Sub

    <Fact>
    Public Sub FieldFilterDeactivatesTheMatchingBlocksAndUndoBringsThemBack()
        Dim project = NewBlockProject()
        Dim snapshot = BlockFieldFilterOperations.Capture(project, 0, 0)
        Dim result = BlockFieldFilterOperations.Calculate(snapshot, BlockFieldComparison.Greater, 1.5)
        Assert.Equal({False, True, True}, result.Remove)
        ' Deactivate keeps the blocks and only clears Active; Apply, used below, removes them from
        ' the group.
        Assert.Equal(2, BlockFieldFilterOperations.Deactivate(project, snapshot, result, "filter"))
        Assert.Equal({True, False, False}, project.Bloques.Blocks.Select(Function(b) b.Active))
        Assert.True(project.Undo())
        Assert.All(project.Bloques.Blocks, Sub(b) Assert.True(b.Active))

        Dim text = BlockFieldFilterOperations.Capture(project, 0, 2)
        Dim byText = BlockFieldFilterOperations.CalculateText(text, BlockTextComparison.Equal, "A")
        Assert.Equal(1, BlockFieldFilterOperations.Apply(project, text, byText, "remove"))
        Assert.Equal({2, 3}, project.Bloques.GetBlocksOfGroup(0).Select(Function(b) b.Idx))
        ' The values come from the snapshot taken before the removal, so A is still listed.
        Assert.Equal({"A", "B"}, BlockFieldFilterOperations.GetValues(text).Values)
    End Sub

End Class
