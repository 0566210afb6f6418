/*
 * Keeps all surface segments in one list, with each group as a StartIndex/Count range over it and
 * each segment tagged with its GroupIndex. Adding appends to the list and grows the range.
 * GetSegmentsOfGroup reads the range when IsGroupContiguous confirms it and otherwise scans the
 * whole list. ReplaceSegmentsOfGroup splices one contiguous group in place. ReplaceSegmentGroups
 * rebuilds the list in group order, and NormalizeSegmentGroups uses it to repair drifted ranges.
 */
using System.Drawing;
using System.Runtime.InteropServices;

namespace GarmeRen;

public class SurfaceManager
{
    public List<SurfaceGroup> Groups { get; set; }

    /// <summary>todos los segmentos de todos los grupos, en una lista contigua.</summary>
    public List<SurfaceSegment> Segments { get; set; }
    public int DefaultColor { get; set; } = Color.Blue.ToArgb();

    public SurfaceManager()
    {
        Groups = new List<SurfaceGroup>();
        Segments = new List<SurfaceSegment>();
    }

    public int GroupCount => Groups.Count;
    public int SegmentCount => Segments.Count;

    public void EnsureSegmentCapacity(int dimension)
    {
        int curCap = Segments.Capacity;
        int used = Segments.Count;
        int curFree = curCap - used;
        // Asks for the shortfall plus 10% of the final count plus 2: capacity 100, used 90 and
        // dimension 50 give 50 - 10 + 14 + 2 = 56, so capacity becomes 156. With enough free room
        // the value is negative and nothing changes.
        int reqFree = dimension - curFree + (int)((used + dimension) * 0.1) + 2;
        if (reqFree < 0) reqFree = 0;
        if (reqFree == 0) return;

        Segments.Capacity = Math.Max(curCap, curCap + reqFree);
    }

    public int AddGroup(string nombre, long tag = 0)
    {
        // Unlike SurfaceGroup's own defaults, groups made here are sections with RenderFlag set
        // and take the manager's DefaultColor.
        var group = new SurfaceGroup
        {
            TagNum = tag,
            Active = true,
            Visible = true,
            Name = nombre,
            ColorArgb = DefaultColor,
            LineType = 0,
            LineWidth = 1,
            Is2D = false,
            Cota2D = 0f,
            IsSection = true,
            RenderFlag = true,
            StartIndex = SegmentCount,
            Count = 0,
        };

        Groups.Add(group);
        return Groups.Count - 1;
    }

    public int AddSegmentToGroup(int groupIndex, SurfaceSegment segment)
    {
        segment.GroupIndex = groupIndex;
        int segIndex = Segments.Count;
        Segments.Add(segment);

        var group = Groups[groupIndex];
        // Only the first segment moves StartIndex; later ones grow Count, so the range stays exact
        // only while a group's segments are added back to back.
        if (group.Count == 0) group.StartIndex = segIndex;
        group.Count++;
        return segIndex;
    }

