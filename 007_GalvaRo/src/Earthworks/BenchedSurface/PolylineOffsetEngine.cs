/*
 * Offsets a horizontal polyline sideways in plan, places the result at a new elevation, and checks
 * the result's geometry. OffsetWithCorners validates the input and computes one point per vertex.
 * That point is a mitre point, a perpendicular end point on an open line, or a run of tangent arc
 * points where a corner opens on the offset side. ResolveVanishingEdges then merges neighbours
 * whose offset edge has collapsed. Validate checks the result again. An open result must then form
 * a simple strip on the requested side, and a closed result must keep its orientation and nest
 * with the input.
 */
using System.Linq;
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Offsets a horizontal contour or open line toward one of its sides.</summary>
public static class PolylineOffsetEngine
{
    /// <summary>
    /// Creates a parallel contour: two adjacent offset segments meet at the intersection of their offset lines.
    /// When a quality is given, corners that open up on the offset side are rounded with arc points.
    /// The input may be closed or open and must be horizontal and non-self-intersecting. The output contour is
    /// validated to remain non-self-intersecting and, for closed contours, nested with the input.
    /// </summary>
    /// <param name="input">Horizontal input contour.</param>
    /// <param name="distance">Nonnegative parallel distance.</param>
    /// <param name="side">Side where the derived contour is generated.</param>
    /// <param name="elevation">Finite destination elevation.</param>
    /// <param name="tolerance">Positive numeric tolerance.</param>
    /// <param name="cancellationToken">Support for operation cancellation.</param>
    /// <param name="quality">Optional corner rounding quality between 0 and 100.</param>
    /// <returns>The offset contour.</returns>
    public static OrderedPolyline3D Offset(
        OrderedPolyline3D input,
        double distance,
        GenerationSide side,
        double elevation,
        double tolerance = 1e-6,
        CancellationToken cancellationToken = default,
        int? quality = null)
        => OffsetWithCorners(input, distance, side, elevation, tolerance, cancellationToken, quality, false, false).Polyline;

