Imports QuavaRex.PitOptimization

Public Class PitEngineTests
    ' A 5 x 5 x 3 grid of 10 m blocks (Z grows upward), 100 t each, plant 100, ore 20 and waste 10
    ' per block; one ore block of grade 1 at the bottom centre (3, 3, 1), under 30 blocks of waste,
    ' and an outcrop of grade 0.5 at the top corner (1, 1, 3), under nothing.
    Private Shared Function Grid(Optional oreValue As Single = 880.0F) As List(Of PitBlock)
        Dim blocks As New List(Of PitBlock)
        For z = 1 To 3
            For y = 1 To 5
                For x = 1 To 5
                    Dim ore = x = 3 AndAlso y = 3 AndAlso z = 1, outcrop = x = 1 AndAlso y = 1 AndAlso z = 3
                    blocks.Add(New PitBlock With {.X = x, .Y = y, .Z = z, .Weight = 100, .Recovery = 1,
                        .Grade = If(ore, 1, If(outcrop, 0.5F, 0)), .PlantCost = 100, .OreCost = 20, .WasteCost = 10,
                        .InitialValue = If(ore, oreValue, If(outcrop, 380.0F, -10.0F))})
                Next
            Next
        Next
        Return blocks
    End Function

    ' At 45 degrees the cone widens by one block a level from a half-block start: radius 15 m one
    ' level up (the 3 x 3 blocks above), 25 m two levels up (the 5 x 5 blocks but the corners).
    Private Shared Function InShell(b As PitBlock) As Boolean
        Dim dx = b.X - 3, dy = b.Y - 3
        Select Case b.Z
            Case 1 : Return dx = 0 AndAlso dy = 0
            Case 2 : Return Math.Abs(dx) <= 1 AndAlso Math.Abs(dy) <= 1
            Case Else : Return dx * dx + dy * dy <= 5
        End Select
    End Function

    <Theory>
    <InlineData(False, 880.0F, 960L)>
    <InlineData(True, 880.0F, 960L)>
    <InlineData(False, 350.0F, 430L)>
    Public Sub RichBlockUnderWasteIsMinedWithItsSlopeCone(variableSlope As Boolean, oreValue As Single, topValue As Long)
        Dim blocks = Grid(oreValue)
        ' The ore pays 1000 - 120 = 880 at price 10 and 500 - 120 = 380 at price 5, both more than
        ' the 300 of its 30 waste blocks; at price 3 it is waste. The outcrop pays 380, 130 and 30.
        ' An initial value of 350 (below the 380 at price 5) sends the solve down its price-by-price
        ' path: the pit of price 10 then bounds the smaller ones.
        Dim result = New PitEngine().Calculate(blocks, 10, 10, 10, {10.0F, 5.0F, 3.0F}, 45, variableSlope,
                                               CancellationToken.None, Nothing, 1)

        For i = 0 To blocks.Count - 1
            Dim expected = If(InShell(blocks(i)), 5.0F, If(blocks(i).Grade = 0.5F, 3.0F, 0.0F))
            Assert.Equal(expected, result.Values(i))
        Next
        Assert.Equal({10.0F, 5.0F, 3.0F}, result.Statistics.Select(Function(s) s.Price))
        Assert.Equal({32, 32, 1}, result.Statistics.Select(Function(s) s.Blocks))
        Assert.Equal({topValue, 210L, 30L}, result.Statistics.Select(Function(s) s.EconomicValue))
        Dim top = result.Statistics(0)
        Assert.Equal(200.0, top.OreTonnes)
        Assert.Equal(3000.0, top.WasteTonnes)
        Assert.Equal(0.75, top.Grade)
        Assert.Equal(960.0, top.Benefit, 3)
        Assert.Equal(210.0, result.Statistics(1).Benefit, 3)
        Assert.Equal(30.0, result.Statistics(2).Benefit, 3)
    End Sub

    <Fact>
    Public Sub AShellWithNothingToSellAtItsPriceJoinsTheNextHigherPrice()
        ' Ore of grade 0.2 pays 200 - 120 = 80 at price 10 and nothing at 5; the fill block above it
        ' earns 10 (a waste cost of -10) at both. The pit of price 5 is the fill alone, which sells
        ' nothing there, so its shell joins the one of price 10.
        Dim blocks As New List(Of PitBlock) From {
            New PitBlock With {.X = 1, .Y = 1, .Z = 1, .Weight = 100, .Recovery = 1, .Grade = 0.2F,
                .PlantCost = 100, .OreCost = 20, .WasteCost = 10, .InitialValue = 80},
            New PitBlock With {.X = 1, .Y = 1, .Z = 2, .Weight = 100, .Recovery = 1,
                .PlantCost = 100, .OreCost = 20, .WasteCost = -10, .InitialValue = 10}}
        Dim result = New PitEngine().Calculate(blocks, 10, 10, 10, {10.0F, 5.0F}, 45, False, CancellationToken.None, Nothing, 1)
        Assert.Equal({10.0F, 10.0F}, result.Values)
        Assert.Equal({2, 0}, result.Statistics.Select(Function(s) s.Blocks))
    End Sub

    <Fact>
    Public Sub ConstantSlopeConeStartsFromBothBlockSides()
        ' 10 x 20 m blocks start the cone at (10 + 20) / 4 = 7.5 m, 10 m wider a level: one level up
        ' it takes the X neighbours (10 m) but not the Y ones (20 m), so 14 waste blocks go with the
        ' ore, and the outcrop makes 16.
        Dim result = New PitEngine().Calculate(Grid(), 10, 20, 10, {10.0F}, 45, False, CancellationToken.None, Nothing, 1)
        Assert.Equal(16, result.Statistics(0).Blocks)
    End Sub

    <Fact>
    Public Sub BadInputAndCancellationStopTheCalculation()
        Dim engine As New PitEngine()
        Dim prices = {10.0F, 5.0F}
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(New List(Of PitBlock), 10, 10, 10, prices, 45, False, CancellationToken.None))
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(Grid(), 10, 10, 10, {5.0F, 10.0F}, 45, False, CancellationToken.None))
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(Grid(), 10, 10, 10, {Single.NaN}, 45, False, CancellationToken.None))
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(Grid(), 10, 10, 10, prices, 90, False, CancellationToken.None))
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(Grid(), 10, 0, 10, prices, 45, False, CancellationToken.None))
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(Grid(Single.PositiveInfinity), 10, 10, 10, prices, 45, False, CancellationToken.None))
        Dim twice = Grid()
        twice.Add(twice(0))
        Assert.Throws(Of ArgumentException)(Sub() engine.Calculate(twice, 10, 10, 10, prices, 45, False, CancellationToken.None))

        Using cancelled As New CancellationTokenSource()
            cancelled.Cancel()
            Assert.ThrowsAny(Of OperationCanceledException)(Sub() engine.Calculate(Grid(), 10, 10, 10, prices, 45, False, cancelled.Token))
        End Using
    End Sub
End Class
