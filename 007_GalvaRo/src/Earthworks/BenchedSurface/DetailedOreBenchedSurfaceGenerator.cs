/*
 * Generates ore-aware benches by splitting each bench height at the ore blocks' elevation breaks
 * and generating one road band per interval. Before each band the contour is widened around the
 * ore swept through that interval. A band whose geometry fails is halved until a minimum height is
 * reached. Every band must end at its upper level with no ore left outside, and is then merged
 * into one result through a vertex index shared across merges.
 */
namespace GalvaRo.Earthworks.BenchedSurface;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Diagnostics;
using GarmeRen;

internal static class DetailedOreBenchedSurfaceGenerator {
    internal static BenchedSurfaceResult Generate(OrderedPolyline3D input, BenchedSurfaceParameters p, CancellationToken token) {
        var line = input.RotateToVertex(p.StartVertexIndex);
        if (p.TraversalDirection == TraversalDirection.Reverse) line = line.Reversed();
        var result = new BenchedSurfaceResult { TriangleColorArgb = p.TriangleColorArgb };
        var ids = new Dictionary<Point3D, int>();
        int indexed = 0, total = 0;
        for (var bench = 0; bench < p.BenchCount; ++bench) {
            token.ThrowIfCancellationRequested();
            var low = Elevation(line);
            var high = low + p.BenchHeight;
            // Levels run from the floor, through the ore breaks, to the bench top; each adjacent
            // pair is one band.
            var levels = new List<double> { low };
            levels.AddRange(p.OreBlocks.ElevationBreaks(low, high, token));
            levels.Add(high);
            // At most 4096 bands in total, counting the subdivisions added later, which pass
            // through the per-interval check.
            if (total + levels.Count - 1 > 4096) throw new ArgumentException("Ore.DetailedComplexity");
            for (var interval = 1; interval < levels.Count; ++interval) {
                token.ThrowIfCancellationRequested();
                if (++total > 4096) throw new ArgumentException("Ore.DetailedComplexity");
                var lower = levels[interval - 1]; var upper = levels[interval];
                var local = p.ForOreInterval(upper - lower);
                BenchedSurfaceDesign.UseContourField(local);
                // Only the first band sets the initial polyline. If a road is required but
                // missing, a throwaway generation is run just to obtain a line with a road gate
                // inserted.
                if (result.InitialPolyline.Count == 0) { if (p.IncludeAccessRoad && line.AccessRoadSection == null) line = BenchedSurfaceGenerator.Generate(line, local, token).InitialPolyline; result.InitialPolyline = line.Clone(); BenchedSurfaceGenerator.AddContour(result, line); }
                var swept = p.OreBlocks.SweptSections(lower, upper, token);
                var context = new BenchedSurfaceMeshBuilder(result, true, null, 0, 0);
                context.IndexExistingMesh();
                var prepared = OreBenchedSurfaceGenerator.Expand(line, swept, context, local, token);
                if (!ReferenceEquals(line, prepared)) { result.Steps.Add(new BenchedSurfaceStep { Type = BenchedSurfaceStepType.ContourAdjustment, InputPolyline = line, OutputPolyline = prepared }); BenchedSurfaceGenerator.AddContour(result, prepared); line = prepared; }
                var gate = line.AccessRoadSection;
                // Generation for the band starts at the road's inner point, which must appear
                // among the line's vertices.
                if (gate != null) local.StartVertexIndex = line.Vertices.ToList().FindIndex(v => v.Equals(gate.Inner));
                BenchedSurfaceResult bandResult;
                try { bandResult = BenchedSurfaceGenerator.Generate(line, local, token); }
                catch (BenchedSurfaceGeometryException) when (p.IncludeAccessRoad && upper - lower > Math.Max(0.0001, p.BenchHeight / 64)) {
                    token.ThrowIfCancellationRequested();
                    levels.Insert(interval, lower + (upper - lower) / 2);
                    --interval;
                    Trace.WriteLine($"Detailed ore road subdivision at {lower + (upper - lower) / 2:G17}");
                    continue;
                }
                // The band must finish at its upper level (1e-5 tolerance) and enclose all the
                // swept ore, or the whole generation fails with Ore.Unresolved.
                if (Math.Abs(Elevation(bandResult.FinalPolyline) - upper) > 1e-5) throw new ArgumentException("Ore.Unresolved");
                if (OreBlockEnvelope.OutsideTargets(bandResult.FinalPolyline, swept, token).Count > 0) throw new ArgumentException("Ore.Unresolved");
                MergeDetailed(bandResult);
                line = bandResult.FinalPolyline;
            }
        }
        result.FinalPolyline = line.Clone();
        var final = new BenchedSurfaceMeshBuilder(result, true, null, 0, 0);
        final.IndexExistingMesh();
        final.ConformBoundary(token, true);
        if (!p.GenerateT3) {
            result.Triangles.Clear();
            result.TriangleVertices.Clear();
        }
        return result;
        // Merges a band like Merge in the coordinated generator, but keeps the vertex dictionary
        // between calls instead of rebuilding it. Indexed counts how many result vertices the
        // dictionary already holds.
        void MergeDetailed(BenchedSurfaceResult part) {
            var offset = result.GeneratedContours.Count - 1;
            result.Steps.AddRange(part.Steps);
            result.GeneratedContours.AddRange(part.GeneratedContours.Skip(1));
            foreach (var segment in part.SurfaceSegments)
                if (segment.Id != 0) { var adjusted = segment; if (adjusted.Id >= 0) adjusted.Id += offset; result.SurfaceSegments.Add(adjusted); }
            result.AccessRoadCenterlines.AddRange(part.AccessRoadCenterlines);
            result.SlopeEndPolyline = part.SlopeEndPolyline;
            while (indexed < result.TriangleVertices.Count) ids.TryAdd(result.TriangleVertices[indexed], indexed++);
            var map = part.TriangleVertices.Select(v => { if (!ids.TryGetValue(v, out var i)) { i = result.TriangleVertices.Count; ids.Add(v, i); result.TriangleVertices.Add(v); } return i; }).ToArray();
            indexed = result.TriangleVertices.Count;
            foreach (var triangle in part.Triangles) { var t = triangle; t.V0 = map[t.V0]; t.V1 = map[t.V1]; t.V2 = map[t.V2]; result.Triangles.Add(t); }
        }
    }
    /// <summary>
    /// Elevation of a line: the road's inner Z, or the first vertex's Z when there is no road
    /// section.
    /// </summary>
    internal static double Elevation(OrderedPolyline3D line) => line.AccessRoadSection?.Inner.Z ?? line.Vertices[0].Z;
}
