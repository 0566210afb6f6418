/*
 * Projects a 3D polyline sideways onto a horizontal target elevation along sloped faces, and
 * returns the offset line together with a (Start, Length) range per source vertex that says which
 * output points belong to that vertex's corner. Offset first splits the input where it crosses the
 * elevation. It then builds one Edge per segment, joins neighbouring edges at each vertex, checks
 * for edges that shrink to nothing below the target, and hands the result to
 * ResolveVanishingEdges. That method merges corners whose connecting edge has vanished.
 * ResolveRoadBench and ResolveRoadFloor follow the same edge-then-resolve path but overwrite the
 * caller's per-vertex point lists in place. Bench offsets only the runs of edges that already lie
 * at the elevation. A collapse inside the climb is reported by throwing CollapseEvent with the
 * elevation at which it occurs.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class VariableElevationOffsetEngine
{
    /// <summary>
    /// Shared snapping distance for elevations, planar distances and projections. Several checks
    /// scale it (4x, 8x, 16x) to give slack for derived values.
    /// </summary>
    private const double Tolerance = 0.000001;

    /// <summary>
    /// Rebuilds each vertex's fan so that edges lying flat at the level are pushed sideways by that
    /// vertex's width. fans[i] is read as the point list of vertex i, with its last point leaving
    /// toward edge i and its first point arriving from edge i-1. The two portal vertices keep their
    /// fans and make every edge that touches them inactive.
    /// </summary>
    internal static void ResolveRoadBench(
        OrderedPolyline3D input,
        List<Point3D>[] fans,
        double[] widths,
        int portalOuter,
        int portalInner,
        double level,
        GenerationSide side,
        CancellationToken token)
    {
        // +1 shifts to the left of the travel direction, -1 to the right; the same sign is passed
        // to Normal.
        double direction = side == GenerationSide.Left ? 1 : -1;
        // Collapses the per-vertex fans into one point list plus per-vertex ranges, which is the
        // layout ResolveVanishingEdges expects.
        var outerFlat = AccessRoadGeometry.Flatten(fans, input.IsClosed);
        var edges = new Edge[input.EdgeCount];
        for (int i = 0; i < edges.Length; ++i)
        {
            int k = (i + 1) % input.Count;
            var currentPoint = input.Vertices[i];
            var nextPoint = input.Vertices[k];
            var tangent = AccessRoadGeometry.Difference(currentPoint, nextPoint).Unit;
            var normal = tangent.Normal(direction);
            // An edge is shifted only when it touches neither portal vertex and both of its ends
            // sit at the level. Any other edge keeps the fan points already present at its ends.
            bool active =
                i != portalOuter && i != portalInner && k != portalOuter && k != portalInner &&
                Math.Abs(currentPoint.Z - level) <= Tolerance && Math.Abs(nextPoint.Z - level) <= Tolerance;
            var start = active
                ? AccessRoadGeometry.Shift(currentPoint, normal * widths[i])
                : fans[i][^1];
            var end = active
                ? AccessRoadGeometry.Shift(nextPoint, normal * widths[k])
                : fans[k][0];
            // A zero-length shifted chord has no direction, so the source tangent is used instead
            // to keep the Edge direction a unit vector.
            var chordDirection = AccessRoadGeometry.Difference(start, end);
            if (chordDirection.Length <= Tolerance)
                chordDirection = tangent;
            else
                chordDirection = chordDirection.Unit;
            // The source tangent is also stored as the projection axis. ResolveVanishingEdges then
            // measures whether the gap between corners has closed along the road direction, not
            // along the chord.
            edges[i] = new Edge(start, end, active, chordDirection.X, chordDirection.Y,
                tangent.X, tangent.Y);
        }

        // Inactive faces are allowed as neighbours here, because portal and sloping edges sit
        // between the shifted runs.
        var resolved = ResolveVanishingEdges(input, edges,
            outerFlat.Polyline.Vertices.ToList(), outerFlat.Corners, level, token,
            supportInactiveFaces: true);
        // Portal fans are left as supplied. Every other fan is replaced by the points of its
        // merged corner, so vertices merged into one corner share an identical list.
        for (int i = 0; i < fans.Length; ++i)
            if (i != portalOuter && i != portalInner)
            {
                var range = resolved.Corners[i];
                fans[i] = resolved.Points.GetRange(range.Start, range.Length);
            }
    }

    /// <summary>
    /// Places each edge's foot on the level using the design's face gradient, and writes the joined
    /// corners back into inner and outer, with outer as a separate copy of the same points. Edges
    /// with a protected corner at either end are inactive and keep their gradient from a midpoint
    /// sample. If an edge would turn back on itself strictly between startLevel and level, a
    /// CollapseEvent is thrown before anything is written back.
    /// </summary>
    internal static double[] ResolveRoadFloor(
        OrderedPolyline3D input,
        List<Point3D>[] inner,
        List<Point3D>[] outer,
        bool[] protectedCorners,
        double level,
        double startLevel,
        BenchedSurfaceParameters parameters,
        GenerationSide side,
        CancellationToken token)
    {
        // Both signs are +1 or -1. vertical turns a height difference into a positive climb, and
        // direction picks the side of the perpendicular.
        double vertical = parameters.VerticalDirection == VerticalDirection.Up ? 1 : -1;
        double direction = side == GenerationSide.Left ? 1 : -1;
        var flat = AccessRoadGeometry.Flatten(inner, input.IsClosed);
        var flatPoints = flat.Polyline.Vertices.ToList();
        var corners = flat.Corners;
        var edges = new Edge[input.EdgeCount];
        double? foundCollapse = null;
        for (int i = 0; i < edges.Length; ++i)
        {
            int k = (i + 1) % input.Count;
            var a = input.Vertices[i]; var b = input.Vertices[k];
            // Distance is planar, so tx and ty form a unit horizontal direction and tz is the rise
            // per unit of horizontal run. An edge with coincident X and Y divides by zero here.
            double ln = Distance(a, b); double tx = (b.X - a.X) / ln; double ty = (b.Y - a.Y) / ln;
            double tz = (b.Z - a.Z) / ln;
            // Activity is read from the fan ends that meet this edge, not from the source
            // vertices.
            bool activeEdge = !protectedCorners[i] && !protectedCorners[k] &&
                Math.Abs(inner[i][^1].Z - level) <= Tolerance &&
                Math.Abs(inner[k][0].Z - level) <= Tolerance;
            // The target tangent is the face gradient (rise over run). For an active edge it comes
            // from the design. For an inactive edge it is the tangent of the face slope angle
            // sampled at the edge midpoint.
            double targetTangent = activeEdge
                ? BenchedSurfaceDesign.EdgeTangent(parameters, a, b, level, side)
                : Math.Tan(BenchedSurfaceDesign.Sample(parameters, a, b,
                    AccessRoadGeometry.Lerp(a, b, 0.5), AccessRoadGeometry.Lerp(a, b, 0.5))
                    .FaceSlopeDegrees * Math.PI / 180);
            // On a face of gradient T, an edge that already rises tz per unit run leaves a
            // horizontal component sqrt(T² − tz²). It is clamped at zero when the edge is steeper
            // than the face.
            double horizontalNormal = Math.Sqrt(Math.Max(0, targetTangent * targetTangent - tz * tz));
            // Rotates the tangent toward the offset side, giving a unit planar direction for the
            // offset edge because horizontalNormal² + tz² = T². For example, with tz = 0 and T = 1
            // it reduces to (tx, ty).
            double x = (horizontalNormal * tx + vertical * tz * ty * direction) / targetTangent;
            double y = (horizontalNormal * ty - vertical * tz * tx * direction) / targetTangent;
            double tangentA = activeEdge ? BenchedSurfaceDesign.PointTangent(parameters, a, b, a, level, side) : targetTangent;
            double tangentB = activeEdge ? BenchedSurfaceDesign.PointTangent(parameters, a, b, b, level, side) : targetTangent;
            double lengthA = Math.Sqrt(Math.Max(0, tangentA * tangentA - tz * tz));
            double lengthB = Math.Sqrt(Math.Max(0, tangentB * tangentB - tz * tz));
            // Horizontal distance needed to climb from the vertex to the level at this vertex's
            // gradient. It is zero when the length is zero, so the point then stays above the
            // vertex.
            double normalA = lengthA > 0 ? vertical * (level - a.Z) / lengthA : 0;
            double normalB = lengthB > 0 ? vertical * (level - b.Z) / lengthB : 0;
            // Perpendicular (−ty, tx) scaled by direction puts the foot on the chosen side. For
            // example, tx = 1, ty = 0, direction = +1 and normalA = 2 moves the point 2 units
            // along +Y.
            var startPoint = new Point3D(
                a.X - ty * direction * normalA,
                a.Y + tx * direction * normalA,
                level);
            var endPoint = new Point3D(
                b.X - ty * direction * normalB,
                b.Y + tx * direction * normalB,
                level);
            // For a variable design the foot is instead placed along the face's fall line, which
            // has both an along-edge part (tx·tz) and a sideways part. It is scaled by the height
            // difference over T².
            if (BenchedSurfaceDesign.Variable(parameters))
            {
                startPoint = new Point3D(
                    a.X + (tx * tz - ty * direction * vertical * lengthA) * (level - a.Z) / (tangentA * tangentA),
                    a.Y + (ty * tz + tx * direction * vertical * lengthA) * (level - a.Z) / (tangentA * tangentA),
                    level);
                endPoint = new Point3D(
                    b.X + (tx * tz - ty * direction * vertical * lengthB) * (level - b.Z) / (tangentB * tangentB),
                    b.Y + (ty * tz + tx * direction * vertical * lengthB) * (level - b.Z) / (tangentB * tangentB),
                    level);
            }
            // With variable feet the two points are no longer parallel to the source edge, so the
            // real chord direction replaces the rotated tangent unless the chord is shorter than
            // Tolerance.
            if (BenchedSurfaceDesign.Variable(parameters))
            {
                var chord = AccessRoadGeometry.Difference(startPoint, endPoint);
                if (chord.Length > Tolerance)
                {
                    x = chord.Unit.X;
                    y = chord.Unit.Y;
                }
            }
            // No projection axis is set, so ResolveVanishingEdges measures along x and y.
            edges[i] = new Edge(startPoint, endPoint, activeEdge, x, y);
            if (activeEdge)
            {
                // Signed length of the gap between the neighbouring inner fans, measured along the
                // edge direction. A negative value means the offset edge has already turned back
                // on itself at the level.
                double nextProjection = (inner[k][0].X - inner[i][^1].X) * x +
                    (inner[k][0].Y - inner[i][^1].Y) * y;
                // Transition edges are exempt, because their feet are allowed to cross.
                if (nextProjection < -Tolerance && !BenchedSurfaceDesign.Transition(parameters,
                    a, b, startPoint, endPoint))
                    {
                        // Base of the climb for this edge: the higher source end when building
                        // upward, the lower one when building downward.
                        double edgeBase = vertical > 0 ? Math.Max(a.Z, b.Z) : Math.Min(a.Z, b.Z);
                        // Point where the line from a source vertex to its fan end passes the base
                        // height. It returns the source itself when that source already sits at
                        // the level, which avoids a zero divisor.
                        Point3D AtBase(Point3D from, Point3D to) => Math.Abs(level - from.Z) <= Tolerance
                            ? from : AccessRoadGeometry.Lerp(from, to, (edgeBase - from.Z) / (level - from.Z));
                        // Edges whose whole climb is under four Tolerances are ignored.
                        if (vertical * (level - edgeBase) > 4 * Tolerance)
                        {
                            var baseA = AtBase(a, inner[i][^1]);
                            var baseB = AtBase(b, inner[k][0]);
                            double u = (baseB.X - baseA.X) * x + (baseB.Y - baseA.Y) * y;
                            // Assumes the edge length changes linearly with height between the
                            // base and the level, and finds where it reaches zero. For example,
                            // base 10, level 14, u = 3 and nextProjection = -1 give 10 + 4·3/4 =
                            // 13. A non-positive base length puts the collapse at the base.
                            double projection = u > Tolerance
                                ? edgeBase + (level - edgeBase) * u / (u - nextProjection) : edgeBase;
                            // Variable designs use a wider band that grows with the bench height,
                            // so collapses near startLevel or the level are not reported.
                            double designTolerance = BenchedSurfaceDesign.Variable(parameters)
                                ? Math.Max(16 * Tolerance, parameters.BenchHeight * Tolerance) : Tolerance;
                            // Only collapses strictly inside (startLevel, level) count. The one
                            // met first along the vertical direction wins: the lowest when
                            // building up, the highest when building down.
                            if (vertical * (projection - startLevel) > designTolerance &&
                                vertical * (level - projection) > designTolerance &&
                                (foundCollapse is null || vertical * projection < vertical * foundCollapse.Value))
                                foundCollapse = projection;
                        }
                    }
            }
        }
        // The exception is raised only after every edge has been checked, so its elevation is the
        // earliest collapse of all edges.
        if (foundCollapse is { } collapse)
            throw new CollapseEvent(collapse);
        // The design parameters are passed so that transition edges and DesignLimits are handled.
        // Variable designs use a larger minimum edge.
        var resolved = ResolveVanishingEdges(input, edges, flatPoints, corners, level, token,
            supportInactiveFaces: true,
            minimumEdge: BenchedSurfaceDesign.Variable(parameters) ? 4 * Tolerance : Tolerance,
            parameters);
        // Protected corners keep their lists. All other corners take their new points, and outer
        // receives its own copy so later edits to one list do not change the other.
        for (int i = 0; i < inner.Length; ++i)
            if (!protectedCorners[i])
            {
                var range = resolved.Corners[i];
                inner[i] = resolved.Points.GetRange(range.Start, range.Length);
                outer[i] = new List<Point3D>(inner[i]);
            }

        return resolved.DesignLimits!;
    }

    /// <summary>
    /// Offsets only the runs of edges that lie flat at the elevation, by a horizontal width.
    /// Vertices off the elevation keep their source point as a one-point corner. The result has one
    /// corner range per source vertex.
    /// </summary>
    internal static OffsetResult Bench(OrderedPolyline3D input, double elevation, double width,
        GenerationSide side, int? quality, CancellationToken token)
    {
        // A polyline lying wholly at the elevation is offset in one call, with no run splitting or
        // stitching.
        if (input.Vertices.All(p => Math.Abs(p.Z - elevation) <= Tolerance))
        {
            var simpleResult = PolylineOffsetEngine.OffsetWithCorners(input, width, side, elevation,
                Tolerance, token, quality);
            return new OffsetResult(input, simpleResult.Polyline, simpleResult.Corners);
        }
        // Edge i is flat when both of its ends are within Tolerance of the elevation. Every vertex
        // starts as a corner holding only itself.
        bool[] isActive = new bool[input.EdgeCount];
        var points = input.Vertices.Select(p => new List<Point3D> { p }).ToArray();
        for (int i = 0; i < isActive.Length; ++i)
            isActive[i] = Math.Abs(input.Vertices[i].Z - elevation) <= Tolerance &&
                          Math.Abs(input.Vertices[(i + 1) % input.Count].Z - elevation) <= Tolerance;

        // On a closed polyline the scan starts just after the first non-flat edge, so no run is
        // cut in two at index zero. Reaching this point on a closed input means at least one edge
        // is not flat.
        int first = input.IsClosed
            ? (Array.FindIndex(isActive, active => !active) + 1) % isActive.Length
            : 0;
        for (int offset = 0; offset < isActive.Length;)
        {
            token.ThrowIfCancellationRequested();
            int edgeIndex = (first + offset) % isActive.Length;
            if (!isActive[edgeIndex])
            {
                ++offset;
                continue;
            }

            // A run lists its first vertex and then the end vertex of each flat edge. For example,
            // flags [F, T, T, F] on an open line give the run [1, 2, 3].
            var run = new List<int> { edgeIndex };
            while (offset < isActive.Length && isActive[edgeIndex])
            {
                run.Add((edgeIndex + 1) % input.Count);
                ++offset;
                edgeIndex = (first + offset) % isActive.Length;
            }

            // Each run is offset as its own open polyline, so joins are only built between flat
            // edges.
            var local = new OrderedPolyline3D(
                run.Select(i => input.Vertices[i]), false);
            var localOffset = PolylineOffsetEngine.OffsetWithCorners(local, width, side,
                elevation, Tolerance, token, quality);
            var localPoints = localOffset.Polyline.Vertices.ToArray();
            var localFirst = localPoints[0];
            var localLast = localPoints[^1];
            // Where the run meets non-flat edges, its first and last offset points are pulled
            // halfway toward their neighbours. The source vertex added below then closes the bench
            // back to the input.
            if (input.IsClosed || run[0] > 0)
                localPoints[0] = new Point3D(
                    localFirst.X + (localPoints[1].X - localFirst.X) / 2,
                    localFirst.Y + (localPoints[1].Y - localFirst.Y) / 2,
                    elevation);
            if (input.IsClosed || run[^1] < input.Count - 1)
                localPoints[^1] = new Point3D(
                    localOffset.Polyline.Vertices[^2].X + (localLast.X - localOffset.Polyline.Vertices[^2].X) / 2,
                    localOffset.Polyline.Vertices[^2].Y + (localLast.Y - localOffset.Polyline.Vertices[^2].Y) / 2,
                    elevation);
            for (int localIndex = 0; localIndex < run.Count; ++localIndex)
            {
                int vertexIndex = run[localIndex];
                var range = localOffset.Corners[localIndex];
                var corner = new List<Point3D>(range.PointCount + 1);
                for (int point = 0; point < range.PointCount; ++point)
                    corner.Add(localPoints[range.FirstPoint + point]);
                // The run's end vertices also keep their source point, placed before the offset
                // points at the start and after them at the end. This gives a link from the
                // original line to the bench.
                if (localIndex == 0 && (input.IsClosed || vertexIndex > 0))
                    corner.Insert(0, input.Vertices[vertexIndex]);
                if (localIndex == run.Count - 1 && (input.IsClosed || vertexIndex < input.Count - 1))
                    corner.Add(input.Vertices[vertexIndex]);
                points[vertexIndex] = corner;
            }
        }

        // Concatenates every corner's points and drops consecutive duplicates. When a corner
        // begins with the point that ended the previous one, its range starts at that shared
        // point.
        var stitched = new List<Point3D>();
        var corners = new (int Start, int Length)[input.Count];
        for (int i = 0; i < points.Length; ++i)
        {
            int firstPoint = stitched.Count > 0 && stitched[^1].Equals(points[i][0])
                ? stitched.Count - 1 : stitched.Count;
            foreach (var point in points[i])
                if (stitched.Count == 0 || !stitched[^1].Equals(point))
                    stitched.Add(point);
            corners[i] = (firstPoint, stitched.Count - firstPoint);
        }

        // On a closed result a last point equal to the first is dropped. The last corner then
        // points at index 0 with length one.
        if (input.IsClosed && stitched[^1].Equals(stitched[0]))
        {
            stitched.RemoveAt(stitched.Count - 1);
            corners[^1] = (0, 1);
        }

        // Validation runs on the stitched line before it is returned.
        var polyline = new OrderedPolyline3D(stitched, input.IsClosed);
        PolylineOffsetEngine.Validate(polyline, Tolerance, token);
        return new OffsetResult(input, polyline, corners);
    }

    /// <summary>
    /// Main offset to a target elevation. Each segment whose ends both lie on the near side of the
    /// elevation is pushed sideways until it reaches that height at the face gradient. Other
    /// segments are kept as inactive edges with their source points. Corners are then joined by
    /// mitres, arcs or both ends, collapses are detected, and vanishing edges are resolved. The
    /// optional design replaces the fixed face slope with per-edge and per-point tangents.
    /// </summary>
    internal static OffsetResult Offset(OrderedPolyline3D input, double elevation,
        double faceSlopeDegrees, GenerationSide side, VerticalDirection vertical,
        int? quality, CancellationToken token, bool completeRoadCrest = false,
        BenchedSurfaceParameters? design = null, double? minimumEventElevation = null)
    {
        // Splitting at elevation crossings guarantees that every segment lies wholly on one side
        // of the target, so each is either fully offset or fully kept.
        if (design is not null) input = BenchedSurfaceDesign.Split(input, design, token);
        var split = Split(input, elevation, token);
        double verticalDirection = vertical == VerticalDirection.Up ? 1 : -1;
        double horizontalDirection = side == GenerationSide.Left ? 1 : -1;
        double faceSlope = Math.Tan(faceSlopeDegrees * Math.PI / 180);
        var edges = new Edge[split.EdgeCount];
        for (int i = 0; i < edges.Length; ++i)
        {
            token.ThrowIfCancellationRequested();
            var a = split.Vertices[i];
            var b = split.Vertices[(i + 1) % split.Count];
            double dx = b.X - a.X, dy = b.Y - a.Y;
            double length = Math.Sqrt(dx * dx + dy * dy);
            double tx = dx / length, ty = dy / length;
            // Signed climb still needed from each end. It is positive when the end lies on the
            // approach side of the elevation in the vertical direction.
            double signedA = verticalDirection * (elevation - a.Z);
            double signedB = verticalDirection * (elevation - b.Z);
            // An end already past the elevation makes the whole edge inactive. Its source
            // endpoints and direction are stored unchanged.
            if (!(signedA >= -Tolerance && signedB >= -Tolerance))
            {
                edges[i] = new Edge(a, b, false, tx, ty);
                continue;
            }

            double tz = (b.Z - a.Z) / length;
            double sourceFaceSlope = design is null ? faceSlope
                : BenchedSurfaceDesign.EdgeTangent(design, a, b, elevation, side);
            // A segment whose own rise per run reaches the face gradient cannot carry a face of
            // that slope. The 1e-12 relative margin rejects nearly equal values as well, and a
            // diagnostic with the segment is thrown.
            double tangentDenominator = sourceFaceSlope * sourceFaceSlope - tz * tz;
            if (tangentDenominator <= sourceFaceSlope * sourceFaceSlope * 1e-12)
                throw new BenchedSurfaceGeometryException(new BenchedSurfaceDiagnostic(
                    "La inclinación longitudinal de un segmento alcanza o supera la pendiente de cara. No existe un talud con esa pendiente hacia el lado elegido.",
                    [new() { StartPoint = a, EndPoint = b }]));
            double tangentA = design is null ? sourceFaceSlope
                : BenchedSurfaceDesign.PointTangent(design, a, b, a, elevation, side);
            double tangentB = design is null ? sourceFaceSlope
                : BenchedSurfaceDesign.PointTangent(design, a, b, b, elevation, side);
            // Horizontal offset at each end: the remaining climb divided by the horizontal
            // component of the face gradient. An end already at the elevation gives zero, so the
            // offset edge starts at that vertex.
            double normalA = Math.Max(0, signedA) /
                             Math.Sqrt(tangentA * tangentA - tz * tz);
            double normalB = Math.Max(0, signedB) /
                             Math.Sqrt(tangentB * tangentB - tz * tz);
            // Unit left-hand normal of the segment, flipped to the right when horizontalDirection
            // is -1.
            double verticalTangentX = -ty * horizontalDirection;
            double verticalTangentY = tx * horizontalDirection;
            var pa = new Point3D(a.X + verticalTangentX * normalA,
                a.Y + verticalTangentY * normalA, elevation);
            var pb = new Point3D(b.X + verticalTangentX * normalB,
                b.Y + verticalTangentY * normalB, elevation);
            // For a variable design the feet move along the fall line of a face whose gradient can
            // differ at each end, as in ResolveRoadFloor.
            if (design is not null && BenchedSurfaceDesign.Variable(design))
            {
                double normalLengthA = Math.Sqrt(Math.Max(0, tangentA * tangentA - tz * tz));
                double normalLengthB = Math.Sqrt(Math.Max(0, tangentB * tangentB - tz * tz));
                pa = new Point3D(
                    a.X + (tx * tz + verticalTangentX * verticalDirection * normalLengthA) *
                    (elevation - a.Z) / (tangentA * tangentA),
                    a.Y + (ty * tz + verticalTangentY * verticalDirection * normalLengthA) *
                    (elevation - a.Z) / (tangentA * tangentA),
                    elevation);
                pb = new Point3D(
                    b.X + (tx * tz + verticalTangentX * verticalDirection * normalLengthB) *
                    (elevation - b.Z) / (tangentB * tangentB),
                    b.Y + (ty * tz + verticalTangentY * verticalDirection * normalLengthB) *
                    (elevation - b.Z) / (tangentB * tangentB),
                    elevation);
            }
            // The edge direction is the unit chord between the offset feet, so with per-end
            // offsets it can differ from the source direction.
            double chordX = pb.X - pa.X, chordY = pb.Y - pa.Y;
            double chordLength = Math.Sqrt(chordX * chordX + chordY * chordY);
            edges[i] = new Edge(pa, pb, true, chordX / chordLength, chordY / chordLength);
        }

        // Fixed gradient used to size the round-off at corners when no design is given.
        double horizontalOffset = Math.Tan(faceSlopeDegrees * Math.PI / 180);
        var points = new List<Point3D>(split.Count);
        var corners = new (int Start, int Length)[split.Count];
        for (int vertexIndex = 0; vertexIndex < split.Count; ++vertexIndex)
        {
            token.ThrowIfCancellationRequested();
            int start = points.Count;
            var source = split.Vertices[vertexIndex];
            // An open polyline has no edge before its first vertex and no edge after its last one.
            // For a closed line edges.Length equals split.Count, so next is never null.
            var previous = vertexIndex == 0 && !split.IsClosed ? null : edges[(vertexIndex + edges.Length - 1) % edges.Length];
            var next = vertexIndex == edges.Length ? null : edges[vertexIndex];
            // Open ends take the one adjacent foot, and a vertex between two inactive edges keeps
            // its source point. Where an active edge meets an inactive one, both feet are emitted,
            // so the corner runs from one face to the other.
            if (previous is null)
                AddPoint(next!.Start);
            else if (next is null)
                AddPoint(previous.End);
            else if (!previous.Active && !next.Active)
                AddPoint(source);
            else if (previous.Active != next.Active)
            {
                AddPoint(previous.End);
                AddPoint(next.Start);
            }
            else
            {
                // The sign of the cross product gives the turn side, and together with the dot
                // product it gives the signed turn angle.
                double determinant = Cross(previous.X, previous.Y, next.X, next.Y);
                double dot = previous.X * next.X + previous.Y * next.Y;
                // Radius of the round-off: the horizontal distance that the corner vertex travels
                // to reach the elevation.
                double miterTangent = design is null ? horizontalOffset
                    : BenchedSurfaceDesign.Tangent(design, source, source, source,
                        AccessRoadGeometry.Lerp(previous.End, next.Start, 0.5));
                double affectedDistance = Math.Abs(elevation - source.Z) / miterTangent;
                double turnAngle = Math.Atan2(determinant, dot);
                double maximumTurn = quality is null ? Math.PI
                    : PolylineOffsetEngine.MaximumCurveAngleDegrees(quality.Value) * Math.PI / 180;
                var incomingSource = split.Vertices[(vertexIndex + split.Count - 1) % split.Count];
                var outgoingSource = split.Vertices[(vertexIndex + 1) % split.Count];
                var incoming = AccessRoadGeometry.Difference(incomingSource, source);
                var outgoing = AccessRoadGeometry.Difference(source, outgoingSource);
                // A variable design over a straight source vertex whose two feet nearly coincide
                // is joined at their midpoint, with no mitre.
                bool smoothConstantWidth = design is not null && BenchedSurfaceDesign.Variable(design) &&
                    Distance(previous.End, next.Start) <= 8 * Tolerance &&
                    incoming.Length > 0 && outgoing.Length > 0 &&
                    incoming.Unit.Dot(outgoing.Unit) > 1 - 1e-10;
                if (smoothConstantWidth)
                    AddPoint(AccessRoadGeometry.Lerp(previous.End, next.Start, 0.5));
                else if (quality is not null && determinant * horizontalDirection < -1e-12 &&
                         Math.Abs(turnAngle) > maximumTurn + 1e-10 && affectedDistance > Tolerance)
                {
                    // When quality is set and the corner opens on the offset side by more than the
                    // allowed angle, an arc of radius affectedDistance is built. For example, a
                    // 90° turn with a 30° limit gives 3 parts of 30° each. The middle points sit
                    // at radius d/cos(15°) ≈ 1.035·d, so the segments between them touch the
                    // circle.
                    int parts = Math.Max(1, (int)Math.Ceiling(
                        Math.Abs(turnAngle) / maximumTurn - 1e-10));
                    double startAngle = Math.Atan2(
                        previous.X * horizontalDirection, -previous.Y * horizontalDirection);
                    AddPoint(new Point3D(
                        source.X + affectedDistance * Math.Cos(startAngle),
                        source.Y + affectedDistance * Math.Sin(startAngle), elevation));
                    double increment = turnAngle / parts;
                    double chordLength = affectedDistance / Math.Cos(increment / 2);
                    for (int part = 0; part < parts; ++part)
                    {
                        double angle = startAngle + increment * (part + 0.5);
                        AddPoint(new Point3D(
                            source.X + chordLength * Math.Cos(angle),
                            source.Y + chordLength * Math.Sin(angle), elevation));
                    }
                    AddPoint(new Point3D(
                        source.X + affectedDistance * Math.Cos(startAngle + turnAngle),
                        source.Y + affectedDistance * Math.Sin(startAngle + turnAngle), elevation));
                }
                // Complete the closed crest when the caller asks for it; otherwise keep
                // the strict tolerance for ordinary targets.
                else if (Math.Abs(determinant) <= (completeRoadCrest ? 1e-8 : 1e-12))
                {
                    // Within the parallel tolerance, the faces must continue in the same sense and
                    // lie on one line. Otherwise an ArgumentException is thrown. A road crest
                    // takes the next foot, and other corners take the midpoint of the two feet.
                    if (dot <= 0)
                        throw new ArgumentException("Las caras desplazadas forman un cambio de sentido de 180 grados.", nameof(input));
                    if (Math.Abs(Cross(next.Start.X - previous.End.X, next.Start.Y - previous.End.Y,
                        previous.X, previous.Y)) > Tolerance)
                        throw new ArgumentException("Dos caras paralelas no tienen un encuentro continuo en la cota objetivo.", nameof(input));
                    AddPoint(completeRoadCrest ? next.Start : new Point3D(
                        (previous.End.X + next.Start.X) / 2,
                        (previous.End.Y + next.Start.Y) / 2, elevation));
                }
                else
                {
                    // Intersects the line through previous.End along the previous direction with
                    // the line through next.Start along the next direction. s is the distance
                    // along the previous line, from (S − E) × next / (previous × next).
                    double originX = previous.End.X - source.X;
                    double originY = previous.End.Y - source.Y;
                    double s = (next.Start.X - source.X - originX) * next.Y +
                               (next.Start.Y - source.Y - originY) * -next.X;
                    s /= determinant;
                    var intersection = new Point3D(
                        source.X + originX + previous.X * s,
                        source.Y + originY + previous.Y * s, elevation);
                    // On a transition corner, a mitre farther than eight times the larger of the
                    // two foot distances from the source is not used, and both feet are kept
                    // instead.
                    double localExtent = Math.Max(Distance(source, previous.End),
                        Distance(source, next.Start));
                    if (design is not null && BenchedSurfaceDesign.Transition(design,
                        source, source, previous.End, next.Start) &&
                        Distance(source, intersection) > 8 * Math.Max(localExtent, Tolerance))
                    {
                        AddPoint(previous.End);
                        AddPoint(next.Start);
                    }
                    else AddPoint(intersection);
                }
            }
            corners[vertexIndex] = (start, points.Count - start);

            // Drops a point that repeats the previous one in plan and height, but always keeps the
            // first point of each corner so that no range is empty.
            void AddPoint(Point3D point)
            {
                if (points.Count <= start || Distance(points[^1], point) > Tolerance ||
                    Math.Abs(points[^1].Z - point.Z) > Tolerance)
                    points.Add(point);
            }
        }

        // Same collapse search as in ResolveRoadFloor, using the built corner points. It skips
        // edges already lying at the elevation, edges whose gap is still open, and transition
        // edges.
        double? foundCollapse = null;
        for (int i = 0; i < edges.Length; ++i)
        {
            if (!edges[i].Active) continue;
            var startSource = split.Vertices[i];
            var endSource = split.Vertices[(i + 1) % split.Count];
            if (Math.Abs(elevation - startSource.Z) <= Tolerance &&
                Math.Abs(elevation - endSource.Z) <= Tolerance) continue;
            // The last point of this edge's start corner and the first point of its end corner are
            // the offset edge's two ends.
            var start = points[corners[i].Start + corners[i].Length - 1];
            var end = points[corners[(i + 1) % split.Count].Start];
            double nextProjection = (end.X - start.X) * edges[i].X + (end.Y - start.Y) * edges[i].Y;
            if (nextProjection >= -Tolerance) continue;
            if (design is not null && BenchedSurfaceDesign.Transition(design, startSource, endSource, start, end))
                continue;
            double baseLevel = verticalDirection > 0
                ? Math.Max(startSource.Z, endSource.Z)
                : Math.Min(startSource.Z, endSource.Z);
            // A climb of four Tolerances or less cannot hold a collapse that needs reporting.
            if (verticalDirection * (elevation - baseLevel) <= 4 * Tolerance) continue;
            Point3D AtBase(Point3D from, Point3D to) => Math.Abs(elevation - from.Z) <= Tolerance
                ? from : AccessRoadGeometry.Lerp(from, to,
                    (baseLevel - from.Z) / (elevation - from.Z));
            // Where each source-to-foot line passes the base height. Linear interpolation between
            // the base length and the negative length at the elevation gives the height at which
            // the edge length is zero.
            var baseStart = AtBase(startSource, start);
            var baseEnd = AtBase(endSource, end);
            double projection = (baseEnd.X - baseStart.X) * edges[i].X +
                               (baseEnd.Y - baseStart.Y) * edges[i].Y;
            double collapse = projection > Tolerance
                ? baseLevel + (elevation - baseLevel) * projection /
                      (projection - nextProjection)
                : baseLevel;
            // Collapses at the start vertex's height or at the target are not reported, since they
            // match a boundary and not an interior event.
            if (Math.Abs(collapse - startSource.Z) <= Tolerance ||
                Math.Abs(collapse - elevation) <= 4 * Tolerance) continue;
            double tolerance = design is not null && BenchedSurfaceDesign.Variable(design)
                ? Math.Max(16 * Tolerance, design.BenchHeight * Tolerance) : 4 * Tolerance;
            // A collapse no further along than minimumEventElevation, within tolerance, has
            // already been handled, so it is not reported again.
            if (minimumEventElevation is { } lastCollapse &&
                verticalDirection * (collapse - lastCollapse) <= tolerance) continue;
            if (foundCollapse is null || verticalDirection * collapse <
                verticalDirection * foundCollapse.Value) foundCollapse = collapse;
        }
        // The earliest collapse in the vertical direction aborts this offset and passes its
        // elevation to the caller.
        if (foundCollapse is { } eventElevation)
            throw new CollapseEvent(eventElevation);
        // Variable designs allow edges down to 4·Tolerance to count as vanished and report
        // DesignLimits.
        var resolved = ResolveVanishingEdges(split, edges, points, corners, elevation, token,
            minimumEdge: design is not null && BenchedSurfaceDesign.Variable(design)
                ? 4 * Tolerance : Tolerance,
            design: design);
        points = resolved.Points;
        corners = resolved.Corners;
        var polyline = new OrderedPolyline3D(points, split.IsClosed);
        PolylineOffsetEngine.Validate(polyline, Tolerance, token);
        return new OffsetResult(split, polyline, corners) { DesignLimits = resolved.DesignLimits };
    }

    /// <summary>
    /// Repeatedly removes edges whose offset length has shrunk to minimumEdge or less. The corners
    /// at both ends of such an edge are merged into one point, where the two neighbouring edges
    /// meet. Corners are tracked as union-find roots, and each root owns a point list in faces. The
    /// queue holds edges to recheck. Every merge requeues both neighbours, because their measured
    /// length now runs between new corner points.
    /// </summary>
    private static (List<Point3D> Points, (int Start, int Length)[] Corners, double[]? DesignLimits) ResolveVanishingEdges(
        OrderedPolyline3D input,
        Edge[] edges,
        List<Point3D> points,
        (int Start, int Length)[] corners,
        double elevation,
        CancellationToken token,
        bool supportInactiveFaces = false,
        double minimumEdge = Tolerance,
        BenchedSurfaceParameters? design = null)
    {
        // Each vertex starts with its own copy of its corner points.
        var faces = corners.Select(c => points.GetRange(c.Start, c.Length)).ToList();
        // next[i] holds the index of edge i−1 and previous[i] the index of edge i+1 (−1 past the
        // ends of an open line). Merges relink both arrays, so removed edges are skipped.
        int[] next = Enumerable.Range(0, edges.Length)
            .Select(i => i == 0 && !input.IsClosed ? -1 : (i + edges.Length - 1) % edges.Length).ToArray();
        int[] previous = Enumerable.Range(0, edges.Length)
            .Select(i => i == edges.Length - 1 && !input.IsClosed ? -1 : (i + 1) % edges.Length).ToArray();
        var done = new bool[edges.Length];
        int active = edges.Length;
        // parent maps each vertex to the root of its merged corner. Find below halves the path on
        // each step.
        var parent = Enumerable.Range(0, input.Count).ToArray();
        // Vertices touched by a transition edge are tracked only for variable designs. The mark
        // spreads to any corner merged with them.
        var affected = design is not null && BenchedSurfaceDesign.Variable(design) ? new bool[input.Count] : null;
        int Find(int vertex)
        {
            while (parent[vertex] != vertex)
            {
                parent[vertex] = parent[parent[vertex]];
                vertex = parent[vertex];
            }
            return vertex;
        }

        if (affected is not null)
            for (int i = 0; i < edges.Length; ++i)
                if (BenchedSurfaceDesign.Transition(design!, input.Vertices[i],
                        input.Vertices[(i + 1) % input.Count], edges[i].Start, edges[i].End))
                {
                    affected[i] = true;
                    affected[(i + 1) % input.Count] = true;
                }

        // All edges start in the queue once. Done and inactive edges are skipped when dequeued.
        var queue = new Queue<int>(Enumerable.Range(0, edges.Length));
        while (queue.TryDequeue(out int edgeIndex))
        {
            token.ThrowIfCancellationRequested();
            if (done[edgeIndex] || !edges[edgeIndex].Active) continue;
            int a = Find(edgeIndex);
            int b = Find((edgeIndex + 1) % input.Count);
            var start = faces[a][^1];
            var end = faces[b][0];
            // Remaining length of the edge along its projection axis (ResolveRoadBench's tangent)
            // or its own direction. A positive value above minimumEdge means the edge still
            // exists.
            double planarChord = (end.X - start.X) * (edges[edgeIndex].ProjectionX ?? edges[edgeIndex].X) +
                (end.Y - start.Y) * (edges[edgeIndex].ProjectionY ?? edges[edgeIndex].Y);
            if (planarChord > minimumEdge) continue;

            // leftEdge is the edge before this one and rightEdge the edge after. Their meeting
            // point becomes the new corner.
            int leftEdge = next[edgeIndex];
            int rightEdge = previous[edgeIndex];
            // Merging is refused when too few edges would remain (three on a closed line, one on
            // an open line), when the edge is at an open end, or when a neighbour is inactive and
            // inactive faces are not allowed.
            if (active <= (input.IsClosed ? 3 : 1) || leftEdge < 0 || rightEdge < 0 ||
                (!supportInactiveFaces && (!edges[leftEdge].Active || !edges[rightEdge].Active)))
                throw new ArgumentException(
                    "Un segmento del frente desaparece sin un encuentro local seguro. Reduzca la altura o el ancho del banco.",
                    nameof(input));

            var left = edges[leftEdge];
            var right = edges[rightEdge];
            double determinant = Cross(left.X, left.Y, right.X, right.Y);
            // Parallel neighbours on a transition edge whose ends are still apart in plan are left
            // for a later pass.
            if (Math.Abs(determinant) <= 1e-12 && design is not null &&
                BenchedSurfaceDesign.Transition(design, input.Vertices[edgeIndex],
                    input.Vertices[(edgeIndex + 1) % input.Count], start, end) &&
                Distance(start, end) > minimumEdge) continue;
            // Opposite corners are eliminated together at the midpoint of the vanishing edge.
            bool oppositeSkirtEvent = Math.Abs(determinant) <= 1e-12 &&
                minimumEdge > Tolerance &&
                (Distance(start, end) <= minimumEdge ||
                 Math.Abs(Cross(right.Start.X - left.End.X, right.Start.Y - left.End.Y,
                    left.X, left.Y)) <= minimumEdge) &&
                left.X * right.X + left.Y * right.Y > 0;
            // The merged corner becomes the midpoint of the vanishing edge, with the same
            // bookkeeping as an ordinary merge.
            if (oppositeSkirtEvent)
            {
                if (affected is not null)
                    affected[a] = affected[a] || affected[b] ||
                                  affected[Find(leftEdge)] ||
                                  affected[Find((rightEdge + 1) % input.Count)];
                parent[b] = a;
                faces[a] = [AccessRoadGeometry.Lerp(start, end, 0.5)];
                done[edgeIndex] = true;
                --active;
                previous[leftEdge] = rightEdge;
                next[rightEdge] = leftEdge;
                queue.Enqueue(leftEdge);
                queue.Enqueue(rightEdge);
                continue;
            }
            // Parallel neighbours that are not an opposite-skirt case have no intersection.
            if (Math.Abs(determinant) <= 1e-12)
                throw new ArgumentException("La desaparición de un segmento deja dos caras paralelas sin encuentro.", nameof(input));
            var vertex = input.Vertices[edgeIndex];
            double vertexToChordX = left.End.X - vertex.X;
            double vertexToChordY = left.End.Y - vertex.Y;
            double endToChordX = right.Start.X - vertex.X;
            double endToChordY = right.Start.Y - vertex.Y;
            // Line intersection relative to the source vertex. The left line passes through
            // left.End and the right line through right.Start. projection = (R − L) × right /
            // (left × right) is the distance along the left direction.
            double projection = Cross(endToChordX - vertexToChordX,
                endToChordY - vertexToChordY, right.X, right.Y) / determinant;
            var intersection = new Point3D(
                vertex.X + vertexToChordX + left.X * projection,
                vertex.Y + vertexToChordY + left.Y * projection, elevation);
            // The distance limit for transition edges scales with the largest of the three local
            // spans.
            double localPlanarExtent = Math.Max(Distance(vertex, left.End),
                Math.Max(Distance(vertex, right.Start), Distance(start, end)));
            // On a transition edge a distant intersection is replaced by the midpoint
            // of the vanishing edge.
            if (design is not null && BenchedSurfaceDesign.Transition(design,
                    input.Vertices[edgeIndex], input.Vertices[(edgeIndex + 1) % input.Count],
                    start, end) && Distance(vertex, intersection) >
                8 * Math.Max(localPlanarExtent, Tolerance))
                intersection = AccessRoadGeometry.Lerp(start, end, 0.5);
            if (affected is not null)
                affected[a] = affected[a] || affected[b] ||
                              affected[Find(leftEdge)] ||
                              affected[Find((rightEdge + 1) % input.Count)];
            // The end corner's root joins the start corner's root, and that corner now holds only
            // the intersection. Vertices beyond the right edge still reach it through Find.
            parent[b] = a;
            faces[a] = [intersection];
            done[edgeIndex] = true;
            --active;
            // The two neighbours become adjacent and are rechecked against the new corner point.
            previous[leftEdge] = rightEdge;
            next[rightEdge] = leftEdge;
            queue.Enqueue(leftEdge);
            queue.Enqueue(rightEdge);
        }

        // Each root's points are written once. Every vertex of a merged corner receives the same
        // range.
        var output = new List<Point3D>(points.Count);
        var outputCorners = new (int Start, int Length)[input.Count];
        var emitted = new Dictionary<int, (int Start, int Length)>();
        for (int vertex = 0; vertex < input.Count; ++vertex)
        {
            int root = Find(vertex);
            if (!emitted.TryGetValue(root, out var range))
            {
                range = (output.Count, faces[root].Count);
                emitted.Add(root, range);
                output.AddRange(faces[root]);
            }
            outputCorners[vertex] = range;
        }
        // DesignLimits is null unless a variable design was given. Otherwise each vertex gets 90
        // when its merged corner touches a transition edge, and 0 when it does not.
        return (output, outputCorners, affected is null ? null :
            Enumerable.Range(0, input.Count).Select(i => affected[Find(i)] ? 90d : 0).ToArray());
    }

    /// <summary>
    /// Inserts a vertex wherever a segment strictly crosses the elevation, and snaps Z values
    /// within Tolerance to exactly the elevation. Each output segment then lies on one side of the
    /// target or touches it.
    /// </summary>
    internal static OrderedPolyline3D Split(OrderedPolyline3D input, double elevation, CancellationToken token)
    {
        // Snapping first means an end only Tolerance away counts as touching the elevation, so no
        // near-duplicate crossing point is inserted.
        Point3D Snap(Point3D p) => Math.Abs(p.Z - elevation) <= Tolerance
            ? new Point3D(p.X, p.Y, elevation) : p;
        var output = new List<Point3D>(input.Count);
        for (int i = 0; i < input.EdgeCount; ++i)
        {
            token.ThrowIfCancellationRequested();
            var a = Snap(input.Vertices[i]); var b = Snap(input.Vertices[(i + 1) % input.Count]);
            output.Add(a);
            // For example, a.Z = 8, b.Z = 12 and elevation 10 give p = 0.5 and a new vertex at the
            // segment midpoint.
            if ((a.Z < elevation && b.Z > elevation) || (a.Z > elevation && b.Z < elevation))
            {
                double p = (elevation - a.Z) / (b.Z - a.Z);
                output.Add(new Point3D(a.X + (b.X-a.X)*p, a.Y + (b.Y-a.Y)*p, elevation));
            }
        }
        // An open line has no closing edge, so its last vertex is appended separately.
        if (!input.IsClosed) output.Add(Snap(input.Vertices[^1]));
        return new OrderedPolyline3D(output, input.IsClosed);
    }

    /// <summary>
    /// Offset line with one (Start, Length) range into its points for each vertex of Input.
    /// Vertices merged into one corner share a range.
    /// </summary>
    internal sealed record OffsetResult(
        OrderedPolyline3D Input, OrderedPolyline3D Polyline,
        (int Start, int Length)[] Corners)
    {
        internal double[]? DesignLimits { get; init; }
    }

    /// <summary>
    /// Thrown to stop an offset and report the elevation of the first interior edge collapse.
    /// </summary>
    internal sealed class CollapseEvent : Exception
    {
        public CollapseEvent(double elevation) { Elevation = elevation; }
        internal double Elevation { get; }
    }

    /// <summary>
    /// One offset segment. Start and End are its feet at the target elevation, or source points
    /// when inactive. X and Y are a unit planar direction, and the optional projection pair
    /// replaces that direction when measuring vanishing length.
    /// </summary>
    private sealed record Edge(Point3D Start, Point3D End, bool Active, double X, double Y,
        double? ProjectionX = null, double? ProjectionY = null);
    /// <summary>
    /// Planar distance only; Z is ignored throughout the engine's length tests.
    /// </summary>
    private static double Distance(Point3D a, Point3D b) => Math.Sqrt(
        (b.X - a.X) * (b.X - a.X) + (b.Y - a.Y) * (b.Y - a.Y));
    /// <summary>
    /// Z component of the 2D cross product. A positive value means b turns counter-clockwise from
    /// a.
    /// </summary>
    private static double Cross(double ax, double ay, double bx, double by) => ax * by - ay * bx;
}
