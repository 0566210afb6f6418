/*
 * Makes sure the SONDEO_SELECTIONS table exists in a deposit's database and removes its rows older
 * than 24 hours. EnsureTableAndCleanup opens an engine through CreateEngine, creates the table
 * only when TableExists reports it missing, then always runs the cleanup, picking both SQL texts
 * by database type. A null deposit or engine makes the call do nothing.
 */
using System;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.Models;
using RMFreeCore.IO.Xml;

namespace RMFreeCore.Data.Factory
{
    public static class SondeoSelectionsService
    {
        /// <summary>
        /// Only the existence check uses this constant; the SQL texts spell the name themselves,
        /// upper case for Access and lower case elsewhere.
        /// </summary>
        private const string TableName = "SONDEO_SELECTIONS";

        public static void EnsureTableAndCleanup(DepositInfo deposit, string appDataPath)
        {
            if (deposit == null) return;

            using var engine = CreateEngine(deposit, appDataPath);
            if (engine == null) return;

            // 1) Si no existe, crearla (en cada DB)
            if (!engine.TableExists(TableName))
            {
                var createSql = GetCreateTableSql(deposit.TipoBd);
                engine.ExecuteNonQuery(createSql);
            }

            // 2) Limpieza 24h
            var cleanSql = GetCleanupSql(deposit.TipoBd);
            engine.ExecuteNonQuery(cleanSql);
        }

        /// <summary>
        /// Returns null rather than throwing when an Access deposit has no file path or a server
        /// deposit's connection code isn't found in the connections XML under appDataPath.
        /// </summary>
        private static IDatabaseEngine CreateEngine(DepositInfo deposit, string appDataPath)
        {
            if (deposit.IsAccess)
            {
                if (string.IsNullOrWhiteSpace(deposit.FileAccess))
                    return null;

                return new AccessDatabaseEngine(deposit.FileAccess);
            }

            var conn = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath, deposit.IdConnection);
            if (conn == null)
                return null;

            // Server deposits hand their type, the loaded connection and the geodata database name
            // to the factory.
            var blk = new DbBlkInfo
            {
                TipoDb = deposit.TipoBd,
                Conexion = conn,
                GeodataDb = deposit.BdGeodata
            };
            return DatabaseEngineFactory.Create(blk);
        }

        // ------------- SQL por motor -------------

        private static string GetCreateTableSql(BlockDatabaseType dbType)
        {
            switch (dbType)
            {
                case BlockDatabaseType.MDB:
                case BlockDatabaseType.MDBFREE:
                    // The Access text has no IF NOT EXISTS and no indexes, and CREATED_AT has no
                    // default, so rows inserted here must supply their own timestamp.
                    return @"
CREATE TABLE SONDEO_SELECTIONS (
  SELECTION_ID TEXT(40) NOT NULL,
  USER_NAME    TEXT(50) NOT NULL,
  SESION       TEXT(20) NOT NULL,
  PROJECT_ID   LONG NULL,
  IDSONDEO     LONG NOT NULL,
  CREATED_AT   DATETIME NOT NULL
);";

                case BlockDatabaseType.PostgreSql:
                    return @"
CREATE TABLE IF NOT EXISTS sondeo_selections (
  selection_id text NOT NULL,
  user_name    text NOT NULL,
  sesion       text NOT NULL,
  project_id   integer NULL,
  idsondeo     integer NOT NULL,
  created_at   timestamp NOT NULL DEFAULT now()
);
CREATE INDEX IF NOT EXISTS ix_ss_sel     ON sondeo_selections(selection_id);
CREATE INDEX IF NOT EXISTS ix_ss_created ON sondeo_selections(created_at);";

                case BlockDatabaseType.MySql:
                case BlockDatabaseType.MariaDb:
                    return @"
CREATE TABLE IF NOT EXISTS sondeo_selections (
  selection_id varchar(40) NOT NULL,
  user_name    varchar(50) NOT NULL,
  sesion       varchar(20) NOT NULL,
  project_id   int NULL,
  idsondeo     int NOT NULL,
  created_at   datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,
  INDEX ix_ss_sel (selection_id),
  INDEX ix_ss_created (created_at)
);";

                default:
                    // Since the cleanup always runs, a deposit of any other type makes
                    // EnsureTableAndCleanup throw even when the table already exists.
                    throw new NotSupportedException($"DB not supported: {dbType}");
            }
        }

        private static string GetCleanupSql(BlockDatabaseType dbType)
        {
            switch (dbType)
            {
                case BlockDatabaseType.MDB:
                case BlockDatabaseType.MDBFREE:
                    // Each variant compares against the database's own clock: a row created at
                    // 09:00 is deleted by any run after 09:00 the next day.
                    return "DELETE FROM SONDEO_SELECTIONS WHERE CREATED_AT < DateAdd('h', -24, Now());";

                case BlockDatabaseType.PostgreSql:
                    return "DELETE FROM sondeo_selections WHERE created_at < now() - interval '24 hours';";

                case BlockDatabaseType.MySql:
                case BlockDatabaseType.MariaDb:
                    return "DELETE FROM sondeo_selections WHERE created_at < (NOW() - INTERVAL 24 HOUR);";

                default:
                    throw new NotSupportedException($"DB not supported: {dbType}");
            }
        }
    }
}
