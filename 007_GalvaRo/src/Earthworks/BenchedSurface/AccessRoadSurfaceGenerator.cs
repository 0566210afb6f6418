/*
 * Generates a benched surface whose slope faces carry an access road ramp. It first orients the
 * start polyline so the road lies on the requested side. It then finds, rebuilds or creates the
 * road cross-section (an Outer/Inner pair) at the selected vertex and climbs each bench in
 * sub-steps. In each sub-step AccessRoadFrontBuilder yields an inner slope strip, a run of road
 * stations and a crest strip, and the elevation step shrinks when a block-slope cell crossing or
 * an edge collapse intervenes. The section is carried on each OrderedPolyline3D, so every new
 * current polyline is read for it, and strips, contours and steps all accumulate in one result.
 */
#pragma warning disable 1591

namespace GalvaRo.Earthworks.BenchedSurface
{
    //AccessRoadSurfaceGenerator builds benched surfaces with an integrated
    //construction access road. The access section is shifted when the road
    //side changes, and road strips are linked between the slope strips of
    //every generated step.
    using GarmeRen;
    using System;
    using System.Linq;
    using System.Threading;

    internal static class AccessRoadSurfaceGenerator
    {
        /// <summary>
        /// Errors are ArgumentExceptions named with nameof(input), which the public entry point
        /// turns into located diagnostics.
        /// </summary>
        internal static BenchedSurfaceResult Generate(OrderedPolyline3D input, Point3D selected, BenchedSurfaceParameters p, CancellationToken token)
        {
            // A road on the generation side makes the polyline get reversed below, which swaps
            // left and right, so the side passed to the front and bench builders is flipped to
            // match.
            var side = p.AccessRoadSide == p.Side
                ? (p.Side == GenerationSide.Left ? GenerationSide.Right : GenerationSide.Left)
                : p.Side;
            var current = BenchedSurfaceDesign.Split(
                p.AccessRoadSide == p.Side ? input.Reversed() : input,
                p,
                token);
            // A section prepared earlier fixes the generation side; only the road side may change
            // here.
            var section = input.AccessRoadSection;
            if (section is not null && section.GenerationSide != p.Side)
                throw new ArgumentException("Seleccione un nuevo inicio para cambiar el lado de generación de una pista preparada.", nameof(input));
            // On a road-side change the old outer point becomes the new inner point, and the
            // vertex at the old inner position is replaced by the old outer point shifted by the
            // inner–outer difference, which becomes the new outer point.
            if (section is not null && section.RoadSide != p.AccessRoadSide)
            {
                var vertices = current.Vertices.ToArray();
                var outer = AccessRoadFrontBuilder.Find(current, section.Outer);
                var inner = AccessRoadFrontBuilder.Find(current, section.Inner);
                var shifted = AccessRoadGeometry.Shift(section.Outer, AccessRoadGeometry.Difference(section.Inner, section.Outer));
                vertices[inner] = shifted;
                section = new AccessRoadSection(shifted, vertices[outer], p.Side, p.AccessRoadSide);
                current = new OrderedPolyline3D(vertices, current.IsClosed, section);
            }
            if (section is null)
            {
                // previous and next wrap around on closed polylines and are -1 past the ends of
                // open ones.
                var index = AccessRoadFrontBuilder.Find(current, selected);
                var previous = index > 0 ? index - 1 : current.IsClosed ? current.Count - 1 : -1;
                var next = index < current.Count - 1 ? index + 1 : current.IsClosed ? 0 : -1;
                // Accepts a→b as an existing cross-section only when both ends are level within
                // 1e-6, their spacing equals AccessRoadWidth within 1e-6, and a→b is near
                // perpendicular to the edge b→vertex[nextIndex]: |cos| < 0.3 allows about 72.5° to
                // 107.5°.
                bool Inside(Point3D a, Point3D b, int nextIndex)
                {
                    if (nextIndex < 0 || Math.Abs(a.Z - b.Z) > 1e-6
                        || Math.Abs(AccessRoadGeometry.Distance(a, b) - p.AccessRoadWidth) > 1e-6)
                        return false;
                    var inward = AccessRoadGeometry.Difference(a, b).Unit;
                    return Math.Abs(inward.Dot(AccessRoadGeometry.Difference(b, current.Vertices[nextIndex]).Unit)) < .3;
                }
                if (previous >= 0 && Inside(current.Vertices[previous], selected, next))
                    section = new AccessRoadSection(current.Vertices[previous], selected, p.Side, p.AccessRoadSide);
                else if (next >= 0 && Inside(selected, current.Vertices[next], next < current.Count - 1 ? next + 1 : current.IsClosed ? 0 : -1))
                    section = new AccessRoadSection(selected, current.Vertices[next], p.Side, p.AccessRoadSide);
                else if (!current.IsClosed && index == current.Count - 1)
                    throw new ArgumentException("No queda recorrido desde el vértice elegido en ese sentido de pista.", nameof(input));
                else
                {
                    // Builds a new section from the edge to the following vertex: its direction
                    // gives the tangent and its grade gives rise, and the road is turned off that
                    // edge so its grade equals roadSlope.
                    var inner = current.Vertices[(index + 1) % current.Count];
                    var tangent = AccessRoadGeometry.Difference(selected, inner).Unit;
                    var rise = (inner.Z - selected.Z) / AccessRoadGeometry.Distance(selected, inner);
                    var naturalSlope = BenchedSurfaceDesign.Tangent(p, selected, inner, selected, selected);
                    var roadSlope = p.AccessRoadGradePercent / 100d;
                    // The road grade must stay below the cross-slope left after the edge's rise.
                    // Example: naturalSlope 0.5, rise 0 gives available 0.25; a 10% grade gives
                    // maximum 0.01, which passes.
                    var available = naturalSlope * naturalSlope - rise * rise;
                    var maximum = roadSlope * roadSlope;
                    if (available <= maximum)
                        throw new ArgumentException("La pendiente de pista debe ser menor que la pendiente disponible en la cara.", nameof(input));
                    var sides = p.VerticalDirection == VerticalDirection.Up ? 1d : -1d;
                    // Quadratic root chosen by vertical direction; in the example (0 +
                    // 0.1·0.5·√0.24)/0.24 ≈ 0.102 upward.
                    var tangentSlope = (-maximum * rise
                        + sides * roadSlope * Math.Sqrt(available) * Math.Sqrt(naturalSlope * naturalSlope - maximum))
                        / (available - maximum);
                    var firstSide = side == GenerationSide.Left ? 1d : -1d;
                    // The road leans off the tangent by (tangentSlope − rise)/√available, about
                    // 0.204 in the example, and outer sits one road width along the normal.
                    var outward = (tangent + tangent.Normal(firstSide)
                        * (sides * (tangentSlope - rise) / Math.Sqrt(available))).Unit;
                    var outer = AccessRoadGeometry.Shift(selected, outward.Normal(firstSide) * p.AccessRoadWidth);
                    section = new AccessRoadSection(outer, selected, p.Side, p.AccessRoadSide);
                    var vertices = current.Vertices.ToList();
                    // Inserting before selected keeps outer ahead of inner in vertex order, as in
                    // the previous-vertex case.
                    vertices.Insert(index, outer);
                    current = new OrderedPolyline3D(vertices, current.IsClosed, section);
                }
            }
            // Also rejects a prepared section whose width differs from the current
            // AccessRoadWidth.
            if (Math.Abs(AccessRoadGeometry.Distance(section.Outer, section.Inner) - p.AccessRoadWidth) > 1e-6)
                throw new ArgumentException("El ancho de pista no coincide con la sección preparada. Deshaga o seleccione un nuevo inicio.", nameof(input));
            // Rotation puts the outer vertex first, and the section is reattached because later
            // steps read current.AccessRoadSection.
            if (current.IsClosed)
                current = current.RotateToVertex(AccessRoadFrontBuilder.Find(current, section.Outer));
            current = new OrderedPolyline3D(current.Vertices, current.IsClosed, section);
            PolylineOffsetEngine.Validate(current, 1e-6, token, allowVariableElevation: true);
            var result = new BenchedSurfaceResult
            {
                InitialPolyline = p.AccessRoadSide == p.Side ? current.Reversed() : current.Clone(),
                TriangleColorArgb = p.TriangleColorArgb
            };
            // A triangle limit callback is passed only for variable designs.
            var mesh = new BenchedSurfaceMeshBuilder(result, true,
                BenchedSurfaceDesign.Variable(p)
                    ? (a, b, c) => BenchedSurfaceDesign.TriangleLimit(p, a, b, c) : null);
            var limit = BenchedSurfaceDesign.MeshLimit(p);
            void AddSegment(Point3D a, Point3D b)
            {
                if (!a.Equals(b))
                    result.SurfaceSegments.Add(new SurfaceSegment { StartPoint = a, EndPoint = b, GroupIndex = -1, Id = -1 });
            }

            BenchedSurfaceGenerator.AddContour(result, current);
            // Each bench ends with a boundary clean before the next one starts.
            for (int bench = 0; bench < p.BenchCount; bench++, current = mesh.CleanBoundary(current, p, token))
            {
                // checked makes IntermediateLines of int.MaxValue throw instead of wrapping to a
                // negative count.
                var steps = checked(p.IntermediateLines + 1);
                for (var line = 1; line <= steps; line++)
                {
                    var sides = p.VerticalDirection == VerticalDirection.Up ? 1d : -1d;
                    // Each line moves the road's inner point by BenchHeight/steps: height 10 with
                    // one intermediate line gives targets 5 apart.
                    var target = current.AccessRoadSection.Inner.Z + sides * p.BenchHeight / steps;
                    // Several sub-steps may be needed to reach target; cycle caps collapse retries
                    // at twice the vertex count per line.
                    var cycle = 0; var maxCycles = current.Count * 2;
                    while (sides * (target - current.AccessRoadSection.Inner.Z) > 1e-8)
                    {
                        token.ThrowIfCancellationRequested();
                        if (current.IsClosed)
                            current = current.RotateToVertex(AccessRoadFrontBuilder.Find(current, current.AccessRoadSection.Outer));
                        var sourceElevation = current.AccessRoadSection.Inner.Z;
                        var offset = sides * (BenchedSurfaceDesign.NextElevation(p, current, sourceElevation, target) - sourceElevation);
                        AccessRoadFrontBuilder.Result built;
                        // Build is retried with a smaller offset until no cell crossing or
                        // collapse cuts the step; break accepts built.
                        for (var refinement = 0; ;)
                        {
                            try
                            {
                                built = AccessRoadFrontBuilder.Build(current, current.AccessRoadSection,
                                    p, side, token, offset);
                                if (p.DesignField is BlockSlopeDesignField)
                                {
                                    var candidateElevation = sourceElevation + sides * offset;
                                    var innerCrossing = BenchedSurfaceDesign.NextCellCrossing(p,
                                        built.Input, built.Inner, built.InnerCorners,
                                        sourceElevation, candidateElevation);
                                    var outerCrossing = BenchedSurfaceDesign.NextCellCrossing(p,
                                        built.CrestInput, built.Outer, built.CrestCorners,
                                        sourceElevation, candidateElevation);
                                    // The nearest crossing in the travel direction bounds the
                                    // step; overshooting it by more than max(0.000016,
                                    // BenchHeight·1e-6) resets offset to end there, at most 64
                                    // times.
                                    var spatialLimit = sides > 0
                                        ? Math.Min(innerCrossing, outerCrossing)
                                        : Math.Max(innerCrossing, outerCrossing);
                                    if (sides * (candidateElevation - spatialLimit)
                                        > Math.Max(.000016, p.BenchHeight * 1e-6))
                                    {
                                        if (++refinement > 64)
                                            throw new ArgumentException("Rosette.SpatialConvergence");
                                        offset = sides * (spatialLimit - sourceElevation);
                                        continue;
                                    }
                                }
                            }
                            catch (VariableElevationOffsetEngine.CollapseEvent collapse)
                            {
                                // A collapse inside the step becomes the new offset; one at or
                                // beyond it, within 1e-6 of the source, or past the cycle cap
                                // aborts.
                                var toCollapse = sides * (collapse.Elevation - sourceElevation);
                                if (++cycle > maxCycles || toCollapse <= 1e-6 || toCollapse >= offset - 1e-6)
                                    throw new ArgumentException("No se puede resolver una desaparición de aristas junto a la pista.", nameof(input));
                                offset = toCollapse;
                                continue;
                            }
                            break;
                        }
                        mesh.RefineBoundary(current, built.Input, limit, token);
                        mesh.AddStrip(built.Input, built.Inner,
                            BenchedSurfaceGenerator.IdentityCorners(built.Input.Count),
                            built.InnerCorners, token, limit, true,
                            built.InnerDesignLimits);
                        // Each pair of road stations adds a quad and its edge lines; inner cross
                        // lines follow IncludeVertexConnections, while the last station's cross
                        // line is always added.
                        for (var i = 0; i < built.Road.Count - 1; i++)
                        {
                            var a = built.Road[i]; var b = built.Road[i + 1];
                            mesh.AddRoadQuad(a.Inner, a.Outer, b.Inner, b.Outer, limit);
                            AddSegment(a.Inner, b.Inner); AddSegment(a.Outer, b.Outer);
                            if (p.IncludeVertexConnections)
                                AddSegment(a.Inner, a.Outer);
                        }
                        mesh.RefineBoundary(built.CrestSource, built.CrestInput, limit, token);
                        mesh.AddStrip(built.CrestInput, built.Outer,
                            BenchedSurfaceGenerator.IdentityCorners(built.CrestInput.Count),
                            built.CrestCorners, token, limit, true,
                            built.CrestDesignLimits);
                        AddSegment(built.Road[^1].Inner, built.Road[^1].Outer);
                        result.AccessRoadCenterlines.Add(new OrderedPolyline3D(
                            built.Road.Select(s => s.Center), false));
                        // Value is this sub-step's elevation change, not the bench height.
                        result.Steps.Add(new BenchedSurfaceStep
                        {
                            Type = BenchedSurfaceStepType.Slope,
                            Value = offset,
                            InputPolyline = built.Input,
                            OutputPolyline = built.Outer
                        });
                        result.SlopeEndPolyline = built.Outer;
                        // The outer polyline's section is read on the next pass.
                        current = built.Outer;
                        if (BenchedSurfaceDesign.Variable(p))
                            current = mesh.CleanBoundary(current, p, token);
                    }
                    BenchedSurfaceGenerator.AddContour(result, current);
                }
                // A bench is added for any design field, a rosette with a positive sector width,
                // or a positive BenchWidth.
                var shouldBuildBench = p.DesignField is not null
                    || (p.Rosette is { } rosette
                        ? rosette.Sectors.Any(s => s.BenchWidth > 0)
                        : p.BenchWidth > 0);
                if (shouldBuildBench)
                {
                    var benchResult = AccessRoadBenchBuilder.Build(current, p, side, token);
                    mesh.RefineBoundary(current, benchResult.Input, limit, token);
                    mesh.AddStrip(benchResult.Input, benchResult.Output,
                        BenchedSurfaceGenerator.IdentityCorners(benchResult.Input.Count),
                        benchResult.Corners, token, 0, true);
                    // Value stores p.BenchWidth even when widths come from a design field or
                    // rosette.
                    result.Steps.Add(new BenchedSurfaceStep
                    {
                        Type = BenchedSurfaceStepType.GenerateBench,
                        Value = p.BenchWidth,
                        InputPolyline = benchResult.Input,
                        OutputPolyline = benchResult.Output
                    });
                    current = benchResult.Output;
                    BenchedSurfaceGenerator.AddContour(result, current);
                }
            }
            // Reversed back for a same-side road, like InitialPolyline.
            result.FinalPolyline = p.AccessRoadSide == p.Side ? current.Reversed() : current.Clone();
            mesh.ConformBoundary(token);
            // Triangles are still built and conformed; without GenerateT3 they are dropped,
            // leaving contours and segments.
            if (!p.GenerateT3)
            { result.Triangles.Clear(); result.TriangleVertices.Clear(); }
            return result;
        }
    }
}
