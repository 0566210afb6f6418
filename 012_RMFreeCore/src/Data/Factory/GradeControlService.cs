using System.Data;
using System.Globalization;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

/// <summary>
/// This class provides the grade control rows of a deposit: one row per drillhole, in the order
/// that groups the holes into their bench groups.
/// </summary>
public static class GradeControlService
{
    /// <summary>
    /// Reads the grade control rows of the deposit.
    /// </summary>
    /// <param name="deposit">The deposit.</param>
    /// <param name="appDataPath">Application data folder.</param>
    /// <param name="query">What to read.</param>
    /// <param name="token">Cancellation token checked between rows.</param>
    /// <returns>The rows ordered to group the drillholes.</returns>
    public static List<GradeControlRow> Read(
        DepositInfo deposit, string appDataPath, GradeControlQuery query, CancellationToken token = default)
    {
        // Checked before creating the engine, so a cancelled call opens no connection.
        token.ThrowIfCancellationRequested();
        using IDatabaseEngine engine = DatabaseEngineFactory.Create(deposit, appDataPath);
        return Read(engine, deposit.TipoBd, query, token);
    }

    /// <summary>
    /// Reads the grade control rows from an already opened engine.
    /// </summary>
    /// <param name="engine">Active engine on the deposit database.</param>
    /// <param name="kind">Database engine.</param>
    /// <param name="query">What to read.</param>
    /// <param name="token">Cancellation token checked between rows.</param>
    /// <returns>The rows ordered to group the drillholes.</returns>
    public static List<GradeControlRow> Read(
        IDatabaseEngine engine, BlockDatabaseType kind, GradeControlQuery query, CancellationToken token = default)
    {
        // A null LastCount passes this check, and only zero or negative values are rejected.
        if (!Enum.IsDefined(typeof(GradeControlOrder), query.Order) || query.LastCount is <= 0)
        {
            throw new ArgumentException("InvalidParameters");
        }

        token.ThrowIfCancellationRequested();
        List<string> tables = engine.ListTableNames();
        string sondeosTable = Resolve(tables, "sondeos");
        List<DbColumnInfo> schema = engine.GetTableSchema(sondeosTable);
        List<IDataParameter> parameters = new();

        string Column(string name) => "s." + engine.EscapeIdentifier(
            Resolve(schema, name) ?? throw new InvalidOperationException("Missing column: " + name));
        string Axis(char axis)
        {
            // Any axis letter other than E or N maps to the Z column.
            string name = axis == 'E' ? "CL ESTE" : axis == 'N' ? "CL NORTE" : "CL Z";
            string? actual = Resolve(schema, name);
            if (actual == null)
            {
                if (query.Grouped)
                {
                    throw new InvalidOperationException("Missing column: " + name);
                }

                // An ungrouped read tolerates a missing coordinate column and returns NULL for it,
                // so Coordinate yields null for every row. A grouped read must sort on the column,
                // so it fails instead.
                return "NULL";
            }

            return "s." + engine.EscapeIdentifier(actual);
        }

        string Bind(object value)
        {
            // Names follow the number of parameters already bound: @p0, @p1 and so on. Binds run
            // in the same order their placeholders appear in the SQL, which keeps positional
            // providers aligned.
            string name = "@p" + parameters.Count.ToString(CultureInfo.InvariantCulture);
            parameters.Add(engine.CreateParameter(name, value));
            return engine.ParameterPlaceholder(name);
        }

        var conditions = new List<string>
        {
            Column("control") + " = " + Bind(true),
            Column("cat") + " = " + Bind(query.Category)
        };

        if (query.Planned != null)
        {
            conditions.Add(Column("plan") + " = " + Bind(query.Planned.Value));
        }

        if (query.SectorId != null)
        {
            conditions.Add(Column("idsector") + " = " + Bind(query.SectorId.Value));
        }

        if (query.GroupId != null)
        {
            conditions.Add(Column("idgrupo") + " = " + Bind(query.GroupId.Value));
        }

        if (query.ZoneId != null)
        {
            string zonasTable = Resolve(tables, "intersecciones");
            List<DbColumnInfo> zonasSchema = engine.GetTableSchema(zonasTable);
            string IColumn(string name) => "i." + engine.EscapeIdentifier(
                Resolve(zonasSchema, name) ?? throw new InvalidOperationException("Missing column: " + name));

            // EXISTS keeps one row per hole even when a hole crosses the zone several times.
            conditions.Add(
                "EXISTS (SELECT 1 FROM " + engine.EscapeIdentifier(zonasTable) + " i WHERE " +
                IColumn("idsondeo") + " = " + Column("idsondeo") + " AND " + IColumn("idzona") + " = " +
                Bind(query.ZoneId.Value) + ")");
        }

        if (!string.IsNullOrWhiteSpace(query.Section))
        {
            string seccionesTable = Resolve(tables, "secciones");
            List<DbColumnInfo> seccionesSchema = engine.GetTableSchema(seccionesTable);
            string SColumn(string name) => "i." + engine.EscapeIdentifier(
                Resolve(seccionesSchema, name) ?? throw new InvalidOperationException("Missing column: " + name));

            // The alias i is reused here, which is valid because each EXISTS has its own scope.
            conditions.Add(
                "EXISTS (SELECT 1 FROM " + engine.EscapeIdentifier(seccionesTable) + " i WHERE " +
                SColumn("idsondeo") + " = " + Column("idsondeo") + " AND " + SColumn("seccion") + " = " +
                Bind(query.Section) + " AND " + SColumn("seleccion") + " = " + Bind(query.Selection) + ")");
        }

        bool access = kind is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE;
        if (!string.IsNullOrWhiteSpace(query.Search))
        {
            string value = Bind(query.Search.Trim());
            string sondeo = Column("sondeo");
            // Argument order differs by dialect. InStr and LOCATE take the text being searched for
            // and the column in opposite positions, and POSITION uses its own IN form. InStr's
            // final 1 requests a text comparison, and PostgreSQL lowercases both sides to ignore
            // case.
            conditions.Add(access
                ? "InStr(1, " + sondeo + ", " + value + ", 1) > 0"
                : kind == BlockDatabaseType.PostgreSql
                    ? "POSITION(LOWER(" + value + ") IN LOWER(" + sondeo + ")) > 0"
                    : "LOCATE(" + value + ", " + sondeo + ") > 0");
        }

        // LastCount applies only to ungrouped reads. A grouped read returns every matching hole so
        // that whole groups stay intact.
        int? top = query.Grouped ? null : query.LastCount;
        // Access has no LIMIT and takes TOP right after SELECT. The other engines get LIMIT
        // appended after ORDER BY.
        string topText = access && top != null
            ? "TOP " + top.Value.ToString(CultureInfo.InvariantCulture) + " "
            : "";
        string sql = "SELECT " + topText + Column("idsondeo") + ", " + Column("sondeo") + ", " +
            Axis('E') + ", " + Axis('N') + ", " + Axis('Z') +
            " FROM " + engine.EscapeIdentifier(sondeosTable) + " s WHERE " + string.Join(" AND ", conditions);

        // NULL coordinates sort before the others.
        string AxisOrder(char axis)
        {
            string column = Axis(axis);
            return access
                ? "IIF(" + column + " IS NULL, 0, 1), " + column
                : "CASE WHEN " + column + " IS NULL THEN 0 ELSE 1 END, " + column;
        }

        // The enum name supplies the two sort axes as its first two letters, for example "EN"
        // sorts by east and then by north.
        string order = query.Order.ToString();
        // Without grouping, the latest holes are taken as those with the highest name, then the
        // highest id. Grouped rows sort by both axes and then by name and id, which keeps the
        // order deterministic for GroupRange.
        sql += " ORDER BY " + (!query.Grouped
            ? Column("sondeo") + " DESC, " + Column("idsondeo") + " DESC"
            : AxisOrder(order[0]) + ", " + AxisOrder(order[1]) + ", " + Column("sondeo") + ", " + Column("idsondeo"));

        if (!access && top != null)
        {
            sql += " LIMIT " + top.Value.ToString(CultureInfo.InvariantCulture);
        }

        var rows = new List<GradeControlRow>();
        using IDataReader reader = engine.ExecuteReader(sql, parameters);
        while (reader.Read())
        {
            token.ThrowIfCancellationRequested();
            rows.Add(new GradeControlRow(
                Convert.ToInt32(reader.GetValue(0), CultureInfo.InvariantCulture),
                Convert.ToString(reader.GetValue(1), CultureInfo.InvariantCulture) ?? "",
                Coordinate(reader, 2),
                Coordinate(reader, 3),
                Coordinate(reader, 4)));
        }

        // Checked again after the loop because a reader with no rows never reaches the check
        // inside it.
        token.ThrowIfCancellationRequested();
        return rows;
    }

