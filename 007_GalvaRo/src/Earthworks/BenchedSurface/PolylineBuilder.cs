/*
 * Orders unordered 3D segments into a single open or closed polyline, throwing an
 * ArgumentException for input that cannot form one unbranched, connected line. Build validates
 * values, flattens lines whose elevation barely varies, and drops segments with coincident plan
 * endpoints and repeated segments. It then merges endpoints within tolerance through a union-find
 * over a grid of tolerance-sized cells. The merged endpoints form a graph whose vertices may touch
 * at most two segments. Walking it from a terminal, or from the first segment for loops, yields
 * the points, reversed if needed so the first kept segment runs start to end.
 */
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

public static class PolylineBuilder
{
    public static OrderedPolyline3D Build(
        IEnumerable<LineSegment> segments,
        double tolerance = 1e-6,
        double horizontalTolerance = 1e-6)
    {
        ArgumentNullException.ThrowIfNull(segments);
        ValidateTolerance(tolerance, nameof(tolerance));
        ValidateTolerance(horizontalTolerance, nameof(horizontalTolerance));

        var source = segments.ToArray();
        if (source.Length == 0)
            throw InvalidLine("La línea no contiene segmentos.");

        var minimumElevation = double.PositiveInfinity;
        var maximumElevation = double.NegativeInfinity;
        foreach (var segment in source)
        {
            ValidatePoint(segment.StartPoint);
            ValidatePoint(segment.EndPoint);
            minimumElevation = Math.Min(minimumElevation, Math.Min(segment.StartPoint.Z, segment.EndPoint.Z));
            maximumElevation = Math.Max(maximumElevation, Math.Max(segment.StartPoint.Z, segment.EndPoint.Z));
        }
        // If all Z values lie within horizontalTolerance, the line is flattened for deduplication
        // and output.
        var isHorizontalLine = maximumElevation - minimumElevation <= horizontalTolerance;

        var unique = new List<LineSegment>();
        var normalizedEdges = new HashSet<(Point3D Start, Point3D End)>();
        foreach (var segment in source)
        {
            var start = segment.StartPoint;
            var end = segment.EndPoint;
            // Exact plan coincidence: a real Z rise is rejected as vertical, otherwise the segment
            // is dropped.
            if (start.X == end.X && start.Y == end.Y)
            {
                if (Math.Abs(start.Z - end.Z) > horizontalTolerance)
                    throw InvalidLine("Un segmento vertical no permite definir el lado de generación en planta.");
                continue;
            }

            var normalizedStart = isHorizontalLine ? AtElevation(start, source[0].StartPoint.Z) : start;
            var normalizedEnd = isHorizontalLine ? AtElevation(end, source[0].StartPoint.Z) : end;
            // Both directions are registered, so a later segment matching forward or reversed is
            // skipped; flattening lets small Z noise still match.
            if (!normalizedEdges.Add((normalizedStart, normalizedEnd)))
                continue;
            normalizedEdges.Add((normalizedEnd, normalizedStart));
            unique.Add(segment);
        }

        var spatial = unique.ToArray();
        if (spatial.Length == 0)
            throw InvalidLine("La línea no contiene segmentos útiles después de eliminar aristas nulas o duplicadas.");

        foreach (var segment in spatial)
        {
            // AreClose ignores Z, so every kept segment must be longer than tolerance in plan.
            if (AreClose(segment.StartPoint, segment.EndPoint, tolerance))
                throw InvalidLine("La línea contiene un segmento de longitud nula o inferior a la tolerancia en planta.");
        }

        // Endpoint i*2 is segment i's start and i*2+1 its end.
        var endpointCount = checked(spatial.Length * 2);
        var points = new Point3D[endpointCount];
        for (var i = 0; i < spatial.Length; i++)
        {
            points[i * 2] = spatial[i].StartPoint;
            points[i * 2 + 1] = spatial[i].EndPoint;
        }

        var parent = Enumerable.Range(0, points.Length).ToArray();
        var componentSizes = Enumerable.Repeat(1, points.Length).ToArray();
        var cells = new Dictionary<(long X, long Y), List<int>>();
        // Cells have side tolerance measured from the first endpoint, so any endpoint within
        // tolerance in plan lies in the 3x3 block around another's; each endpoint is compared only
        // with earlier ones.
        var cellOrigin = points[0];
        for (var i = 0; i < points.Length; i++)
        {
            var cell = GetCell(points[i], cellOrigin, tolerance);
            for (var dx = -1; dx <= 1; dx++)
            {
                for (var dy = -1; dy <= 1; dy++)
                {
                    if (!cells.TryGetValue((cell.X + dx, cell.Y + dy), out var neighbors))
                        continue;
                    foreach (var j in neighbors)
                    {
                        // Joining also needs the Z values within horizontalTolerance.
                        if (AreClose(points[i], points[j], tolerance)
                            && Math.Abs(points[i].Z - points[j].Z) <= horizontalTolerance)
                            Join(parent, componentSizes, i, j);
                    }
                }
            }

            if (!cells.TryGetValue(cell, out var bucket))
                cells.Add(cell, bucket = []);
            bucket.Add(i);
        }

        var edges = new Edge[spatial.Length];
        var adjacent = new Dictionary<int, List<int>>();
        var endpointPairs = new HashSet<(int A, int B)>();
        for (var i = 0; i < spatial.Length; i++)
        {
            // Edges link root indices; a root is the smallest endpoint index in its group, so
            // points[root] is a real endpoint.
            var start = Find(parent, i * 2);
            var end = Find(parent, i * 2 + 1);
            if (start == end)
                throw InvalidLine("Un segmento colapsa al unir sus extremos.");
            var key = (Math.Min(start, end), Math.Max(start, end));
            if (!endpointPairs.Add(key))
                throw InvalidLine("La línea contiene segmentos duplicados, posiblemente invertidos.");

            edges[i] = new Edge(start, end);
            AddAdjacent(adjacent, start, i);
            AddAdjacent(adjacent, end, i);
        }

        // One-edge vertices are ends: an open line has two and a loop has none.
        var terminals = adjacent
            .Where(entry => entry.Value.Count == 1)
            .Select(entry => entry.Key)
            .OrderBy(index => index)
            .ToArray();
        if (terminals.Length is not (0 or 2))
            throw InvalidLine("Los segmentos no forman una única línea continua.");

        var isClosed = terminals.Length == 0;
        var firstVertex = isClosed ? edges[0].Start : terminals[0];
        var currentVertex = firstVertex;
        var previousEdge = -1;
        var visited = new bool[edges.Length];
        var visitedCount = 0;
        var forwardDirection = true;
        // Flattened output uses the first kept endpoint's Z.
        var ordered = new List<Point3D> { isHorizontalLine ? AtElevation(points[firstVertex], cellOrigin.Z) : points[firstVertex] };

        while (true)
        {
            // Take the vertex's other edge; -1 as previousEdge takes the first listed edge, and a
            // -1 result marks an open end.
            var nextEdge = adjacent[currentVertex].FirstOrDefault(index => index != previousEdge, -1);
            if (nextEdge < 0)
                break;
            if (visited[nextEdge])
                throw InvalidLine("La línea repite un recorrido antes de completarse.");

            visited[nextEdge] = true;
            visitedCount++;
            var edge = edges[nextEdge];
            // E.g. kept segments [B→C, A→B] give roots B=0, C=1, A=2; the walk starts at terminal
            // 1 (C) and meets edge 0 from its end, so C,B,A is reversed to A,B,C.
            if (nextEdge == 0)
                forwardDirection = currentVertex == edge.Start;

            var nextVertex = currentVertex == edge.Start ? edge.End : edge.Start;
            previousEdge = nextEdge;
            currentVertex = nextVertex;
            // Returning to the start closes a loop without repeating the first point.
            if (currentVertex == firstVertex)
                break;
            ordered.Add(isHorizontalLine ? AtElevation(points[currentVertex], cellOrigin.Z) : points[currentVertex]);
        }

        // Unvisited edges mean a separate piece, such as a loop beside an open line.
        if (visitedCount != edges.Length)
            throw InvalidLine("La línea contiene componentes desconectados.");
        // Loops need three distinct vertices.
        if (isClosed && (currentVertex != firstVertex || ordered.Count < 3))
            throw InvalidLine("Un contorno cerrado necesita al menos tres vértices distintos.");
        if (!forwardDirection)
            ordered.Reverse();

        return new OrderedPolyline3D(ordered, isClosed);
    }

