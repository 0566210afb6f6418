/*
 * Maps a BlockDatabaseType value to a new block data source. Both MDB kinds share the Access
 * implementation, MySql and MariaDb share the MySQL one, and PostgreSql gets its own; each call
 * builds a fresh instance.
 */
using System;
using RMFreeCore.Data.Abstractions;
using RMFreeCore.Data.Blocks.Access;
using RMFreeCore.Data.Blocks.MySql;
using RMFreeCore.Data.Blocks.PostgreSql;
using RMFreeCore.Models;

namespace RMFreeCore.Data
{
    public static class BlockDataSourceFactory
    {
        public static IBlockDataSource Create(BlockDatabaseType type)
        {
            switch (type)
            {
                case BlockDatabaseType.MDB:
                case BlockDatabaseType.MDBFREE:
                    return new AccessBlockDataSource();

                case BlockDatabaseType.PostgreSql:
                    return new PostgreSqlBlockDataSource();

                case BlockDatabaseType.MySql:
                case BlockDatabaseType.MariaDb:
                    return new MySqlBlockDataSource();

                // Any other value throws, including undefined numbers cast to the enum, so callers
                // never get null back.
                default:
                    throw new ArgumentOutOfRangeException(nameof(type));
            }
        }
    }
}
