/*
 * Tests IdtfWriter, which writes an ExportScene as IDTF text plus TGA textures, and
 * NoteNavigationScript, which lists the camera-facing parts under their IDTF node names. xUnit
 * creates one instance per test, so each test gets its own folder, created in the constructor and
 * deleted with its contents in Dispose.
 */
using System.Drawing;
using System.Text.Json;
using GarmeRen;
using QuavaRex.Pdf3D;

namespace RecMin.Tests;

public class IdtfWriterTests : IDisposable
{
    readonly string _folder = Path.Combine(Path.GetTempPath(), "quavarex-idtf-" + Guid.NewGuid().ToString("N"));

    public IdtfWriterTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    /// <summary>
    /// Builds a one-triangle part in half-transparent red. Alpha 128 becomes the opacity 128 / 255
    /// = 0.501960784 checked below. Entity group index 2 shows as "Triangulo 3" in the group node
    /// name.
    /// </summary>
    static ScenePart Part(string name, Primitive primitive, params int[] indices)
    {
        var part = new ScenePart { Name = name, Primitive = primitive, Color = Color.FromArgb(128, 255, 0, 0), Entity = new SceneEntity(TipoEntidad.Triangulo, 2, "Pit") };
        part.Positions.AddRange(new[] { new Point3D(0, 0, 0), new Point3D(1, 0, 0), new Point3D(0, 1, 0) });
        part.Indices.AddRange(indices);
        return part;
    }

    [Fact]
    public void WriteListsNodesResourcesAndTextures()
    {
        var texture = Path.Combine(_folder, "t.png");
        using (var bitmap = new Bitmap(3, 2)) { bitmap.SetPixel(0, 0, Color.FromArgb(10, 20, 30, 40)); bitmap.Save(texture); }
        // The double quotes in the name become single quotes in the node name "mesh 'a' [0]",
        // where [0] is the part's position in scene.Parts.
        var mesh = Part("mesh \"a\"", Primitive.Mesh, 0, 1, 2);
        mesh.Texture = texture;
        mesh.UV.AddRange(new[] { (0d, 0d), (1d, 0d), (0d, 1d) });
        var scene = new ExportScene { Title = "T" };
        // Index pairs 0,1 and 1,2 make LINE_COUNT 2, and the single point index makes POINT_COUNT
        // 1.
        scene.Parts.AddRange(new[] { mesh, Part("lines", Primitive.Lines, 0, 1, 1, 2), Part("points", Primitive.Points, 2) });
        var path = Path.Combine(_folder, "scene.idtf");

        IdtfWriter.Write(scene, path);

        var text = File.ReadAllText(path);
        Assert.StartsWith("FILE_FORMAT \"IDTF\"", text);
        // One group node for the shared entity, then one model per part under it.
        Assert.Single(text.Split('\n'), l => l.StartsWith("NODE \"GROUP\" { NODE_NAME \"Pit [RecMin Triangulo 3]\""));
        Assert.Contains("NODE_NAME \"mesh 'a' [0]\" PARENT_LIST { PARENT_COUNT 1 PARENT 0 { PARENT_NAME \"Pit [RecMin Triangulo 3]\"", text);
        Assert.Contains("MODEL_TYPE \"MESH\" MESH { FACE_COUNT 1 MODEL_POSITION_COUNT 3", text);
        Assert.Contains("MODEL_TYPE \"LINE_SET\" LINE_SET { LINE_COUNT 2", text);
        Assert.Contains("MODEL_TYPE \"POINT_SET\" POINT_SET { POINT_COUNT 1", text);
        Assert.Contains("TEXTURE_LAYER 0 TEX_COORD: 0 1 2", text);
        Assert.Contains("MATERIAL_DIFFUSE 1 0 0 MATERIAL_SPECULAR 0.1 0.1 0.1 MATERIAL_EMISSIVE 0 0 0 MATERIAL_REFLECTIVITY 0.1 MATERIAL_OPACITY 0.501960784", text);
        Assert.Contains("TEXTURE_PATH \"texture0.tga\"", text);
        // One shading modifier per part, so three for three parts.
        Assert.Equal(3, text.Split(new[] { "MODIFIER \"SHADING\"" }, StringSplitOptions.None).Length - 1);
        // 32-bit uncompressed TGA, top-left origin, BGRA rows.
        var tga = File.ReadAllBytes(Path.Combine(_folder, "texture0.tga"));
        // TGA image type 2 is uncompressed true-colour. Bytes 12 and 14 are the low bytes of width
        // 3 and height 2, byte 16 is 32 bits per pixel, and descriptor 40 is the top-left origin
        // bit plus 8 alpha bits.
        Assert.Equal(new byte[] { 0, 0, 2 }, tga.Take(3));
        Assert.Equal((3, 2, 32, 40), (tga[12], tga[14], tga[16], tga[17]));
        // The first pixel, ARGB (10, 20, 30, 40), is stored as B, G, R, A.
        Assert.Equal(new byte[] { 40, 30, 20, 10 }, tga.Skip(18).Take(4));
        // 18 header bytes plus 3 × 2 pixels × 4 bytes, with no image ID or footer.
        Assert.Equal(18 + 3 * 2 * 4, tga.Length);
    }

    [Fact]
    public void NavigationScriptTurnsOnlyTheLabelsAndNamesThemAsTheIdtfNodes()
    {
        var scene = new ExportScene();
        // A scene with no camera-facing parts gets no render handler.
        Assert.DoesNotContain("RenderEventHandler", NoteNavigationScript.Create(scene));
        var label = Part("note", Primitive.Mesh, 0, 1, 2);
        label.FaceCamera = true;
        label.TextWorldUnitsPerPixel = 0.5;
        scene.Parts.AddRange(new[] { Part("mesh", Primitive.Mesh, 0, 1, 2), label });

        var script = NoteNavigationScript.Create(scene);

        // Skips the 10 characters of "var specs=" and keeps the JSON array up to and including its
        // closing bracket.
        var json = script.Substring(script.IndexOf("var specs=", StringComparison.Ordinal) + 10);
        using var specs = JsonDocument.Parse(json.Substring(0, json.IndexOf("];", StringComparison.Ordinal) + 1));
        // Only the FaceCamera part is listed, named by its index 1 in scene.Parts.
        var spec = Assert.Single(specs.RootElement.EnumerateArray());
        Assert.Equal(IdtfWriter.NodeName(label, 1), spec.GetProperty("name").GetString());
        Assert.Equal(0.5, spec.GetProperty("unit").GetDouble());
        Assert.Equal(3, spec.GetProperty("anchor").GetArrayLength());
        Assert.Contains("runtime.addEventHandler(handler);", script);
    }
}
