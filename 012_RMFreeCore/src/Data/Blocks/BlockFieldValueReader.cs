using System.Data;
using RMFreeCore.Data.Abstractions;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Blocks;

/// <summary>
/// Lee un campo en concreto de <see cref="BaseDatosBloqueo"/>.
/// </summary>
public static class BlockFieldValueReader
{
    /// <summary>
    /// Lee un conjunto de campos de <see cref="BaseDatosBloqueo"/> evitando duplicar columnas.
    /// </summary>
    public static void ReadFields(
        BlockDataSourceContext context,
        IReadOnlyList<string> fields,
        Action<int, int, int, IReadOnlyDictionary<string, object?>> onRow,
        CancellationToken cancellation = default)
    {
        // Duplicate names that differ only in case are collapsed, so each field is read once and
        // the per-row dictionary never gets a repeated key.
        string[] names = fields.Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
        cancellation.ThrowIfCancellationRequested();
        // The key columns go first and are deduplicated against the requested names, so asking for
        // "idx" as a field still selects it only once.
        BlockDataSourceFactory.Create(context.DatabaseInfo.TipoDb).ReadBlocks(
            context.DatabaseInfo,
            new[] { "idx", "idy", "idz" }.Concat(names).Distinct(StringComparer.OrdinalIgnoreCase),
            record =>
            {
                // Cancellation is checked per row, so a cancelled read stops between rows by
                // throwing out of ReadBlocks and onRow is not called again.
                cancellation.ThrowIfCancellationRequested();
                // A database null becomes a C# null rather than DBNull, and the dictionary keeps
                // the case-insensitive lookup.
                Dictionary<string, object?> values = names.ToDictionary(name => name, name => GetValue(record, name), StringComparer.OrdinalIgnoreCase);
                onRow(Convert.ToInt32(record["idx"]), Convert.ToInt32(record["idy"]), Convert.ToInt32(record["idz"]), values);
            },
            context.WhereClause);
    }

    /// <summary>
    /// Lee un campo de <see cref="BaseDatosBloqueo"/> reutilizando el acceso tipado existente.
    /// </summary>
    /// <param name="context">
    /// La base de datos a leer.
    /// </param>
    /// <param name="fieldName">
    /// El campo a leer.
    /// </param>
    /// <param name="onValue">
    /// El evento lanzado cuando se procesa el campo buscado.
    /// </param>
    /// <param name="onProgress">
    /// El evento lanzado cada 50000 filas leídas y al terminar la lectura.
    /// </param>
    /// <param name="cancellationToken">
    /// Token para cancelar la operación.
    /// </param>
    public static void Read(
        BlockDataSourceContext context,
        string fieldName,
        Action<int, int, int, object?> onValue,
        Action<int>? onProgress = null,
        CancellationToken cancellationToken = default)
    {
        ArgumentNullException.ThrowIfNull(context);
        ArgumentNullException.ThrowIfNull(context.DatabaseInfo);
        ArgumentNullException.ThrowIfNull(onValue);

        if (string.IsNullOrWhiteSpace(fieldName))
        {
            throw new ArgumentException("A field name must be specified.", nameof(fieldName));
        }

        string[] columns = ["idx", "idy", "idz", fieldName];
        IBlockDataSource dataSource = BlockDataSourceFactory.Create(context.DatabaseInfo.TipoDb);
        int rowsRead = 0;
        dataSource.ReadBlocks(
            context.DatabaseInfo,
            columns,
            record =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                // Keys are converted with the invariant culture so string-typed keys parse the
                // same on any machine.
                int x = Convert.ToInt32(record["idx"], System.Globalization.CultureInfo.InvariantCulture);
                int y = Convert.ToInt32(record["idy"], System.Globalization.CultureInfo.InvariantCulture);
                int z = Convert.ToInt32(record["idz"], System.Globalization.CultureInfo.InvariantCulture);
                object? value = GetValue(record, fieldName);
                onValue(x, y, z, value);
                // With 120000 rows, progress is reported at 50000 and 100000, then 120000 after
                // the loop; an exact multiple such as 100000 is reported twice.
                if (++rowsRead % 50000 == 0)
                {
                    onProgress?.Invoke(rowsRead);
                }
            },
            context.WhereClause);
        // This final report always runs, even with zero rows, so callers always receive the total
        // count.
        onProgress?.Invoke(rowsRead);
    }

    private static object? GetValue(IDataRecord record, string fieldName)
    {
        int ordinal = record.GetOrdinal(fieldName);
        return record.IsDBNull(ordinal) ? null : record.GetValue(ordinal);
    }
}
