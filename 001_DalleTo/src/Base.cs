/*
 * Holds the plain geometry types. Points are immutable coordinates. Vertices add a settable label
 * and an ID that only code in this assembly can set. Segments join two vertex references under a
 * fixed label, and faces name three vertex IDs. A mesh bundles the three lists. Segment and Face
 * hand out their corners by position (0–1 and 0–2) and throw ArgumentOutOfRangeException for any
 * other index.
 */
using CDT;

namespace DalleTo
{
    public class Point
    {
        public Point(double x, double y)
        {
            X = x;
            Y = y;
        }
        public double X { get; }
        public double Y { get; }
    }
    public class Vertex : Point
    {
        public Vertex(double x, double y) : base(x, y) { }
        public int ID { get; internal set; }
        public int Label { get; set; }
    }

    public sealed class Segment
    {
        private Vertex start, end;
        public Segment(Vertex first, Vertex second, int label = 0)
        {
            start = first;
            end = second;
            Label = label;
        }
        public int Label { get; }
        public Vertex GetVertex(int index)
        {
            switch (index)
            {
                case 0: return start;
                case 1: return end;
                default: throw new ArgumentOutOfRangeException(nameof(index));
            }
        }
    }

    /// <summary>
    /// Holds IDs rather than vertex references, and as a record struct it compares by value in
    /// order, so (1,2,3) and (2,3,1) are unequal.
    /// </summary>
    public readonly record struct Face(int A, int B, int C)
    {
        public int GetVertexID(int index)
        {
            switch (index)
            {
                case 0: return A;
                case 1: return B;
                case 2: return C;
                default: throw new ArgumentOutOfRangeException(nameof(index));
            }
        }
    }

    public sealed record Mesh(IReadOnlyList<Vertex> Vertices, IReadOnlyList<Face> Triangles, IReadOnlyList<Segment> Segments);
}
