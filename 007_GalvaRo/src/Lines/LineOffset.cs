using GalvaRo.Earthworks.BenchedSurface;
using GarmeRen;
using System;
using System.Linq;

namespace GalvaRo.Lines;

/// <summary>Generates side-specific offsets from ordered polylines.</summary>
public static class LineOffset
{
    /// <summary>
    /// Offsets in XY and gives each output vertex the mean elevation of the source vertices it came
    /// from. Open lines take Left or Right, closed lines take Interior or Exterior.
    /// </summary>
    public static OrderedPolyline3D Generate(
        OrderedPolyline3D input,
        double distance,
        LineOffsetSide side,
        bool rounded = false,
        System.Threading.CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(input);
        if (!double.IsFinite(distance) || distance <= 0.0)
            throw new ArgumentException("InvalidDistance");
        if (!Enum.IsDefined(side) || (input.IsClosed && side is LineOffsetSide.Left or LineOffsetSide.Right) || (!input.IsClosed && side is LineOffsetSide.Interior or LineOffsetSide.Exterior))
            throw new ArgumentException("InvalidSide");
        // Z is elevation only here; offsetting works in XY.
        if (input.Vertices.Any(p => !double.IsFinite(p.Z)))
            throw new ArgumentException("InvalidGeometry");
        // Flattening before the offset keeps the offset engine from seeing elevation at all.
        var xy = new OrderedPolyline3D(input.Vertices.Select(p => new Point3D(p.X, p.Y, 0.0)), input.IsClosed);
        var left = side == LineOffsetSide.Left;
        if (input.IsClosed)
        {
            var area = 0.0;
            if (input.Count > 0)
            {
                var origin = input.Vertices[0];
                for (var i = 0; i < input.Count; i++)
                {
                    var a = input.Vertices[i];
                    var b = input.Vertices[(i + 1) % input.Count];
                    // Twice the signed shoelace area, taken relative to the first vertex. A
                    // positive sum means counter-clockwise, so the interior lies to the left.
                    area += (a.X - origin.X) * (b.Y - origin.Y) - (b.X - origin.X) * (a.Y - origin.Y);
                }
            }
            // A degenerate loop with zero area maps Interior to the right side.
            left = (area > 0.0) == (side == LineOffsetSide.Interior);
        }
        // Rounded corners pass 75 to the engine; sharp corners pass null.
        var result = PolylineOffsetEngine.OffsetWithCorners(xy, distance, left ? GenerationSide.Left : GenerationSide.Right, 0.0, 1e-6, cancellationToken, rounded ? 75 : null, false);
        var heights = new double[result.Polyline.Count];
        var counts = new int[heights.Length];
        for (var sourceIndex = 0; sourceIndex < input.Count; sourceIndex++)
        {
            cancellationToken.ThrowIfCancellationRequested();
            var span = result.Corners[sourceIndex];
            for (var i = span.FirstPoint; i < span.FirstPoint + span.PointCount; i++)
                heights[i] += (input.Vertices[sourceIndex].Z - heights[i]) / ++counts[i];
        }
        var sourceVertices = result.Polyline.Vertices.Select((p, i) => new Point3D(p.X, p.Y, heights[i])).ToArray();
        if (sourceVertices.Any(p => !double.IsFinite(p.Z))) throw new ArgumentException("InvalidGeometry");
        return new OrderedPolyline3D(sourceVertices, input.IsClosed);
    }
}