    /// <summary>
    /// Does the work of Offset and also returns, for each input vertex, the run of output points it
    /// produced. flatBench and useSpatialIndex both send Validate through the spatial index, and
    /// flatBench also relaxes the merge test in ResolveVanishingEdges. With distance 0 each mitre
    /// point equals its vertex and no arc is built, so the output repeats the input and the side
    /// checks are skipped.
    /// </summary>
    internal static OffsetResult OffsetWithCorners(
        OrderedPolyline3D input,
        double distance,
        GenerationSide side,
        double elevation,
        double tolerance = 1e-6,
        CancellationToken cancellationToken = default,
        int? quality = null,
        bool flatBench = false,
        bool useSpatialIndex = false)
    {
        // The input must be finite and horizontal, with no degenerate or backtracking edges and no
        // contacts between non-adjacent edges, before any offset is computed.
        Validate(input, tolerance, cancellationToken, allowVariableElevation: false, useSpatialIndex: useSpatialIndex || flatBench);
        if (!double.IsFinite(distance) || distance < 0)
            throw new ArgumentOutOfRangeException(nameof(distance));
        if (!double.IsFinite(elevation))
            throw new ArgumentOutOfRangeException(nameof(elevation));
        if (!Enum.IsDefined(side))
            throw new ArgumentOutOfRangeException(nameof(side));
        if (quality is < 0 or > 100)
            throw new ArgumentOutOfRangeException(nameof(quality));

        var points = new List<Point3D>();
        var corners = new (int FirstPoint, int PointCount)[input.Count];
        var directions = GetDirections(input);
        // For a unit direction (dx, dy) the offset normal is (-dy*sign, dx*sign), so direction (1,
        // 0) gives (0, 1) for Left and (0, -1) for Right.
        double sign = side == GenerationSide.Left ? 1 : -1;

        for (var i = 0; i < input.Count; i++)
        {
            cancellationToken.ThrowIfCancellationRequested();
            // An open end has only one edge, so its point moves straight along that edge's normal,
            // with no mitre.
            if (!input.IsClosed && (i == 0 || i == input.Count - 1))
            {
                var direction = i == 0 ? directions[0] : directions[^1];
                var point = input.Vertices[i];
                corners[i] = (points.Count, 1);
                points.Add(new Point3D(
                    point.X - (direction.Y * sign) * distance,
                    point.Y + (direction.X * sign) * distance,
                    elevation));
                continue;
            }

            // Edge i-1 ends at vertex i and edge i starts there; on a closed contour vertex 0
            // takes the last edge as its incoming edge.
            var incoming = directions[(i + input.Count - 1) % input.Count];
            var outgoing = directions[i];
            var nix = -incoming.Y * sign;
            var niy = incoming.X * sign;
            var cross = Cross(incoming.X, incoming.Y, outgoing.X, outgoing.Y);
            var original = input.Vertices[i];
            var turn = Math.Atan2(cross, incoming.X * outgoing.X + incoming.Y * outgoing.Y);
            var maximumAngle = quality is null
                ? Math.PI
                : PolylineOffsetEngine.MaximumCurveAngleDegrees(quality.Value) * Math.PI / 180;
            // This is the number of arc steps needed so that no step exceeds maximumAngle; the
            // 1e-10 stops an exact multiple from rounding up. Quality 0 allows 45 degrees, so a
            // 90-degree turn gets 2 steps; quality 100 allows 5 degrees, which gives 18 steps.
            var arcSegments = Math.Max(1, (int)Math.Ceiling(Math.Abs(turn) / maximumAngle - 1e-10));
            // A corner is rounded only when cross*sign < 0, meaning the path turns away from the
            // offset side and the offset lines leave a gap, and only when the turn exceeds one
            // step. The last test keeps distance*tan(step/2), the shortest arc edge, above
            // tolerance, because Validate rejects shorter edges. Otherwise the corner gets a mitre
            // point.
            if (quality is not null
                && cross * sign < 0
                && Math.Abs(turn) > maximumAngle + 1e-10
                && distance > tolerance
                && distance * Math.Tan(Math.Abs(turn) / (2 * arcSegments)) > tolerance)
            {
                var first = points.Count;
                // The arc starts at the incoming edge's normal and sweeps through turn to the
                // outgoing edge's normal, so its end points lie on both offset lines.
                var start = Math.Atan2(niy, nix);
                points.Add(new Point3D(
                    original.X + distance * Math.Cos(start),
                    original.Y + distance * Math.Sin(start),
                    elevation));
                var step = turn / arcSegments;
                // Intermediate points sit where tangents to the circle of radius distance meet, so
                // the polyline wraps the arc and never comes closer than distance to the vertex. A
                // 45-degree step gives a factor of 1/cos(22.5°) ≈ 1.082.
                var chordDistance = distance / Math.Cos(step / 2);
                for (var segment = 0; segment < arcSegments; segment++)
                {
                    var angle = start + step * (segment + 0.5);
                    points.Add(new Point3D(
                        original.X + chordDistance * Math.Cos(angle),
                        original.Y + chordDistance * Math.Sin(angle),
                        elevation));
                }
                points.Add(new Point3D(
                    original.X + distance * Math.Cos(start + turn),
                    original.Y + distance * Math.Sin(start + turn),
                    elevation));
                corners[i] = (first, points.Count - first);
                continue;
            }

            double along;
            if (Math.Abs(cross) <= 1e-12)
            {
                // Parallel segments: same direction means a collinear (straight) corner with the
                // same geometric normal, so the offset points just meet it; an anti-parallel corner
                // is a 180-degree reversal and is rejected.
                if (incoming.X * outgoing.X + incoming.Y * outgoing.Y <= 0)
                    throw BenchedSurfaceDiagnostic.At("El contorno contiene un cambio de sentido de 180 grados.", input, (i + input.EdgeCount - 1) % input.EdgeCount, i);
                along = 0;
            }
            else
            {
                // along solves vertex + nIn*d + t*incoming = vertex + nOut*d + s*outgoing for t by
                // crossing both sides with outgoing. For incoming (1,0), outgoing (0,1), Left and
                // distance 1: p = (-1,-1) and along = -1, so the point is vertex + (-1, 1), the
                // inner corner.
                var px = (-outgoing.Y * sign - nix) * distance;
                var py = (outgoing.X * sign - niy) * distance;
                along = Cross(px, py, outgoing.X, outgoing.Y) / cross;
            }
            corners[i] = (points.Count, 1);
            points.Add(new Point3D(
                original.X + nix * distance + incoming.X * along,
                original.Y + niy * distance + incoming.Y * along,
                elevation));
        }

        (points, corners) = ResolveVanishingEdges(input, points, corners, directions, distance, sign, elevation, tolerance, cancellationToken, flatBench);
        var output = new OrderedPolyline3D(points, input.IsClosed);
        // The result is held to the same rules as the input, which catches crossings that mitres
        // or arcs created far from their own vertex.
        Validate(output, tolerance, cancellationToken, allowVariableElevation: false, useSpatialIndex: useSpatialIndex || flatBench);
        if (!input.IsClosed)
        {
            // A zero-width strip would have no area, so the strip check runs only for a real
            // offset.
            if (distance > tolerance)
                ValidateOpenStrip(input, output, tolerance, cancellationToken, useSpatialIndex || flatBench);
            return new OffsetResult(output, corners);
        }

        // Signed area is positive for counterclockwise contours. A sign change means the offset
        // turned the contour inside out.
        var inputArea = SignedArea(input);
        var outputArea = SignedArea(output);
        if (Math.Sign(inputArea) != Math.Sign(outputArea))
            throw BenchedSurfaceDiagnostic.Region("El desplazamiento invierte o colapsa el contorno.", output);
        if (distance > tolerance)
        {
            // Offsetting right of a counterclockwise contour moves outward. For example, a
            // positive inputArea with Right gives sign -1, so outside is true and the output must
            // enclose more area and contain the input.
            var outside = inputArea * sign < 0;
            var inner = outside ? input : output;
            var outer = outside ? output : input;
            if ((outside && Math.Abs(outputArea) <= Math.Abs(inputArea)) || (!outside && Math.Abs(outputArea) >= Math.Abs(inputArea)))
                throw BenchedSurfaceDiagnostic.Region("El contorno desplazado no conserva el lado de generación.", output);
            EnsureNested(inner, outer, tolerance, cancellationToken);
        }
        return new OffsetResult(output, corners);
    }

