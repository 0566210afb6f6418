using System.Security.Cryptography;
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>
/// Canonical geometric fingerprint of a source alignment — vertex-order- and
/// direction-independent, so an edit that keeps the same track but restarts it
/// does not look like a new alignment.
/// </summary>
public static class BenchedSurfaceContinuity
{
    public static string Fingerprint(OrderedPolyline3D line)
    {
        using var memory = new MemoryStream();
        using (var writer = new BinaryWriter(memory))
        {
            writer.Write(line.IsClosed);
            writer.Write(line.Count);
            foreach (var (a, b) in Enumerable.Range(0, line.EdgeCount)
                .Select(i =>
                {
                    var p = line.Vertices[i];
                    // The modulo wraps the last edge of a closed line back to vertex 0.
                    var q = line.Vertices[(i + 1) % line.Count];
                    // Order the endpoints lexicographically by X, then Y, then Z, so an edge
                    // hashes the same whichever way the line runs.
                    var cmp = p.X.CompareTo(q.X);
                    if (cmp == 0) cmp = p.Y.CompareTo(q.Y);
                    if (cmp == 0) cmp = p.Z.CompareTo(q.Z);
                    return cmp <= 0 ? (p, q) : (q, p);
                })
                .OrderBy(e => e.Item1.X).ThenBy(e => e.Item1.Y).ThenBy(e => e.Item1.Z)
                .ThenBy(e => e.Item2.X).ThenBy(e => e.Item2.Y).ThenBy(e => e.Item2.Z))
            {
                foreach (var p in new[] { a, b })
                {
                    // The constant pattern also matches -0.0, so both zeros are written as +0.0
                    // and produce identical bytes.
                    writer.Write(p.X is 0 ? 0.0 : p.X);
                    writer.Write(p.Y is 0 ? 0.0 : p.Y);
                    writer.Write(p.Z is 0 ? 0.0 : p.Z);
                }
            }
            // Flush before ToArray so that every written value is included in the hash.
            writer.Flush();
            // The prefix tags the byte layout, so hashes built from a different layout do not
            // compare equal.
            return "edges-v1:" + Convert.ToHexString(SHA256.HashData(memory.ToArray()));
        }
    }

    /// <summary>
    /// The continuation snapshot of a source alignment: the geometry
    /// fingerprint together with the authored access-road anchors and its
    /// generation and road sides (-1 when there is no access road).
    /// </summary>
    public static BenchedSurfaceContinuationState Capture(OrderedPolyline3D line) => new()
    {
        GeometryHash = Fingerprint(line),
        RoadOuter = line.AccessRoadSection?.Outer,
        RoadInner = line.AccessRoadSection?.Inner,
        GenerationSide = (int?)line.AccessRoadSection?.GenerationSide ?? -1,
        RoadSide = (int?)line.AccessRoadSection?.RoadSide ?? -1,
    };
}
