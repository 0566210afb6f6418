// A small stand-in for the outside library CDT (constrained Delaunay triangulation): the value types,
// options and exception that 001 DalleTo uses.
namespace CDT
{
    /// <summary>A 2D point.</summary>
    public readonly record struct V2d<T>(T X, T Y);

    /// <summary>An undirected edge between two vertex indices: (a, b) equals (b, a).</summary>
    public readonly record struct Edge
    {
        public Edge(int a, int b)
        {
            V1 = Math.Min(a, b);
            V2 = Math.Max(a, b);
        }
        public int V1 { get; }
        public int V2 { get; }
    }

    /// <summary>A triangle given by three vertex indices in counter-clockwise order.</summary>
    public readonly record struct Triangle(int V0, int V1, int V2);

    /// <summary>Auto inserts the vertices in a spatially sorted order; indices keep the input order.</summary>
    public enum VertexInsertionOrder { Auto }

    /// <summary>Snap splits crossing constraint edges at a new vertex at their crossing.</summary>
    public enum IntersectingConstraintEdges { Snap }

    /// <summary>Thrown when the vertex made at a constraint crossing cannot split the crossed edges.</summary>
    public sealed class InvalidEdgeSplitVertexException : Exception
    {
        public InvalidEdgeSplitVertexException(string message) : base(message) { }
    }
}

namespace System.Collections.Generic
{
    // Part of the CDT stand-in: .NET Framework 4.8 lacks this interface, which Triangulation.FixedEdges returns.
    /// <summary>A read-only set.</summary>
    public interface IReadOnlySet<T> : IReadOnlyCollection<T>
    {
        bool Contains(T item);
    }
}