    /// <summary>
    /// Repeatedly merges two adjacent single-point corners whose offset edge has vanished,
    /// replacing them with the intersection of the offset lines of the edges just outside them.
    /// Example: an edge of length 1 between two 90-degree left turns, offset left by 1, has its end
    /// points at 1 and 0 along the edge. That is a gap of -1, so the two corners merge.
    /// </summary>
    private static (List<Point3D> Points, (int FirstPoint, int PointCount)[] Corners) ResolveVanishingEdges(
        OrderedPolyline3D input, List<Point3D> points, (int FirstPoint, int PointCount)[] corners,
        (double X, double Y)[] directions, double distance,
        double sign, double elevation, double tolerance, CancellationToken token, bool flatBench)
    {
        // There is one item per input vertex, holding that vertex's run of points; -1 marks the
        // missing edge at an open line's first or last vertex.
        var items = corners.Select((c, i) => new Corner(
            points.GetRange(c.FirstPoint, c.PointCount).ToList(), [i],
            input.IsClosed ? (i + input.Count - 1) % input.Count : i - 1,
            !input.IsClosed && i == input.Count - 1 ? -1 : i)).ToList();
        bool merged;
        do
        {
            token.ThrowIfCancellationRequested();
            merged = false;
            for (var i = 0; i < (input.IsClosed ? items.Count : items.Count - 1); i++)
            {
                var next = (i + 1) % items.Count;
                var a = items[i];
                var b = items[next];
                var direction = directions[a.Outgoing];
                var last = a.Points[^1];
                var candidate = b.Points[0];
                // This is the length of the offset edge between the two corners, measured along
                // the original edge's direction. A value at or below tolerance means the edge
                // vanished or reversed, and the negated test also catches NaN.
                var segmentAlong = (candidate.X - last.X) * direction.X + (candidate.Y - last.Y) * direction.Y;
                if (!(segmentAlong > tolerance))
                {
                    // An open end has no outer edge to intersect with, so it cannot be merged.
                    if (a.Incoming < 0 || b.Outgoing < 0)
                        throw BenchedSurfaceDiagnostic.At("Un segmento extremo desaparece sin una unión local segura. Revise la línea abierta o reduzca el desplazamiento.", input, a.Incoming, a.Outgoing, b.Outgoing);
                    var d1 = directions[a.Incoming];
                    var d2 = directions[b.Outgoing];
                    // A merge needs more than three corners on a closed contour, or more than two
                    // on an open line, so that a polygon survives. Both corners must be single
                    // points rather than arcs. Unless flatBench is set, both ends of the vanished
                    // edge must also turn toward the offset side.
                    var ccw = items.Count > (input.IsClosed ? 3 : 2)
                        && a.Points.Count == 1
                        && b.Points.Count == 1
                        && (flatBench
                            || Cross(d1.X, d1.Y, direction.X, direction.Y) * sign > 1e-12
                            && Cross(direction.X, direction.Y, d2.X, d2.Y) * sign > 1e-12);
                    var denominator = Cross(d1.X, d1.Y, d2.X, d2.Y);
                    // d2 must turn from d1 toward the offset side; parallel or opposite outer
                    // edges are rejected.
                    if (!ccw || denominator * sign <= 1e-12)
                        throw BenchedSurfaceDiagnostic.At("Un segmento desaparece sin una unión local segura. Revise el contorno o reduzca el desplazamiento.", input, a.Incoming, a.Outgoing, b.Outgoing);
                    var p1 = input.Vertices[a.Incoming];
                    var p2 = input.Vertices[b.Outgoing];
                    var ox1 = p1.X - d1.Y * sign * distance;
                    var oy1 = p1.Y + d1.X * sign * distance;
                    var ox2 = p2.X - d2.Y * sign * distance;
                    var oy2 = p2.Y + d2.X * sign * distance;
                    // This is the same line intersection as the mitre: along is measured from the
                    // first offset line's point in direction d1.
                    var along = Cross(ox2 - ox1, oy2 - oy1, d2.X, d2.Y) / denominator;
                    var point = new Point3D(ox1 + d1.X * along, oy1 + d1.Y * along, elevation);
                    // Both origin lists are kept, so every absorbed input vertex maps to the one
                    // merged point.
                    items[i] = new Corner([point], new[] { a.Origins, b.Origins }.SelectMany(g => g).ToList(), a.Incoming, b.Outgoing);
                    items.RemoveAt(next);
                    merged = true;
                    // Removing an item shifts the indices, so the scan restarts and the loop ends
                    // only after a full pass with no merge.
                    break;
                }
            }
        }
        while (merged);

        // The merged corners are flattened into one point list, and each origin vertex gets the
        // run of its corner.
        var outPoints = new List<Point3D>();
        var outCorners = new (int FirstPoint, int PointCount)[input.Count];
        foreach (var item in items)
        {
            var run = (outPoints.Count, item.Points.Count);
            foreach (var origin in item.Origins) outCorners[origin] = run;
            outPoints.AddRange(item.Points);
        }
        return (outPoints, outCorners);
    }

