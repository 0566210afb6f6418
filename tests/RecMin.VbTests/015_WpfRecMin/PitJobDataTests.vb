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

    Public Sub Dispose() Implements IDisposable.Dispose
        _project.Dispose()
        If Directory.Exists(_legends) Then Directory.Delete(_legends, True)
    End Sub
End Class
