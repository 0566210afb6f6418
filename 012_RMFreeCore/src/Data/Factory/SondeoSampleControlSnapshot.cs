using System.Data;
using System.Linq;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

/// <summary>Working copy of the sample control rows, with the original state kept for resetting.</summary>
public sealed class SondeoSampleControlSnapshot
{
    public string UserCode { get; internal set; } = "";
    public string BaseTable { get; internal set; } = "";
    public string ProfileTable { get; internal set; } = "";
    public DataTable Draft { get; internal set; } = new();
    internal DataTable Initial = new();
    internal DataTable? BaseOriginal;
    internal DataTable? ProfileOriginal;
    internal bool PreparedBase;
    internal bool PreparedProfile;

    /// <summary>Replace the working set with the original one.</summary>
    public void Reset()
    {
        Draft.Clear();
        // ImportRow copies each row with its values and row state, so later edits to Draft leave
        // Initial unchanged.
        foreach (DataRow row in Initial.Rows) Draft.ImportRow(row);
    }

    /// <summary>Move a row to the target position and renumber the order of all rows.</summary>
    public void Move(int elementId, int targetId)
    {
        // Rows are taken in their current order, with ElementId breaking ties, so equal Order
        // values still give a stable sequence.
        var rows = Draft.Select("", "Order, ElementId").ToList();
        var from = rows.FindIndex(r => (int)r["ElementId"] == elementId);
        var to = rows.FindIndex(r => (int)r["ElementId"] == targetId);
        // Unknown ids or a move onto itself leave the order untouched.
        if (from < 0 || to < 0 || from == to) return;
        var moved = rows[from];
        rows.RemoveAt(from);
        rows.Insert(to, moved);
        // Renumbers every row from 1, so moving the third of five rows to the first slot gives
        // orders 1–5 with no gaps.
        for (var i = 0; i < rows.Count; i++) rows[i]["Order"] = i + 1;
    }
}