    /// <summary>
    /// Maps the legacy quality scale onto the corner arc's maximum angular step: quality 100 allows steps up to 5 degrees,
    /// quality 0 up to 45 degrees, subdividing outside corners into at least one arc segment.
    /// </summary>
    /// <param name="quality">A quality value between 0 and 100.</param>
    /// <returns>The maximum angle, in degrees, between two consecutive arc points.</returns>
    public static double MaximumCurveAngleDegrees(int quality)
    {
        if (quality is < 0 or > 100)
            throw new ArgumentOutOfRangeException(nameof(quality));
        return 45 - 0.4 * quality;
    }

    /// <summary>
    /// Corners has one entry per input vertex; arcs span several points, and merged vertices share
    /// one run.
    /// </summary>
    internal sealed record OffsetResult(OrderedPolyline3D Polyline, (int FirstPoint, int PointCount)[] Corners);

    private sealed record Corner(List<Point3D> Points, List<int> Origins, int Incoming, int Outgoing);

    /// <summary>
    /// Checks the geometric rules shared by inputs, offsets and strips, and throws on the first
    /// violation. allowVariableElevation drops the horizontal rule and counts a contact only where
    /// the heights also meet. Either flag takes candidate edges from SegmentBoundsIndex instead of
    /// testing all later edges.
    /// </summary>
    internal static void Validate(OrderedPolyline3D line, double tolerance, CancellationToken token,
        bool allowVariableElevation = false, bool useSpatialIndex = false)
    {
        ArgumentNullException.ThrowIfNull(line);
        if (!double.IsFinite(tolerance) || tolerance <= 0)
            throw new ArgumentOutOfRangeException(nameof(tolerance));
        if (line.Count < (line.IsClosed ? 3 : 2))
            throw InvalidContour("Se necesitan tres vértices para un contorno cerrado o dos para una línea abierta.");
        var elevation = line.Vertices[0].Z;
        foreach (var point in line.Vertices)
        {
            if (!double.IsFinite(point.X) || !double.IsFinite(point.Y) || !double.IsFinite(point.Z))
                throw InvalidContour("El contorno contiene coordenadas no finitas.");
            if (!allowVariableElevation && Math.Abs(point.Z - elevation) > tolerance)
                throw InvalidContour("Esta versión requiere contornos horizontales.");
        }
        var directions = GetDirections(line);
        var index = allowVariableElevation || useSpatialIndex ? new SegmentBoundsIndex(line, token) : null;
        var candidates = index is null ? null : new List<int>();
        double length = 0;
        for (var i = 0; i < line.EdgeCount; i++)
        {
            token.ThrowIfCancellationRequested();
            var a = line.Vertices[i];
            var b = line.Vertices[(i + 1) % line.Count];
            var edgeLength = Length(b.X - a.X, b.Y - a.Y);
            // Rejecting edges at or below tolerance also keeps later divisions by edge length away
            // from zero.
            if (!double.IsFinite(edgeLength) || edgeLength <= tolerance)
                throw BenchedSurfaceDiagnostic.At("El contorno contiene segmentos degenerados.", line, i);
            length += edgeLength;
            if (line.IsClosed || i > 0)
            {
                var previous = directions[(i + directions.Length - 1) % directions.Length];
                var current = directions[i];
                if (Math.Abs(Cross(previous.X, previous.Y, current.X, current.Y)) <= 1e-12
                    && previous.X * current.X + previous.Y * current.Y < 0)
                    throw BenchedSurfaceDiagnostic.At("El contorno retrocede sobre uno de sus segmentos.", line, (i + line.EdgeCount - 1) % line.EdgeCount, i);
            }
            if (index is not null)
            {
                // Candidates are filtered like the brute-force loop: the next edge shares a
                // vertex, and on a closed contour so do the first and last edges.
                index.Query(i, tolerance, candidates!, token);
                foreach (var other in candidates!)
                    if (other != i + 1 && (!line.IsClosed || i != 0 || other != line.EdgeCount - 1)
                        && Intersects(a, b, line.Vertices[other], line.Vertices[(other + 1) % line.Count], tolerance, allowVariableElevation))
                        throw BenchedSurfaceDiagnostic.At("El contorno presenta cruces o contactos entre segmentos no consecutivos.", line, i, other);
            }
            else
            {
                // Starting at i + 1 tests each pair once, and cancellation is polled every 256
                // edges.
                for (var other = i + 1; other < line.EdgeCount; other++)
                    if (other != i + 1 && (!line.IsClosed || i != 0 || other != line.EdgeCount - 1))
                    {
                        if ((other & 0xff) == 0) token.ThrowIfCancellationRequested();
                        if (Intersects(a, b, line.Vertices[other], line.Vertices[(other + 1) % line.Count], tolerance))
                            throw BenchedSurfaceDiagnostic.At("El contorno presenta cruces o contactos entre segmentos no consecutivos.", line, i, other);
                    }
            }
        }
        var area = line.IsClosed ? SignedArea(line) : 0;
        // The area must exceed tolerance times the perimeter: a 10 by 10 square has area 100
        // against 40 × 1e-6.
        if (!double.IsFinite(length) || (line.IsClosed && (!double.IsFinite(area) || Math.Abs(area) <= tolerance * length)))
            throw BenchedSurfaceDiagnostic.Region("El contorno no encierra una superficie válida.", line);
    }

