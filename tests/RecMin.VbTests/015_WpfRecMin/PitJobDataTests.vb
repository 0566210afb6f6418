Imports System.IO
Imports GarmeRen
Imports MelviLor
Imports QuavaRex.PitOptimization
Imports WpfRecMin

' The steps of a pit job (PitJob.RunAsync/ApplyAndDismiss) that don't need its WPF result window:
' the snapshot of the block node, the pseudoflow engine, the legend and the write-back to the node.
Public Class PitJobDataTests
    Implements IDisposable

    Private ReadOnly _legends As String = Path.Combine(Path.GetTempPath(), "RecMinPitLegends" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _project As New ProyectoGeom()

    ' A 3 x 3 x 2 node of 10 m blocks of 1000 t (DENS), costs 1 a tonne: one block of grade 0.2 at
    ' the bottom centre pays 18000 at price 100 (under 9 waste blocks, 9000) and nothing at price 10.
    Private Function Node() As Integer
        Dim index = _project.Bloques.AddGroup("Pit", Nothing, 1)
        _project.Bloques.Groups(index).Fields.AddRange({
            New BlockFieldDef With {.Name = "CU", .Index = 0, .DataType = BlockFieldType.Double},
            New BlockFieldDef With {.Name = "DENS", .Index = 1, .DataType = BlockFieldType.Double}})
        For z = 1 To 2
            For y = 1 To 3
                For x = 1 To 3
                    _project.Bloques.AddBlockToGroup(index, New BlockEntity With {
                        .Idx = x, .Idy = y, .Idz = z, .Center = New Point3D(x * 10, y * 10, z * 10),
                        .SizeX = 10, .SizeY = 10, .SizeZ = 10, .Active = True,
                        .Values = {If(x = 2 AndAlso y = 2 AndAlso z = 1, 0.2, 0.0), 1000.0}})
                Next
            Next
        Next
        Return index
    End Function

    Private Shared Function Configuration() As PitConfiguration
        Dim c As New PitConfiguration With {.Prices = "100; 10"}
        c.Parameter("Grade").Field = "CU"
        c.Parameter("Weight").Field = "DENS"
        Return c
    End Function

    <Fact>
    Public Sub NodeIsOptimisedAndEachBlockGetsTheLowestPriceOfItsPit()
        Dim index = Node()
        Dim group = _project.Bloques.Groups(index)
        Dim config = Configuration()

        Dim snapshot = PitModelData.Read(_project, group, index, config, CancellationToken.None)
        Dim result = New PitEngine().Calculate(snapshot.Blocks, snapshot.SizeX, snapshot.SizeY, snapshot.SizeZ,
            config.PriceValues(), CSng(config.Parameter("Angle").Value), False, CancellationToken.None)
        Dim legend = PitModelData.EnsureLegend(config, Nothing, _legends)
        PitModelData.Apply(_project, group, index, config, snapshot, result, legend, _legends)

        Assert.Equal("PIT 0 · 10 · 100", legend)
        Assert.Equal("PIT_OPT", group.ColorFieldName)
        Dim output = group.Fields.Single(Function(f) f.Name = "PIT_OPT").Index
        Dim blocks = _project.Bloques.GetBlocksOfGroup(index).ToArray()
        Assert.Equal(18, blocks.Length)
        For Each block In blocks
            Dim inPit = block.Idz = 2 OrElse block.Idx = 2 AndAlso block.Idy = 2
            Assert.Equal(If(inPit, 100.0, 0.0), CDbl(block.Values(output)))
        Next
        ' A second optimisation of the same node finds its legend and reuses it.
        Assert.Equal(legend, PitModelData.EnsureLegend(config, Nothing, _legends))
    End Sub

    <Fact>
    Public Sub SnapshotFingerprintChangesWithTheDataAndBadBlocksAreRefused()
        Dim index = Node()
        Dim group = _project.Bloques.Groups(index)
        Dim config = Configuration()
        Dim first = PitModelData.Read(_project, group, index, config, CancellationToken.None).Fingerprint
        Assert.Equal(first, PitModelData.Read(_project, group, index, config, CancellationToken.None).Fingerprint)

        ' The save step compares fingerprints: a grade edited meanwhile must show.
        Dim block = _project.Bloques.Blocks(0)
        block.Values = {0.5, 1000.0}
        _project.Bloques.Blocks(0) = block
        Assert.NotEqual(first, PitModelData.Read(_project, group, index, config, CancellationToken.None).Fingerprint)

        block.Values = {0.5, Nothing}
        _project.Bloques.Blocks(0) = block
        Assert.Contains("MissingWeight", Assert.Throws(Of ArgumentException)(Sub() PitModelData.Read(_project, group, index, config, CancellationToken.None)).Message)
        config.CreateField = False
        Assert.Contains("OutputMissing", Assert.Throws(Of ArgumentException)(Sub() PitModelData.Read(_project, group, index, config, CancellationToken.None)).Message)
    End Sub

    <Fact>
    Public Sub CutOffUsesTheBlockValuesOfMappedCosts()
        ' A plant cost read from DENS (1000 a tonne) puts the cut-off above grade 0.2: that block
        ' is waste, valued at minus its waste cost (1 a tonne, 1000 t).
        Dim index = Node()
        Dim config = Configuration()
        config.Parameter("Plant").Field = "DENS"
        Dim snapshot = PitModelData.Read(_project, _project.Bloques.Groups(index), index, config, CancellationToken.None)
        Assert.Equal(-1000.0F, snapshot.Blocks.Single(Function(b) b.Grade > 0).InitialValue)
    End Sub

    <Fact>
    Public Sub ShellWithoutOreStillCountsInTheTotalsOfLaterShells()
        ' Shell 10 is one waste block; shell 20 one ore block (50000 at market 50) and one waste
        ' block. Each block is 1000 t with plant cost 2000 and waste cost 1000.
        Dim block = Function(grade As Single) New PitBlock With {.Weight = 1000, .Grade = grade, .Recovery = 1, .PlantCost = 2000, .WasteCost = 1000}
        Dim result As New PitResult With {.Values = {10.0F, 20.0F, 20.0F}}
        result.Statistics.AddRange({New PitStatistics With {.Price = 10}, New PitStatistics With {.Price = 20}})
        Dim row = PitPlotRow.Build({block(0), block(1), block(0)}, result, 50).Single()
        Assert.Equal(2.0, row.TotalRatio)
        Assert.Equal(50000.0 - 2000 - 1000 - 1000, row.TotalBenefit)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _project.Dispose()
        If Directory.Exists(_legends) Then Directory.Delete(_legends, True)
    End Sub
End Class
