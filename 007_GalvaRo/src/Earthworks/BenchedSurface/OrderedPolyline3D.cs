/*
 * Holds an immutable, ordered list of 3D vertices with a closed flag and an optional access-road
 * section. Reversal, rotation and copying each return a new instance and leave this one unchanged.
 */
namespace GalvaRo.Earthworks.BenchedSurface;

using System;
using System.Collections.Generic;
using System.Linq;
using GarmeRen;

/// <summary>Closed or open 3D polyline with explicit vertex order.</summary>
public sealed class OrderedPolyline3D
{
    public IReadOnlyList<Point3D> Vertices { get; }
    public bool IsClosed { get; }
    public AccessRoadSection? AccessRoadSection { get; }
    public int Count => Vertices.Count;
    /// <summary>
    /// A closed loop has one edge per vertex, including the wrap-around edge, so 4 vertices give 4
    /// edges. An open line with 4 vertices gives 3 edges, and an empty open line gives 0 rather
    /// than -1.
    /// </summary>
    public int EdgeCount => IsClosed ? Count : Math.Max(0, Count - 1);

    public OrderedPolyline3D() : this(Array.Empty<Point3D>(), false) { }
    public OrderedPolyline3D(IEnumerable<Point3D> vertices, bool isClosed = false) : this(vertices, isClosed, null) { }
    public OrderedPolyline3D(IEnumerable<Point3D> vertices, bool isClosed, AccessRoadSection? accessRoadSection)
    {
        ArgumentNullException.ThrowIfNull(vertices);
        // The source sequence is enumerated once into a new array, so later changes to the
        // caller's collection do not reach Vertices.
        Vertices = Array.AsReadOnly(vertices.ToArray());
        IsClosed = isClosed;
        AccessRoadSection = accessRoadSection;
    }

    public OrderedPolyline3D Clone() => new(Vertices, IsClosed, AccessRoadSection);
    /// <summary>
    /// For a closed line, vertex 0 stays first and the rest are reversed, so the start point is
    /// kept while direction flips: [A,B,C,D] becomes [A,D,C,B]. An open line is fully reversed:
    /// [A,B,C] becomes [C,B,A].
    /// </summary>
    public OrderedPolyline3D Reversed()
        => new(IsClosed && Count > 0 ? Vertices.Take(1).Concat(Vertices.Skip(1).Reverse()) : Vertices.Reverse(), IsClosed, AccessRoadSection);
    /// <summary>
    /// Makes vertex index the new start while keeping the cyclic order: index 2 on [A,B,C,D] gives
    /// [C,D,A,B].
    /// </summary>
    public OrderedPolyline3D RotateToVertex(int index)
    {
        if (!IsClosed) throw new InvalidOperationException("Solo se pueden rotar líneas cerradas.");
        if (index < 0 || index >= Count) throw new ArgumentOutOfRangeException(nameof(index));
        return new(Vertices.Skip(index).Concat(Vertices.Take(index)), true, AccessRoadSection);
    }
    /// <summary>
    /// Checks only the index range, not whether the line is closed.
    /// </summary>
    public bool CanStartAt(int index) => index >= 0 && index < Count;
}
