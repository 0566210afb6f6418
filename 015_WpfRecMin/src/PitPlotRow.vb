' Summarises a pit optimization result as one row per price shell, for a grid and a chart. Build
' assigns blocks to shells through result.Values, splits each block into ore or waste at the
' market price and tracks cutoff and breakeven grade ranges. It then walks the shells by ascending
' price, adding running totals, and returns only the shells that hold ore.
Imports QuavaRex.PitOptimization

''' <summary>
''' DTO para el DataGrid y la gráfica. Acumula valores fila a fila.
''' </summary>
Public Class PitPlotRow
    Public Property Price As Single
    Public Property WasteTonnes As Double
    Public Property OreTonnes As Double
    Public Property Grade As Double
    Public Property TotalOre As Double
    Public Property TotalGrade As Double
    Public Property Ratio As Double
    Public Property TotalRatio As Double
    Public Property Income As Double
    Public Property Cost As Double
    Public Property Benefit As Double
    Public Property TotalBenefit As Double
    Public Property BenefitPercent As Double
    Public Property Metal As Double
    Public Property TotalMetal As Double
    Public Property CutoffMinimum As Double
    Public Property CutoffMaximum As Double
    Public Property BreakevenMinimum As Double
    Public Property BreakevenMaximum As Double

    ''' <summary>
    ''' blocks and result.Values are read by the same index. market must be finite and positive, or
    ''' an ArgumentException is raised.
    ''' </summary>
    Public Shared Function Build(blocks As IReadOnlyList(Of PitBlock), result As PitResult, market As Single) As List(Of PitPlotRow)
        If Single.IsNaN(market) OrElse Single.IsInfinity(market) OrElse market <= 0 Then
            Throw New ArgumentException("Precio de mercado inválido.")
        End If

        ' ToDictionary throws if two statistics share a price. Minimums start at Double.MaxValue
        ' so that the first block always wins Math.Min.
        Dim ordered = result.Statistics.OrderBy(Function(s) s.Price).ToDictionary(Function(s) s.Price, Function(s) New PitPlotRow With {
                .Price = s.Price, .CutoffMinimum = Double.MaxValue, .BreakevenMinimum = Double.MaxValue
            })

        Dim shellRow As PitPlotRow
        For i = 0 To blocks.Count - 1
            shellRow = Nothing
            ' A block joins a shell only when its value equals a statistic price exactly. Any
            ' other block is skipped.
            If Not ordered.TryGetValue(result.Values(i), shellRow) Then
                Continue For
            End If

            Dim block = blocks(i)
            ' Processing cost net of the waste cost the block would otherwise incur. The block
            ' counts as ore only when its recovered value exceeds this.
            Dim blockTotalCost As Double = block.PlantCost + block.OreCost - block.WasteCost
            Dim blockTotalBenefit As Double = block.Grade * block.Weight * block.Recovery * market

            If blockTotalBenefit > blockTotalCost Then
                shellRow.Income += blockTotalBenefit
                shellRow.Cost += block.PlantCost + block.OreCost
                shellRow.OreTonnes += block.Weight
                shellRow.Metal += block.Weight * block.Grade
            Else
                shellRow.Cost += block.WasteCost
                shellRow.WasteTonnes += block.Weight
            End If

            ' Zero weight or recovery would divide by zero, so such blocks leave the ranges
            ' unchanged. For example, weight 100, recovery 0.5 and market 20 give 1000 per grade
            ' unit; plant 300, ore 200 and waste 100 then give cutoff 0.4 and breakeven 0.5.
            If block.Weight > 0 AndAlso block.Recovery > 0 Then
                Dim valuePerGrade = block.Weight * block.Recovery * market
                Dim cutoff = CSng((blockTotalCost) / valuePerGrade)
                Dim breakeven = (block.PlantCost + block.OreCost) / valuePerGrade
                shellRow.CutoffMinimum = Math.Min(shellRow.CutoffMinimum, cutoff)
                shellRow.CutoffMaximum = Math.Max(shellRow.CutoffMaximum, cutoff)
                shellRow.BreakevenMinimum = Math.Min(shellRow.BreakevenMinimum, breakeven)
                shellRow.BreakevenMaximum = Math.Max(shellRow.BreakevenMaximum, breakeven)
            End If
        Next

        ' The sums are kept in Single, so each running total is rounded to single precision.
        Dim cumOre As Single = 0
        Dim cumWaste As Single = 0
        Dim cumMetal As Single = 0
        Dim cumBenefit As Single = 0

        Dim rows As New List(Of PitPlotRow)

        For Each row In ordered.Values.OrderBy(Function(r) r.Price)
            ' Shells with no ore are dropped, but their waste still enters TotalRatio and their
            ' cost TotalBenefit.
            If row.OreTonnes <= 0 Then
                cumWaste = CSng(cumWaste + row.WasteTonnes)
                cumBenefit = CSng(cumBenefit + row.Income - row.Cost)
                Continue For
            End If

            row.Grade = Math.Round(row.Metal / row.OreTonnes, 3)
            row.Benefit = row.Income - row.Cost
            ' A shell with no cost reports 0 percent instead of dividing by zero.
            row.BenefitPercent = If(row.Cost > 0, Math.Round(row.Benefit / row.Cost * 100, 2), 0)

            cumOre = CSng(cumOre + row.OreTonnes)
            cumWaste = CSng(cumWaste + row.WasteTonnes)
            cumMetal = CSng(cumMetal + row.Metal)
            cumBenefit = CSng(cumBenefit + row.Benefit)

            row.TotalOre = cumOre
            row.TotalMetal = cumMetal
            row.TotalBenefit = cumBenefit
            row.TotalGrade = If(cumOre > 0, cumMetal / cumOre, 0)
            row.Ratio = row.WasteTonnes / row.OreTonnes
            row.TotalRatio = If(cumOre > 0, cumWaste / cumOre, 0)

            ' A value still at MaxValue means no block in the shell had positive weight and
            ' recovery.
            If row.CutoffMinimum = Double.MaxValue Then
                row.CutoffMinimum = 0
            End If
            If row.BreakevenMinimum = Double.MaxValue Then
                row.BreakevenMinimum = 0
            End If

            rows.Add(row)
        Next

        Return rows
    End Function
End Class
