/*
 * Tests for line and polyline work: turning a closed loop into triangles, splitting and projecting
 * lines, offsetting, tidying imported lines, classifying points against a closed mesh, and
 * sampling a camera path. They also cover building galleries along an alignment, reading a section
 * file, and lofting between sections. Chain and Square are the shared line fixtures, and Box and
 * Plane come from the other test classes.
 */
using GalvaRo.Earthworks.BenchedSurface;
using GalvaRo.Lines;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoLineTests
{
    /// <summary>
    /// Links consecutive points into segments. When closed is true, the modulo adds a last-to-first
    /// segment, so n points give n segments instead of n − 1.
    /// </summary>
    static LineSegment[] Chain(bool closed, params Point3D[] points) =>
        Enumerable.Range(0, closed ? points.Length : points.Length - 1)
            .Select(i => new LineSegment { StartPoint = points[i], EndPoint = points[(i + 1) % points.Length] }).ToArray();

    /// <summary>
    /// A 10 m square at z 5.
    /// </summary>
    static readonly Point3D[] Square = [new(0, 0, 5), new(10, 0, 5), new(10, 10, 5), new(0, 10, 5)];

    [Fact]
    public void ClosedLineTriangulation_extracts_a_loop_and_fills_it_with_n_minus_two_triangles()
    {
        var contours = ClosedLineTriangulation.Extract(Chain(true, Square));
        var loop = Assert.Single(contours.Closed);
        var patch = ClosedLineTriangulation.Triangulate(loop);
        // A loop of 4 vertices fills with n − 2 = 2 triangles.
        Assert.Equal(2, patch.Faces.Length);
        Assert.Equal(4, patch.Vertices.Length);
    }

    [Fact]
    public void LineEditing_splits_separate_chains_and_projects_a_line_onto_a_mesh()
    {
        // The two chains do not touch: 2 segments from 0 to 2, and 1 segment from 5 to 6.
        var segments = Chain(false, new(0, 0, 0), new(1, 0, 0), new(2, 0, 0)).Concat(Chain(false, new(5, 5, 0), new(6, 5, 0))).ToArray();
        Assert.Equal(2, GalvaRo.Lines.LineEditingAlgorithms.SplitContinuous(segments).Count);
        // The line at y = 5 from x = 2 to 8 is projected onto a surface with z = x + 1.
        // UncoveredLength of 0 means the mesh covers all of it.
        var projected = LineEditingAlgorithms.ProjectVertical(Chain(false, new(2, 5, 0), new(8, 5, 0)), GalvaRoSurfaceTests.Plane(10, 2, (x, y) => x + 1));
        Assert.Equal(0, projected.UncoveredLength, 9);
        Assert.All(projected.Segments, s => Assert.Equal(s.StartPoint.X + 1, s.StartPoint.Z, 9));
    }

    [Fact]
    public void LineOffset_of_a_closed_square_outwards_grows_each_side_by_twice_the_distance()
    {
        // An exterior offset of 1 moves every side outward, so the 0–10 square becomes −1 to 11
        // and keeps z 5.
        var result = LineOffset.Generate(new OrderedPolyline3D(Square, true), 1, LineOffsetSide.Exterior);
        Assert.Equal(-1, result.Vertices.Min(p => p.X), 9);
        Assert.Equal(11, result.Vertices.Max(p => p.Y), 9);
        Assert.All(result.Vertices, p => Assert.Equal(5, p.Z, 9));
    }

    [Fact]
    public void ImportedLineCleanup_joins_near_points_and_detects_a_closed_line()
    {
        // The last point is only 1e-9 from the first, so cleanup joins them and closes the line.
        // The three segments remain.
        var segments = Chain(false, new(0, 0, 0), new(1, 0, 0), new(1, 1, 0), new(0, 0, 1e-9));
        var result = ImportedLineCleanup.Normalize(segments);
        Assert.True(result.Closed);
        Assert.Equal(3, result.Segments.Count);
    }

    [Fact]
    public void ClosedMeshVolume_classifies_points_inside_outside_and_on_the_boundary()
    {
        var faces = GalvaRoGeometryTests.Box(0, 0, 0, 10, 10, 10);
        var vertices = faces.SelectMany(f => new[] { f.A, f.B, f.C }).Distinct().ToList();
        var volume = new ClosedMeshVolume(vertices, faces.Select(f => (vertices.IndexOf(f.A), vertices.IndexOf(f.B), vertices.IndexOf(f.C))));
        Assert.Equal(VolumeLocation.Inside, volume.Classify(new Point3D(5, 5, 5)));
        Assert.Equal(VolumeLocation.Outside, volume.Classify(new Point3D(15, 5, 5)));
        // A point on the x = 10 face is classified as Boundary, not as Inside or Outside.
        Assert.Equal(VolumeLocation.Boundary, volume.Classify(new Point3D(10, 5, 5)));
    }

    [Fact]
    public void CameraLinePath_moves_along_the_line_looking_ahead()
    {
        // The two legs are 10 m each, which gives 20.
        var path = new CameraLinePath(Chain(false, new(0, 0, 0), new(10, 0, 0), new(10, 10, 0)));
        Assert.Equal(20, path.Length, 9);
        // A fraction of 0.25 of 20 m is 5 m along the first leg.
        var (position, target) = path.Sample(0.25, false);
        Assert.Equal(new Point3D(5, 0, 0), position);
        Assert.True(target.X > position.X);
        // With true, the same fraction lands 5 m back from the far end, at (10, 5, 0).
        Assert.Equal(new Point3D(10, 5, 0), path.Sample(0.25, true).Position);
    }
}

