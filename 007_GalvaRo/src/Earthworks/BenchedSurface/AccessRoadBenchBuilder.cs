/*
 * Builds the benched offset of a polyline around an access road gate that lies at one elevation.
 * Build splits the input to locate the gate, adds stations to level edges near the gate and near
 * level changes, then gives each level vertex one or two corner points. Those points are offset by
 * a bench width that fades to zero within a taper of four road widths. RoadDistances and
 * PendingDistances supply the path lengths used for that fade. The corner lists then go through
 * ResolveRoadBench, Flatten and Validate before the input topology, output and corner pairs are
 * returned.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

internal static class AccessRoadBenchBuilder
{
    /// <summary>
    /// Both elevation tests against the road level and the rejection of near-zero distance spans
    /// use this tolerance.
    /// </summary>
    private const double GeometryTolerance = 1e-6;

    internal static Result Build(
        OrderedPolyline3D input,
        BenchedSurfaceParameters p,
        GenerationSide side,
        CancellationToken token)
    {
        // Split has to run first because the gate is read from the split polyline, and the
        // null-forgiving access assumes Split filled it in.
        input = BenchedSurfaceDesign.Split(input, p, token);
        var gate = input.AccessRoadSection!;
        // Vertices within GeometryTolerance of this Z count as being on the road level; all other
        // vertices are left unshifted.
        double z = gate.Inner.Z;
        double sign = side == GenerationSide.Left ? 1 : -1;
        // The bench fades to zero over this path length, e.g. a road width of 5 gives a taper of
        // 20.
        double taper = p.AccessRoadWidth * 4.0;
        // An edge only needs stations when both end distances are known, part of it lies inside
        // the taper, and its distance actually changes along it, so the division in AddStation
        // stays nonzero.
        static bool NeedsStations(double start, double end, double taper)
            => double.IsFinite(start)
               && double.IsFinite(end)
               && Math.Min(start, end) < taper
               && Math.Abs(end - start) > GeometryTolerance;
        var roadTopDistances = RoadDistances(input, gate);
        var pendingTopDistances = PendingDistances(input, gate);
        var enriched = new List<Point3D>();
        // Each edge adds its own start vertex plus any interior stations, and the end index wraps
        // to vertex 0 for the closing edge.
        for (int i = 0; i < input.EdgeCount; i++)
        {
            token.ThrowIfCancellationRequested();
            var start = input.Vertices[i];
            var end = input.Vertices[(i + 1) % input.Count];
            enriched.Add(start);
            if (Math.Abs(start.Z - z) <= GeometryTolerance
                && Math.Abs(end.Z - z) <= GeometryTolerance)
            {
                int next = (i + 1) % input.Count;
                bool roadStations = p.ImproveBenches
                                    && NeedsStations(
                                        roadTopDistances[i],
                                        roadTopDistances[next],
                                        taper);
                bool pendingStations = NeedsStations(
                    pendingTopDistances[i],
                    pendingTopDistances[next],
                    taper);
                if (roadStations || pendingStations)
                {
                    // A sorted set merges stations from both distance kinds, drops exact
                    // duplicates and yields them in order along the edge, even when distance
                    // decreases along it.
                    var fractions = new SortedSet<double>();
                    const int stationCount = 8;
                    for (int k = 1; k <= stationCount; k++)
                    {
                        // Stations sit at eighths of the taper, e.g. with taper 20 they are at
                        // 2.5, 5, …, 20.
                        double station = taper * k / stationCount;
                        void AddStation(double startDistance, double endDistance)
                        {
                            if (!double.IsFinite(startDistance)
                                || !double.IsFinite(endDistance)
                                || Math.Abs(endDistance - startDistance)
                                <= GeometryTolerance)
                                return;
                            // The fraction comes from interpolating distance linearly along the
                            // edge, e.g. an edge from distance 3 to 9 places station 5 at (5-3)/6
                            // ≈ 0.33 and station 7.5 at 0.75.
                            double at = (station - startDistance)
                                        / (endDistance - startDistance);
                            // Fractions at or near the endpoints are skipped so no duplicate of an
                            // existing vertex is inserted.
                            if (at > 1e-8 && at < 1 - 1e-8)
                                fractions.Add(at);
                        }
                        if (roadStations)
                            AddStation(roadTopDistances[i], roadTopDistances[next]);
                        if (pendingStations)
                            AddStation(pendingTopDistances[i], pendingTopDistances[next]);
                    }
                    foreach (var at in fractions)
                        enriched.Add(AccessRoadGeometry.Lerp(start, end, at));
                }
            }
        }
        // An open polyline's last vertex starts no edge, so it is appended here separately.
        if (!input.IsClosed) enriched.Add(input.Vertices[^1]);
        var topology = new OrderedPolyline3D(enriched, input.IsClosed, gate);
        // Los vértices intermedios afectan la distancia a lo largo de la pista
        // y, por lo tanto, el ancho de cada estación de la berma.
        pendingTopDistances = PendingDistances(topology, gate);
        int flatIndex = AccessRoadFrontBuilder.Find(topology, gate.Inner);
        int rampOuterIndex = AccessRoadFrontBuilder.Find(topology, gate.Outer);
        var roadDistances = RoadDistances(topology, gate);
        // Unit direction of each edge, indexed by its start vertex.
        var outgoing = new AccessRoadGeometry.Vector[topology.EdgeCount];
        for (int i = 0; i < outgoing.Length; i++)
            outgoing[i] = AccessRoadGeometry.Difference(
                topology.Vertices[i],
                topology.Vertices[(i + 1) % topology.Count]).Unit;
        var corners = new List<Point3D>[topology.Count];
        var started = new double[topology.Count];
        // With ImproveBenches the ramp gate coincides with the gate; otherwise it is pushed
        // sideways by one bench width along the normal of the edge leaving the inner gate vertex.
        var direction = p.ImproveBenches
                        ? new AccessRoadGeometry.Vector(0, 0)
                        : outgoing[flatIndex].Normal(sign)
                          * BenchedSurfaceDesign.Sample(
                              p, gate.Inner, gate.Outer, gate.Inner,
                              gate.Inner, null).BenchWidth;
        // The ramp gate is built from the Outer and then the Inner point, each shifted by the same
        // direction.
        var rampGate = new AccessRoadSection(
            AccessRoadGeometry.Shift(gate.Outer, direction),
            AccessRoadGeometry.Shift(gate.Inner, direction),
            p.Side,
            p.AccessRoadSide);
        for (int i = 0; i < topology.Count; i++)
        {
            token.ThrowIfCancellationRequested();
            var vertex = topology.Vertices[i];
            // The outer gate vertex keeps its own point, followed by the shifted ramp point when
            // ImproveBenches is off.
            if (i == rampOuterIndex)
                corners[i] = p.ImproveBenches
                             ? new() { gate.Outer }
                             : new() { gate.Outer, rampGate.Outer };
            else if (i == flatIndex)
                corners[i] = new() { rampGate.Inner };
            else
            {
                // The edge before vertex 0 is the closing edge on a closed polyline; on an open
                // one, edge 0 is reused.
                int before = i == 0
                             ? topology.IsClosed ? outgoing.Length - 1 : 0
                             : i - 1;
                // An open polyline's last vertex has no outgoing edge, so the final edge is
                // reused.
                int after = i == outgoing.Length ? outgoing.Length - 1 : i;
                double beforeZ = topology.Vertices[before].Z;
                double afterZ = topology.Vertices[(after + 1) % topology.Count].Z;
                // Off-level vertices get no bench and keep their position.
                if (Math.Abs(vertex.Z - z) > GeometryTolerance)
                {
                    corners[i] = new() { vertex };
                    continue;
                }
                var source = BenchedSurfaceDesign.Sample(
                    p, vertex,
                    topology.Vertices[(i + 1) % topology.Count], vertex,
                    vertex, null);
                double selected = source.BenchWidth;
                double originalDistance = pendingTopDistances[i];
                // Smoothstep on the pending distance, e.g. distance 10 with taper 20 gives v = 0.5
                // and factor 0.5. Distance 0 gives 0, and an infinite distance clamps to 1, giving
                // full width.
                double v = Math.Clamp(originalDistance / taper, 0, 1);
                selected *= v * v * (3 - 2 * v);
                // With ImproveBenches the width is also faded near the gate ends, and the two
                // factors multiply.
                if (p.ImproveBenches)
                {
                    double roadDistance = roadDistances[i];
                    double road = Math.Clamp(roadDistance / taper, 0, 1);
                    selected *= road * road * (3 - 2 * road);
                }
                var previous = outgoing[before];
                var next = outgoing[after];
                var leftNormal = previous.Normal(sign);
                var rightNormal = next.Normal(sign);
                var overlap = leftNormal.Dot(rightNormal);
                // Opposite normals mean the path turns straight back, where no miter point exists.
                // This check runs before the width test, so it throws even for a zero-width bench.
                if (1 + overlap <= 1e-10)
                    throw new ArgumentException(
                        "La unión de pista con berma forma un retroceso sin solución.",
                        nameof(input));
                // Miter point: dividing by 1 + dot keeps it at distance selected from both offset
                // lines, e.g. a right-angle turn has dot 0 and moves the point by selected·√2.
                var offset = leftNormal + rightNormal;
                var exact = AccessRoadGeometry.Shift(
                    vertex, offset * (selected / (1 + overlap)));
                // A faded-out bench collapses to the vertex itself, while started still records
                // the width used.
                if (selected <= GeometryTolerance)
                {
                    corners[i] = new() { vertex };
                    started[i] = selected;
                    continue;
                }
                // Next to a level change on the preceding side, the vertex is kept and followed by
                // the midpoint of the next edge offset by its own normal, so the bench starts
                // halfway along that edge.
                if (Math.Abs(beforeZ - z) > GeometryTolerance)
                {
                    corners[i] = new()
                    {
                        vertex,
                        AccessRoadGeometry.Lerp(
                            AccessRoadGeometry.Shift(vertex, rightNormal * selected),
                            AccessRoadGeometry.Shift(
                                topology.Vertices[(after + 1) % topology.Count],
                                rightNormal * selected),
                            0.5)
                    };
                    started[i] = selected;
                    continue;
                }
                // The mirror case: the offset midpoint of the previous edge comes first, then the
                // vertex, so the bench ends halfway along that edge.
                if (Math.Abs(afterZ - z) > GeometryTolerance)
                {
                    corners[i] = new()
                    {
                        AccessRoadGeometry.Lerp(
                            AccessRoadGeometry.Shift(
                                topology.Vertices[before], leftNormal * selected),
                            AccessRoadGeometry.Shift(vertex, leftNormal * selected),
                            0.5),
                        vertex
                    };
                    started[i] = selected;
                    continue;
                }
                corners[i] = new() { exact };
                started[i] = selected;
            }
        }
        // Receives the per-vertex corner lists and the widths in started together with both gate
        // indices.
        VariableElevationOffsetEngine.ResolveRoadBench(
            topology, corners, started, rampOuterIndex,
            flatIndex, z, side, token);
        // Flatten joins the per-vertex corner lists into one polyline plus index pairs, using the
        // ramp gate.
        var (refined, refinedCorners) = AccessRoadGeometry.Flatten(
            corners, topology.IsClosed, rampGate);
        PolylineOffsetEngine.Validate(refined, 1e-6, token);
        return new(topology, refined, refinedCorners);
    }

    // Distancia mínima de cada vértice a los extremos del portón, medida
    // solo sobre los arcos a cota de pista.
    private static double[] RoadDistances(
        OrderedPolyline3D input, AccessRoadSection gate)
    {
        // Unreached vertices stay at positive infinity, which the smoothstep clamps to full width.
        double[] distances = Enumerable.Repeat(
            double.PositiveInfinity, input.Count).ToArray();
        void Walk(int start, int direction)
        {
            int previous = start;
            double total = 0;
            distances[start] = 0;
            // Each walk follows consecutive road-level vertices, accumulating path length, and
            // stops at an off-level vertex, at an open end, or after Count - 2 steps.
            for (int step = 0; step < input.Count - 2; step++)
            {
                int current = previous + direction;
                if (!input.IsClosed && (current < 0 || current >= input.Count))
                    break;
                current = (current + input.Count) % input.Count;
                if (Math.Abs(input.Vertices[current].Z - gate.Inner.Z)
                    > GeometryTolerance)
                    break;
                total += AccessRoadGeometry.Distance(
                    input.Vertices[previous], input.Vertices[current]);
                distances[current] = Math.Min(
                    distances[current], total);
                previous = current;
            }
        }
        // The walk goes forward from the inner gate vertex and backward from the outer one; each
        // vertex keeps the shorter of the two lengths.
        Walk(AccessRoadFrontBuilder.Find(input, gate.Inner), 1);
        Walk(AccessRoadFrontBuilder.Find(input, gate.Outer), -1);
        return distances;
    }

    // Distancia mínima de cada vértice a cota de pista hasta un vértice a
    // cota de pista contiguo a otro fuera de esa cota, medida sobre los arcos
    // a cota de pista.
    private static double[] PendingDistances(
        OrderedPolyline3D input, AccessRoadSection gate)
    {
        double[] distances = Enumerable.Repeat(
            double.PositiveInfinity, input.Count).ToArray();
        for (int start = 0; start < input.Count; start++)
        {
            // Only road-level vertices other than the outer gate vertex can be seeds.
            if (Math.Abs(input.Vertices[start].Z - gate.Inner.Z)
                > GeometryTolerance
                || input.Vertices[start].Equals(gate.Outer))
                continue;
            // At an open end the missing neighbour is replaced by the vertex itself, so only the
            // real neighbour decides whether it borders a level change.
            int before = start == 0 ? input.IsClosed ? input.Count - 1 : start
                         : start - 1;
            int after = start == input.Count - 1 ? input.IsClosed ? 0 : start
                        : start + 1;
            if (Math.Abs(input.Vertices[before].Z - gate.Inner.Z)
                <= GeometryTolerance
                && Math.Abs(input.Vertices[after].Z - gate.Inner.Z)
                <= GeometryTolerance)
                continue;
            // A seed has a neighbour off the road level, so the bench fades to zero there, and
            // walks in both directions spread the path length from it.
            distances[start] = 0;
            foreach (int direction in new[] { -1, 1 })
            {
                int previous = start;
                double total = 0;
                for (int step = 0; step < input.Count - 1; step++)
                {
                    int current = previous + direction;
                    if (!input.IsClosed && (current < 0 || current >= input.Count))
                        break;
                    current = (current + input.Count) % input.Count;
                    if (Math.Abs(input.Vertices[current].Z - gate.Inner.Z)
                        > GeometryTolerance)
                        break;
                    total += AccessRoadGeometry.Distance(
                        input.Vertices[previous], input.Vertices[current]);
                    distances[current] = Math.Min(distances[current], total);
                    previous = current;
                }
            }
        }
        return distances;
    }

    /// <summary>
    /// Input is the densified polyline, Output is the flattened bench polyline, and Corners holds
    /// the index pairs returned by Flatten.
    /// </summary>
    internal sealed record Result(
        OrderedPolyline3D Input,
        OrderedPolyline3D Output,
        (int Left, int Right)[] Corners);
}
