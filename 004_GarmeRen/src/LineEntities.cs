/*
 * Stores polylines as groups over one shared list of segments. Each LineGroup names a range
 * (StartIndex, Count) in that list, and each segment's GroupIndex confirms which group it belongs
 * to. LineManager appends groups and segments, reads a group's range, can rebuild the whole list
 * with one group's segments replaced, and can arrange a group's segments into a continuous open or
 * closed chain. LineGroupCollection presents the groups to the tree through
 * IEntityGroupCollection.
 */
namespace GarmeRen;

public sealed class BenchedSurfaceContinuationState
{
    public Point3D? RoadOuter { get; set; }
    public Point3D? RoadInner { get; set; }
    public string GeometryHash { get; set; } = string.Empty;
    public int GenerationSide { get; set; } = -1;
    public int RoadSide { get; set; } = -1;
}

public class LineGroup : IEntityGroup
{
    public bool Active { get; set; } = true;
    public bool Visible { get; set; } = true;
    public string Name { get; set; } = "";

    public int StartIndex { get; set; } = 0;
    public int Count { get; set; } = 0;
    public bool Deleted { get; set; }
    public string BenchedSurfaceId { get; set; } = string.Empty;
    public BenchedSurfaceContinuationState? BenchedContinuation { get; set; }

    public int LineType { get; set; } = 0;
    public int ColorArgb { get; set; } = System.Drawing.Color.Red.ToArgb();
    public int LineWidth { get; set; } = 1;

    public int FillMode { get; set; } = 1;
    public int FillColorArgb { get; set; } = System.Drawing.Color.LightGray.ToArgb();
    public int FillOpacityPercent { get; set; } = 100;

    public string BitmapName { get; set; } = "";

    public double ZIncrement { get; set; } = 0;
    public bool Closed { get; set; }

    public bool IsSection { get; set; } = false;
    public int Order { get; set; } = 0;

    public bool HasText { get; set; } = false;
    public bool HasNetText { get; set; } = false;
    public bool MarkedForDelete { get; set; } = false;

    /// <summary>
    /// Resets out-of-range values to defaults instead of rejecting them: LineType 7 becomes 0,
    /// FillMode 9 becomes 1, and FillOpacityPercent 0 becomes 100. LineWidth is raised to at least
    /// 1, and negative Count or StartIndex become 0.
    /// </summary>
    public void Normalize()
    {
        if (Name == null) Name = string.Empty;
        if (BitmapName == null) BitmapName = string.Empty;
        if (LineWidth < 1) LineWidth = 1;
        if (LineType < 0 || LineType > 6) LineType = 0;
        if (FillMode < 0 || FillMode > 8) FillMode = 1;
        if (FillOpacityPercent < 1 || FillOpacityPercent > 100) FillOpacityPercent = 100;
        if (Count < 0) Count = 0;
        if (StartIndex < 0) StartIndex = 0;
    }
}

// Colección visible para el árbol
public class LineGroupCollection : IEntityGroupCollection
{
    private readonly LineManager _manager;

    public LineGroupCollection(LineManager manager)
    {
        _manager = manager;
    }

    /// <summary>
    /// A new list is built on every read, so adding to or removing from it leaves the manager's
    /// Groups unchanged. The LineGroup objects in it are the same instances.
    /// </summary>
    public IList<IEntityGroup> Groups => _manager.Groups.Cast<IEntityGroup>().ToList();
}


public class LineManager {
    /// <summary>
    /// A group's segments are valid only as the range StartIndex..StartIndex+Count in Segments,
    /// filtered by each segment's GroupIndex.
    /// </summary>
    public List<LineGroup> Groups { get; set; }
    public List<LineSegment> Segments { get; set; }
    public bool FillIgual { get; set; } = false;
    public int DefaultLineType { get; set; } = 0;
    public int DefaultFillColor { get; set; } = System.Drawing.Color.LightGray.ToArgb();
    public int DefaultFillMode { get; set; } = 1;
    public int DefaultLineColor { get; set; } = System.Drawing.Color.Red.ToArgb();
    public int DefaultLineWidth { get; set; } = 1;
    public string DefaultBitmap { get; set; } = "";
    public int DefaultFillOpacityPercent { get; set; } = 100;

