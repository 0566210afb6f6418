/*
 * Passes a numeric expression, the column schema, an identifier escaper and the PostgreSQL flag
 * unchanged to DatabaseNumericFormula.Parse and returns its result.
 */
using RMFreeCore.Data.Infrastructure;

namespace RMFreeCore.Data.Blocks;

internal static class BlockSqlNumericExpression
{
    public static string Parse(string text, IEnumerable<DbColumnInfo> schema, Func<string,string> escape,
                               bool postgreSql = false) =>
        DatabaseNumericFormula.Parse(text, schema, escape, postgreSql);
}