    private static void AddAdjacent(
        Dictionary<int, List<int>> adjacent,
        int vertex,
        int edge)
    {
        // A third edge at one vertex means a branch.
        if (!adjacent.TryGetValue(vertex, out var edges))
            adjacent.Add(vertex, edges = []);
        edges.Add(edge);
        if (edges.Count > 2)
            throw InvalidLine("La línea contiene una ramificación.");
    }

    /// <summary>
    /// Path halving: each step relinks a node to its grandparent.
    /// </summary>
    private static int Find(int[] parent, int index)
    {
        while (parent[index] != index)
        {
            parent[index] = parent[parent[index]];
            index = parent[index];
        }

        return index;
    }

    private static void Join(int[] parent, int[] sizes, int first, int second)
    {
        var firstRoot = Find(parent, first);
        var secondRoot = Find(parent, second);
        if (firstRoot == secondRoot)
            return;
        // Groups are capped at two endpoints, so three segment ends within tolerance are rejected.
        if (sizes[firstRoot] + sizes[secondRoot] > 2)
            throw InvalidLine("La línea contiene ramificaciones o extremos ambiguos dentro de la tolerancia.");

        // The smaller root wins, keeping each root at its group's lowest index.
        var root = Math.Min(firstRoot, secondRoot);
        var child = Math.Max(firstRoot, secondRoot);
        parent[child] = root;
        sizes[root] = sizes[firstRoot] + sizes[secondRoot];
    }

