/*
 * Builds a benched surface whose slope distances vary around each vertex through a rosette, and
 * only for a horizontal polyline. For each bench it splits the current polyline by the rosette,
 * offsets it in equal height slices to form the face, and then optionally offsets it again to form
 * the bench. The local Add function sends each offset to the shared mesh builder, records a step
 * and a contour, and advances the captured current polyline, so it must be called in front-to-back
 * order.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class RosetteSurfaceGenerator
{
    internal static BenchedSurfaceResult Generate(OrderedPolyline3D input, BenchedSurfaceParameters p,
        CancellationToken token)
    {
        // Continuing an access road section is not handled by this generator.
        if (input.AccessRoadSection is not null)
            throw new ArgumentException("Rosette.RoadContinuation");
        // All vertices must lie within 1e-6 in Z, because every offset takes its elevation from
        // the first vertex.
        if (input.Vertices.Max(v => v.Z) - input.Vertices.Min(v => v.Z) > 1e-6)
            throw new ArgumentException("Rosette.HorizontalOnly");
        var rosette = p.Rosette;
        var result = new BenchedSurfaceResult
        {
            InitialPolyline = input.Clone(),
            TriangleColorArgb = p.TriangleColorArgb
        };
        var mesh = new BenchedSurfaceMeshBuilder(result, false, null, 0, 0);
        var current = input;
        // The sign of z turns bench heights into elevation changes upward or downward.
        var z = p.VerticalDirection == VerticalDirection.Up ? 1 : -1;
        var quality = p.SegmentIntersection == SegmentIntersectionMode.Straight ? null : (int?)p.Quality;
        // With IntermediateLines = 2 there are 3 slices, at fractions 1/3, 2/3 and 1 of the bench
        // height.
        var slices = p.IntermediateLines + 1;
        BenchedSurfaceGenerator.AddContour(result, current);
        for (var bench = 0; bench < p.BenchCount; bench++)
        {
            token.ThrowIfCancellationRequested();
            // current is reset to the split polyline so the first slice strip starts from it.
            var split = RosetteOffsetEngine.Split(current, rosette, token, true);
            current = split;
            // Each vertex gets its own distance from the rosette: the false flag gives the face
            // distances (d1), and the true flag gives the bench distances (d2).
            var d1 = split.Vertices.Select(v => RosetteOffsetEngine.Distance(rosette, v, p.BenchHeight, false)).ToArray();
            var d2 = split.Vertices.Select(v => RosetteOffsetEngine.Distance(rosette, v, p.BenchHeight, true)).ToArray();
            var inputCorners = BenchedSurfaceGenerator.IdentityCorners(split.Count);
            for (var slice = 1; slice <= slices; slice++)
            {
                var fraction = (double)slice / slices;
                // Every slice is offset from split itself, not from the previous slice, using
                // scaled distances and a scaled elevation. With BenchHeight 6 and 3 slices, slice
                // 2 uses 2/3 of each d1 and lies 4 above split.
                var offset = RosetteOffsetEngine.Offset(split, d1.Select(d => d * fraction).ToArray(), p.Side,
                    split.Vertices[0].Z + z * p.BenchHeight * fraction, quality, token);
                Add(offset, inputCorners, BenchedSurfaceStepType.Slope, p.BenchHeight / slices);
                // Both the previous and the next corner maps index split's vertices. This keeps
                // the strips between consecutive slices aligned.
                inputCorners = offset.Corners;
            }

            // The value is overwritten on every bench, so it ends as the slope end of the last
            // bench.
            result.SlopeEndPolyline = current;
            // The bench step is skipped when no vertex has a positive bench distance.
            if (d2.Any(d => d > 0))
            {
                var both = p.SegmentIntersection == SegmentIntersectionMode.Both;
                // In Both mode the bench edge is offset from split by the full face-plus-bench
                // distance, at the elevation of the slope top. Its corners then share split's
                // indexing with inputCorners. Otherwise the bench is offset from the slope top
                // itself, with distances recomputed at its vertices and identity corners.
                var benchOffset = both
                    ? RosetteOffsetEngine.Offset(split, d1.Zip(d2, (a, b) => a + b).ToArray(), p.Side,
                        current.Vertices[0].Z, null, token)
                    : RosetteOffsetEngine.Offset(current, current.Vertices.Select(v =>
                        RosetteOffsetEngine.Distance(rosette, v, p.BenchHeight, true)).ToArray(),
                        p.Side, current.Vertices[0].Z, quality, token);
                // The recorded value is the widest bench distance.
                Add(benchOffset, both ? inputCorners : BenchedSurfaceGenerator.IdentityCorners(current.Count), BenchedSurfaceStepType.GenerateBench, d2.Max());
            }
        }

        result.FinalPolyline = current.Clone();
        // The mesh is still built, but triangles and their vertices are discarded when GenerateT3
        // is off.
        if (!p.GenerateT3)
        {
            result.Triangles.Clear();
            result.TriangleVertices.Clear();
        }

        return result;

        void Add(PolylineOffsetEngine.OffsetResult offset, (int Original, int Offset)[] inputCorners,
            BenchedSurfaceStepType type, double value)
        {
            // Face strips pass 90 to the mesh builder and bench strips pass 0.
            mesh.AddStrip(current, offset.Polyline, inputCorners, offset.Corners, token,
                type == BenchedSurfaceStepType.GenerateBench ? 0 : 90, false, null);
            if (p.IncludeVertexConnections)
                BenchedSurfaceGenerator.AddConnections(result, current, offset.Polyline, inputCorners, offset.Corners);
            result.Steps.Add(new BenchedSurfaceStep
            {
                Type = type,
                Value = value,
                InputPolyline = current,
                OutputPolyline = offset.Polyline
            });
            // This advances the polyline that both Generate and later Add calls read.
            current = offset.Polyline;
            BenchedSurfaceGenerator.AddContour(result, current);
        }
    }
}