    private static (double X, double Y)[] GetDirections(OrderedPolyline3D line)
    {
        var directions = new (double X, double Y)[line.EdgeCount];
        for (var i = 0; i < line.EdgeCount; i++)
        {
            var a = line.Vertices[i];
            var b = line.Vertices[(i + 1) % line.Count];
            var dx = b.X - a.X;
            var dy = b.Y - a.Y;
            var length = Length(dx, dy);
            if (!double.IsFinite(length) || length == 0)
                throw BenchedSurfaceDiagnostic.At("El contorno contiene segmentos degenerados.", line, i);
            directions[i] = (dx / length, dy / length);
        }
        return directions;
    }

    /// <summary>
    /// Joins the input and the reversed output into one closed ring and validates it, so the strip
    /// between them may not cross itself or either line.
    /// </summary>
    internal static void ValidateOpenStrip(OrderedPolyline3D input, OrderedPolyline3D output, double tolerance,
        CancellationToken token, bool useSpatialIndex = false)
    {
        var actualBoundary = new OrderedPolyline3D(
            input.Vertices.Concat(output.Vertices.Reverse()),
            isClosed: true);
        // The two lines lie at different elevations, so the ring is flattened to pass the
        // horizontal rule.
        var boundary = new OrderedPolyline3D(actualBoundary.Vertices.Select(p => new Point3D(p.X, p.Y, 0)), isClosed: true);
        try
        {
            Validate(boundary, tolerance, token, useSpatialIndex: useSpatialIndex);
        }
        catch (BenchedSurfaceGeometryException exception)
        {
            // Reported segments refer to the flattened ring; each endpoint is located by position
            // and swapped for the 3D vertex there.
            var segments = exception.Diagnostic.ProblemSegments.Select(s =>
            {
                var start = boundary.Vertices.ToList().IndexOf(s.StartPoint);
                var end = boundary.Vertices.ToList().IndexOf(s.EndPoint);
                return new GarmeRen.LineSegment
                {
                    StartPoint = actualBoundary.Vertices[start],
                    EndPoint = actualBoundary.Vertices[end]
                };
            });
            throw new BenchedSurfaceGeometryException(new BenchedSurfaceDiagnostic(exception.Diagnostic.Reason, segments, true), exception);
        }
        var start1 = input.Vertices[0];
        var end1 = input.Vertices[1];
        var end2 = output.Vertices[0];
        // The cross product is positive when the first offset point lies left of the first input
        // edge. A ring that runs forward on the input and back on the output is counterclockwise
        // exactly when the output is on the left, so the two signs must agree.
        var side = Cross(end1.X - start1.X, end1.Y - start1.Y, end2.X - start1.X, end2.Y - start1.Y);
        if (side == 0 || Math.Sign(SignedArea(boundary)) != Math.Sign(side))
            throw InvalidContour("La franja abierta no conserva el lado de generación.");
    }

