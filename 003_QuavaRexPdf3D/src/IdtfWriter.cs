using System.Globalization;
using System.Text;
using System.Threading;

namespace QuavaRex.Pdf3D;

/// <summary>Minimal IDTF ASCII writer for indexed triangle meshes and primitives.</summary>
public static class IdtfWriter
{
    private static string F(double value) =>
        value.ToString("G9", CultureInfo.InvariantCulture);

    public static string EntityNodeName(SceneEntity entity)
    {
        string name = new string(entity.Name.Take(180).ToArray())
            .Replace('"', '\'').Replace('\\', '/')
            .Replace('\r', ' ').Replace('\n', ' ');
        // Include source identity so same-named entities remain distinct IDTF nodes.
        return $"{name} [RecMin {entity.Type} {entity.GroupIndex + 1}]";
    }

    public static string NodeName(ScenePart part, int index)
    {
        string name = new(part.Name.Take(180).ToArray());
        name = name.Replace('"', '\'').Replace('\\', '/').Replace('\r', ' ').Replace('\n', ' ');
        return name + " [" + index + "]";
    }

    private static string Q(string text) =>
        "\"" + text.Replace('"', '\'').Replace('\\', '/').Replace('\r', ' ').Replace('\n', ' ') + "\"";

    public static void Write(ExportScene scene, string path,
        CancellationToken token = default)
    {
        using var writer = new StreamWriter(path, false, new UTF8Encoding(false), 64 << 10);
        void W(string text) => writer.WriteLine(text);
        string Name(int k) => NodeName(scene.Parts[k], k);
        var textures = scene.Parts.SelectMany(p => p.Textures)
            .DistinctBy(t => t.Path).ToArray();
        W("FILE_FORMAT \"IDTF\"\nFORMAT_VERSION 100");
        foreach (SceneEntity entity in scene.Parts.Select(p => p.Entity).OfType<SceneEntity>().Distinct())
        {
            token.ThrowIfCancellationRequested();
            W("NODE \"GROUP\" { NODE_NAME " + Q(EntityNodeName(entity))
                + " PARENT_LIST { PARENT_COUNT 1 PARENT 0 { PARENT_NAME \"<NULL>\" "
                + "PARENT_TM { 1 0 0 0 0 1 0 0 0 0 1 0 0 0 0 1 } } } }");
        }
        for (int k = 0; k < scene.Parts.Count; k++)
        {
            SceneEntity? entity = scene.Parts[k].Entity;
            string parent = entity is null ? "<NULL>" : EntityNodeName(entity);
            W($"NODE \"MODEL\" {{ NODE_NAME {Q(Name(k))} PARENT_LIST {{ PARENT_COUNT 1 PARENT 0 {{ PARENT_NAME {Q(parent)} PARENT_TM {{ 1 0 0 0 0 1 0 0 0 0 1 0 0 0 0 1 }} }} }} RESOURCE_NAME \"model{k}\" MODEL_VISIBILITY \"BOTH\" }}");
        }
        W($"RESOURCE_LIST \"MODEL\" {{ RESOURCE_COUNT {scene.Parts.Count}");
        for (int k = 0; k < scene.Parts.Count; k++)
        {
            token.ThrowIfCancellationRequested();
            ScenePart part = scene.Parts[k];
            SceneTexture[] layers = part.Textures.ToArray();
            bool mesh = part.Primitive == Primitive.Mesh, lines = part.Primitive == Primitive.Lines, textured = layers.Length > 0;
            string type = mesh ? "MESH" : lines ? "LINE_SET" : "POINT_SET";
            string faceList = mesh ? "MESH_FACE" : lines ? "LINE" : "POINT";
            int polySize = mesh ? 3 : lines ? 2 : 1;
            int count = part.Indices.Count / polySize;
            W($"RESOURCE {k} {{ RESOURCE_NAME \"model{k}\" MODEL_TYPE \"{type}\" {type} {{ {(mesh ? "FACE" : lines ? "LINE" : "POINT")}_COUNT {count} MODEL_POSITION_COUNT {part.Positions.Count} {(mesh ? $"MODEL_BASE_POSITION_COUNT {part.Positions.Count}" : "")} MODEL_NORMAL_COUNT {(mesh ? count : 1)} MODEL_DIFFUSE_COLOR_COUNT 0 MODEL_SPECULAR_COLOR_COUNT 0 MODEL_TEXTURE_COORD_COUNT {layers.Sum(t => t.UV.Count)}");
            if (mesh)
            {
                W("MODEL_BONE_COUNT 0");
            }
            W($"MODEL_SHADING_COUNT 1 MODEL_SHADING_DESCRIPTION_LIST {{ SHADING_DESCRIPTION 0 {{ TEXTURE_LAYER_COUNT {layers.Length}");
            if (textured)
            {
                W("TEXTURE_COORD_DIMENSION_LIST {");
                for (int i = 0; i < layers.Length; i++) W($"TEXTURE_LAYER {i} DIMENSION: 2");
                W("}");
            }
            W("SHADER_ID 0 } }");

            W(faceList + "_POSITION_LIST {");
            for (int i = 0; i < count; i++)
            {
                if ((i & 0x1fff) == 0) token.ThrowIfCancellationRequested();
                for (int j = 0; j < polySize; j++) writer.Write(part.Indices[i * polySize + j] + " ");
                W("");
            }
            W("}");
            W(faceList + "_NORMAL_LIST {");
            for (int i = 0; i < count; i++)
            {
                for (int j = 0; j < polySize; j++) writer.Write((mesh ? i : 0) + " ");
                W("");
            }
            W("}");
            W(faceList + "_SHADING_LIST {");
            for (int i = 0; i < count; i++) W("0");
            W("}");
            if (textured)
            {
                W("MESH_FACE_TEXTURE_COORD_LIST {");
                for (int i = 0; i < count; i++)
                {
                    W($"FACE {i} {{");
                    int offset = 0;
                    for (int t = 0; t < layers.Length; t++)
                    {
                        W($"TEXTURE_LAYER {t} TEX_COORD: {part.Indices[i * 3] + offset} {part.Indices[i * 3 + 1] + offset} {part.Indices[i * 3 + 2] + offset}");
                        offset += layers[t].UV.Count;
                    }
                    W("}");
                }
                W("}");
            }
            W("MODEL_POSITION_LIST {");
            foreach (var p in part.Positions)
            {
                W($"{F(p.X)} {F(p.Y)} {F(p.Z)}");
            }
            W("}");
            W("MODEL_NORMAL_LIST {");
            if (mesh)
            {
                // One unit facet normal per triangle.
                for (int i = 0; i < count; i++)
                {
                    var a = part.Positions[part.Indices[i * 3]];
                    var b = part.Positions[part.Indices[i * 3 + 1]];
                    var c = part.Positions[part.Indices[i * 3 + 2]];
                    double ux = b.X - a.X, uy = b.Y - a.Y, uz = b.Z - a.Z;
                    double vx = c.X - a.X, vy = c.Y - a.Y, vz = c.Z - a.Z;
                    double nx = uy * vz - uz * vy, ny = uz * vx - ux * vz, nz = ux * vy - uy * vx;
                    double length = Math.Sqrt(nx * nx + ny * ny + nz * nz);
                    W(length > 0 ? $"{F(nx / length)} {F(ny / length)} {F(nz / length)}" : "0 0 1");
                }
            }
            else
            {
                W("0 0 1");
            }
            W("}");
            if (textured)
            {
                W("MODEL_TEXTURE_COORD_LIST {");
                foreach (var t in layers) foreach (var c in t.UV) W(F(c.Item1) + " " + F(c.Item2) + " 0 0");
                W("}");
            }
            if (mesh)
            {
                W("MODEL_BASE_POSITION_LIST {");
                for (int i = 0; i < part.Positions.Count; i++) W(i.ToString(CultureInfo.InvariantCulture));
                W("}");
            }
            W("} }");
        }
        W("}");
        W($"RESOURCE_LIST \"SHADER\" {{ RESOURCE_COUNT {scene.Parts.Count}");
        for (int k = 0; k < scene.Parts.Count; k++)
        {
            ScenePart part = scene.Parts[k];
            SceneTexture[] layers = part.Textures.ToArray();
            W($"RESOURCE {k} {{ RESOURCE_NAME \"shader{k}\" ATTRIBUTE_LIGHTING_ENABLED \"{(part.Primitive == Primitive.Mesh ? "TRUE" : "FALSE")}\" SHADER_MATERIAL_NAME \"material{k}\" SHADER_ACTIVE_TEXTURE_COUNT {layers.Length}");
            if (layers.Length > 0)
            {
                W("SHADER_TEXTURE_LAYER_LIST {");
                for (int t = 0; t < layers.Length; t++) W($"TEXTURE_LAYER {t} {{ TEXTURE_LAYER_INTENSITY 1 TEXTURE_LAYER_BLEND_FUNCTION \"REPLACE\" TEXTURE_LAYER_BLEND_SOURCE \"ALPHA\" TEXTURE_LAYER_ALPHA_ENABLED \"TRUE\" TEXTURE_LAYER_REPEAT \"NONE\" TEXTURE_NAME \"texture{TextureId(layers[t])}\" }}");
                W("}");
            }
            W("}");
        }
        W("}");
        W($"RESOURCE_LIST \"MATERIAL\" {{ RESOURCE_COUNT {scene.Parts.Count}");
        for (int k = 0; k < scene.Parts.Count; k++)
        {
            var c = scene.Parts[k].Color;
            W($"RESOURCE {k} {{ RESOURCE_NAME \"material{k}\" MATERIAL_AMBIENT 0.3 0.3 0.3 MATERIAL_DIFFUSE {F(c.R/255.0)} {F(c.G/255.0)} {F(c.B/255.0)} MATERIAL_SPECULAR 0.1 0.1 0.1 MATERIAL_EMISSIVE {(scene.Parts[k].Primitive == Primitive.Mesh ? "0 0 0" : $"{F(c.R/255.0)} {F(c.G/255.0)} {F(c.B/255.0)}")} MATERIAL_REFLECTIVITY 0.1 MATERIAL_OPACITY {F(c.A/255.0)} }}");
        }
        W("}");
        W($"RESOURCE_LIST \"TEXTURE\" {{ RESOURCE_COUNT {textures.Length}");
        for (int i = 0; i < textures.Length; i++)
        {
            token.ThrowIfCancellationRequested();
            string directory = Path.GetDirectoryName(path)!;
            string textureFile = Path.Combine(directory, $"texture{i}.tga");
            ToTga(textures[i].Path, textureFile);
            W($"RESOURCE {i} {{ RESOURCE_NAME \"texture{i}\" TEXTURE_IMAGE_TYPE \"RGBA\" TEXTURE_IMAGE_COUNT 1 IMAGE_FORMAT_LIST {{ IMAGE_FORMAT 0 {{ COMPRESSION_TYPE \"PNG\" ALPHA_CHANNEL \"TRUE\" BLUE_CHANNEL \"TRUE\" GREEN_CHANNEL \"TRUE\" RED_CHANNEL \"TRUE\" }} }} TEXTURE_PATH {Q(Path.GetFileName(textureFile))} }}");
        }
        W("}");
        for (int k = 0; k < scene.Parts.Count; k++) W($"MODIFIER \"SHADING\" {{ MODIFIER_NAME {Q(Name(k))} PARAMETERS {{ SHADER_LIST_COUNT 1 SHADER_LIST_LIST {{ SHADER_LIST 0 {{ SHADER_COUNT 1 SHADER_NAME_LIST {{ SHADER 0 NAME: \"shader{k}\" }} }} }} }} }}");

        int TextureId(SceneTexture texture) =>
            Array.FindIndex(textures, t => t.Path == texture.Path);
    }

