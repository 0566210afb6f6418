/*
 * Checks the GarmeRen geometry helpers with small hand-checkable cases. Drill-hole stations are
 * turned into coordinates, and a point path is turned back into stations. Block corners, volumes,
 * face visibility and overlap refusal are checked, along with a closed ellipsoid mesh, entity
 * transforms, lithology colours and a projected point index. The last tests cover zone display and
 * interval highlighting on a vertical 100 m hole. Near, Station, Block and StraightHole build the
 * shared inputs; each test builds its own managers, so no state passes between tests.
 */
using GarmeRen;

namespace RecMin.Tests;

public class GarmeRenGeometryTests
{
    /// <summary>
    /// Compares each axis on its own against an absolute tolerance (default 1e-9). Assert.InRange
    /// then reports the failing coordinate value rather than a whole point.
    /// </summary>
    static void Near(Point3D expected, Point3D actual, double tolerance = 1e-9)
    {
        Assert.InRange(actual.X, expected.X - tolerance, expected.X + tolerance);
        Assert.InRange(actual.Y, expected.Y - tolerance, expected.Y + tolerance);
        Assert.InRange(actual.Z, expected.Z - tolerance, expected.Z + tolerance);
    }

    /// <summary>
    /// Angles are in degrees, as the test values show (90 east, -90 straight down, 0 level).
    /// </summary>
    static SondeoDesviacion Station(double distance, double azimuth, double inclination) =>
        new() { Distancia = distance, Azimut = azimuth, Inclinacion = inclination };

    [Fact]
    public void SondeoTrajectoryGivesStationCoordinates()
    {
        // 10 m straight down, then 10 m at the means of the end stations (azimuth 40, inclination -45), then
        // 10 m north (the circular mean of 350 and 10).
        var points = SondeoTrajectory.Calculate(100, 200, 50, new[] { Station(0, 90, -90), Station(10, 90, -90), Station(20, 350, 0), Station(30, 10, 0) });

        // Four stations give four points, so points[1] is the end of the first 10 m leg.
        Assert.Equal(4, points.Count);
        // The first leg has both stations at inclination -90, so the point only drops: from the
        // collar z 50 to 40.
        Near(new Point3D(100, 200, 40), points[1]);
        // The second leg uses the means of its end stations. Inclination (-90 + 0) / 2 = -45 gives
        // a plan run and a drop of 10·cos45 ≈ 7.07 each. Azimuth 90 and 350 lie 100° apart, so the
        // circular mean is 40°.
        double flat = 10 * Math.Cos(Math.PI / 4), az = 40 * Math.PI / 180;
        // Azimuth is measured clockwise from north: the east offset uses sin(az) and the north
        // offset uses cos(az).
        Near(new Point3D(100 + flat * Math.Sin(az), 200 + flat * Math.Cos(az), 40 - 10 * Math.Sin(Math.PI / 4)), points[2]);
        // The third leg is level with a mean azimuth of 0, so only Y grows, by the full 10 m.
        Near(new Point3D(points[2].X, points[2].Y + 10, points[2].Z), points[3]);

        // A survey whose first station is below the collar gets an origin station in front.
        var stations = SondeoTrajectory.CalculateStationCoordinates(0, 0, 0, new[] { Station(5, 0, -90) });
        // Single also asserts that only the given station's coordinate comes back: 5 m straight
        // below the collar.
        Near(new Point3D(0, 0, -5), stations.Single());
    }

    /// <summary>
    /// Tolerant equality for comparing sequences of doubles. GetHashCode returns 0 for every value,
    /// because nearly equal values must not land in different hash buckets.
    /// </summary>
    sealed class DoubleTolerance : IEqualityComparer<double>
    {
        public bool Equals(double x, double y) => Math.Abs(x - y) < 1e-9;
        public int GetHashCode(double value) => 0;
    }

    [Fact]
    public void SondeoSurveyFromPointsRebuildsThePath()
    {
        // The first point is repeated, so the zero-length step must not produce a separate
        // station.
        var path = new[] { new Point3D(0, 0, 0), new Point3D(0, 0, 0), new Point3D(3, 4, -12), new Point3D(6, 4, -20) };

        var survey = SondeoSurveyFromPoints.Build(path);

        // Station depths are cumulative: sqrt(3² + 4² + 12²) = 13 for the first leg. The next leg
        // adds sqrt(3² + 0² + 8²) = sqrt(73). The repeated collar point adds no station, so four
        // points give three stations.
        Assert.Equal(new[] { 0.0, 13.0, 13.0 + Math.Sqrt(73) }, survey.Select(s => s.Distancia), new DoubleTolerance());
        // Feeding the survey back through the trajectory must rebuild the path. The looser 1e-6
        // tolerance allows for the angle round trip through trigonometry.
        var back = SondeoTrajectory.Calculate(0, 0, 0, survey);
        Near(path[2], back[1], 1e-6);
        Near(path[3], back[2], 1e-6);
    }

