/*
 * Keeps an editable draft copy of a catalog table beside its original rows. New rows get the next
 * key and per-field defaults, and Reset reimports the original rows into the draft. ChangedRows
 * counts draft rows that are new or differ from the original, plus original keys no longer
 * present.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using RMFreeCore.Data.Infrastructure;

namespace RMFreeCore.Data.Factory;

public sealed class SondeoCatalogSnapshot
{
    public SondeoCatalogKind Kind { get; internal set; }
    public string TableName { get; internal set; } = "";
    public string Key { get; internal set; } = "";
    public string Name { get; internal set; } = "";
    public string SamplesTable { get; internal set; } = "";
    public DataTable Draft { get; internal set; } = new();
    public Dictionary<int, Type> NewElementTypes { get; } = new();
    public Dictionary<int, bool> NumericElements { get; internal set; } = new();
    public List<DbColumnInfo> Fields { get; internal set; } = new();
    internal DataTable Original = new();
    internal List<(string Table, DbColumnInfo Column)> References = new();
    internal List<(string Table, DbColumnInfo Column)> SampleColumns = new();
    internal List<(string Table, List<DbColumnInfo> Columns)> Profiles = new();
    internal HashSet<string> PreparedColumns = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Add uses this value and then increments it; the checked increment throws OverflowException
    /// at int.MaxValue.
    /// </summary>
    internal int NextId;

    public DataRow Add()
    {
        var row = Draft.NewRow();
        // The key is converted to the key column's own type: with NextId 7, the row gets key 7 and
        // NextId becomes 8.
        row[Key] = Convert.ChangeType(checked(NextId++), Draft.Columns[Key].DataType, CultureInfo.InvariantCulture);
        foreach (var field in Fields.Where(f => f.Name != Key))
        {
            // Defaults are chosen by lower-cased field name. For "orden" with 3 rows already in
            // Draft, the new row gets 4, since it is computed before the row is added.
            var value = field.Name.ToLowerInvariant() switch
            {
                "tabla" or "calculo" or "ver" => field.DataType == typeof(bool)
                    ? true
                    : Convert.ChangeType(1, field.DataType, CultureInfo.InvariantCulture),
                "decimales" => Convert.ChangeType(2, field.DataType, CultureInfo.InvariantCulture),
                "orden" => Convert.ChangeType(Draft.Rows.Count + 1, field.DataType, CultureInfo.InvariantCulture),
                "color" => Convert.ChangeType(8438015, field.DataType, CultureInfo.InvariantCulture),
                _ when field.DataType == typeof(string) => "",
                _ when field.IsNullable => DBNull.Value,
                _ => Activator.CreateInstance(field.DataType),
            };
            row[field.Name] = value ?? DBNull.Value;
        }
        Draft.Rows.Add(row);
        return row;
    }

    public void Remove(DataRow row) => Draft.Rows.Remove(row);
    public void Reset()
    {
        // The draft is emptied before importing, so it ends with exactly the original rows.
        Draft.Clear();
        foreach (DataRow row in Original.Rows) Draft.ImportRow(row);
    }
    public int ChangedRows
    {
        get
        {
            // ToDictionary throws if two rows share a key.
            var old = Original.Rows.Cast<DataRow>().ToDictionary(r => Convert.ToInt64(r[Key]));
            var current = Draft.Rows.Cast<DataRow>().Where(r => r.RowState != DataRowState.Deleted).ToDictionary(r => Convert.ToInt64(r[Key]));
            // Values are paired by column position, so Draft and Original need the same column
            // order. Rows deleted in Draft count as removed keys.
            return current.Count(p => !old.TryGetValue(p.Key, out var o) || !p.Value.ItemArray.Zip(o.ItemArray).All(v => StructuralComparisons.StructuralEqualityComparer.Equals(v.Item1, v.Item2))) + old.Keys.Count(k => !current.ContainsKey(k));
        }
    }
}