    /// <summary>
    /// Shoelace sum over a triangle fan from the first vertex. For the unit square
    /// (0,0),(1,0),(1,1),(0,1) the fan crosses are 1 and 1, giving 2/2 = 1.
    /// </summary>
    internal static double SignedArea(OrderedPolyline3D line)
    {
        var p0 = line.Vertices[0];
        double area = 0;
        for (var i = 1; i < line.Count - 1; i++)
        {
            var p1 = line.Vertices[i];
            var p2 = line.Vertices[i + 1];
            area += Cross(p1.X - p0.X, p1.Y - p0.Y, p2.X - p0.X, p2.Y - p0.Y);
        }
        return area / 2;
    }

    /// <summary>
    /// Every inner vertex must pass the even-odd test against outer, and no inner edge may cross
    /// outer or come within tolerance of it.
    /// </summary>
    internal static void EnsureNested(OrderedPolyline3D inner, OrderedPolyline3D outer, double tolerance, CancellationToken token)
    {
        for (var a = 0; a < inner.Count; a++)
        {
            token.ThrowIfCancellationRequested();
            var p0 = inner.Vertices[a];
            var p1 = inner.Vertices[(a + 1) % inner.Count];
            if (!Contains(outer, p0))
                throw BenchedSurfaceDiagnostic.At("El desplazamiento produce un contorno que no contiene o no queda dentro del anterior.", inner, a);
            for (var b = 0; b < outer.Count; b++)
            {
                if ((b & 0xff) == 0)
                    token.ThrowIfCancellationRequested();
                if (Intersects(p0, p1, outer.Vertices[b], outer.Vertices[(b + 1) % outer.Count], tolerance))
                    throw new BenchedSurfaceGeometryException(new BenchedSurfaceDiagnostic(
                    "Los contornos inicial y desplazado se cruzan o se tocan.",
                    [BenchedSurfaceDiagnostic.Segment(inner, a), BenchedSurfaceDiagnostic.Segment(outer, b)]));
            }
        }
    }