    public IEnumerable<SurfaceSegment> GetSegmentsOfGroup(int groupIndex)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count) yield break;
        var group = Groups[groupIndex];
        if (group == null || group.Count <= 0) yield break;
        // The fallback scan yields the group's segments in list order, wherever they sit.
        if (!IsGroupContiguous(groupIndex))
        {
            foreach (var segment in Segments)
                if (segment.GroupIndex == groupIndex)
                    yield return segment;
            yield break;
        }

        int startIndex = group.StartIndex;
        int count = group.Count;
        int lastIndexExclusive = startIndex + count;

        if (startIndex < 0) yield break;


        if (lastIndexExclusive > Segments.Count)
            lastIndexExclusive = Segments.Count;

        for (int i = startIndex; i < lastIndexExclusive; i++)
        {
            var seg = Segments[i];
            if (seg.GroupIndex == groupIndex)
                yield return seg;
        }
    }

    /// <summary>
    /// Splices the group's range in place, then shifts the StartIndex of every group whose range
    /// starts after it by the size change. A group that is not contiguous is replaced by rebuilding
    /// the whole list instead.
    /// </summary>
    public void ReplaceSegmentsOfGroup(int groupIndex, IEnumerable<SurfaceSegment> segments)
    {
        var group = Groups[groupIndex];
        var replacement = segments.ToArray();
        int start = group.StartIndex, oldCount = group.Count;
        if (start < 0 || start + oldCount > Segments.Count)
            throw new System.InvalidOperationException("Rango de segmentos de superficie no válido.");
        if (!IsGroupContiguous(groupIndex))
        {
            ReplaceSegmentGroups(new Dictionary<int, SurfaceSegment[]> { [groupIndex] = replacement });
            return;
        }
        // Stamping the group index keeps the new segments inside the group for IsGroupContiguous
        // and GetSegmentsOfGroup.
        for (int i = 0; i < replacement.Length; i++)
        {
            replacement[i].GroupIndex = groupIndex;
        }

        // checked raises OverflowException if the new count exceeds int, before the list is
        // changed.
        Segments.EnsureCapacity(checked(Segments.Count - oldCount + replacement.Length));
        Segments.RemoveRange(start, oldCount);
        Segments.InsertRange(start, replacement);
        int delta = replacement.Length - oldCount;
        for (int i = 0; i < Groups.Count; i++)
            if (i != groupIndex && Groups[i].StartIndex >= start + oldCount)
                Groups[i].StartIndex += delta;
        group.Count = replacement.Length;
    }

    /// <summary>Checks whether all segments with <paramref name="groupIndex"/> are contiguous.</summary>
    public bool IsGroupContiguous(int groupIndex)
    {
        var group = Groups[groupIndex];
        // Comparing StartIndex with Segments.Count - Count avoids overflowing StartIndex + Count;
        // an empty group with an in-bounds start counts as contiguous.
        if (group.StartIndex < 0 || group.Count < 0 || group.StartIndex > Segments.Count - group.Count) return false;
        for (int i = group.StartIndex; i < group.StartIndex + group.Count; i++)
            if (Segments[i].GroupIndex != groupIndex) return false;
        return true;
    }

    /// <summary>Replaces each group once, reallocating only at the boundaries of edited groups.</summary>
    public void ReplaceSegmentGroups(IReadOnlyDictionary<int, SurfaceSegment[]> replacements)
    {
        var oldCounts = new int[Groups.Count];
        foreach (var other in Segments)
        {
            // Counts come from the segments' own tags, not from group Count, and any stray tag
            // aborts before anything is changed.
            if (other.GroupIndex < 0 || other.GroupIndex >= Groups.Count) throw new ArgumentException("InvalidGroupLayout");
            oldCounts[other.GroupIndex]++;
        }
        foreach (var replacement in replacements)
        {
            if (replacement.Key < 0 || replacement.Key >= Groups.Count) throw new ArgumentException("InvalidGroupLayout");
            oldCounts[replacement.Key] = replacement.Value.Length;
        }

        var starts = new int[Groups.Count];
        int total = 0;
        // Starts are running totals in group-index order: counts 3, 0, 2 give starts 0, 3, 3 and a
        // total of 5.
        for (int i = 0; i < Groups.Count; i++)
        {
            starts[i] = total;
            total = checked(total + oldCounts[i]);
        }
        var updated = new List<SurfaceSegment>(total);
        // The list is sized up front and filled through a span; the counts make sure each slot is
        // written exactly once.
        CollectionsMarshal.SetCount(updated, total);
        var output = CollectionsMarshal.AsSpan(updated);
        var position = (int[])starts.Clone();
        foreach (var other in Segments)
            if (!replacements.ContainsKey(other.GroupIndex)) output[position[other.GroupIndex]++] = other;
        foreach (var replacement in replacements)
            foreach (var segment in replacement.Value)
            {
                // with copies each segment, so the caller's arrays are not retagged.
                output[position[replacement.Key]++] = segment with { GroupIndex = replacement.Key };
            }

        Segments = updated;
        for (int i = 0; i < Groups.Count; i++)
        {
            Groups[i].StartIndex = starts[i];
            Groups[i].Count = oldCounts[i];
        }
    }

    /// <summary>Restores contiguous storage when group counts do not match the segment list.</summary>
    public void NormalizeSegmentGroups()
    {
        var expected = Groups.Sum(g => g.Count);
        // An empty replacement set keeps every segment and only regroups the segments by
        // GroupIndex.
        if (expected != Segments.Count || Enumerable.Range(0, Groups.Count).Any(i => !IsGroupContiguous(i)))
            ReplaceSegmentGroups(new Dictionary<int, SurfaceSegment[]>());
    }
}