    /// <summary>Convert PNG/JPEG/BMP to an uncompressed 32-bit TGA.</summary>
    private static void ToTga(string source, string target)
    {
        using var bitmap = new System.Drawing.Bitmap(source);
        using var output = new BinaryWriter(File.Create(target));
        output.Write(new byte[] { 0, 0, 2, 0, 0, 0, 0, 0, 0, 0, 0, 0 });
        output.Write((ushort)bitmap.Width);
        output.Write((ushort)bitmap.Height);
        output.Write((byte)32);
        output.Write((byte)(8 | 32)); // 8 bits of alpha; origin is top-left.
        var rectangle = new System.Drawing.Rectangle(System.Drawing.Point.Empty, bitmap.Size);
        var pixels = bitmap.LockBits(rectangle,
            System.Drawing.Imaging.ImageLockMode.ReadOnly,
            System.Drawing.Imaging.PixelFormat.Format32bppArgb);
        try
        {
            var row = new byte[bitmap.Width * 4];
            for (int y = 0; y < bitmap.Height; y++)
            {
                System.Runtime.InteropServices.Marshal.Copy(pixels.Scan0 + y * pixels.Stride, row, 0, row.Length);
                output.Write(row); // BGRA
            }
        }
        finally { bitmap.UnlockBits(pixels); }
    }
}