    /// <summary>
    /// Computes the inclusive range of rows that groups the row at a position.
    /// </summary>
    /// <param name="rows">The rows returned by <see cref="Read(IDatabaseEngine, BlockDatabaseType, GradeControlQuery, CancellationToken)"/>.</param>
    /// <param name="index">Position of the selected row.</param>
    /// <param name="order">Order of the rows.</param>
    /// <param name="level">1 to group by the first axis of <paramref name="order"/>, 2 to group by its first two axes.</param>
    /// <returns>First and last position of the range.</returns>
    public static (int First, int Last) GroupRange(
        IReadOnlyList<GradeControlRow> rows, int index, GradeControlOrder order, int level)
    {
        // An out-of-range level is also reported under the index parameter name.
        if (index < 0 || index >= rows.Count || level is < 1 or > 2)
        {
            throw new ArgumentOutOfRangeException(nameof(index));
        }

        string axes = order.ToString();
        GradeControlRow row = rows[index];
        int Compare(GradeControlRow other)
        {
            int c = Nullable.Compare(other.Coordinate(axes[0]), row.Coordinate(axes[0]));
            // The second axis is compared only when level is 2 and the first axis ties.
            // Nullable.Compare ranks null below any value, which matches the ORDER BY in Read that
            // puts NULL coordinates first.
            return c != 0 || level != 2 ? c : Nullable.Compare(other.Coordinate(axes[1]), row.Coordinate(axes[1]));
        }

        // Lower-bound search over [0, index]: the first row that compares equal to the selected
        // row. It is only correct when rows come from Read with Grouped set and the same order, so
        // equal keys are contiguous.
        int low = 0, high = index;
        while (low < high)
        {
            int middle = low + ((high - low) / 2);
            if (Compare(rows[middle]) < 0)
            {
                low = middle + 1;
            }
            else
            {
                high = middle;
            }
        }

        int first = low;
        // Upper-bound search over [index, Count): low ends on the first row that sorts after the
        // selected row, so the last row in range is low - 1. For example, with E values 1,2,2,2,5
        // and index 2, the range is (1, 3).
        low = index;
        high = rows.Count;
        while (low < high)
        {
            int middle = low + ((high - low) / 2);
            if (Compare(rows[middle]) <= 0)
            {
                low = middle + 1;
            }
            else
            {
                high = middle;
            }
        }

        return (first, low - 1);
    }