    [Fact]
    public void SondeoSurveyFromPointsRejectsAReversal()
    {
        // A single point has no leg, so the survey is empty rather than an error.
        Assert.Empty(SondeoSurveyFromPoints.Build(new[] { new Point3D(1, 1, 1) }));
        // Going 10 m down and then straight back up to the start is a reversal, and Build throws
        // ArgumentException.
        Assert.Throws<ArgumentException>(() => SondeoSurveyFromPoints.Build(new[] { new Point3D(0, 0, 0), new Point3D(0, 0, -10), new Point3D(0, 0, 0) }));
    }

    /// <summary>
    /// Cell (i, j, k) is a 2 m cube centred at (2i+1, 2j+1, 2k+1), so cell 0 spans 0..2 on each
    /// axis. The colour is opaque grey; unchecked is needed because 0xFF808080 exceeds
    /// int.MaxValue.
    /// </summary>
    static BlockEntity Block(int i, int j, int k, BlockPose? pose = null) => new()
    {
        Idx = i, Idy = j, Idz = k, Center = new Point3D(i * 2 + 1, j * 2 + 1, k * 2 + 1), SizeX = 2, SizeY = 2, SizeZ = 2,
        ColorArgb = unchecked((int)0xFF808080), Pose = pose,
    };

    [Fact]
    public void BlockSolidGivesCornersAndVolume()
    {
        var plain = Block(0, 0, 0);
        // The unrotated block spans 0..2, so corner 5 lies on the max X and max Z sides and the
        // min Y side. The volume is 2³ = 8.
        Near(new Point3D(2, 0, 2), BlockSolid.Corner(plain, 5));
        Assert.Equal(8.0, BlockSolid.Volume(plain));

        // Turned 90 degrees about Z and stretched twice along its own X.
        var pose = new BlockPose { Model = new BlockBasis { X = new Point3D(0, 2, 0), Y = new Point3D(-1, 0, 0) } };
        var turned = Block(0, 0, 0, pose);
        Assert.True(BlockSolid.IsOriented(turned));
        // Corner 7 starts from the centre (1, 1, 1). It moves half a size along each basis vector:
        // -1 in X from (-1,0,0), +2 in Y from (0,2,0)·1, and +1 in Z.
        Near(new Point3D(1 - 1, 1 + 2, 2), BlockSolid.Corner(turned, 7));
        // Doubling one axis doubles the volume: 8 × 2 = 16.
        Assert.Equal(16.0, BlockSolid.Volume(turned), 9);
        // The half extents are given in world axes: 1 along X from the Y basis, 2 along Y from the
        // stretched X basis, and 1 along Z.
        Near(new Point3D(1, 2, 1), BlockSolid.HalfExtents(turned));
    }

    [Fact]
    public void BlockRenderVisibilityHidesSharedFaces()
    {
        var manager = new BlockManager();
        int g = manager.AddGroup("g");
        // A 3x3x3 cube of blocks: the centre one is hidden, each outer one shows its outer faces.
        for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) for (int k = 0; k < 3; k++) manager.AddBlockToGroup(g, Block(i, j, k));

        // TryBuild returns null for bad input (see the next test), so the ! states that this grid
        // is valid.
        var visibility = BlockRenderVisibility.TryBuild(manager, g)!;

