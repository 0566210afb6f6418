/*
 * xUnit tests for the block-model calculations: inverse-distance estimation, drill-hole
 * compositing, value filters, totals and reports, grade–tonnage curves, block mass, the share of
 * each block inside a solid, and filling a closed mesh with blocks. Several tests share the Weight
 * and Grade field definitions and the Block helper, so value slot 0 always holds weight and slot 1
 * holds grade. Each test builds its own inputs and shares no mutable state with the others.
 */
using GalvaRo.Blocks;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoBlockTests
{
    /// <summary>
    /// Weight and Grade name the two slots that Block fills, index 0 and index 1. BlockInformation,
    /// BlockReport and GradeTonnageCurve find their values through these definitions.
    /// </summary>
    static readonly BlockFieldDef Weight = new() { Name = "Peso", Index = 0, DataType = BlockFieldType.Double };
    static readonly BlockFieldDef Grade = new() { Name = "Cu", Index = 1, DataType = BlockFieldType.Double };

    /// <summary>
    /// Every block is a 2 m cube, so each has a volume of 8, and the blocks are placed along the x
    /// axis. A null argument leaves that value empty, and blocks are active unless told otherwise.
    /// </summary>
    static BlockEntity Block(double x, object? weight, object? grade, bool active = true) =>
        new() { Center = new Point3D(x, 0, 0), SizeX = 2, SizeY = 2, SizeZ = 2, Values = [weight, grade], Active = active };

    [Fact]
    public void BlockIdw_weights_two_samples_by_inverse_squared_distance()
    {
        // There are two samples on the x axis, at 0 and 3. Their first values are 10 and 40, and
        // the second value is always 0.
        var samples = new[] { new Point3D(0, 0, 0), new Point3D(3, 0, 0) }.Select((p, i) =>
            new AssayComposite { HoleKey = "H" + i, Point = p, Values = [i == 0 ? 10.0 : 40.0, 0.0] }).ToList();
        // Anisotropy is off, so the expected value in the assertion below uses the plain distances
        // 1 and 2 from the target at x = 1.
        var options = new BlockIdwOptions { CategoryField = 1, AnisotropicDistance = false };
        var result = BlockIdwInterpolation.Calculate(samples, [new Point3D(1, 0, 0)], 2, options);
        // Weights 1/1 and 1/4: (10 + 40 / 4) / 1.25 = 16.
        Assert.Equal(16, result.Values[0][0]!.Value, 9);
        // Estimated is 1 because there is one target point and it receives a value.
        Assert.Equal(1, result.Estimated);
    }

    [Fact]
    public void AssayComposites_cut_a_hole_into_equal_length_weighted_composites()
    {
        // The hole runs from depth 0 to 10 between z 100 and z 90, so it is vertical. It holds two
        // intervals: 0–2 m with value 1 and 2–10 m with value 2.
        var hole = new CompositeHole("H1", "H1", [0, 10], [new Point3D(0, 0, 100), new Point3D(0, 0, 90)],
            [new CompositeInterval(0, 2, [1.0]), new CompositeInterval(2, 10, [2.0])], []);
        // A length of 5 m cuts the 10 m hole into exactly two composites.
        var result = AssayComposites.Generate([hole], 1, new CompositeOptions { Length = 5 });
        Assert.Equal(2, result.Samples.Count);
        // First composite: 2 m at 1 and 3 m at 2 -> 8 / 5 = 1.6; second: 5 m at 2.
        Assert.Equal(1.6, result.Samples[0].Values[0]!.Value, 9);
        Assert.Equal(2.0, result.Samples[1].Values[0]!.Value, 9);
        // The first composite's centre is 2.5 m down a vertical hole that starts at z 100, so 100
        // − 2.5 = 97.5.
        Assert.Equal(97.5, result.Samples[0].Point.Z, 9);
    }

    [Fact]
    public void BlockFieldFilter_marks_blocks_above_a_threshold_leaving_empty_values_out()
    {
        // The third block has no grade, which tests how empty values are handled.
        var blocks = new[] { Block(0, 8.0, 0.5), Block(2, 8.0, 1.5), Block(4, 8.0, null) };
        // This compares field 1 (the grade) with the rule "greater than 1".
        var result = BlockFieldFilter.Calculate(blocks, 1, BlockFieldComparison.Greater, 1);
        // Only 1.5 exceeds 1. The block with an empty grade is not marked, so an empty value never
        // counts as a match.
        Assert.Equal([false, true, false], result.Remove);
        Assert.Equal(1, result.Removed);
        // Minimum and maximum are taken only over non-empty values, here 0.5 and 1.5.
        Assert.Equal(0.5, result.Minimum);
        Assert.Equal(1.5, result.Maximum);
        // "ox" matches "Oxide" but not "Sulphide", so the StartsWith test is expected to ignore
        // case.
        var text = BlockFieldFilter.CalculateText([Block(0, 8.0, "Oxide"), Block(2, 8.0, "Sulphide")], 1, BlockTextComparison.StartsWith, "ox");
        Assert.Equal([true, false], text.Remove);
    }

    [Fact]
    public void BlockInformation_totals_volume_weight_and_mean_grade_by_activity()
    {
        // The third block is inactive, so it counts in All and Inactive but not in Active.
        var blocks = new[] { Block(0, 10.0, 1.0), Block(2, 30.0, 3.0), Block(4, 20.0, 5.0, active: false) };
        var result = BlockInformation.Calculate(blocks, Weight, Grade);
        Assert.Equal(3, result.All.Count);
        // Three blocks of 8 m³ each give 24.
        Assert.Equal(24, result.All.Volume, 9);
        Assert.Equal(60, result.All.Weight!.Value, 9);
        // Weighted mean (10 + 90 + 100) / 60.
        Assert.Equal(200.0 / 60, result.All.Mean!.Value, 9);
        // Only the two active blocks count here: 10 + 30 = 40.
        Assert.Equal(40, result.Active.Weight!.Value, 9);
        Assert.Equal(1, result.Inactive.Count);
    }

    [Fact]
    public void BlockReport_splits_tonnes_at_the_cutoff()
    {
        var blocks = new[] { Block(0, 10.0, 1.0), Block(2, 30.0, 3.0), Block(4, 20.0, null) };
        // Grade is used both as a reported field and as the cutoff field, with a cutoff of 2.
        var report = BlockReport.Calculate(blocks, Weight, null, [Grade], Grade, 2);
        // Tracing the blocks: the grade-3 block (30 t) is above the cutoff, the grade-1 block (10
        // t) is below it, and the block with no grade (20 t) goes to MissingCutoff.
        Assert.Equal(30, report.Above.Tonnes, 9);
        Assert.Equal(10, report.Below.Tonnes, 9);
        Assert.Equal(20, report.MissingCutoff.Tonnes, 9);
    }

    [Fact]
    public void BlockReport_rejects_a_negative_weight()
    {
        // A negative weight stops the whole report, and the exception message is the code
        // "InvalidWeight".
        var error = Assert.Throws<BlockReportValueException>(() => BlockReport.Calculate([Block(0, -1.0, 1.0)], Weight, null, [Grade]));
        Assert.Equal("InvalidWeight", error.Message);
    }

    [Fact]
    public void GradeTonnageCurve_sums_tonnes_and_mean_grade_above_each_cutoff()
    {
        // The 5 t block has no grade, so it adds to MissingGrades and stays out of every tonnage.
        var curve = GradeTonnageCurve.Prepare([Block(0, 10.0, 1.0), Block(2, 30.0, 3.0), Block(4, 5.0, null)], Grade, Weight);
        // The arguments give the three cutoffs 0, 1 and 2, as the next assertion checks.
        var result = curve.Calculate(0, 2, 2);
        Assert.Equal([0.0, 1.0, 2.0], result.Points.Select(p => p.Cutoff));
        // The grade-1 block still counts at cutoff 1, so the comparison includes the cutoff value.
        // At cutoff 2 only the 30 t block remains.
        Assert.Equal([40.0, 40.0, 30.0], result.Points.Select(p => p.Tonnes));
        // At cutoff 0 the mean is weighted by tonnes: (10·1 + 30·3) / 40 = 2.5.
        Assert.Equal(2.5, result.Points[0].MeanGrade!.Value, 9);
        Assert.Equal(1, result.MissingGrades);
    }

    [Fact]
    public void BlockMass_weight_is_volume_times_density()
    {
        // The volume is 2·3·4 = 24 m³, and 24 × 2.5 gives a weight of 60.
        Assert.Equal(2 * 3 * 4 * 2.5, BlockMass.Weight(2, 3, 4, 2.5), 9);
        // A density of zero is rejected with ArgumentException instead of giving a weight of zero.
        Assert.Throws<ArgumentException>(() => BlockMass.Weight(2, 3, 4, 0));
        Assert.True(BlockMass.WeightField(0, 2.5).IsPeso);
    }

    [Fact]
    public void BlockT3Fractions_give_the_share_of_each_block_inside_the_solid()
    {
        // All blocks are 2 m cubes. The one centred at x = 10 straddles the x = 10 face of the
        // solid, so half of it is inside. The one at x = 5 is fully inside, and the one at x = 20
        // is fully outside.
        var blocks = new[] { new Point3D(10, 5, 5), new Point3D(5, 5, 5), new Point3D(20, 5, 5) }
            .Select(c => new BlockEntity { Center = c, SizeX = 2, SizeY = 2, SizeZ = 2 }).ToArray();
        var fractions = BlockT3Fractions.Calculate(blocks, GalvaRoGeometryTests.Box(0, 0, 0, 10, 10, 10), BlockT3Region.Inside);
        Assert.Equal(0.5, fractions[0]!.Value, 6);
        Assert.Equal(1, fractions[1]!.Value, 6);
        Assert.Equal(0, fractions[2]!.Value, 6);
    }

    [Fact]
    public void VolumeBlockFiller_fills_a_box_with_the_blocks_whose_centres_are_inside()
    {
        // Duplicate corners are merged, and each face becomes three indices into the shared vertex
        // list.
        var faces = GalvaRoGeometryTests.Box(0, 0, 0, 4, 4, 2);
        var vertices = faces.SelectMany(f => new[] { f.A, f.B, f.C }).Distinct().ToList();
        var triangles = faces.Select(f => (vertices.IndexOf(f.A), vertices.IndexOf(f.B), vertices.IndexOf(f.C))).ToList();
        // With 1 m blocks from the origin, the 4×4×2 box holds 32 block centres.
        var parameters = new VolumeBlockParameters { SizeX = 1, SizeY = 1, SizeZ = 1, Origin = new Point3D(0, 0, 0), AverageDensity = 2 };
        var result = VolumeBlockFiller.Generate(vertices, triangles, parameters);
        Assert.Equal(4 * 4 * 2, result.Blocks.Count);
        Assert.Equal(0, result.OpenColumns);
        // Every filled block takes AverageDensity (2) as its first value.
        Assert.All(result.Blocks, b => Assert.Equal(2.0, b.Values[0]));
        // The far corner block, centred at (3.5, 3.5, 1.5), has zero-based indices Idx 3 and Idz
        // 1, counted from the origin.
        Assert.Contains(result.Blocks, b => b.Center.Equals(new Point3D(3.5, 3.5, 1.5)) && b.Idx == 3 && b.Idz == 1);
    }
}
