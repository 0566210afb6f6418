/*
 * Immutable records identify one block table and carry a user's deposit, table and model-field
 * choices. BlockTableReference copies the four identifying values from a DbBlkInfo and can later
 * test whether another DbBlkInfo names the same table.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Localization;
using RMFreeCore.Models;
using RMFreeCore.Services;
using GarmeRen;

namespace RMFreeForms;

public sealed record BlockTableReference(BlockDatabaseType Type, string Directory, string Database, string Table)
{
    public static BlockTableReference From(DbBlkInfo table) => new(
        table.TipoDb,
        table.Directorio,
        table.NombreDbBlks,
        table.NombreTablaBlks);

    public bool Matches(DbBlkInfo table)
    {
        // Database and table names ignore case only for the Esri, MDB and MDBFREE types and must
        // match exactly for any other type, so "Blocks" matches "BLOCKS" for MDB but not
        // otherwise; the directory ignores case for every type.
        var comparison = Type is BlockDatabaseType.Esri or BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE
            ? StringComparison.OrdinalIgnoreCase
            : StringComparison.Ordinal;

        return Type == table.TipoDb
            && string.Equals(Directory, table.Directorio, StringComparison.OrdinalIgnoreCase)
            && string.Equals(Database, table.NombreDbBlks, comparison)
            && string.Equals(Table, table.NombreTablaBlks, comparison);
    }
}

public sealed record DepositBlockSelection(RecMinDepositReference Deposit, BlockTableReference Table);
public sealed record BlockModelFieldSelection(RecMinDepositReference Deposit, BlockTableReference Table,
    string Host, string Port, string Database, string Weight, string Lithology, string Density);