        // 27 blocks minus the single enclosed centre block leaves 26 exterior blocks.
        Assert.Equal(26, visibility.ExteriorBlockIndices.Length);
        // Only the outer skin shows: 6 cube sides × 9 block faces = 54.
        Assert.Equal(54, visibility.FaceCount);
        int corner = manager.Blocks.FindIndex(b => b.Idx == 0 && b.Idy == 0 && b.Idz == 0);
        // FacesAt takes the block's position in manager.Blocks, found by grid index. The corner
        // cell shows just its three negative faces.
        Assert.Equal(BlockFaces.NegativeX | BlockFaces.NegativeY | BlockFaces.NegativeZ, visibility.FacesAt(corner));
    }

    [Fact]
    public void BlockRenderVisibilityKeepsActivityBordersAndRefusesOverlaps()
    {
        var manager = new BlockManager();
        int g = manager.AddGroup("g");
        manager.AddBlockToGroup(g, Block(0, 0, 0));
        var inactive = Block(1, 0, 0); inactive.Active = false;
        manager.AddBlockToGroup(g, inactive);
        var visibility = BlockRenderVisibility.TryBuild(manager, g)!;
        // Both blocks keep all six faces, 12 in total. The face shared between an active block and
        // an inactive one is not culled.
        Assert.Equal(12, visibility.FaceCount);
        Assert.True(visibility.HasInactiveBlocks);

        // Moving the centre to X 2 makes this block span 1..3, which overlaps the inactive block
        // at 2..4. TryBuild then refuses the whole group.
        var overlapping = Block(2, 0, 0); overlapping.Center = new Point3D(2, 1, 1);
        manager.AddBlockToGroup(g, overlapping);
        Assert.Null(BlockRenderVisibility.TryBuild(manager, g));
        // Group 5 does not exist, which also yields null instead of an exception.
        Assert.Null(BlockRenderVisibility.TryBuild(manager, 5));
    }

    [Fact]
    public void EllipsoidMeshIsAClosedSurfaceOnTheEllipsoid()
    {
        // The equation checked below divides the X offset by 2 and Y by 4. RadiusA therefore lies
        // along Y, RadiusB along X and RadiusC along Z, and the centre is shifted to X 10.
        var ellipsoid = new EllipsoidDefinition { X = 10, RadiusA = 4, RadiusB = 2, RadiusC = 1 };
        var (vertices, triangles) = ellipsoid.Mesh(3, 77);

        // The counts satisfy Euler's formula for a closed sphere-like mesh. Edges = 3·3968/2 =
        // 5952, and 1986 − 5952 + 3968 = 2.
        Assert.Equal((1986, 3968), (vertices.Count, triangles.Count));
        // Every vertex must lie on the ellipsoid surface to 9 decimal places.
        Assert.All(vertices, v => Assert.Equal(1, Math.Pow((v.Position.X - 10) / 2, 2) + Math.Pow(v.Position.Y / 4, 2) + Math.Pow(v.Position.Z, 2), 9));
        // The mesh is wrapped in a TriangleManager with a single group covering every triangle, so
        // that IsClosedVolume can be reused.
        var manager = new TriangleManager { Vertices = vertices };
        manager.Groups.Add(new TriangleGroup { Count = triangles.Count });
        manager.Triangles = triangles.Select(t => { t.GroupIndex = 0; return t; }).ToList();
        Assert.True(manager.IsClosedVolume(manager.Groups[0]));
        // A zero radius is rejected before any meshing.
        Assert.Throws<ArgumentException>(() => new EllipsoidDefinition { RadiusB = 0 }.Mesh(0, 0));
    }

    [Fact]
    public void EntityTransformMovesScalesAndTurns()
    {
        // The point at OldX 1 (old Y 0) maps to (11, 5). The turn is 90° about Z. The scale factor
        // is 2 on X and Y only, because ScaleZ is false.
        var transform = new EntityTransformParameters { OldX = 1, NewX = 11, NewY = 5, TurnZ = 90, Scale = true, Factor = 2, ScaleZ = false };

        // Z is not scaled; a turn of 90 about Z is clockwise seen from above (east goes south).
        Near(new Point3D(11, 5, 7), transform.Apply(new Point3D(1, 0, 7)));
        // The point lies 1 m east of the old origin. Scaling makes that 2 m, and the clockwise
        // turn points it south, so Y goes from 5 to 3.
        Near(new Point3D(11, 3, 0), transform.Apply(new Point3D(2, 0, 0)));
        Assert.False(transform.IsIdentity);
        // Bit 0 selects Linea and bit 4 selects Bloque. Types lists them in that order.
        Assert.Equal(new[] { TipoEntidad.Linea, TipoEntidad.Bloque }, (transform with { EntityMask = 1 | 1 << 4 }).Types());
        // A zero scale factor fails Validate with ArgumentException.
        Assert.Throws<ArgumentException>(() => (transform with { Factor = 0 }).Validate());
    }

    [Fact]
    public void LithologyPaletteGivesStableDistinctColours()
    {
        // Names are matched case-insensitively and after trimming, and the empty name is skipped.
        // Four inputs therefore give two keys.
        var first = LithologyColorPalette.Assign(new[] { "Granite", "shale", " granite ", "" });
        var second = LithologyColorPalette.Assign(new[] { "Shale", "Granite" });

        Assert.Equal(2, first.Count);
        // The colour depends on the name only, not on its order or case in the input, so separate
        // calls agree.
        Assert.Equal(first["granite"], second["Granite"]);
        Assert.NotEqual(first["Granite"], first["Shale"]);
        // Every colour is fully opaque: the alpha byte is 0xFF.
        Assert.All(first.Values, c => Assert.Equal(0xFF, (c >> 24) & 0xFF));
        // A reserved colour is never handed out, so Granite gets a different one.
        var reserved = LithologyColorPalette.Assign(new[] { "Granite" }, reservedColors: new[] { first["Granite"] });
        Assert.NotEqual(first["Granite"], reserved["Granite"]);
    }

    [Fact]
    public void ProjectedPointIndexFindsNearbyPoints()
    {
        // Point i sits at X = i mod 40, Y = i div 40 and Z = -i. Point 500 is therefore at X 20, Z
        // -500.
        var points = Enumerable.Range(0, 1000).Select(i => new Point3D(i % 40, i / 40, -i)).ToArray();
        var index = new ProjectedPointIndex(points.Length, i => points[i], 1);

        var found = new List<int>();
        // The query works in X and Z, so (20, -500) with radius 2 is checked against each point's
        // X and Z.
        index.Query(20, -500, 2, found.Add);

        Assert.Contains(500, found);
        // The index may return extra candidates, but it must include every point within 2 in both
        // X and Z.
        Assert.All(Enumerable.Range(0, 1000).Where(i => Math.Abs(points[i].X - 20) <= 2 && Math.Abs(points[i].Z + 500) <= 2), i => Assert.Contains(i, found));
        found.Clear();
        // All points have Z ≤ 0, so nothing lies near Z 100.
        index.Query(10, 100, 2, found.Add);
        Assert.Empty(found);
    }

    /// <summary>
    /// A vertical hole 100 m deep. The waste zone runs to 150, past the end of the hole, and is
    /// named only by its Descripcion.
    /// </summary>
    static Sondeo StraightHole() => new()
    {
        Puntos3D = { new Point3D(0, 0, 0), new Point3D(0, 0, -50), new Point3D(0, 0, -100) },
        Zonas = { new SondeoIntervalo { Desde = 10, Hasta = 30, Valor = "Ore" }, new SondeoIntervalo { Desde = 60, Hasta = 150, Descripcion = "waste" } },
        Lithologias = { new SondeoIntervalo { Desde = 0, Hasta = 40, Valor = "granite" } },
    };

    [Fact]
    public void SondeoZoneDisplayShowsTheChosenZones()
    {
        var hole = StraightHole();
        // The selected name "ore" matches the zone "Ore", so selection ignores case.
        var group = new SondeoGroup { ZoneSelection = SondeoZoneSelection.Selected, SelectedZones = { "ore" } };

        var display = new SondeoZoneDisplay(hole, group);

        var zone = display.Zones.Single();
        Assert.Equal(("Ore", 10.0, 30.0), (zone.Name, zone.From, zone.To));
        // The label sits at the zone's mid depth, 20 m, which is z -20 on this vertical hole.
        Near(new Point3D(0, 0, -20), zone.LabelPoint);
        // The lithology row is cut at the zone's ends; the parts outside it are faded.
        var parts = display.LithologyIntervals().ToList();
        // The granite interval 0–40 is cut at 10 and 30 into 0–10, 10–30 and 30–40.
        Assert.Equal(new[] { 0.0, 10, 30 }, parts.Select(p => p.Desde));
        // DisplayColor returns the given colour (-1 here) for the part inside the zone, and a
        // changed colour for the two parts outside it.
        Assert.Equal(new[] { true, false, true }, parts.Select(p => SondeoZoneDisplay.DisplayColor(-1, p) != -1));

        var all = new SondeoZoneDisplay(hole, new SondeoGroup { ZoneSelection = SondeoZoneSelection.All });
        // With all zones shown, the waste zone is named from its description and clipped to the
        // hole's 100 m length.
        Assert.Equal(100, all.Zones.Single(z => z.Name == "waste").To);
        // Selected mode with no names chosen turns the display off.
        Assert.False(new SondeoZoneDisplay(hole, new SondeoGroup { ZoneSelection = SondeoZoneSelection.Selected }).Enabled);
        // The default group selection shows no zones.
        Assert.Empty(new SondeoZoneDisplay(hole, new SondeoGroup()).Zones);
    }

    [Fact]
    public void SondeoIntervalHighlightMergesAndClipsIntervals()
    {
        // 40–60 and 55–70 overlap and merge into 40–70. 90–120 is clipped to 90–100 at the hole
        // end. The zero-length 5–5 gives no path.
        var highlight = SondeoIntervalHighlight.Create(StraightHole(), new SondeoIntervalHighlight.Interval[] { new(40, 60), new(55, 70), new(90, 120), new(5, 5) });

        Assert.Equal(2, highlight.Paths.Count);
        // The merged path includes the station at 50 m between its ends.
        Assert.Equal(new[] { -40.0, -50, -70 }, highlight.Paths[0].Select(p => p.Z));
        Assert.Equal(new[] { -90.0, -100 }, highlight.Paths[1].Select(p => p.Z));
    }
}