    public LineManager() {
        Groups = new List<LineGroup>();
        Segments = new List<LineSegment>();
    }

    public int GroupCount => Groups.Count;
    public int SegmentCount => Segments.Count;

    /// <summary>
    /// Returns a materialized list, or an empty one when the index is out of range, so callers can
    /// modify it without touching Segments.
    /// </summary>
    public List<LineSegment> GetSegmentsSnapshot(int groupIndex) {
        if (groupIndex < 0 || groupIndex >= Groups.Count) {
            return new List<LineSegment>();
        }

        return GetSegmentsOfGroup(groupIndex).ToList();
    }

    /// <summary>
    /// Returns false with an error code and an empty result when the group is invalid, has no
    /// segments, is not continuous, or has too few vertices to close. Otherwise it returns the
    /// ordered chain, adjusted so it is closed or open as requested. Segments is not modified; the
    /// caller writes the result back, for example with ReplaceSegmentsOfGroup.
    /// </summary>
    public bool TryBuildSegmentsForClosedState(
        int groupIndex,
        bool closed,
        out List<LineSegment> result,
        out LineGeometryValidationError validationError,
        double tolerance = 0.000001)
    {
        result = new List<LineSegment>();
        validationError = LineGeometryValidationError.None;

        if (groupIndex < 0 || groupIndex >= Groups.Count) {
            validationError = LineGeometryValidationError.InvalidGroup;
            return false;
        }

        List<LineSegment> source = GetSegmentsSnapshot(groupIndex);
        if (source.Count == 0) {
            validationError = LineGeometryValidationError.NoSegments;
            return false;
        }

        List<LineSegment> ordered;
        if (!TryOrderContinuousSegments(source, out ordered, out validationError, tolerance)) {
            return false;
        }

        int distinctVertices = CountDistinctVertices(ordered, tolerance);
        // A closed shape needs three distinct points. A->B followed by B->A has only 2 and is
        // rejected.
        if (closed && distinctVertices < 3) {
            validationError = LineGeometryValidationError.NotEnoughVertices;
            return false;
        }

        // If the chain A->B, B->C does not end where it starts, a closing segment C->A is appended
        // with the group's color, type and width and no text.
        if (closed) {
            Point3D first = ordered.First().StartPoint;
            Point3D last = ordered.Last().EndPoint;
            if (!PointsEqual(first, last, tolerance)) {
                LineGroup group = Groups[groupIndex];
                LineSegment closingSegment = new LineSegment(){
                    StartPoint = last,
                    EndPoint = first,
                    GroupIndex = groupIndex,
                    ColorArgb = group.ColorArgb,
                    LineType = group.LineType,
                    LineWidth = group.LineWidth,
                    HasText = false,
                    HasNetText = false,
                    Text = string.Empty,
                    Text2 = string.Empty
                };
                ordered.Add(closingSegment);
            }
        } else if (ordered.Count > 1) {
            Point3D first = ordered.First().StartPoint;
            Point3D last = ordered.Last().EndPoint;
            if (PointsEqual(first, last, tolerance)) {
                ordered.RemoveAt(ordered.Count - 1);
            }
        }

        result = ordered;
        return true;
    }

