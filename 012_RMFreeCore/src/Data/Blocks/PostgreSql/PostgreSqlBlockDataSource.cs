/*
 * Supplies only the PostgreSQL database type, adding nothing else to ServerBlockDataSourceBase.
 */
using Npgsql;
using RMFreeCore.Models;
using System.Data;

namespace RMFreeCore.Data.Blocks.PostgreSql
{
    public sealed class PostgreSqlBlockDataSource
    : ServerBlockDataSourceBase
    {
        protected override BlockDatabaseType DbType => BlockDatabaseType.PostgreSql;

    }
}
