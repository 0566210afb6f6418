/*
 * Stores points in one list, with PointGroup ranges (StartIndex, Count) marking each group's
 * points, and derives how each point is drawn. PointDisplay picks a value per point, either a
 * field from Values or the older DataValue, and computes a group's min/max for that field, a
 * point's size and its label text. Statistics must run on a group's points before Size, because
 * Size reads the minimum, maximum and flag that Statistics stores on the group. PointsManager
 * appends groups and points, and PointGroupCollection exposes the groups to the tree.
 */
namespace GarmeRen;

using System.Drawing;

// Campo editable por el usuario del archivo: el count y el orden de éstos son fijos
// para todo el puntero.
public sealed class PointFieldDef
{
    public int Index { get; set; }
    public string Name { get; set; } = string.Empty;
}

public static class PointDisplay
{
    /// <summary>
    /// Matches ColorFieldName against Fields ignoring case and returns that field's Index property,
    /// not its position in the list. It returns -1 when no field matches, which makes Value fall
    /// back to DataValue.
    /// </summary>
    public static int FieldIndex(PointGroup group) => group.Fields
        .FirstOrDefault(f => string.Equals(f.Name, group.ColorFieldName, StringComparison.OrdinalIgnoreCase))?.Index ?? -1;

    /// <summary>
    /// A negative index uses DataValue, but only when HasData is set. Otherwise Values[index] is
    /// used when the array exists and is long enough. NaN and infinities become null, like missing
    /// values.
    /// </summary>
    public static double? Value(PointEntity point, int index)
    {
        double? value = index < 0
            ? point.HasData ? point.DataValue : null
            : point.Values != null && index < point.Values.Length ? point.Values[index] : null;
        return value is { } v && double.IsFinite(v) ? v : null;
    }

    /// <summary>
    /// When no point has a finite value, min stays +infinity, so the flag is false and both bounds
    /// are 0. HasData is still true when Fields is not empty. The float copies are clamped first,
    /// so a double outside the float range does not become an infinity.
    /// </summary>
    public static void Statistics(PointGroup group, IEnumerable<PointEntity> points)
    {
        var index = FieldIndex(group);
        var min = double.PositiveInfinity;
        var max = double.NegativeInfinity;
        foreach (var point in points)
            if (Value(point, index) is { } value)
            {
                min = Math.Min(min, value);
                max = Math.Max(max, value);
            }

        group.ColorFieldHasStatistics = double.IsFinite(min);
        group.ColorFieldMinimum = group.ColorFieldHasStatistics ? min : 0;
        group.ColorFieldMaximum = group.ColorFieldHasStatistics ? max : 0;
        group.HasData = group.Fields.Count > 0 || group.ColorFieldHasStatistics;
        group.DataMin = (float)Math.Clamp(group.ColorFieldMinimum, float.MinValue, float.MaxValue);
        group.DataMax = (float)Math.Clamp(group.ColorFieldMaximum, float.MinValue, float.MaxValue);
    }

    public static double Size(PointGroup group, double? value)
    {
        // Fixed size: PointSize, or 3 when it is not positive, limited to 1..128.
        if (!group.ScaleSizeByValue) return Math.Clamp(group.PointSize > 0 ? group.PointSize : 3, 1, 128);
        var minimum = Math.Clamp(group.MinimumPointSize, 1, 128);
        // The maximum is clamped to at least the minimum, so the interpolation below never
        // decreases.
        var maximum = Math.Clamp(group.MaximumPointSize, minimum, 128);
        var ratio = 0d;
        if (value is { } v && group.ColorFieldHasStatistics)
            ratio = group.ColorFieldMaximum > group.ColorFieldMinimum
                ? Math.Clamp((v / 2 - group.ColorFieldMinimum / 2) / (group.ColorFieldMaximum / 2 - group.ColorFieldMinimum / 2), 0, 1)
                : .5;
        return minimum + (maximum - minimum) * ratio;
    }

    public static string Label(PointGroup group, PointEntity point, int ordinal, int fieldIndex)
    {
        // Only ordinals divisible by LabelEvery are labelled: with 5, ordinals 0, 5 and 10 are. A
        // LabelEvery below 1 is treated as 1.
        if (group.LabelMode == PointLabelMode.None || ordinal % Math.Max(1, group.LabelEvery) != 0) return string.Empty;
        // A point with no positive Number shows its 1-based ordinal, so ordinal 5 shows "6".
        var number = (point.Number > 0 ? point.Number : ordinal + 1).ToString(System.Globalization.CultureInfo.CurrentCulture);
        var decimals = Math.Clamp(group.LabelDecimals, 0, 12);
        // With 3 decimals the format is "0.###", so 2.5 prints as "2.5" and trailing zeros are
        // dropped. A missing value prints as an em dash.
        var value = Value(point, fieldIndex)?.ToString(decimals == 0 ? "0" : "0." + new string('#', decimals), System.Globalization.CultureInfo.CurrentCulture) ?? "—";
        return group.LabelMode switch { PointLabelMode.Number => number, PointLabelMode.Value => value, _ => number + ": " + value };
    }
}

public struct PointEntity {
    #region Data Block
    public Point3D Position;
    public int GroupIndex;
    /// <summary>
    /// Stored inverted so that a default-initialized point counts as active.
    /// </summary>
    private bool _inactive; // default false -> active

    public bool Active {
        readonly get => !_inactive;
        set => _inactive = !value;
    }
    public int ColorArgb;
    public int PointSize;


    public bool HasText;
    public bool HasNetText;
    public string Text;
    public string Text2;