    /// <summary>
    /// Rebuilds Segments so that every group is contiguous in group order, using replacement for
    /// one group. StartIndex, Count and each segment's GroupIndex are rewritten. Segments outside
    /// any group's range, or whose GroupIndex does not match, are not carried over.
    /// </summary>
    public void ReplaceSegmentsOfGroup(int groupIndex, IEnumerable<LineSegment> replacement) {
        if (groupIndex < 0 || groupIndex >= Groups.Count) {
            throw new ArgumentOutOfRangeException(nameof(groupIndex));
        }

        if (replacement == null) {
            throw new ArgumentNullException(nameof(replacement));
        }

        // Every group's segments must be captured before Segments.Clear(), because the old ranges
        // point into the list being cleared.
        List<List<LineSegment>> perGroup = new List<List<LineSegment>>();
        for (int i = 0; i < Groups.Count; i++) {
            if (i == groupIndex) {
                perGroup.Add(replacement.ToList());
            }
            else {
                perGroup.Add(GetSegmentsSnapshot(i));
            }
        }

        Segments.Clear();
        for (int g = 0; g < Groups.Count; g++) {
            LineGroup group = Groups[g];
            // Empty groups also get StartIndex set to the current end, so their ranges stay in
            // order.
            group.StartIndex = Segments.Count;

            List<LineSegment> seg = perGroup[g];
            foreach (LineSegment item in seg) {
                LineSegment updated = item;
                updated.GroupIndex = g;
                Segments.Add(updated);
            }

            group.Count = seg.Count;
        }
    }

    /// <summary>
    /// Keeps the source order and only flips segments so that each one starts where the previous
    /// one ends. It does not search for a matching neighbour, so segments listed out of sequence
    /// give Discontinuous.
    /// </summary>
    private static bool TryOrderContinuousSegments(
        IList<LineSegment> source,
        out List<LineSegment> ordered,
        out LineGeometryValidationError validationError,
        double tolerance)
    {
        ordered = new List<LineSegment>();
        validationError = LineGeometryValidationError.None;

        if (source == null || source.Count == 0) {
            validationError = LineGeometryValidationError.NoSegments;
            return false;
        }

        foreach (LineSegment segment in source) {
            if (PointsEqual(segment.StartPoint, segment.EndPoint, tolerance)) {
                validationError = LineGeometryValidationError.ZeroLengthSegment;
                return false;
            }
        }

        LineSegment current = source[0];
        if (source.Count > 1) {
            LineSegment next = source[1];
            // The first segment is flipped only when its end touches neither end of the second
            // segment but its start does. For example, B->A followed by B->C becomes A->B.
            bool reverseFirst =
                (PointsEqual(current.EndPoint, next.StartPoint, tolerance) || PointsEqual(current.EndPoint, next.EndPoint, tolerance)) == false &&
                (PointsEqual(current.StartPoint, next.StartPoint, tolerance) || PointsEqual(current.StartPoint, next.EndPoint, tolerance));

            if (reverseFirst) {
                current = ReverseSegment(current);
            }
        }

        ordered.Add(current);

        for (int i = 1; i < source.Count; i++) {
            LineSegment candidate = source[i];
            Point3D currentEnd = ordered.Last().EndPoint;

            if (PointsEqual(currentEnd, candidate.StartPoint, tolerance)) {
                ordered.Add(candidate);
                continue;
            }

            if (PointsEqual(currentEnd, candidate.EndPoint, tolerance)) {
                ordered.Add(ReverseSegment(candidate));
                continue;
            }

            // The partial chain is cleared so a failed call always hands back an empty list.
            validationError = LineGeometryValidationError.Discontinuous;
            ordered.Clear();
            return false;
        }

        return true;
    }

    private static LineSegment ReverseSegment(LineSegment segment) {
        Point3D start = segment.StartPoint;
        segment.StartPoint = segment.EndPoint;
        segment.EndPoint = start;
        return segment;
    }

    /// <summary>
    /// Deduplicates by pairwise tolerance comparison, which is quadratic in the number of segments.
    /// </summary>
    private static int CountDistinctVertices(IList<LineSegment> segments, double tolerance) {
        List<Point3D> points = new List<Point3D>();

        foreach (LineSegment segment in segments) {
            AddPointIfMissing(points, segment.StartPoint, tolerance);
            AddPointIfMissing(points, segment.EndPoint, tolerance);
        }

        return points.Count;
    }

