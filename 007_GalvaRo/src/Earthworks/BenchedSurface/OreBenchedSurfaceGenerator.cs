/*
 * Builds an ore-driven benched surface from a closed contour. It first checks the contour's signed
 * orientation against the requested side, then hands off to the road or intermediate-level
 * generators when those options are set. Otherwise it runs the generic generator one bench at a
 * time. After each bench, it widens the final contour where ore footprints at that elevation fall
 * outside it, and the widened contour seeds the next bench. Steps, contours, segments and
 * triangles from all benches are merged into one result, with contour ids shifted and triangle
 * vertices shared, before a final boundary conformance pass.
 */
using GarmeRen;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
namespace GalvaRo.Earthworks.BenchedSurface;

internal static class OreBenchedSurfaceGenerator
{
    public static BenchedSurfaceResult Generate(OrderedPolyline3D input, BenchedSurfaceParameters p, CancellationToken token)
    {
        if (!input.IsClosed) throw new ArgumentException("Ore.ClosedOnly");
        // Reverse traversal negates the area and the Right side negates the sign, so both flags
        // together cancel out.
        double area = PolylineOffsetEngine.SignedArea(input), oriented = p.TraversalDirection == TraversalDirection.Reverse ? -area : area, sign = p.Side == GenerationSide.Right ? -1 : 1;
        // Only a negative product passes; a zero-area contour is rejected too.
        if (oriented * sign >= 0) throw new ArgumentException("Ore.OutwardOnly");
        // The access-road option takes priority over intermediate levels when both are set.
        if (p.IncludeAccessRoad) return CoordinatedOreRoadGenerator.Generate(input, p, token);
        if (p.IncludeOreIntermediateLevels) return DetailedOreBenchedSurfaceGenerator.Generate(input, p, token);
        var result = new BenchedSurfaceResult { TriangleColorArgb = p.TriangleColorArgb };
        var current = input; Dictionary<Point3D,int> ids=[];
        for (int bench=0; bench<p.BenchCount; bench++)
        {
            token.ThrowIfCancellationRequested();
            // Only the first bench uses the requested start vertex. Later benches start at vertex
            // 0 of the previous bench's output and traverse forward.
            var bp = p.WithStartVertex(bench == 0 ? p.StartVertexIndex : 0);
            // Each call builds exactly one bench without ore blocks and always with triangles, so
            // meshes can be merged and conformed. Triangles are discarded at the end if the caller
            // did not ask for them.
            bp.IncludeOreBlocks = false; bp.BenchCount = 1; bp.GenerateT3 = true; bp.CleanInitialPolyline = false;
            if (bench > 0) bp.TraversalDirection = TraversalDirection.Forward;
            BenchedSurfaceDesign.UseContourField(bp);
            var one = BenchedSurfaceGenerator.Generate(current, bp, token);
            if (bench == 0) result.InitialPolyline = one.InitialPolyline;
            var surface = one.FinalPolyline;
            // The bench elevation is the access road's inner point Z when a road section exists,
            // otherwise the first vertex's Z.
            var elevation = surface.AccessRoadSection?.Inner.Z ?? surface.Vertices[0].Z;
            var sections = p.OreBlocks.Sections(elevation, token);
            var mesh = new BenchedSurfaceMeshBuilder(one, true); mesh.IndexExistingMesh();
            var expanded = Expand(surface, sections, mesh, p, token);
            // When the contour was widened and carries a road section, a trial generation starts
            // from the road's inner vertex. Its output is discarded. A geometry failure becomes
            // Ore.Unresolved, while a block slope design failure is ignored.
            if (!ReferenceEquals(surface, expanded) && expanded.AccessRoadSection is { } gate)
            {
                var seed = bp.WithStartVertex(expanded.Vertices.ToList().FindIndex(v => v.Equals(gate.Inner)));
                seed.TraversalDirection = TraversalDirection.Forward; seed.GenerateT3 = false;
                try { BenchedSurfaceGenerator.Generate(expanded, seed, token); } catch (BenchedSurfaceGeometryException ex) { throw new ArgumentException("Ore.Unresolved", ex); } catch (BlockSlopeDesignException) { }
            }
            if (!ReferenceEquals(surface, expanded)) { one.Steps.Add(new BenchedSurfaceStep { Type = BenchedSurfaceStepType.ContourAdjustment, InputPolyline = surface, OutputPolyline = expanded }); BenchedSurfaceGenerator.AddContour(one, expanded); }
            one.FinalPolyline = expanded; current = expanded;
            // Later benches skip their first contour, treated as the previous bench's last one, so
            // ids shift by one less. For example, after bench 0 leaves 3 contours, bench 1 uses
            // offset 2, mapping its id 0 to 2 and id 1 to 3.
            int offset = result.GeneratedContours.Count - (bench > 0 ? 1 : 0);
            result.Steps.AddRange(one.Steps);
            result.GeneratedContours.AddRange(one.GeneratedContours.Skip(bench > 0 ? 1 : 0));
            foreach (var s in one.SurfaceSegments)
                if (bench <= 0 || s.Id != 0) { var copy = s; if (copy.Id >= 0) copy.Id += offset; result.SurfaceSegments.Add(copy); }
            result.AccessRoadCenterlines.AddRange(one.AccessRoadCenterlines); result.SlopeEndPolyline = one.SlopeEndPolyline;
            // Maps each local vertex index to a result index, reusing equal points through ids so
            // vertices shared between benches are stored once.
            var map = one.TriangleVertices.Select(v => { if (!ids.TryGetValue(v, out int id)) { id = result.TriangleVertices.Count; ids.Add(v, id); result.TriangleVertices.Add(v); } return id; }).ToArray();
            foreach (var t in one.Triangles) { var mapped = t; mapped.V0 = map[t.V0]; mapped.V1 = map[t.V1]; mapped.V2 = map[t.V2]; result.Triangles.Add(mapped); }
        }
        result.FinalPolyline = current.Clone();
        var builder = new BenchedSurfaceMeshBuilder(result, true); builder.IndexExistingMesh(); builder.ConformBoundary(token, true);
        if (!p.GenerateT3) { result.Triangles.Clear(); result.TriangleVertices.Clear(); }
        return result;
    }

    internal static OrderedPolyline3D Expand(OrderedPolyline3D original, IReadOnlyList<Point3D[]> sections, BenchedSurfaceMeshBuilder mesh, BenchedSurfaceParameters p, CancellationToken token)
    {
        // Returns the same reference when nothing lies outside, which Generate detects with
        // ReferenceEquals.
        if (sections.Count == 0 || OreBlockEnvelope.OutsideTargets(original, sections, token).Count == 0) return original;
        // Only footprints that themselves have outside points feed the envelope.
        var relevant = sections.Where(s => OreBlockEnvelope.OutsideTargets(original, [s], token).Count > 0).ToArray();
        var envelope = OreContourEnvelope.Build(relevant, p.OreDetail, token);
        var updated = LocalOreHullExpansion.Expand(original, envelope, mesh, token);
        // The expanded contour is rechecked against every footprint, not just the relevant ones.
        if (OreBlockEnvelope.OutsideTargets(updated, sections, token).Count>0) throw new ArgumentException("Ore.Unresolved");
        return updated;
    }
}
