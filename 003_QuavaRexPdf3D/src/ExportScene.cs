using System.Drawing;
using GarmeRen;

namespace QuavaRex.Pdf3D;

/// <summary>What a scene part draws: triangles (three indices each), segments (two) or points (one).</summary>
public enum Primitive { Mesh, Lines, Points }

/// <summary>The project group a scene part comes from; equal groups give one IDTF group node.</summary>
public sealed record SceneEntity(TipoEntidad Type, int GroupIndex, string Name);

/// <summary>A texture image of a part, with one UV pair per position of the part.</summary>
public sealed record SceneTexture(string Path, List<(double, double)> UV);

/// <summary>One IDTF model: positions, the indices of its primitives, its colour and textures.</summary>
public sealed class ScenePart
{
    public SceneEntity? Entity { get; set; }
    public string Name { get; set; } = "";
    public Primitive Primitive { get; set; }
    public Color Color { get; set; }
    public List<Point3D> Positions { get; } = new();
    public List<int> Indices { get; } = new();
    /// <summary>UV of <see cref="Texture"/>, one pair per position.</summary>
    public List<(double, double)> UV { get; } = new();
    public string? Texture { get; set; }
    /// <summary>Texture layers drawn over <see cref="Texture"/>.</summary>
    public List<SceneTexture> Layers { get; } = new();
    /// <summary>Texture first, then the layers.</summary>
    public IEnumerable<SceneTexture> Textures =>
        (Texture is null ? Enumerable.Empty<SceneTexture>() : new[] { new SceneTexture(Texture, UV) }).Concat(Layers);
    /// <summary>A label that the viewer script turns towards the camera.</summary>
    public bool FaceCamera { get; set; }
    public double TextWorldUnitsPerPixel { get; set; }
}

/// <summary>The scene of a PDF 3D export, centred on the origin once normalised.</summary>
public sealed class ExportScene
{
    public string Title { get; set; } = "";
    public List<ScenePart> Parts { get; } = new();
    /// <summary>Visible groups exported, per kind.</summary>
    public Dictionary<TipoEntidad, int> Groups { get; } = new();
    public List<string> Warnings { get; } = new();
    public List<PdfLegend> Legends { get; } = new();
    /// <summary>Distance from the origin to the farthest position; the views place the camera by it.</summary>
    public double Radius { get; private set; } = 1;
    /// <summary>World position of the scene's origin: the centre of the bounding box before normalising.</summary>
    public Point3D Origin { get; private set; }
    public long PrimitiveCount => Parts.Sum(p => (long)p.Indices.Count / (p.Primitive == Primitive.Mesh ? 3 : p.Primitive == Primitive.Lines ? 2 : 1));

    /// <summary>Moves every position so the bounding box centre is at the origin and sets Radius.</summary>
    public void Normalize()
    {
        var points = Parts.SelectMany(p => p.Positions).ToList();
        if (points.Count == 0) return;
        var centre = new Point3D((points.Min(p => p.X) + points.Max(p => p.X)) / 2,
            (points.Min(p => p.Y) + points.Max(p => p.Y)) / 2, (points.Min(p => p.Z) + points.Max(p => p.Z)) / 2);
        double radius = 0;
        foreach (var part in Parts)
            for (int i = 0; i < part.Positions.Count; i++)
            {
                var p = part.Positions[i];
                part.Positions[i] = new Point3D(p.X - centre.X, p.Y - centre.Y, p.Z - centre.Z);
                radius = Math.Max(radius, Math.Sqrt((p.X - centre.X) * (p.X - centre.X) + (p.Y - centre.Y) * (p.Y - centre.Y) + (p.Z - centre.Z) * (p.Z - centre.Z)));
            }
        Origin = new Point3D(Origin.X + centre.X, Origin.Y + centre.Y, Origin.Z + centre.Z);
        // A single point or a scene of coincident points still gets a camera distance.
        Radius = radius > 0 ? radius : 1;
    }
}