    private static void AddPointIfMissing(List<Point3D> points, Point3D point, double tolerance) {
        for (int i = 0; i < points.Count; i++) {
            if (PointsEqual(points[i], point, tolerance)) {
                return;
            }
        }

        points.Add(point);
    }

    /// <summary>
    /// Each axis is compared separately, so two points are equal when they lie inside a cube of
    /// half-width tolerance, not a sphere.
    /// </summary>
    private static bool PointsEqual(Point3D first, Point3D second, double tolerance) {
        return Math.Abs(first.X - second.X) <= tolerance &&
               Math.Abs(first.Y - second.Y) <= tolerance &&
               Math.Abs(first.Z - second.Z) <= tolerance;
    }


    /// <summary>
    /// Grows only when the spare room is not more than dimension+500. With capacity 1000, count 900
    /// and dimension 50, the spare 100 is at most 550, so capacity becomes max(1000, 900+550) =
    /// 1450.
    /// </summary>
    public void EnsureSegmentCapacity(int dimension) {
        int capacity = Segments.Capacity;
        int size = Segments.Count;
        if (capacity - size > dimension + 500)
            return;

        int newCapacity = Math.Max(capacity, size + dimension + 500);
        Segments.Capacity = newCapacity;
    }

    /// <summary>
    /// The new group starts empty at the end of Segments, with a 1-based Order. It takes the
    /// manager's defaults, and Normalize then corrects any out-of-range default.
    /// </summary>
    public int AddGroup(string nombre) {
        var g = new LineGroup {
            Name = nombre ?? string.Empty,
            Active = true,
            Visible = true,
            Deleted = false,
            MarkedForDelete = false,
            IsSection = true,
            HasText = false,
            HasNetText = false,
            Order = Groups.Count + 1,
            StartIndex = SegmentCount,
            Count = 0,
            Closed = false,
            LineWidth = Math.Max(1, DefaultLineWidth),
            LineType = DefaultLineType,
            ColorArgb = DefaultLineColor,
            FillColorArgb = DefaultFillColor,
            FillMode = DefaultFillMode,
            FillOpacityPercent = DefaultFillOpacityPercent,
            BitmapName = DefaultBitmap ?? string.Empty
        };
        g.Normalize();

        Groups.Add(g);
        return Groups.Count - 1;
    }

    public void NormalizeGroups()
    {
        foreach (LineGroup g in Groups)
        {
            if (g != null) g.Normalize();
        }
    }

    /// <summary>
    /// The segment always goes to the end of Segments. StartIndex moves only when the group is
    /// empty, and Count always grows by one. If another group appended in between, the range
    /// includes foreign segments, which GetSegmentsOfGroup skips by checking GroupIndex.
    /// </summary>
    public int AddSegmentToGroup(int groupIndex, LineSegment segment) {
        segment.GroupIndex = groupIndex;

        int newIndex = Segments.Count;
        Segments.Add(segment);

        var g = Groups[groupIndex];
        if (g.Count == 0) {
            g.StartIndex = newIndex;
        }
        g.Count++;

        return newIndex;
    }

    /// <summary>
    /// Lazy sequence over the group's range, clipped to the list length. With StartIndex 10, Count
    /// 5 and 12 segments, only indices 10 and 11 are read.
    /// </summary>
    public IEnumerable<LineSegment> GetSegmentsOfGroup(int groupIndex) {
        if (groupIndex < 0 || groupIndex >= Groups.Count)
            yield break;

        var g = Groups[groupIndex];
        if (g == null || g.Count <= 0) yield break;

        int start = g.StartIndex;
        int lastIndexExclusive = Math.Min(Segments.Count, start + g.Count);
        if (start < 0 || start >= Segments.Count)
            yield break;

        for (int i = start; i < lastIndexExclusive; i++) {
            var s = Segments[i];

            if (s.GroupIndex == groupIndex) {
                yield return s;
            }
        }
    }
}