    /// <summary>
    /// Even-odd ray cast toward +X: an edge counts when it straddles point.Y and crosses to the
    /// right of the point. The straddle test skips horizontal edges, so the division never has a
    /// zero height.
    /// </summary>
    private static bool Contains(OrderedPolyline3D line, Point3D point)
    {
        var inside = false;
        for (var i = 0; i < line.Count; i++)
        {
            var a = line.Vertices[i];
            var b = line.Vertices[(i + 1) % line.Count];
            if ((a.Y > point.Y) != (b.Y > point.Y)
                && point.X - a.X < (b.X - a.X) * ((point.Y - a.Y) / (b.Y - a.Y)))
                inside = !inside;
        }
        return inside;
    }

    /// <summary>
    /// Z is ignored unless checkElevation is set; then crossing edges count only if their heights
    /// at the crossing differ by at most tolerance.
    /// </summary>
    private static bool Intersects(Point3D a, Point3D b, Point3D c, Point3D d, double tolerance, bool checkElevation = false)
    {
        if (!IntersectsInPlane(a, b, c, d, tolerance))
            return false;
        if (!checkElevation)
            return true;

        var abLength = Length(b.X - a.X, b.Y - a.Y);
        var cdLength = Length(d.X - c.X, d.Y - c.Y);
        var abX = (b.X - a.X) / abLength;
        var abY = (b.Y - a.Y) / abLength;
        var cdX = (d.X - c.X) / cdLength;
        var cdY = (d.Y - c.Y) / cdLength;
        var crossProduct = Cross(abX, abY, cdX, cdY);
        if (Math.Abs(crossProduct) > 1e-12)
        {
            // cdAlong is the distance from a along ab to the crossing, and abAlong is the distance
            // from c along cd. Both are clamped, which covers contacts accepted just past a
            // segment end.
            var cdAlong = Cross(c.X - a.X, c.Y - a.Y, cdX, cdY) / crossProduct;
            var abAlong = Cross(c.X - a.X, c.Y - a.Y, abX, abY) / crossProduct;
            var zAtCrossing = a.Z + (b.Z - a.Z) * Math.Clamp(cdAlong / abLength, 0, 1);
            var otherZAtCrossing = c.Z + (d.Z - c.Z) * Math.Clamp(abAlong / cdLength, 0, 1);
            return Math.Abs(zAtCrossing - otherZAtCrossing) <= tolerance;
        }

        // For parallel edges, c and d are projected onto ab and the heights are compared at both
        // ends of the overlap. A contact counts if either end matches within tolerance or the
        // difference changes sign.
        var start = (c.X - a.X) * abX + (c.Y - a.Y) * abY;
        var end = (d.X - a.X) * abX + (d.Y - a.Y) * abY;
        double Difference(double along)
            => a.Z + (b.Z - a.Z) * (along / abLength)
               - (c.Z + (d.Z - c.Z) * Math.Clamp((along - start) / (end - start), 0, 1));
        var firstAlong = Math.Max(0, Math.Min(start, end));
        var secondAlong = Math.Min(abLength, Math.Max(start, end));
        var first = Difference(firstAlong);
        var second = Difference(secondAlong);
        return Math.Abs(first) <= tolerance || Math.Abs(second) <= tolerance
            || Math.Sign(first) != Math.Sign(second);
    }

