/*
 * Tests for filling a block grid with categories from nearby borehole intervals, and for building
 * closed solids from interior and exterior control points. Both test methods describe the grid
 * through LithologyModelParameters.
 */
using GalvaRo.Blocks;
using GalvaRo.Surfaces;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoLithologyTests
{
    [Fact]
    public void LithologyModel_gives_each_block_the_category_of_the_nearby_borehole_interval()
    {
        // There are two vertical 10 m intervals, Ore at x 25 and Waste at x 75.
        var segments = new[]
        {
            new LithologySegment(new Point3D(25, 5, 10), new Point3D(25, 5, 0), "Ore", 1, "A"),
            new LithologySegment(new Point3D(75, 5, 10), new Point3D(75, 5, 0), "Waste", 2, "B")
        };
        // A 100×10×10 extent with 50×10×10 blocks gives two blocks, centred at x 25 and 75. With
        // one neighbour, each block takes the category of the nearest interval.
        var options = new LithologyModelParameters { MaxX = 100, MaxY = 10, MaxZ = 10, SizeX = 50, SizeY = 10, SizeZ = 10, Neighbours = 1 };
        var result = LithologyModel.Generate(segments, options);
        Assert.Equal(2, result.Blocks.Count);
        Assert.Equal("Ore", result.Blocks.Single(b => b.Center.X == 25).Values[0]);
        Assert.Equal("Waste", result.Blocks.Single(b => b.Center.X == 75).Values[0]);
        // Counts tallies blocks by category, and one block is Ore.
        Assert.Equal(1, result.Counts["Ore"]);
    }

    [Fact]
    public void ImplicitLithology_builds_a_closed_solid_around_the_interior_controls()
    {
        var controls = new List<ImplicitControl>();
        // The interior controls are the 8 corners of the cube from 4 to 6.
        foreach (double x in new[] { 4.0, 6.0 }) foreach (double y in new[] { 4.0, 6.0 }) foreach (double z in new[] { 4.0, 6.0 })
            controls.Add(new ImplicitControl(new Point3D(x, y, z), ImplicitControlKind.Interior, "A"));
        // The exterior controls are the 8 corners from 1 to 9, around the interior ones.
        foreach (double x in new[] { 1.0, 9.0 }) foreach (double y in new[] { 1.0, 9.0 }) foreach (double z in new[] { 1.0, 9.0 })
            controls.Add(new ImplicitControl(new Point3D(x, y, z), ImplicitControlKind.Exterior, "A"));
        var options = new LithologyModelParameters { MaxX = 10, MaxY = 10, MaxZ = 10, SizeX = 1, SizeY = 1, SizeZ = 1, Range = 20 };
        var result = ImplicitLithology.Generate(controls, options, 5);
        Assert.NotEmpty(result.Mesh.Triangles);
        // The solid holds the 2 m interior cube, stays inside the model grid and is closed: every
        // edge is shared by two triangles.
        Assert.InRange(result.Volume, 8, 1000);
        Assert.All(result.Mesh.Vertices, v => Assert.InRange(v.X, 0, 10));
        var edges = result.Mesh.Triangles.SelectMany(t => new[] { (t.A, t.B), (t.B, t.C), (t.C, t.A) })
            .GroupBy(e => (Math.Min(e.Item1, e.Item2), Math.Max(e.Item1, e.Item2)));
        Assert.All(edges, e => Assert.Equal(2, e.Count()));
        // The advanced variant gets the same inputs, and only its volume range is checked.
        var advanced = AdvancedImplicitLithology.Generate(controls, options, 5);
        Assert.InRange(advanced.Volume, 8, 1000);
    }
}
