/*
 * Reads capa calculations and their result rows from a database through an engine abstraction.
 * ReadCalculations loads the IDCALCULOS rows and, for each named calculation, records which of the
 * tables RR1-, RR2- and RR3- followed by its name exist. Prepare reads that list again to check
 * the context's calculation, then builds a SELECT over the chosen variant's result table,
 * left-joined on IDPP to an optional CAMPOS- table. It also writes both resolved table names back
 * into the context. ReadUnits runs that query with the context's WHERE text into a DataTable, and
 * ReadFields returns the same query's selectable fields.
 */
using System.Data;
using System.Data.Common;
using System.Globalization;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Capas;

public sealed class CapaDataReader
{
    private readonly IDatabaseEngine engine;

    public CapaDataReader(IDatabaseEngine engine) => this.engine = engine;

    public IReadOnlyList<CapaCalculation> ReadCalculations()
    {
        var tables = engine.ListTableNames();
        // Resolve swaps the requested name for the stored spelling before escaping it.
        var sql = "SELECT * FROM " + engine.EscapeIdentifier(Resolve(tables, "IDCALCULOS"));
        using var reader = engine.ExecuteReader(sql);
        var calculations = new List<CapaCalculation>();
        while (reader.Read())
        {
            // The lookup ignores case, so NOMBRE, ID and IDNOMBRE are found whatever case the
            // columns use; two columns differing only in case make Add throw.
            var values = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
            for (var i = 0; i < reader.FieldCount; i++) values.Add(reader.GetName(i), reader.IsDBNull(i) ? null : reader.GetValue(i));
            // A missing NOMBRE column throws KeyNotFoundException, while a null NOMBRE becomes ""
            // and is rejected just below.
            var name = Convert.ToString(values["NOMBRE"], CultureInfo.InvariantCulture) ?? "";
            if (string.IsNullOrWhiteSpace(name)) throw new DataException("A calculation has no name.");
            // Example: for name "A" with tables "rr1-a" and "RR3-A", variants is [1, 3].
            var variants = Enumerable.Range(1, 3).Where(v => tables.Any(t => string.Equals(t, $"RR{v}-{name}", StringComparison.OrdinalIgnoreCase))).ToArray();
            // Convert.ToInt32 turns a null ID or IDNOMBRE into 0.
            calculations.Add(new CapaCalculation(Convert.ToInt32(values["ID"], CultureInfo.InvariantCulture), Convert.ToInt32(values["IDNOMBRE"], CultureInfo.InvariantCulture), name, values, variants));
        }
        return calculations;
    }

    public DataTable ReadUnits(CapaDataSourceContext context, CancellationToken cancellationToken = default)
    {
        cancellationToken.ThrowIfCancellationRequested();
        // Prepare also sets context.ResultTable and context.AttributeTable as a side effect.
        var (sql, orderBy, aliases, _) = Prepare(context);
        if (!string.IsNullOrWhiteSpace(context.WhereClause))
            sql += " WHERE " + BlockDatabaseUpdater.RequireSqlCondition(context.WhereClause);
        sql += " ORDER BY " + orderBy;
        var table = new DataTable();
        using var reader = engine.ExecuteReader(sql);
        for (var i = 0; i < reader.FieldCount; i++)
        {
            var name = reader.GetName(i);
            // Attribute columns are renamed from their generated aliases to "table.column", and
            // result columns keep their own names.
            table.Columns.Add(aliases.GetValueOrDefault(name, name), reader.GetFieldType(i));
        }
        while (reader.Read())
        {
            // Cancellation is checked once per row, so a long read can stop midway.
            cancellationToken.ThrowIfCancellationRequested();
            var values = new object?[reader.FieldCount];
            reader.GetValues(values);
            table.Rows.Add(values);
        }
        return table;
    }

    public IReadOnlyList<CapaSelectionField> ReadFields(CapaDataSourceContext context) => Prepare(context).fields;

    private (string sql, string orderBy, Dictionary<string, string> aliases, List<CapaSelectionField> fields) Prepare(CapaDataSourceContext context)
    {
        // Only variants 1 to 3 exist, matching the RR1 to RR3 table prefixes.
        if (context.Variant is < 1 or > 3) throw new ArgumentOutOfRangeException(nameof(context.Variant));
        // Both id and name must match, so a calculation renamed since it was listed is reported as
        // gone.
        var calculation = ReadCalculations().SingleOrDefault(c => c.Id == context.CalculationId && string.Equals(c.Name, context.CalculationName, StringComparison.OrdinalIgnoreCase))
            ?? throw new DataException("The selected calculation no longer exists.");
        var tables = engine.ListTableNames();
        var results = Resolve(tables, $"RR{context.Variant}-{calculation.Name}");
        // The attribute table is optional; when it is null, no join is built and AttributeTable
        // becomes "".
        var attributes = tables.FirstOrDefault(t => string.Equals(t, $"CAMPOS-{calculation.Name}", StringComparison.OrdinalIgnoreCase));
        Func<string, string> quote = engine.EscapeIdentifier;
        var resultColumns = engine.GetTableSchema(results);
        var resultId = resultColumns.SingleOrDefault(c => string.Equals(c.Name, "IDPP", StringComparison.OrdinalIgnoreCase))?.Name
            ?? throw new DataException("Required IDPP field not found: " + results);
        var selects = resultColumns.Select(c => "R." + quote(c.Name) + " AS " + quote(c.Name)).ToList();
        var fields = resultColumns.Select(c => new CapaSelectionField(results + "." + c.Name, "R." + quote(c.Name), c)).ToList();
        var aliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        string? attributeId = null;
        if (attributes is not null)
        {
            var attributeColumns = engine.GetTableSchema(attributes);
            attributeId = attributeColumns.SingleOrDefault(c => string.Equals(c.Name, "IDPP", StringComparison.OrdinalIgnoreCase))?.Name
                ?? throw new DataException("Required IDPP field not found: " + attributes);
            foreach (var column in attributeColumns.Where(c => !string.Equals(c.Name, "IDPP", StringComparison.OrdinalIgnoreCase)))
            {
                // Example: if a result column is already named "__capa_attribute_0", the first
                // alias becomes "__capa_attribute_0_". The alias only has to avoid result column
                // names.
                var alias = "__capa_attribute_" + aliases.Count;
                while (resultColumns.Any(c => string.Equals(c.Name, alias, StringComparison.OrdinalIgnoreCase))) alias += "_";
                aliases.Add(alias, attributes + "." + column.Name);
                selects.Add("C." + quote(column.Name) + " AS " + quote(alias));
                fields.Add(new CapaSelectionField(attributes + "." + column.Name, "C." + quote(column.Name), column));
            }
        }
        // The LEFT JOIN keeps result rows that have no attribute row, with nulls in their
        // attribute columns.
        var sql = $"SELECT {string.Join(", ", selects)} FROM {quote(results)} R" +
            (attributes is null ? "" : $" LEFT JOIN {quote(attributes)} C ON R.{quote(resultId)} = C.{quote(attributeId!)}");
        context.ResultTable = results;
        context.AttributeTable = attributes ?? "";
        return (sql, "R." + quote(resultId), aliases, fields);
    }

    /// <summary>
    /// Matching ignores case; a missing table throws DataException, and two names differing only in
    /// case make SingleOrDefault throw InvalidOperationException.
    /// </summary>
    private static string Resolve(IEnumerable<string> tables, string name)
        => tables.SingleOrDefault(t => string.Equals(t, name, StringComparison.OrdinalIgnoreCase)) ?? throw new DataException("Required capa table not found: " + name);
}