    private static (long X, long Y) GetCell(Point3D point, Point3D origin, double tolerance)
    {
        // E.g. tolerance 1e-6 and an offset of 1e13 give 1e19 cells, past the 9.0e18 limit that
        // keeps the long conversion in range.
        var elementsX = (point.X - origin.X) / tolerance;
        var elementsY = (point.Y - origin.Y) / tolerance;
        var cellX = Math.Floor(elementsX);
        var cellY = Math.Floor(elementsY);
        if (!double.IsFinite(cellX) || !double.IsFinite(cellY)
            || Math.Abs(cellX) > 9.0e18
            || Math.Abs(cellY) > 9.0e18)
            throw InvalidLine("El rango de coordenadas es demasiado grande para la tolerancia indicada.");
        return ((long)cellX, (long)cellY);
    }

    private static bool AreClose(Point3D first, Point3D second, double tolerance)
    {
        var deltaX = Math.Abs(first.X - second.X);
        var deltaY = Math.Abs(first.Y - second.Y);
        // After box rejection, distance in tolerance units is compared with 1, i.e. plan distance
        // at most tolerance.
        if (deltaX > tolerance || deltaY > tolerance)
            return false;

        deltaX /= tolerance;
        deltaY /= tolerance;
        return deltaX * deltaX + deltaY * deltaY <= 1d;
    }

    private static Point3D AtElevation(Point3D point, double elevation)
        => new(point.X, point.Y, elevation);

    private static void ValidatePoint(Point3D point)
    {
        if (!double.IsFinite(point.X) || !double.IsFinite(point.Y) || !double.IsFinite(point.Z))
            throw InvalidLine("La línea contiene coordenadas no finitas.");
    }

    private static void ValidateTolerance(double value, string name)
    {
        if (!double.IsFinite(value) || value <= 0d)
            throw new ArgumentOutOfRangeException(name, "La tolerancia debe ser positiva y finita.");
    }

    /// <summary>
    /// Errors name the segments parameter.
    /// </summary>
    private static ArgumentException InvalidLine(string message)
        => new(message, "segments");

    /// <summary>
    /// Root endpoint indices of a kept segment, in its original direction.
    /// </summary>
    private readonly record struct Edge(int Start, int End);
}