    public bool HasData;
    public float DataValue;
    // Unlimited fields from the PUN "questions" header, in the same order/size for every row.
    public double?[]? Values;
    public int Number;
    #endregion Data Block

    public Point3D ViewPosition; //Posición de la Vista
}

public class PointGroup : IEntityGroup {
    public bool Active { get; set; } = true;
    public bool Visible { get; set; } = true;
    public string Name { get; set; } = "";
    public int StartIndex { get; set; } = 0;
    public int Count { get; set; } = 0;
    public int ColorArgb { get; set; } = System.Drawing.Color.Green.ToArgb();
    public int PointType { get; set; } = 0;
    public int PointSize { get; set; } = 1;
    public bool RenderAsSpheres { get; set; }
    public bool Deleted { get; set; } = false;
    public string Header { get; set; } = string.Empty;
    public bool UseGroupColor { get; set; } = true;
    public bool HasText { get; set; } = false;
    public bool HasNetText { get; set; } = false;

    public bool HasData { get; set; } = false;
    public float DataMax { get; set; } = 0f;
    public float DataMin { get; set; } = 0f;
    public float DataRadius { get; set; } = 0f;

    public bool MarkedForDelete { get; set; } = false;
    public bool IsSection { get; set; } = false;

    public List<PointFieldDef> Fields { get; set; } = new();
    public string ColorFieldName { get; set; } = "";
    public string ColorLegendName { get; set; } = "";
    public bool ColorFieldHasStatistics { get; set; }
    public double ColorFieldMinimum { get; set; }
    public double ColorFieldMaximum { get; set; }
    public bool ScaleSizeByValue { get; set; }
    public double MinimumPointSize { get; set; } = 3;
    public double MaximumPointSize { get; set; } = 12;
    public PointLabelMode LabelMode { get; set; } = PointLabelMode.None;
    public double LabelFontSize { get; set; } = 11;
    public int LabelEvery { get; set; } = 1;
    public int LabelDecimals { get; set; } = 3;
}

// Colección presentada al árbol de la app
public class PointGroupCollection : IEntityGroupCollection
{
    private readonly PointsManager _manager;

    public PointGroupCollection(PointsManager manager)
    {
        _manager = manager;
    }

    /// <summary>
    /// A new list is built on every read. Changing it does not change the manager's Groups, but the
    /// group objects are shared.
    /// </summary>
    public IList<IEntityGroup> Groups => _manager.Groups.Cast<IEntityGroup>().ToList();
}

public class PointsManager {

    public List<PointGroup> Groups { get; set; }
    public List<PointEntity> Points { get; set; }

    public bool FillIgual { get; set; } = false;
    public bool BorraUno { get; set; } = false;

    public int DefaultColor { get; set; } = System.Drawing.Color.Green.ToArgb(); 

    public PointsManager()
    {
        Groups = new List<PointGroup>();
        Points = new List<PointEntity>();
        // Overrides the property initializer, so groups created by AddGroup are red unless
        // DefaultColor is set later.
        DefaultColor = System.Drawing.Color.Red.ToArgb();
    }

    public int GroupCount => Groups.Count;
    public int PointCount => Points.Count;

    /// <summary>
    /// Same growth rule as the segment list: it grows only when the spare room is at most
    /// dimension+500, to max(capacity, count+dimension+500).
    /// </summary>
    public void EnsurePointCapacity(int dimension)
    {
        int capacity = Points.Capacity;
        int size = Points.Count;
        if (capacity - size > dimension + 500)
            return;

        int newCapacity = Math.Max(capacity, size + dimension + 500);
        Points.Capacity = newCapacity;
    }

    /// <summary>
    /// The group starts empty at the end of Points. The name is stored as given, without null
    /// replacement or normalization.
    /// </summary>
    public int AddGroup(string nombre)
    {
        var pg = new PointGroup
        {
            Active = true,
            Visible = true,
            Name = nombre,
            ColorArgb = DefaultColor,
            PointType = 0,
            PointSize = 1,
            HasText = false,
            HasNetText = false,
            HasData = false,
            DataMax = 0f,
            DataMin = 0f,
            DataRadius = 0f,
            Header = string.Empty,
            MarkedForDelete = false,
            IsSection = true,
            StartIndex = PointCount,
            Count = 0
        };

        Groups.Add(pg);
        return Groups.Count - 1;
    }

    /// <summary>
    /// Appends at the end of Points. StartIndex changes only for an empty group, so points appended
    /// to a group after another group's points make its range span foreign entries, which
    /// GetPointsOfGroup skips by GroupIndex.
    /// </summary>
    public int AddPointToGroup(int groupIndex, PointEntity point)
    {
        point.GroupIndex = groupIndex;
        int newIndex = Points.Count; // índice absoluto en lista global
        Points.Add(point);

        var grp = Groups[groupIndex];
        if (grp.Count == 0)
        {
            grp.StartIndex = newIndex;
        }
        grp.Count++;
        return newIndex;
    }

    /// <summary>
    /// Lazy sequence over the group's range, clipped to the list length, yielding only points whose
    /// GroupIndex matches. A null or empty group or an out-of-range start yields nothing.
    /// </summary>
    public IEnumerable<PointEntity> GetPointsOfGroup(int groupIndex)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count)
            yield break;

        var grp = Groups[groupIndex];
        if (grp == null || grp.Count <= 0) yield break;

        int start = grp.StartIndex;
        int lastIndexExclusive = Math.Min(Points.Count, start + grp.Count);
        if (start < 0 || start >= Points.Count)
            yield break;

        for (int i = start; i < lastIndexExclusive; i++)
        {
            var p = Points[i];
            if (p.GroupIndex == groupIndex)
            {
                yield return p;
            }
        }
    }
}
