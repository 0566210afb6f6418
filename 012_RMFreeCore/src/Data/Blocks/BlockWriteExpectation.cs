/*
 * Checks, before results are saved, that the source rows still hold the numeric values they had
 * when the calculation read them. The constructor turns the expected rows into a lookup by key and
 * resolves their field names against the current table schema. It throws if the keys, fields or
 * field kinds no longer match. Verify then compares one stored row, read through a column-index
 * callback, against that lookup.
 */
using System.Data;
using RMFreeCore.Data.Infrastructure;

namespace RMFreeCore.Data.Blocks
{
    internal sealed class BlockWriteExpectation
    {
        /// <summary>
        /// Columns are ordered by the first expected row's field names, alphabetically and ignoring
        /// case. Verify reads index i as Fields[i], so the callback must return columns in this
        /// order.
        /// </summary>
        internal readonly DbColumnInfo[] Fields;
        private readonly Dictionary<BlockDatabaseKey, IReadOnlyDictionary<string, object>> rows;

        internal BlockWriteExpectation(IReadOnlyCollection<BlockDatabaseExpectedRow> expected,
            IReadOnlyList<DbColumnInfo> schema, HashSet<BlockDatabaseKey> requested)
        {
            // ToDictionary throws on a duplicate key. The next check requires the expected keys to
            // be exactly the requested set: requested {k1, k2} with rows only for k1 fails.
            rows = expected.ToDictionary(r => r.Key, r => r.Values);
            if (rows.Count != requested.Count || !requested.SetEquals(rows.Keys))
            {
                throw new ArgumentException("DatabaseChanged");
            }

            // With no expected rows, names is empty and Fields has zero columns.
            string[] names = expected.FirstOrDefault()?.Values.Keys.OrderBy(n => n,
                StringComparer.OrdinalIgnoreCase).ToArray() ?? [];
            // SingleOrDefault throws if two schema columns match the same name when case is
            // ignored.
            Fields = names.Select(name => schema.SingleOrDefault(c =>
                c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ??
                throw new ArgumentException("FieldChanged")).ToArray();
            // Only Number and Integer fields are accepted, because Verify compares values as
            // doubles.
            if (Fields.Any(f => DatabaseFieldValue.Kind(f) is not
                (DatabaseFieldKind.Number or DatabaseFieldKind.Integer)))
            {
                throw new ArgumentException("InvalidFieldValue");
            }
            // Every row must carry exactly the same set of fields as the first row.
            if (rows.Values.Any(row => row.Count != Fields.Length ||
                                       Fields.Any(f => !row.ContainsKey(f.Name))))
            {
                throw new ArgumentException("FieldChanged");
            }
        }

        internal void Verify(BlockDatabaseKey key, Func<int, object?> actual)
        {
            if (!rows.TryGetValue(key, out IReadOnlyDictionary<string, object>? expected))
            {
                throw new ArgumentException("DatabaseChanged");
            }

            for (int i = 0; i < Fields.Length; i++)
            {
                object? left = actual(i);
                // DBNull and null are treated alike on both sides. Two nulls match, and a null
                // against a value fails.
                if (left is DBNull)
                {
                    left = null;
                }

                object? right = expected[Fields[i].Name];
                if (right is DBNull)
                {
                    right = null;
                }

                if (left == null && right == null)
                {
                    continue;
                }

                // Both values are converted to double with the invariant culture, so an int 3 and
                // a decimal 3.0 count as equal.
                if (left == null || right == null ||
                    Convert.ToDouble(left, System.Globalization.CultureInfo.InvariantCulture) !=
                    Convert.ToDouble(right, System.Globalization.CultureInfo.InvariantCulture))
                {
                    throw new ArgumentException(
                        "Los datos de entrada o el campo de destino han cambiado durante el cálculo. No se ha guardado ningún resultado.");
                }
            }
        }
    }
}
