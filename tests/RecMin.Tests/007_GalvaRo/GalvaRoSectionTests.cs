/*
 * Checks section cuts. A ramp mesh is cut by a vertical frame along its dip, and frames are placed
 * at fixed stations along a straight 100 m line.
 */
using GalvaRo.Sections;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoSectionTests
{
    [Fact]
    public void SectionProfiles_cut_a_ramp_along_its_dip()
    {
        // A 4 × 4 grid over a 10 m square whose height equals x, so it rises 1 m per metre
        // eastward.
        var (vertices, triangles) = GalvaRoMeshTests.Grid(4, (x, y) => x);
        // The frame runs from (0, 5, 5) to (10, 5, 5) with z as its up direction, so it cuts the
        // ramp along y = 5.
        var frame = new SectionFrame(new Point3D(0, 5, 5), new Point3D(10, 5, 5), new Point3D(0, 0, 1), 20);
        var profile = SectionProfiles.FromTriangles(frame, triangles, vertices);
        Assert.NotEmpty(profile);
        // On the ramp z equals x, so every segment start must show Z equal to X.
        Assert.All(profile, s => { Assert.Equal(5, s.StartPoint.Y, 9); Assert.Equal(s.StartPoint.X, s.StartPoint.Z, 9); });
        // The profile spans the whole 10 m of the ramp in x.
        Assert.Equal(10, profile.Sum(s => Math.Abs(s.EndPoint.X - s.StartPoint.X)), 9);
    }

    [Fact]
    public void AlongLineSections_place_frames_at_each_spacing_across_the_line()
    {
        var line = new AlongLineSections([new LineSegment { StartPoint = new Point3D(0, 0, 0), EndPoint = new Point3D(100, 0, 0) }]);
        Assert.Equal(100, line.Length, 9);
        var frames = line.Frames(25, true, new Point3D(50, 0, 0), 10).ToList();
        // At a spacing of 25, the 100 m line has four intervals and so five stations, including
        // both ends.
        Assert.Equal([0.0, 25, 50, 75, 100], frames.Select(f => f.Station));
        // Each frame crosses the line at right angles.
        Assert.All(frames, f => Assert.Equal(0, f.Frame.Axis.X, 9));
    }
}
