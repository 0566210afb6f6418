/*
 * Builds the export scene from the raster sample project of Pdf3DExporterTests. The tests check
 * the parts made for each group kind, their index counts, the camera-facing labels and the
 * centring of the scene, then confirm that a text quad's image stands upright.
 */
using GarmeRen;
using QuavaRex.Pdf3D;

namespace RecMin.Tests;

public class ProjectSceneBuilderTests : IDisposable
{
    readonly string _folder = Path.Combine(Path.GetTempPath(), "quavarex-scene-" + Guid.NewGuid().ToString("N"));

    public ProjectSceneBuilderTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    [Fact]
    public void BuildMakesOnePartPerGroupKindAndCentresTheScene()
    {
        using var project = Pdf3DExporterTests.Project(_folder);

        var scene = ProjectSceneBuilder.Build(project, _folder);

        ScenePart Part(string name) => scene.Parts.Single(p => p.Name == name);
        // Line parts store index pairs, so 8 indices are 4 segments, and the fill's 6 indices are
        // 2 triangles.
        Assert.Equal((Primitive.Lines, 8), (Part("LIN 1 Pit outline").Primitive, Part("LIN 1 Pit outline").Indices.Count));
        var fill = Part("LIN 1 Pit outline / fill");
        Assert.Equal((Primitive.Mesh, 6, null), (fill.Primitive, fill.Indices.Count, fill.Texture));   // solid: no hatch texture
        Assert.Equal(2, Part("PTS 1 Samples").Positions.Count);
        var mesh = Part("T3 1 Surface");
        Assert.Equal((4, 6), (mesh.Positions.Count, mesh.Indices.Count));                        // shared corners kept once
        // A block box has 8 corners, and 6 faces × 2 triangles × 3 indices make 36.
        Assert.Equal((8, 36), (Part("BLK 1 Blocks").Positions.Count, Part("BLK 1 Blocks").Indices.Count));
        Assert.Equal(2, Part("SON 1 Holes / DH-001").Indices.Count);                               // the axis
        // Each of the 20 sides takes 12 indices, that is 4 triangles: two for the side and one for
        // each cap.
        Assert.Equal(20 * 12, Part("SON 1 Holes / DH-001 / OX").Indices.Count);                     // 20 sides, caps
        var raster = Part("IMG 1 Ortho");
        Assert.True(File.Exists(raster.Texture));
        Assert.Equal(4, raster.UV.Count);
        var labels = scene.Parts.Where(p => p.FaceCamera).Select(p => p.Name).ToList();
        // Only the hole label and the text note face the camera, and the hole label keeps the
        // hole's entity.
        Assert.Equal(new[] { "SON 1 Holes / DH-001 / label", "TXT 1 Notes" }, labels);
        Assert.Equal(new SceneEntity(TipoEntidad.Sondeo, 0, "Holes"), Part("SON 1 Holes / DH-001 / label").Entity);
        Assert.Equal(1, scene.Groups[TipoEntidad.Imagen]);
        Assert.Equal(8, scene.Groups.Count);

        // Centred on the bounding box of everything drawn (0..100 in X and Y, 47.5..100 in Z here).
        var all = scene.Parts.SelectMany(p => p.Positions).ToList();
        // After the origin is subtracted, the midpoint of the bounding box lies at zero on each
        // axis checked.
        Assert.Equal(0, (all.Min(p => p.X) + all.Max(p => p.X)) / 2, 9);
        Assert.Equal(0, (all.Min(p => p.Z) + all.Max(p => p.Z)) / 2, 9);
        // The radius is the distance from the centre to the farthest position.
        Assert.Equal(all.Max(p => Math.Sqrt(p.X * p.X + p.Y * p.Y + p.Z * p.Z)), scene.Radius, 9);
        // Adding Origin back restores the fill's first corner to its world position (0, 0, 100).
        Assert.Equal((0d, 0d, 100d), (Math.Round(fill.Positions[0].X + scene.Origin.X, 9), Math.Round(fill.Positions[0].Y + scene.Origin.Y, 9), Math.Round(fill.Positions[0].Z + scene.Origin.Z, 9)));
    }

    [Fact]
    public void TextQuadShowsItsImageUpright()
    {
        using var project = Pdf3DExporterTests.Project(_folder);

        var label = ProjectSceneBuilder.Build(project, _folder).Parts.First(p => p.FaceCamera);

        // V grows upward, as on the raster quads: the top edge of the text takes V = 1.
        var corners = label.Positions.Zip(label.UV, (p, uv) => (p.Z, V: uv.Item2)).ToList();
        var bottom = corners.Min(c => c.Z);
        Assert.All(corners, c => Assert.Equal(c.Z > bottom + 1e-9 ? 1d : 0d, c.V));
    }
}
