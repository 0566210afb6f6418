/*
 * Builds a benched earthwork surface bench by bench, moving the front to target elevations.
 * Generate either calls GenerateCore directly or, for a constant contour field without an access
 * road, first shifts the polyline so its first vertex sits at the XY origin. It then runs
 * GenerateCore on the smaller coordinates and maps every returned polyline, triangle vertex,
 * segment and error location back. GenerateCore walks each bench through its slices, repeatedly
 * offsetting the current front to the next target elevation. Each strip goes to one shared mesh
 * builder and is recorded as a step and contour, and a flat bench strip follows when the bench
 * width is positive.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class VariableElevationSurfaceGenerator
{
    internal static BenchedSurfaceResult Generate(OrderedPolyline3D input, BenchedSurfaceParameters parameters,
        CancellationToken token)
    {
        if (!BenchedSurfaceDesign.ConstantContourField(parameters) || input.AccessRoadSection is not null)
            return GenerateCore(input, parameters, token);
        // Only X and Y are shifted. Z stays unchanged, so elevation targets work the same in both
        // spaces.
        var origin = input.Vertices[0];
        var translated = new OrderedPolyline3D(input.Vertices.Select(v =>
            new Point3D(v.X - origin.X, v.Y - origin.Y, v.Z)), input.IsClosed);
        var points = new Dictionary<Point3D, Point3D>();
        // The input vertices are seeded so they map back to their exact original values rather
        // than recomputed sums. TryAdd keeps the first original when two translated vertices
        // coincide.
        for (var i = 0; i < input.Count; i++) points.TryAdd(translated.Vertices[i], input.Vertices[i]);
        var lines = new Dictionary<OrderedPolyline3D, OrderedPolyline3D>();
        // Other points are shifted back once and cached, so an equal point found in several
        // outputs maps to one result.
        Point3D TranslatedPoint(Point3D p)
        {
            if (!points.TryGetValue(p, out var translated))
                points.Add(p, translated = new Point3D(p.X + origin.X, p.Y + origin.Y, p.Z));
            return translated;
        }
        // Each polyline key maps to one translated polyline. A polyline returned again, such as
        // one step's output reused as the next input, yields the same translated object.
        OrderedPolyline3D TranslatedLine(OrderedPolyline3D line)
        {
            if (!lines.TryGetValue(line, out var translated))
                lines.Add(line, translated = new OrderedPolyline3D(line.Vertices.Select(TranslatedPoint), line.IsClosed));
            return translated;
        }
        try
        {
            // This is four units in the last place of the largest absolute input coordinate. For a
            // maximum of 1000 that is 4 × 2^-43 ≈ 4.5e-13. It passes the precision of the original
            // world coordinates to the mesh builder, even though the work runs on shifted values.
            var computationPrecision = 4 * (Math.BitIncrement(input.Vertices.SelectMany(v =>
                new[] { Math.Abs(v.X), Math.Abs(v.Y), Math.Abs(v.Z) }).Max()) -
                input.Vertices.SelectMany(v => new[] { Math.Abs(v.X), Math.Abs(v.Y), Math.Abs(v.Z) }).Max());
            var internal_ = GenerateCore(translated, parameters, token, computationPrecision);
            internal_.InitialPolyline = TranslatedLine(internal_.InitialPolyline);
            internal_.FinalPolyline = TranslatedLine(internal_.FinalPolyline);
            internal_.SlopeEndPolyline = TranslatedLine(internal_.SlopeEndPolyline);
            for (var i = 0; i < internal_.GeneratedContours.Count; i++)
                internal_.GeneratedContours[i] = TranslatedLine(internal_.GeneratedContours[i]);
            foreach (var step in internal_.Steps)
            {
                if (step.InputPolyline is not null) step.InputPolyline = TranslatedLine(step.InputPolyline);
                if (step.OutputPolyline is not null) step.OutputPolyline = TranslatedLine(step.OutputPolyline);
            }
            for (var i = 0; i < internal_.TriangleVertices.Count; i++)
                internal_.TriangleVertices[i] = TranslatedPoint(internal_.TriangleVertices[i]);
            for (var i = 0; i < internal_.SurfaceSegments.Count; i++)
            {
                var segment = internal_.SurfaceSegments[i];
                segment.StartPoint = TranslatedPoint(segment.StartPoint);
                segment.EndPoint = TranslatedPoint(segment.EndPoint);
                // The updated segment is stored back at index i.
                internal_.SurfaceSegments[i] = segment;
            }
            return internal_;
        }
        catch (BenchedSurfaceGeometryException error)
        {
            // The error is rethrown with the same reason and approximation flag, and its problem
            // segments are moved back to world coordinates. The original error is kept as the
            // inner exception.
            throw new BenchedSurfaceGeometryException(new BenchedSurfaceDiagnostic(error.Diagnostic.Reason,
                error.Diagnostic.ProblemSegments.Select(s => new LineSegment
                {
                    StartPoint = TranslatedPoint(s.StartPoint),
                    EndPoint = TranslatedPoint(s.EndPoint)
                }), error.Diagnostic.IsApproximate), error);
        }
    }

    /// <summary>
    /// inputPrecision is 0 on the untranslated path.
    /// </summary>
    private static BenchedSurfaceResult GenerateCore(OrderedPolyline3D input, BenchedSurfaceParameters parameters,
        CancellationToken token, double inputPrecision = 0)
    {
        var result = new BenchedSurfaceResult
        {
            InitialPolyline = input.Clone(),
            TriangleColorArgb = parameters.TriangleColorArgb
        };
        var hasContourField = parameters.DesignField is not null;
        var mesh = new BenchedSurfaceMeshBuilder(result, hasContourField,
            hasContourField ? (a, b, c) => BenchedSurfaceDesign.TriangleLimit(parameters, a, b, c) : null,
            inputPrecision, BenchedSurfaceDesign.ConstantContourField(parameters) ? 1e-6 : 0);
        // With a design field the mesh limit comes from the design; otherwise it is the face slope
        // angle.
        var meshLimit = hasContourField ? BenchedSurfaceDesign.MeshLimit(parameters) : parameters.FaceSlopeDegrees;
        var current = hasContourField ? BenchedSurfaceDesign.Split(input, parameters, token) : input;
        var z = parameters.VerticalDirection == VerticalDirection.Up ? 1 : -1;
        // The first bench is measured from the lowest vertex when going up and from the highest
        // when going down.
        var initialElevation = z > 0 ? input.Vertices.Min(p => p.Z) : input.Vertices.Max(p => p.Z);
        var slices = parameters.IntermediateLines + 1;
        var quality = parameters.SegmentIntersection == SegmentIntersectionMode.Straight ? null : (int?)parameters.Quality;
        // Wraps the shared connection builder and then compacts, in place, only the segments it
        // just appended, dropping zero-length ones whose ends are equal. RemoveRange trims the
        // leftover tail.
        void AddConnections(OrderedPolyline3D from, OrderedPolyline3D to,
            (int Original, int Offset)[] fromCorners, (int Original, int Offset)[] toCorners)
        {
            var before = result.SurfaceSegments.Count;
            BenchedSurfaceGenerator.AddConnections(result, from, to, fromCorners, toCorners);
            var write = before;
            for (var read = before; read < result.SurfaceSegments.Count; read++)
            {
                var segment = result.SurfaceSegments[read];
                if (!segment.StartPoint.Equals(result.SurfaceSegments[read].EndPoint))
                    result.SurfaceSegments[write++] = result.SurfaceSegments[read];
            }
            result.SurfaceSegments.RemoveRange(write, result.SurfaceSegments.Count - write);
        }
        BenchedSurfaceGenerator.AddContour(result, current);
        for (var bench = 0; bench < parameters.BenchCount; bench++)
        {
            VariableElevationOffsetEngine.OffsetResult? lastOffset = null;
            for (var slice = 1; slice <= slices; slice++)
            {
                token.ThrowIfCancellationRequested();
                // This is the slice's target elevation. With initial elevation 100, going up,
                // BenchHeight 10 and 2 slices, bench 1 slice 1 gives 100 + 10 × 1.5 = 115.
                var limit = initialElevation + z * parameters.BenchHeight * (bench + (double)slice / slices);
                var collapses = 0;
                // Collapses may occur at most twice the vertex count per slice. The checked
                // product throws on overflow instead of wrapping.
                var maximumCollapses = checked(current.Count * 2);
                double target;
                // A slice may need several sub-steps. Each one offsets from the current front to a
                // nearer target until the slice limit is reached exactly.
                do
                {
                    var startElevation = z > 0 ? current.Vertices.Min(p => p.Z) : current.Vertices.Max(p => p.Z);
                    // A design field can stop the sub-step short of the limit.
                    target = hasContourField
                        ? BenchedSurfaceDesign.NextElevation(parameters, current, startElevation, limit)
                        : limit;
                    VariableElevationOffsetEngine.OffsetResult offset;
                    var crossingRepairs = 0;
                    while (true)
                    {
                        try
                        {
                            offset = VariableElevationOffsetEngine.Offset(current, target, parameters.FaceSlopeDegrees,
                                parameters.Side, parameters.VerticalDirection, quality, token, false,
                                hasContourField ? parameters : null, hasContourField ? startElevation : null);
                            if (hasContourField)
                            {
                                // When the front crosses a design cell boundary below the target
                                // by more than max(1.6e-5, BenchHeight × 1e-6), the offset is
                                // redone to that crossing. This repeats at most 64 times.
                                var refined = BenchedSurfaceDesign.NextCellCrossing(parameters, offset.Input,
                                    offset.Polyline, offset.Corners, startElevation, target);
                                if (z * (target - refined) >
                                    Math.Max(1.6e-5, parameters.BenchHeight * 1e-6))
                                {
                                    if (++crossingRepairs > 64)
                                        throw new ArgumentException("Rosette.SpatialConvergence");
                                    target = refined;
                                    continue;
                                }
                            }
                        }
                        catch (VariableElevationOffsetEngine.CollapseEvent collapse)
                        {
                            // A collapse retargets the offset to the collapse elevation, which
                            // must lie more than 1e-6 strictly between the start and the target.
                            // Otherwise there would be no progress, and the error is thrown
                            // instead.
                            if (++collapses > maximumCollapses || z * (collapse.Elevation - startElevation) <= 1e-6 ||
                                z * (target - collapse.Elevation) <= 1e-6)
                                throw new ArgumentException("No se puede resolver la desaparición de aristas del frente.",
                                    nameof(input));
                            target = collapse.Elevation;
                            continue;
                        }
                        break;
                    }
                    // offset.Input may differ from current, so the strip is built with identity
                    // corners on offset.Input. RefineBoundary stitches current to it first.
                    var inputCorners = BenchedSurfaceGenerator.IdentityCorners(offset.Input.Count);
                    if (hasContourField) mesh.RefineBoundary(current, offset.Input, meshLimit, token);
                    mesh.AddStrip(offset.Input, offset.Polyline, inputCorners,
                        offset.Corners, token, meshLimit, true, offset.DesignLimits);
                    if (parameters.IncludeVertexConnections)
                        AddConnections(offset.Input, offset.Polyline, inputCorners, offset.Corners);
                    result.Steps.Add(new BenchedSurfaceStep
                    {
                        Type = target == limit ? BenchedSurfaceStepType.GenerateBench : BenchedSurfaceStepType.Slope,
                        Value = Math.Abs(target - startElevation),
                        InputPolyline = offset.Input,
                        OutputPolyline = offset.Polyline
                    });
                    current = offset.Polyline;
                    lastOffset = offset;
                }
                while (target != limit);
                // One contour is recorded per slice, not per sub-step.
                BenchedSurfaceGenerator.AddContour(result, current);
            }

            result.SlopeEndPolyline = current;
            // A zero berm width means a continuously sloping face: no bench is added.
            if (!(parameters.BenchWidth > 0)) continue;
            token.ThrowIfCancellationRequested();

            // The bench lies at the top of this bench's face, equal to the last slice limit.
            var elevation = initialElevation + z * parameters.BenchHeight * (bench + 1);
            var join = parameters.SegmentIntersection == SegmentIntersectionMode.Both;
            VariableElevationOffsetEngine.OffsetResult benchResult;
            (int Original, int Offset)[] corners;
            if (join)
            {
                // In Both mode the last sub-step's input is offset straight to the bench
                // elevation, and the bench is built from that result. lastOffset is set by any
                // sub-step of this bench.
                var parentOffset = VariableElevationOffsetEngine.Offset(lastOffset!.Input, elevation,
                    parameters.FaceSlopeDegrees, parameters.Side, parameters.VerticalDirection, null, token, false,
                    hasContourField ? parameters : null, null);
                var benchOffset = VariableElevationOffsetEngine.Bench(parentOffset.Polyline, elevation, parameters.BenchWidth,
                    parameters.Side, null, token);
                // For each parent corner, this picks the bench corner at that corner's Start
                // index. The resulting map stays aligned with the parent's corners, matching
                // lastOffset.Corners on the current side.
                var corner = parentOffset.Corners.Select(c => benchOffset.Corners[c.Start]).ToArray();
                benchResult = new VariableElevationOffsetEngine.OffsetResult(parentOffset.Input, benchOffset.Polyline, corner);
                corners = lastOffset.Corners;
            }
            else
            {
                benchResult = VariableElevationOffsetEngine.Bench(current, elevation, parameters.BenchWidth, parameters.Side,
                    quality, token);
                corners = BenchedSurfaceGenerator.IdentityCorners(current.Count);
            }
            // The joined path already starts from lastOffset.Input, so only the separate bench is
            // refined against current.
            if (hasContourField && !join) mesh.RefineBoundary(current, benchResult.Input, meshLimit, token);
            // Bench strips pass 0 where face strips pass the mesh limit, and they have no design
            // limits.
            mesh.AddStrip(current, benchResult.Polyline, corners, benchResult.Corners, token, 0, true, null);
            if (parameters.IncludeVertexConnections)
                AddConnections(current, benchResult.Polyline, corners, benchResult.Corners);
            result.Steps.Add(new BenchedSurfaceStep
            {
                Type = BenchedSurfaceStepType.GenerateBench,
                Value = parameters.BenchWidth,
                InputPolyline = current,
                OutputPolyline = benchResult.Polyline
            });
            current = benchResult.Polyline;
            BenchedSurfaceGenerator.AddContour(result, current);
        }

        // The final polyline is the cleaned boundary. The contour field is conformed only after
        // that.
        current = mesh.CleanBoundary(current, parameters, token);
        result.FinalPolyline = current.Clone();
        if (hasContourField) mesh.ConformBoundary(token, false);
        // The mesh is still built, but triangles and their vertices are discarded when GenerateT3
        // is off.
        if (!parameters.GenerateT3)
        {
            result.Triangles.Clear();
            result.TriangleVertices.Clear();
        }

        return result;
    }
}
