using System.Drawing;

namespace GarmeRen;

/// <summary>Stores and manages drillhole groups in memory.</summary>
public class SondeoManager
{
    /// <summary>Gets or sets the groups.</summary>
    public List<SondeoGroup> Groups { get; set; } = new();
    /// <summary>Gets or sets the sondeos.</summary>
    public List<Sondeo> Sondeos { get; set; } = new();

    /// <summary>Adds a steel-blue group with the default red start color used by drillholes.</summary>
    public int AddGroup(string nombre)
    {
        // StartIndex points at the current end of Sondeos, so a new group starts out with no
        // holes.
        var g = new SondeoGroup
        {
            Name = nombre,
            StartIndex = Sondeos.Count,
            Count = 0,
            ColorArgb = Color.SteelBlue.ToArgb(),
            ColorArgbInicio = Color.Red.ToArgb()
        };
        Groups.Add(g);
        return Groups.Count - 1;
    }

    /// <summary>Adds an already built sondeo directly to a target (manual/transient) group.</summary>
    /// <returns>The global index of the added sondeo.</returns>
    public int AddSondeoToGroup(int groupIndex, Sondeo sondeo)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count)
            throw new ArgumentOutOfRangeException(nameof(groupIndex));
        if (sondeo == null) throw new ArgumentNullException(nameof(sondeo));

        sondeo.GroupIndex = groupIndex;

        int newGlobalIndex = Sondeos.Count;
        Sondeos.Add(sondeo);

        var grupo = Groups[groupIndex];
        // An empty group's start moves to the new hole. The group's range stays contiguous only
        // when its holes are added one after another with no other group in between.
        if (grupo.Count == 0)
            grupo.StartIndex = newGlobalIndex;

        grupo.Count++;

        return newGlobalIndex;
    }

    /// <summary>Gets the sondeos of group.</summary>
    public IEnumerable<Sondeo> GetSondeosOfGroup(int groupIndex)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count)
            yield break;

        var g = Groups[groupIndex];
        if (g is null || g.Count <= 0)
            yield break;

        int start = g.StartIndex;
        // The range is capped at the list size, so a Count that is too large cannot run past the
        // end.
        int lastIndexExclusive = Math.Min(Sondeos.Count, start + g.Count);

        if (start < 0 || start >= Sondeos.Count)
            yield break;

        for (int i = start; i < lastIndexExclusive; i++)
        {
            var s = Sondeos[i];
            // The GroupIndex check drops holes inside the range that belong to another group.
            if (s is not null && s.GroupIndex == groupIndex)
                yield return s;
        }
    }
}