public class GalvaRoLinearWorkTests
{
    [Fact]
    public void LinearGeometry_builds_a_descending_square_gallery_along_a_straight_leg()
    {
        var p = new LinearGeometryParameters { Section = LinearSectionKind.Square, Width = 4, Height = 4 };
        var leg = LinearAlignmentSession.Extend(new AlignmentStation(new Point3D(0, 0, 100), 1, 0, 0), new Point3D(100, 0, 0), p);
        var end = leg.Stations[^1].Point;
        Assert.Equal(100, end.X, 6);
        // 15 % down over 100 m.
        Assert.Equal(85, end.Z, 6);
        var result = LinearGeometryGenerator.Generate(leg.Stations, p);
        // The 4 m wide square section runs along x, so it spans ±2 in y.
        Assert.Equal(-2, result.Vertices.Min(v => v.Y), 6);
        Assert.Equal(2, result.Vertices.Max(v => v.Y), 6);
        Assert.NotEmpty(result.Triangles);
        Assert.NotEmpty(result.Axis);
    }

    [Fact]
    public void LinearSectionFile_reads_a_lin_profile()
    {
        // A GUID-based name in the temporary folder keeps test runs from sharing the file.
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".lin");
        File.WriteAllText(path, "RecMin,LIN,2,4,2,6\n0,0,0,FALSE\n0,0,0,0\n-2,0,0,0,3,0\n0,3,0,2,0,0\n");
        try
        {
            var (points, closed) = LinearSectionFile.Read(path);
            Assert.False(closed);
            Assert.Equal([new SectionPoint(-2, 0), new SectionPoint(0, 3), new SectionPoint(2, 0)], points);
        }
        finally { File.Delete(path); }
    }
}

public class GalvaRoSectionLoftTests
{
    /// <summary>
    /// Builds four closed segments in the plane x = given x, through the corners (0,0), (4,0),
    /// (4,4) and (0,4) in y and z.
    /// </summary>
    static LoftSection Square(string name, double x) => new(name, Enumerable.Range(0, 4).Select(i =>
    {
        Point3D P(int k) => new(x, (k & 2) == 0 ? ((k & 1) == 0 ? 0 : 4) : ((k & 1) == 0 ? 4 : 0), (k & 2) == 0 ? 0 : 4);
        return new LineSegment { StartPoint = P(i), EndPoint = P((i + 1) % 4) };
    }).ToList());

    [Fact]
    public void SectionLoft_between_two_equal_square_sections_is_a_prism()
    {
        var sections = new[] { Square("S1", 0), Square("S2", 10) };
        var profiles = SectionLoft.Inspect(sections);
        Assert.All(profiles, p => Assert.True(p.Closed));
        var result = SectionLoft.Generate(sections, new SectionLoftParameters());
        // A 4×4 section lofted over 10 m gives 16 × 10 = 160.
        Assert.Equal(160, result.Volume, 6);
        Assert.Equal(["S1", "S2"], result.SectionNames);
    }
}
