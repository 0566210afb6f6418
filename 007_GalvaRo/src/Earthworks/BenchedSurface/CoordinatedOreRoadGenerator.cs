/*
 * Designs a benched pit surface where each bench carries the access road while the contour is
 * widened around ore blocks that lie outside it. Each bench gets one or more attempts under a
 * growing ore clearance: the contour may first be pushed out around inflated ore hulls, then a
 * single road bench is generated and fitted to the ore. Each finished attempt is merged into the
 * shared result, and its final polyline starts the next bench. Any ArgumentException moves on to
 * the next clearance, and only the last failure escapes. Inflate supplies the convex hulls, and
 * Merge appends one partial result's contours, steps, segments and triangles to another.
 */
namespace GalvaRo.Earthworks.BenchedSurface;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Diagnostics;
using System.Runtime.ExceptionServices;
using GarmeRen;

internal static class CoordinatedOreRoadGenerator {
    internal static BenchedSurfaceResult Generate(OrderedPolyline3D input, BenchedSurfaceParameters p, CancellationToken token) {
        var current = input.RotateToVertex(p.StartVertexIndex);
        if (p.TraversalDirection == TraversalDirection.Reverse)
            current = current.Reversed();
        var result = new BenchedSurfaceResult { TriangleColorArgb = p.TriangleColorArgb };
        // Each attempt builds exactly one forward bench from vertex 0 of an already-oriented line,
        // so ore handling and cleanup are turned off here. Triangles are always generated because
        // later steps index and conform the mesh; the caller's GenerateT3 flag is applied only at
        // the end.
        var roadParams = p.WithStartVertex(0);
        roadParams.IncludeOreBlocks = false;
        roadParams.BenchCount = 1;
        roadParams.TraversalDirection = TraversalDirection.Forward;
        roadParams.CleanInitialPolyline = false;
        roadParams.GenerateT3 = true;
        BenchedSurfaceDesign.UseContourField(roadParams);
        result.InitialPolyline = current.Clone();
        BenchedSurfaceGenerator.AddContour(result, current);
        // Each bench starts where the previous one ended: current is replaced by the accepted
        // attempt's final polyline.
        for (var bench = 0; bench < p.BenchCount; ++bench) {
            token.ThrowIfCancellationRequested();
            // The road's inner point sets the bench floor; the first vertex is the fallback when
            // no road section exists yet.
            var low = current.AccessRoadSection?.Inner.Z ?? current.Vertices[0].Z;
            var high = low + p.BenchHeight;
            // With intermediate levels, the ore is swept through the whole band; otherwise only
            // its sections at the bench top count.
            var swept = p.IncludeOreIntermediateLevels
                ? p.OreBlocks.SweptSections(low, high, token)
                : p.OreBlocks.Sections(high, token);
            // Only swept sections with some target outside the current contour feed the clusters,
            // so ore that is already enclosed causes no expansion.
            var clusters = OreContourEnvelope.Build(swept.Where(s => OreBlockEnvelope.OutsideTargets(current, [s], token).Count > 0).ToArray(), p.OreDetail, token);
            BenchedSurfaceResult? part = null;
            Exception? failure = null;
            // Clearance per attempt, e.g. road width 8 gives -1, 0, 4, 8, 16, 32; -1 skips the
            // hull expansion entirely, and 0 expands to the bare ore clusters flattened to the
            // floor.
            double[] schedule = [-1, 0, p.AccessRoadWidth * .5, p.AccessRoadWidth, p.AccessRoadWidth * 2, p.AccessRoadWidth * 4];
            for (var retry = 0; retry < schedule.Length; ++retry) {
                var clearance = schedule[retry];
                token.ThrowIfCancellationRequested();
                try {
                    // Every attempt rebuilds its candidate from the same current contour, so a
                    // failed attempt leaves nothing behind.
                    var candidate = new BenchedSurfaceResult { InitialPolyline = current.Clone(), TriangleColorArgb = p.TriangleColorArgb };
                    BenchedSurfaceGenerator.AddContour(candidate, current);
                    var context = new BenchedSurfaceMeshBuilder(candidate, true, null, 0, 0);
                    context.IndexExistingMesh();
                    // Negative clearance is clamped to 0 here, but it is discarded on the next
                    // line anyway.
                    var targets = clusters.Select(f => Inflate(f, low, Math.Max(0, clearance))).ToArray();
                    var prepared = clearance < 0 ? current : LocalOreHullExpansion.Expand(current, targets, context, token, true, p.AccessRoadWidth * 2);
                    if (!ReferenceEquals(prepared, current)) {
                        candidate.Steps.Add(new BenchedSurfaceStep { Type = BenchedSurfaceStepType.ContourAdjustment, InputPolyline = current, OutputPolyline = prepared });
                        BenchedSurfaceGenerator.AddContour(candidate, prepared);
                    }
                    var contourParams = roadParams.WithStartVertex(0);
                    // Without a road section, the expanded line is rotated so that generation
                    // starts at the vertex nearest the old start in plan (squared XY distance),
                    // which keeps the road near its previous position.
                    if (prepared.AccessRoadSection == null)
                        prepared = prepared.RotateToVertex(Enumerable.Range(0, prepared.Count).MinBy(i => Math.Pow(prepared.Vertices[i].X - current.Vertices[0].X, 2) + Math.Pow(prepared.Vertices[i].Y - current.Vertices[0].Y, 2)));
                    BenchedSurfaceResult joint;
                    // Intermediate levels use the detailed generator, which steps through ore
                    // elevation breaks up to high. Otherwise one plain road bench is generated and
                    // its final contour is pushed out around the swept ore afterwards.
                    if (p.IncludeOreIntermediateLevels) {
                        var jointParams = p.WithStartVertex(0);
                        jointParams.BenchCount = 1;
                        jointParams.TraversalDirection = TraversalDirection.Forward;
                        jointParams.GenerateT3 = true;
                        jointParams.RoadPlanningElevation = high;
                        joint = DetailedOreBenchedSurfaceGenerator.Generate(prepared, jointParams, token);
                    } else {
                        joint = BenchedSurfaceGenerator.Generate(prepared, contourParams, token);
                        var jointContext = new BenchedSurfaceMeshBuilder(joint, true, null, 0, 0);
                        jointContext.IndexExistingMesh();
                        var adjusted = OreBenchedSurfaceGenerator.Expand(joint.FinalPolyline, swept, jointContext, p, token);
                        if (!ReferenceEquals(adjusted, joint.FinalPolyline)) {
                            joint.Steps.Add(new BenchedSurfaceStep { Type = BenchedSurfaceStepType.ContourAdjustment, InputPolyline = joint.FinalPolyline, OutputPolyline = adjusted });
                            BenchedSurfaceGenerator.AddContour(joint, adjusted);
                            joint.FinalPolyline = adjusted;
                        }
                    }
                    // With no contour adjustment the candidate holds only the initial contour, so
                    // the joint result replaces it, keeping its own initial polyline.
                    if (candidate.Steps.Count == 0)
                        candidate = joint;
                    else {
                        // When the road generator inserted a gate point that the expanded contour
                        // lacks, a triangle is patched into the candidate mesh from the gate point
                        // and its two neighbours in the joint's initial line, with indices
                        // wrapping around the closed line.
                        if (prepared.AccessRoadSection == null && joint.InitialPolyline.AccessRoadSection is { } gate && !prepared.Vertices.Contains(gate.Outer)) {
                            var index = joint.InitialPolyline.Vertices.ToList().IndexOf(gate.Outer);
                            var initial = joint.InitialPolyline;
                            context.AddPlanarPatch([initial.Vertices[(index - 1 + initial.Count) % initial.Count], gate.Outer, initial.Vertices[(index + 1) % initial.Count]], token);
                        }
                        Merge(candidate, joint);
                    }
                    candidate.FinalPolyline = joint.FinalPolyline;
                    // An attempt is accepted only if the road ends exactly at the bench top (1e-6
                    // tolerance); otherwise it is rejected as an ArgumentException, which moves on
                    // to the next clearance.
                    if (Math.Abs(joint.FinalPolyline.AccessRoadSection!.Inner.Z - high) > 1e-6)
                        throw new ArgumentException("Ore.Unresolved");
                    var complete = new BenchedSurfaceMeshBuilder(candidate, true, null, 0, 0);
                    complete.IndexExistingMesh();
                    complete.ConformBoundary(token, true);
                    part = candidate;
                    Trace.WriteLine($"Joint road bank {low}..{high}: clearance {clearance}, vertices {prepared.Count} -> {joint.FinalPolyline.Count}");
                    break;
                } catch (ArgumentException ex) {
                    failure = ex;
                    Trace.WriteLine($"Joint road retry {low}..{high}, clearance {clearance}: {ex.Message}");
                }
            }
            if (part == null) {
                // Rethrows the last attempt's failure with its original stack trace.
                if (failure != null)
                    ExceptionDispatchInfo.Throw(failure);
                throw new ArgumentException("Ore.Unresolved");
            }
            // The first bench's accepted initial polyline may differ from the rotated input (for
            // example through an inserted gate), so it replaces the contour recorded before the
            // loop.
            if (bench == 0) {
                result.InitialPolyline = part.InitialPolyline;
                result.GeneratedContours[0] = part.InitialPolyline;
            }
            Merge(result, part);
            current = part.FinalPolyline;
        }
        result.FinalPolyline = current.Clone();
        var final = new BenchedSurfaceMeshBuilder(result, true, null, 0, 0);
        final.IndexExistingMesh();
        final.ConformBoundary(token, true);
        // Triangles were needed for conforming the boundary, so they are dropped only now when the
        // caller did not ask for them.
        if (!p.GenerateT3) {
            result.Triangles.Clear();
            result.TriangleVertices.Clear();
        }
        return result;
    }
    /// <summary>
    /// Returns a convex hull at the given level around the shape grown by distance. Each vertex
    /// becomes 16 points on a circle 22.5° apart, and a monotone-chain hull runs over the points
    /// sorted by X then Y. The first pass builds one chain and the second walks back from the
    /// second-to-last point; each pass pops points while Cross is non-positive, so collinear points
    /// are dropped too.
    /// </summary>
    private static Point3D[] Inflate(Point3D[] shape, double level, double distance) {
        // Distance 0 only flattens the shape to the level, with no hull taken.
        if (distance == 0) return shape.Select(v => new Point3D(v.X, v.Y, level)).ToArray();
        var expanded = shape.SelectMany(v => Enumerable.Range(0, 16).Select(i => new Point3D(v.X + distance * Math.Cos(i * Math.PI / 8), v.Y + distance * Math.Sin(i * Math.PI / 8), level))).OrderBy(v => v.X).ThenBy(v => v.Y).ToArray();
        var lower = new List<Point3D>();
        foreach (var v in expanded) { while (lower.Count >= 2 && OreBlockEnvelope.Cross(lower[^2], lower[^1], v) <= 0) lower.RemoveAt(lower.Count - 1); lower.Add(v); }
        var baseCount = lower.Count;
        for (var i = expanded.Length - 2; i >= 0; --i) { while (lower.Count > baseCount && OreBlockEnvelope.Cross(lower[^2], lower[^1], expanded[i]) <= 0) lower.RemoveAt(lower.Count - 1); lower.Add(expanded[i]); }
        // The backward pass ends on the first point again, so the duplicate is removed.
        lower.RemoveAt(lower.Count - 1);
        return [.. lower];
    }
    private static void Merge(BenchedSurfaceResult target, BenchedSurfaceResult part) {
        // The part's first contour repeats the target's last one, so it is skipped. Its segment
        // ids are shifted by the target's contour count minus one, e.g. a target holding 3
        // contours maps part id 1 to 3.
        var contourOffset = target.GeneratedContours.Count - 1;
        target.GeneratedContours.AddRange(part.GeneratedContours.Skip(1));
        target.Steps.AddRange(part.Steps);
        target.AccessRoadCenterlines.AddRange(part.AccessRoadCenterlines);
        target.SlopeEndPolyline = part.SlopeEndPolyline;
        // Segments with id 0 are dropped, and negative ids are copied unchanged.
        foreach (var segment in part.SurfaceSegments)
            if (segment.Id != 0) { var adjusted = segment; if (adjusted.Id >= 0) adjusted.Id += contourOffset; target.SurfaceSegments.Add(adjusted); }
        // Vertices are matched by value: a part vertex equal to an existing one reuses that index,
        // and new ones are appended. The triangle indices are then remapped through the map.
        var ids = target.TriangleVertices.Select((v, i) => (v, i)).ToDictionary(v => v.v, v => v.i);
        var map = part.TriangleVertices.Select(v => { if (!ids.TryGetValue(v, out var i)) { i = target.TriangleVertices.Count; ids.Add(v, i); target.TriangleVertices.Add(v); } return i; }).ToArray();
        foreach (var triangle in part.Triangles) { var adjusted = triangle; adjusted.V0 = map[adjusted.V0]; adjusted.V1 = map[adjusted.V1]; adjusted.V2 = map[adjusted.V2]; target.Triangles.Add(adjusted); }
    }
}