    /// <summary>
    /// Bounding boxes padded by tolerance allow a quick rejection. da and db are signed distances
    /// of c and d from line ab, and dc and dd are those of a and b from line cd. An endpoint near
    /// the other line and inside its padded box is a touch. Otherwise each pair must lie on
    /// opposite sides by more than tolerance.
    /// </summary>
    private static bool IntersectsInPlane(Point3D a, Point3D b, Point3D c, Point3D d, double tolerance)
    {
        if (Math.Max(a.X, b.X) + tolerance < Math.Min(c.X, d.X) || Math.Max(c.X, d.X) + tolerance < Math.Min(a.X, b.X)
            || Math.Max(a.Y, b.Y) + tolerance < Math.Min(c.Y, d.Y) || Math.Max(c.Y, d.Y) + tolerance < Math.Min(a.Y, b.Y))
            return false;

        var abLength = Length(b.X - a.X, b.Y - a.Y);
        var cdLength = Length(d.X - c.X, d.Y - c.Y);
        var abX = (b.X - a.X) / abLength;
        var abY = (b.Y - a.Y) / abLength;
        var cdX = (d.X - c.X) / cdLength;
        var cdY = (d.Y - c.Y) / cdLength;
        var da = Cross(abX, abY, c.X - a.X, c.Y - a.Y);
        var db = Cross(abX, abY, d.X - a.X, d.Y - a.Y);
        var dc = Cross(cdX, cdY, a.X - c.X, a.Y - c.Y);
        var dd = Cross(cdX, cdY, b.X - c.X, b.Y - c.Y);

        if (Math.Abs(da) <= tolerance && InBounds(c, a, b, tolerance)) return true;
        if (Math.Abs(db) <= tolerance && InBounds(d, a, b, tolerance)) return true;
        if (Math.Abs(dc) <= tolerance && InBounds(a, c, d, tolerance)) return true;
        if (Math.Abs(dd) <= tolerance && InBounds(b, c, d, tolerance)) return true;

        return (da > tolerance && db < -tolerance || da < -tolerance && db > tolerance)
            && (dc > tolerance && dd < -tolerance || dc < -tolerance && dd > tolerance);
    }

    private static bool InBounds(Point3D point, Point3D a, Point3D b, double tolerance)
        => point.X >= Math.Min(a.X, b.X) - tolerance && point.X <= Math.Max(a.X, b.X) + tolerance
           && point.Y >= Math.Min(a.Y, b.Y) - tolerance && point.Y <= Math.Max(a.Y, b.Y) + tolerance;

    private static double Cross(double ax, double ay, double bx, double by) => ax * by - ay * bx;
    private static double Length(double x, double y) => Math.Sqrt(x * x + y * y);
    private static ArgumentException InvalidContour(string message) => new(message, "input");
}