    /// <summary>
    /// Finds the table name with a case insensitive comparison.
    /// </summary>
    private static string Resolve(List<string> tables, string name)
    {
        return tables.FirstOrDefault(t => t.Equals(name, StringComparison.OrdinalIgnoreCase))
            ?? throw new InvalidOperationException("Missing table: " + name);
    }

    /// <summary>
    /// Normalizes a column name removing the spaces and underscores used by the schema.
    /// </summary>
    internal static string Normalize(string name)
    {
        // "CL ESTE", "CL_ESTE" and "cl este" all normalize to the same key, with case ignored by
        // the caller.
        return name.Replace(" ", "").Replace("_", "");
    }

    internal static string? Resolve(IEnumerable<DbColumnInfo> columns, string name)
    {
        return columns.FirstOrDefault(c => Normalize(c.Name).Equals(Normalize(name), StringComparison.OrdinalIgnoreCase))?.Name;
    }

    /// <summary>
    /// Reads a coordinate as an invariant double whatever numeric type the provider returns.
    /// </summary>
    private static double? Coordinate(IDataReader reader, int index)
    {
        // Providers return different numeric types such as decimal, float or double. Converting
        // through the invariant culture keeps the value independent of the machine locale.
        return reader.IsDBNull(index)
            ? null
            : Convert.ToDouble(reader.GetValue(index), CultureInfo.InvariantCulture);
    }
}
