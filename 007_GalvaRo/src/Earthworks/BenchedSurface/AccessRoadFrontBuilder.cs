/*
 * Builds an access-road ramp that climbs or descends from a portal section on a working polyline
 * to the next bench level. It also builds the inner, outer and crest polylines that surround the
 * ramp. Build splits the input and creates face nodes for each corner. It then walks the nodes
 * after the portal, adding road sections whose centres change elevation at the configured grade,
 * until a section reaches the target level at a node or at a point found by bisection along an
 * edge. In variable mode the cross-section heading is a tent-smoothed average of segment normals,
 * read from prefix integrals with a binary search. The per-corner point lists then go to
 * VariableElevationOffsetEngine for road-floor limits and crest offsetting, and Find checks that
 * the portal and the new front are vertices of the polylines involved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GarmeRen;
using static GalvaRo.Earthworks.BenchedSurface.AccessRoadGeometry;

namespace GalvaRo.Earthworks.BenchedSurface;

static class AccessRoadFrontBuilder
{
    /// <summary>
    /// Input is the split working line plus any inserted crossing vertex, Inner is the flattened
    /// inner line, Outer is the crest offset from the flattened outer line, and Road holds every
    /// section from the portal to the final one.
    /// </summary>
    internal sealed record Result(OrderedPolyline3D Input, OrderedPolyline3D Inner, OrderedPolyline3D Outer,
        (int TerrainIndex, int FrontIndex)[] InnerCorners, List<Section> Road, OrderedPolyline3D CrestInput,
        (int TerrainIndex, int FrontIndex)[] CrestCorners)
    {
        internal OrderedPolyline3D CrestSource { get; init; }
        internal double[] InnerDesignLimits { get; init; }
        internal double[] CrestDesignLimits { get; init; }
    }

    /// <summary>
    /// After both splits, portal.Inner and portal.Outer must be input vertices, with the inner one
    /// immediately following the outer one cyclically; height, when given, replaces p.BenchHeight.
    /// </summary>
    internal static Result Build(OrderedPolyline3D input, AccessRoadSection portal, BenchedSurfaceParameters p,
        GenerationSide localSide, CancellationToken token, double? height = null)
    {
        var sign = p.VerticalDirection == VerticalDirection.Up ? 1.0 : -1.0;
        var side = localSide == GenerationSide.Left ? 1.0 : -1.0;
        var portalElevation = portal.Inner.Z;
        // For example, a portal at Z 100 with bench height 10 and direction Down gives a level of
        // 90.
        var level = portalElevation + sign * (height ?? p.BenchHeight);
        input = BenchedSurfaceDesign.Split(input, p, token);
        input = VariableElevationOffsetEngine.Split(input, level, token);
        int? quality = p.SegmentIntersection == SegmentIntersectionMode.Curved ? p.Quality : null;
        var innerIndex = Find(input, portal.Inner);
        var outerIndex = Find(input, portal.Outer);
        // For example, with 8 vertices and the outer portal at index 7, the inner portal must be
        // at index 0.
        if (innerIndex != (outerIndex + 1) % input.Count) throw new ArgumentException("La sección de pista ya no coincide con la línea de trabajo.", nameof(input));

        var nodes = FaceNodes(input, p.FaceSlopeDegrees, localSide, p.VerticalDirection, quality, p, level);
        var following = input.Vertices[(innerIndex + 1) % input.Count];
        var first = Difference(portal.Inner, following).Unit;
        var distance = Distance(portal.Inner, following);
        var vertical = (following.Z - portal.Inner.Z) / distance;
        var tangent = BenchedSurfaceDesign.EdgeTangent(p, portal.Inner, following, level, localSide);
        // This removes the edge's own vertical rate from the face tangent; for tangent 0.5 and
        // vertical 0.3 it gives 0.4, and the road can start only if this exceeds the grade
        // fraction.
        var horizontal = Math.Sqrt(tangent * tangent - vertical * vertical);
        if (!double.IsFinite(horizontal) || horizontal <= p.AccessRoadGradePercent / 100) throw new ArgumentException("La cara inicial no permite alcanzar la pendiente de pista indicada.", nameof(input));
        // The portal corner's fan becomes a single node whose ray is perpendicular to the first
        // edge, scaled by sign / horizontal.
        nodes[innerIndex] = new() { new Node(portal.Inner, first.Normal(side) * (sign / horizontal)) };

        var spatial = BenchedSurfaceDesign.Variable(p);
        var planning = p.RoadPlanningElevation ?? level;
        var stations = new List<(int corner, int face, Node node, double along)>();
        var along = 0.0; Point3D? previousPoint = null;
        // Stations are taken from the portal to the end of the vertex list without wrapping, with
        // cumulative plan distance measured at the planning elevation.
        if (spatial) for (var corner = innerIndex; corner < input.Count; corner++) for (var i = 0; i < nodes[corner].Count; i++)
        {
            var point = nodes[corner][i].At(planning);
            if (previousPoint is not null) along += Distance(previousPoint.Value, point);
            stations.Add((corner, i, nodes[corner][i], along));
            previousPoint = point;
        }
        var normals = new Vector[Math.Max(0, stations.Count - 1)];
        // For each station, integral holds the running sum of normal × length and moment the
        // running sum of normal × s × length; index 0 stays the zero vector.
        var integral = new Vector[stations.Count]; var moment = new Vector[stations.Count];
        if (spatial) for (var i = 0; i < normals.Length; i++)
        {
            var delta = Difference(stations[i].node.At(planning), stations[i + 1].node.At(planning));
            // A gap with almost no length falls back to the station's own ray direction, so a
            // zero-length delta is never normalised.
            normals[i] = delta.Length <= 1e-6 ? stations[i].node.Ray.Unit * sign : delta.Unit.Normal(side);
            var step = stations[i + 1].along - stations[i].along;
            integral[i + 1] = integral[i] + normals[i] * step;
            moment[i + 1] = moment[i] + normals[i] * (step * (stations[i + 1].along + stations[i].along) / 2);
        }
        var portalNormal = Difference(portal.Inner, portal.Outer).Unit;
        var stationAt = stations.ToDictionary(s => (s.corner, s.face), s => s.along);
        // Integral binary-searches for the last station at or before the clamped position and adds
        // that segment's partial share; with stations at 0, 5 and 10 and at = 7, lo = 1 and it
        // adds normals[1] × 2.
        Vector Integral(double at, bool firstMoment)
        {
            at = Math.Clamp(at, 0, along);
            var lo = 0; var hi = stations.Count - 1;
            while (lo + 1 < hi) { var mid = (lo + hi) / 2; if (stations[mid].along <= at) lo = mid; else hi = mid; }
            if (lo >= normals.Length) return firstMoment ? moment[^1] : integral[^1];
            var distance = at - stations[lo].along;
            return firstMoment ? moment[lo] + normals[lo] * (distance * (at + stations[lo].along) / 2)
                : integral[lo] + normals[lo] * distance;
        }
        // The result is a tent-weighted average of normals over ±2 road widths, where the weight
        // is 1 − |s − position| / halfSpan. Each half of the weight is linear in s, so it is
        // expanded into integral and first-moment differences.
        Vector SmoothAt(double position)
        {
            var halfSpan = 2 * p.AccessRoadWidth;
            var cut = Math.Max(0, position - halfSpan);
            var end = Integral(position, false) - Integral(cut, false);
            var twiceEnd = Integral(position, true) - Integral(cut, true);
            var fit = Integral(Math.Min(along, position + halfSpan), false) - Integral(position, false);
            var twiceFit = Integral(Math.Min(along, position + halfSpan), true) - Integral(position, true);
            var smooth = end * (1 - position / halfSpan) + twiceEnd * (1 / halfSpan)
                + fit * (1 + position / halfSpan) - twiceFit * (1 / halfSpan);
            // The part of the tent that falls before the start is filled with the first normal.
            // For halfSpan 8 and position 2, that weight is 6² / 16 = 2.25.
            if (position < halfSpan && normals.Length > 0) smooth += normals[0] * ((halfSpan - position) * (halfSpan - position) / (2 * halfSpan));
            var near = position + halfSpan - along;
            if (near > 0 && normals.Length > 0) smooth += normals[^1] * (near * near / (2 * halfSpan));
            // A near-zero sum falls back to the portal node's ray.
            return smooth.Length <= 1e-6 ? nodes[innerIndex][0].Ray.Unit * sign : smooth.Unit;
        }
        Vector CrossSectionAt(double at, double tangent)
        {
            var grade = p.AccessRoadGradePercent / 100 / tangent;
            var direction = SmoothAt(at);
            // The smoothed direction is tilted by the grade relative to the face tangent.
            var roadLine = direction * Math.Sqrt(1 - grade * grade) - direction.Normal(-side) * grade;
            var weight = Math.Clamp(at / (2 * p.AccessRoadWidth), 0, 1);
            // Smoothstep blend from the portal's own direction into the road line over the first
            // two road widths; at one width the weight is 0.5.
            weight = weight * weight * (3 - 2 * weight);
            return (portalNormal * (1 - weight) + roadLine * weight).Unit;
        }
        var innerPoints = new List<Point3D>[input.Count];
        var outerPoints = new List<Point3D>[input.Count];
        for (var corner = 0; corner < input.Count; corner++)
        {
            token.ThrowIfCancellationRequested();
            var elevation = input.Vertices[corner];
            var surface = sign > 0 ? Math.Max(elevation.Z, level) : Math.Min(elevation.Z, level);
            // A corner that already sits at the surface keeps its single vertex; otherwise every
            // face node is projected to that surface.
            List<Point3D> source = Math.Abs(surface - elevation.Z) <= 1e-6 ? [elevation] : nodes[corner].Select(n => n.At(surface)).ToList();
            innerPoints[corner] = source; outerPoints[corner] = [.. source];
        }
        innerPoints[outerIndex] = [portal.Outer]; outerPoints[outerIndex] = [portal.Outer];
        // The outer portal corner collapses to portal.Outer, and the inner portal corner pairs
        // portal.Inner on the inner side with portal.Outer on the outer side.
        innerPoints[innerIndex] = [portal.Inner]; outerPoints[innerIndex] = [portal.Outer];
        var road = new List<Section> { new(portal.Inner, portal.Outer) };
        var grade = p.AccessRoadGradePercent / 100;
        // target stays −1 until the level is reached; fraction and exact record whether the last
        // section lies inside a corner fan or on an input edge.
        var target = -1; var fraction = 0.0; var exact = false;
        var previousNode = nodes[innerIndex][^1];
        var previousCorner = innerIndex; var previousAlong = 0.0;
        for (var corner = innerIndex + 1; corner < input.Count && target < 0; corner++)
        {
            token.ThrowIfCancellationRequested();
            var elevated = new List<Point3D>(); var elevatedOuter = new List<Point3D>();
            for (var face = 0; face < nodes[corner].Count; face++)
            {
                var node = nodes[corner][face];
                var nodeTangent = BenchedSurfaceDesign.Tangent(p, input.Vertices[previousCorner], input.Vertices[corner], node.Origin, node.At(level));
                // Throws when the face at this node is not steeper than the road grade.
                if (nodeTangent <= grade) throw new ArgumentException("La pendiente de pista debe ser menor que la pendiente local de cara.", nameof(input));
                var previous = road[^1];
                // Remaining rise still needed from the last road section to the level.
                var product = sign * (level - previous.Inner.Z);
                Section AtNode(double elevation)
                {
                    // In non-variable mode, SectionAt uses the grade taken relative to the node's
                    // face tangent.
                    if (!spatial) return SectionAt(node, elevation, p.AccessRoadWidth, side, sign, grade / nodeTangent);
                    var heading = CrossSectionAt(stationAt[(corner, face)], nodeTangent);
                    var at = node.At(elevation);
                    return new(at, Shift(at, heading * p.AccessRoadWidth));
                }
                var candidate = AtNode(level);
                // AlongEdge places a section at a fraction of the way between the previous node
                // and this node, both at the level, blending the previous and candidate headings.
                Section AlongEdge(double fraction)
                {
                    var position = Lerp(previousNode.At(level), node.At(level), fraction);
                    var previousDirection = Difference(previous.Inner, previous.Outer).Unit;
                    var targetDirection = Difference(candidate.Inner, candidate.Outer).Unit;
                    var edgeDirection = (previousDirection * (1 - fraction) + targetDirection * fraction).Unit;
                    if (spatial)
                    {
                        edgeDirection = CrossSectionAt(previousAlong + (stationAt[(corner, face)] - previousAlong) * fraction, nodeTangent);
                        var edgeAlong = stationAt[(corner, face)] - previousAlong;
                        var regionLength = Math.Max(1e-6, Math.Min(2 * p.AccessRoadWidth, edgeAlong / 2));
                        var sourceWeight = Math.Clamp(fraction * edgeAlong / regionLength, 0, 1);
                        // Near each end of the edge, the heading eases back to the previous or
                        // candidate heading over min(2 widths, half the edge). With an edge of 20,
                        // width 3 and fraction 0.1, sourceWeight is 2/6.
                        var targetWeight = Math.Clamp((1 - fraction) * edgeAlong / regionLength, 0, 1);
                        edgeDirection = (previousDirection * (1 - sourceWeight) + edgeDirection * sourceWeight).Unit;
                        edgeDirection = (targetDirection * (1 - targetWeight) + edgeDirection * targetWeight).Unit;
                    }
                    if (previousCorner != corner && !spatial)
                    {
                        var a = input.Vertices[previousCorner]; var b = input.Vertices[corner];
                        var heading = Difference(a, b).Unit; var dz = (b.Z - a.Z) / Distance(a, b);
                        // The face direction comes from the edge heading and its vertical rate dz,
                        // so its horizontal part keeps the face tangent.
                        var faceDirection = heading * (sign * dz / nodeTangent) + heading.Normal(side)
                            * (Math.Sqrt(Math.Max(0, nodeTangent * nodeTangent - dz * dz)) / nodeTangent);
                        var carving = grade / nodeTangent;
                        faceDirection = faceDirection * Math.Sqrt(1 - carving * carving) - faceDirection.Normal(-side) * carving;
                        var edgeLength = Distance(previousNode.At(level), node.At(level));
                        var regionLength = Math.Max(1e-6, Math.Min(2 * p.AccessRoadWidth, edgeLength / 2));
                        var sourceWeight = Math.Clamp(fraction * edgeLength / regionLength, 0, 1);
                        var targetWeight = Math.Clamp((1 - fraction) * edgeLength / regionLength, 0, 1);
                        edgeDirection = (previousDirection * (1 - sourceWeight) + faceDirection * sourceWeight).Unit;
                        edgeDirection = (targetDirection * (1 - targetWeight) + edgeDirection * targetWeight).Unit;
                    }
                    return new(position, Shift(position, edgeDirection * p.AccessRoadWidth));
                }
                // Climbing from the previous centre to the candidate at the level would need more
                // rise than remains, so the level is reached partway along this edge.
                if (grade * Distance(previous.Center, candidate.Center) > product + 1e-9)
                {
                    double lowerBound = 0, upperBound = 1;
                    // 64 halvings narrow the interval below double precision.
                    for (var iteration = 0; iteration < 64; iteration++)
                    {
                        var middle = (lowerBound + upperBound) / 2;
                        var at = AlongEdge(middle);
                        if (grade * Distance(previous.Center, at.Center) > product) upperBound = middle; else lowerBound = middle;
                    }
                    fraction = (lowerBound + upperBound) / 2;
                    var exactSection = AlongEdge(fraction);
                    road.Add(exactSection); target = corner;
                    // A crossing between two different input corners is marked exact; the vertex
                    // for it is inserted after the loop, and this corner's points are left as they
                    // were.
                    exact = previousCorner != corner;
                    if (exact) break;
                    elevated.Add(exactSection.Inner); elevatedOuter.Add(exactSection.Outer); elevatedOuter.Add(exactSection.Inner);
                    // Inside one corner's fan, the rest of the fan is kept at the level after the
                    // exact section.
                    for (var i = face; i < nodes[corner].Count; i++) { var point = nodes[corner][i].At(level); elevated.Add(point); elevatedOuter.Add(point); }
                    break;
                }
                // Bisects for the largest rise that the horizontal distance to the resulting
                // section can support at the grade.
                double low = 0, high = product;
                for (var iteration = 0; iteration < 64; iteration++)
                {
                    var middle = (low + high) / 2; var at = AtNode(previous.Inner.Z + sign * middle);
                    if (middle <= grade * Distance(previous.Center, at.Center)) low = middle; else high = middle;
                }
                var section = AtNode(previous.Inner.Z + sign * (low + high) / 2);
                // Throws when the section ends up beyond the terrain vertex in the working
                // direction, meaning the road would meet terrain before reaching its level.
                if (sign * (section.Inner.Z - input.Vertices[corner].Z) < -1e-6) throw new ArgumentException("La pista alcanza un tramo del terreno antes de llegar a su cota. Cambie el inicio, el sentido o la pendiente de pista.", nameof(input));
                // Sections that do not move are skipped, so the road list has no duplicates.
                if (Distance(previous.Center, section.Center) > 1e-6) { road.Add(section); elevated.Add(section.Inner); elevatedOuter.Add(section.Outer); }
                previousNode = node; previousCorner = corner;
                if (spatial) previousAlong = stationAt[(corner, face)];
                // The level was reached exactly at this node, so the remaining fan nodes stay at
                // the level.
                if (Math.Abs(section.Inner.Z - level) <= 1e-8)
                {
                    target = corner; fraction = 1; elevatedOuter.Add(section.Inner);
                    for (var next = face + 1; next < nodes[corner].Count; next++) { var point = nodes[corner][next].At(level); elevated.Add(point); elevatedOuter.Add(point); }
                    break;
                }
            }
            // Corners where no section was added keep the points computed earlier.
            if (elevated.Count > 0) { innerPoints[corner] = elevated; outerPoints[corner] = elevatedOuter; }
        }
        if (target < 0) throw new ArgumentException("La línea no tiene recorrido suficiente para alcanzar la siguiente berma con el ancho y la pendiente de pista indicados.", nameof(input));
        var last = road[^1];
        // The front section swaps the last section's outer and inner points.
        var front = new AccessRoadSection(last.Outer, last.Inner, p.Side, p.AccessRoadSide);
        var inputPoints = input.Vertices.ToList(); var inner = innerPoints.ToList(); var outer = outerPoints.ToList();
        if (exact)
        {
            // target is always past the portal index here, so target − 1 is a valid vertex.
            var split = Lerp(input.Vertices[target - 1], input.Vertices[target], fraction);
            if (sign * (level - split.Z) < -1e-6) throw new ArgumentException("El terreno cruza la pista por encima de su perfil de generación.", nameof(input));
            // Throws when the terrain at the inserted point lies beyond the level.
            inputPoints.Insert(target, split); inner.Insert(target, [last.Inner]); outer.Insert(target, [last.Outer, last.Inner]);
        }
        var result = new OrderedPolyline3D(inputPoints, input.IsClosed, portal);
        var connector = new bool[inputPoints.Count];
        // Inserting at target shifts every later index by one, including the outer portal index.
        var start = exact && outerIndex >= target ? outerIndex + 1 : outerIndex;
        // Marks the corners from the outer portal to target cyclically; with 10 vertices, start 8
        // and target 1 it marks 8, 9, 0 and 1.
        for (var i = start; i != (target + 1) % connector.Length; i = (i + 1) % connector.Length) connector[i] = true;
        var innerSource = inner.ToArray(); var outerSource = outer.ToArray();
        var innerLimits = VariableElevationOffsetEngine.ResolveRoadFloor(result, innerSource, outerSource,
            connector, level, portal.Inner.Z, p, localSide, token);
        var flattenedInner = Flatten(innerSource, input.IsClosed, null);
        // Only the outer side receives the front section when flattening.
        var flattened = Flatten(outerSource, input.IsClosed, front);
        var crest = VariableElevationOffsetEngine.Offset(flattened.Polyline, level, p.FaceSlopeDegrees, localSide,
            p.VerticalDirection, null, token, true, p, portal.Inner.Z);
        var crestResult = new OrderedPolyline3D(crest.Polyline.Vertices, input.IsClosed, front);
        // These calls throw if the crest offset no longer contains both front points as vertices.
        Find(crestResult, front.Outer); Find(crestResult, front.Inner);
        return new(result, flattenedInner.Polyline, crestResult, flattenedInner.Corners, road, crest.Input, crest.Corners)
        { CrestSource = flattened.Polyline, InnerDesignLimits = innerLimits, CrestDesignLimits = crest.DesignLimits };
    }

    /// <summary>
    /// Returns the first vertex whose Distance and Z difference to point are both within 1e-6, and
    /// throws when there is none.
    /// </summary>
    internal static int Find(OrderedPolyline3D input, Point3D point)
    {
        for (var i = 0; i < input.Count; i++) if (Distance(input.Vertices[i], point) <= 1e-6 && Math.Abs(input.Vertices[i].Z - point.Z) <= 1e-6) return i;
        throw new ArgumentException("La sección de continuación de la pista no está en la línea final.", nameof(input));
    }
}
