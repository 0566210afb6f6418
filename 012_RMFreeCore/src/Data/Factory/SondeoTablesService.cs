/*
 * Reads drill-hole ("sondeo") lookup lists, selections and interval data from a deposit's
 * database, which is either an Access file or a connection found by code in an XML file under the
 * app data path. Each DepositInfo method opens its own engine, builds SQL from engine-escaped
 * identifiers and placeholders, maps rows into small data objects, then disposes the engine.
 * InsertSelection writes hole ids under a selection id into sondeo_selections.
 * ReadSelectedSondeosRaw, ReadMuestrasIntervalsRaw, ReadLithologyIntervalsRaw and
 * ReadZoneIntervalsRaw join on that id, so the insert must come first. Overloads taking an
 * IDatabaseEngine reuse an engine the caller already holds and leave disposal to the caller.
 */
using System.Data;
using NpgsqlTypes;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;
public static class SondeoTablesService
{
    /// <summary>
    /// Option for a list of table sets, filled by ReadSets from the set's data table, catalog table
    /// and name. ToString returns Caption, so a list control shows the caption.
    /// </summary>
    public sealed class TableOption
    {
        public string CatalogTable { get; set; } = "";
        public string TableName { get; set; } = "";
        public string Caption { get; set; } = "";

        public override string ToString()
            => Caption;
    }
    /// <summary>
    /// Pairs a table name with its display caption; ToString returns the caption.
    /// </summary>
    public sealed class LitoTableOption
    {
        public string TableName { get; set; } = "";
        public string Caption { get; set; } = "";

        public override string ToString() => Caption;
    }
    /// <summary>
    /// Header values of one hole as filled by ReadSelectedSondeosRaw: X0, Y0 and Z0 come from the
    /// este, norte and elevacion columns, and IsGC and IsPlanned come from control and plan, each
    /// false when the column is null.
    /// </summary>
    public class SondeoDataRaw
    {
        public int Id;
        public string Nombre = "";
        public double X0;
        public double Y0;
        public double Z0;
        public bool IsGC;
        public bool IsPlanned;
    }

    /// <summary>
    /// Lists the distinct holes that have a row in secciones for the section given by islike,
    /// sorted by hole name. With exactName false the value is compared with LIKE and is passed as
    /// given, so any wildcards must already be in it. Returns an empty list when the connection
    /// code is not found. Unlike CreateEngine, the Access branch does not check for a blank file
    /// path.
    /// </summary>
    public static List<SondeoTablesService.SondeoListItem> ReadSondeosSeccionSeleccion(
    DepositInfo deposit,
    string appDataPath, string islike, string? whereClause = null, bool exactName = false)
    {
        var list = new List<SondeoListItem>();

        IDatabaseEngine engine;
        if (deposit.IsAccess)
        {
            engine = new AccessDatabaseEngine(deposit.FileAccess);
        }
        else
        {
            var connection = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath, deposit.IdConnection);
            if (connection == null)
                return list;
            engine = DatabaseEngineFactory.Create(new DbBlkInfo
            {
                TipoDb = deposit.TipoBd,
                Conexion = connection,
                GeodataDb = deposit.BdGeodata
            });
        }

        // Disposes the engine when the method ends; the reader is declared later, so it is
        // disposed first.
        using var _ = engine;
        var tbl = engine.EscapeIdentifier("sondeos");
        var tblInt = engine.EscapeIdentifier("secciones");
        var sql = $@"
            SELECT DISTINCT s.{engine.EscapeIdentifier("sondeo")},
                   s.{engine.EscapeIdentifier("idsondeo")}
            FROM {tblInt} i
            INNER JOIN {tbl} s
                ON i.{engine.EscapeIdentifier("idsondeo")} =
                   s.{engine.EscapeIdentifier("idsondeo")}";
        // The section filter is the only bound parameter; whereClause is inserted as raw SQL text
        // and may refer to the aliases i and s.
        sql += $" WHERE i.{engine.EscapeIdentifier("seccion")} {(exactName ? "=" : "LIKE")} {engine.ParameterPlaceholder("@section")}";
        // The parentheses keep an OR inside whereClause from escaping the AND with the section
        // filter.
        if (!string.IsNullOrWhiteSpace(whereClause))
            sql += $" AND ({whereClause})";
        sql += $" ORDER BY s.{engine.EscapeIdentifier("sondeo")}";
        // The SQL selects escaped lower-case names while the reads below use upper-case keys, so
        // the lookups rely on the provider matching column names without regard to case.
        using var reader = engine.ExecuteReader(sql, engine.CreateParameter("@section", islike));

        while (reader.Read())
        {
            // A null hole name becomes "" because DBNull converts to an empty string, but a null
            // IDSONDEO makes Convert.ToInt32 throw.
            list.Add(new SondeoListItem
            {
                Nombre = reader["SONDEO"]?.ToString() ?? "",
                IdSondeo = Convert.ToInt32(reader["IDSONDEO"])
            });
        }

        return list;
    }
    /// <summary>
    /// Lists the distinct holes that have at least one row in intersecciones, since the inner join
    /// drops holes without rows, sorted by name. whereClause is appended after WHERE without
    /// parentheses and may use the aliases i and s. Returns an empty list when no connection is
    /// found.
    /// </summary>
    public static List<SondeoTablesService.SondeoListItem> ReadSondeosZona(
        DepositInfo deposit,
        string appDataPath, string? whereClause = null)
    {
        var list = new List<SondeoListItem>();

        IDatabaseEngine engine;
        if (deposit.IsAccess)
        {
            engine = new AccessDatabaseEngine(deposit.FileAccess);
        }
        else
        {
            var connection = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath, deposit.IdConnection);
            if (connection == null)
                return list;
            engine = DatabaseEngineFactory.Create(new DbBlkInfo
            {
                TipoDb = deposit.TipoBd,
                Conexion = connection,
                GeodataDb = deposit.BdGeodata
            });
        }
        using var _ = engine;
        var tbl = engine.EscapeIdentifier("sondeos");
        var tblInt = engine.EscapeIdentifier("intersecciones");
        var sql = $@"
            SELECT DISTINCT s.{engine.EscapeIdentifier("sondeo")},
                   s.{engine.EscapeIdentifier("idsondeo")}
            FROM {tblInt} i
            INNER JOIN {tbl} s
                ON i.{engine.EscapeIdentifier("idsondeo")} =
                   s.{engine.EscapeIdentifier("idsondeo")}";
        if (!string.IsNullOrWhiteSpace(whereClause))
            sql += " WHERE " + whereClause;
        sql += " ORDER BY s." + engine.EscapeIdentifier("sondeo");
        using var reader = engine.ExecuteReader(sql);
        while (reader.Read())
        {
            list.Add(new SondeoListItem
            {
                Nombre = reader["SONDEO"]?.ToString() ?? "",
                IdSondeo = Convert.ToInt32(reader["IDSONDEO"])
            });
        }

        return list;
    }
    /// <summary>
    /// Lists every row of sondeos, or the rows that pass the raw whereClause, sorted by name. There
    /// is no join and no DISTINCT, and the column names are written unescaped.
    /// </summary>
    public static List<SondeoTablesService.SondeoListItem> ReadSondeos(
    DepositInfo deposit,
    string appDataPath,string? whereClause = null)
    {
        var list = new List<SondeoListItem>();

        IDatabaseEngine engine;
        if (deposit.IsAccess)
        {
            engine = new AccessDatabaseEngine(deposit.FileAccess);
        }
        else
        {
            var connection = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath, deposit.IdConnection);
            if (connection == null)
                return list;
            engine = DatabaseEngineFactory.Create(new DbBlkInfo
            {
                TipoDb = deposit.TipoBd,
                Conexion = connection,
                GeodataDb = deposit.BdGeodata
            });
        }
        using var _ = engine;
        string sql = $@"
            SELECT SONDEO, IDSONDEO
            FROM {engine.EscapeIdentifier("sondeos")}";
        if (!string.IsNullOrWhiteSpace(whereClause))
            sql += " WHERE " + whereClause;
        sql += " ORDER BY SONDEO";
        using var reader = engine.ExecuteReader(sql);
        while (reader.Read())
        {
            list.Add(new SondeoListItem
            {
                Nombre = reader["SONDEO"]?.ToString() ?? "",
                IdSondeo = Convert.ToInt32(reader["IDSONDEO"])
            });
        }

        return list;
    }
    /// <summary>
    /// Inserts one sondeo_selections row per item, all sharing the selection, session, user,
    /// project and created-at values and differing only in IdSondeo. An empty list returns before
    /// any engine is opened. Items are not de-duplicated, so a repeated IdSondeo inserts a repeated
    /// row.
    /// </summary>
    public static void InsertSelection(
    DepositInfo deposit,
    string appDataPath,
    string selectionId,
    string sessionId,
    string userName,
    int projectId,
    List<SondeoTablesService.SondeoListItem> items)
    {
        if (items.Count == 0)
            return;
        IDatabaseEngine engine;
        if (deposit.IsAccess)
        {
            engine = new AccessDatabaseEngine(deposit.FileAccess);
        }
        else
        {
            var connection = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath, deposit.IdConnection);
            if (connection == null) return;
            engine = DatabaseEngineFactory.Create(new DbBlkInfo
            {
                TipoDb = deposit.TipoBd,
                Conexion = connection,
                GeodataDb = deposit.BdGeodata
            });
        }
        using var _ = engine;
        // All inserts go through this transaction. The single Commit is at the end, so an
        // exception in the loop leaves the batch uncommitted when tx is disposed.
        using var tx = engine.BeginWriteTransaction("sondeo_selections");
        using var cmd = tx.CreateCommand();
        // The placeholder order must match the column list: @sel to Selection_Id, @ses to Sesion,
        // @usr to User_Name, @proj to Project_Id, @id to IdSondeo and @dt to Created_At.
        string[] parameterNames = ["@sel", "@ses", "@usr", "@proj", "@id", "@dt"];

        cmd.CommandText = $"""

                           INSERT INTO {engine.EscapeIdentifier("sondeo_selections")}
                           (Selection_Id, Sesion, User_Name, Project_Id, IdSondeo, Created_At)
                           VALUES ({string.Join(", ", parameterNames.Select(engine.ParameterPlaceholder))})
                           """;

        // The timestamp is taken once, so every row in the batch gets the same Created_At.
        var createdAt = engine.CreateParameter("@dt", DateTime.Now);
        createdAt.DbType = DbType.DateTime;
        // For PostgreSQL the parameter is typed as timestamp without time zone, and the value's
        // kind is set to Unspecified so the local wall-clock time is sent as it is.
        if (createdAt is Npgsql.NpgsqlParameter postgresCreatedAt)
        {
            postgresCreatedAt.NpgsqlDbType = NpgsqlDbType.Timestamp;
            postgresCreatedAt.Value = DateTime.SpecifyKind(DateTime.Now, DateTimeKind.Unspecified);
        }
        if (createdAt is System.Data.OleDb.OleDbParameter accessCreatedAt)
        {
            // Access parameters are typed as OleDb Date so the value is bound as a date rather
            // than inferred.
            accessCreatedAt.OleDbType = System.Data.OleDb.OleDbType.Date;
        }
        // The id parameter is kept in a variable so the loop can change only its Value and run the
        // same command again; the other five parameters stay fixed.
        var idParameter = engine.CreateParameter("@id", 0);
        foreach (var parameter in new[]
        {
                engine.CreateParameter("@sel", selectionId),
                engine.CreateParameter("@ses", sessionId),
                engine.CreateParameter("@usr", userName),
                engine.CreateParameter("@proj", projectId),
                idParameter, createdAt
        })
        {
            cmd.Parameters.Add(parameter);
        }

        foreach (var item in items)
        {
            idParameter.Value = item.IdSondeo;
            cmd.ExecuteNonQuery();
        }

        tx.Commit();
    }
    /// <summary>
    /// Returns sectors sorted by name, with a null IDSECTOR read as 0. Returns an empty list when
    /// no engine can be created. The finally block disposes the reader before the using disposes
    /// the engine.
    /// </summary>
    public static List<SectorInfo> ReadSectores(DepositInfo deposit, string appDataPath)
    {
        var lista = new List<SectorInfo>();
        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return lista;

        string sql = $@"
        SELECT 
            {engine.EscapeIdentifier("idsector")},
            {engine.EscapeIdentifier("sector")}
        FROM {engine.EscapeIdentifier("sectores")}
        ORDER BY {engine.EscapeIdentifier("sector")}";
        var reader = engine.ExecuteReader(sql);
        try
        {
            while (reader.Read())
            {
                lista.Add(new SectorInfo
                {
                    IdSector = reader["IDSECTOR"] != DBNull.Value ? Convert.ToInt32(reader["IDSECTOR"]) : 0,
                    Nombre = reader["SECTOR"]?.ToString() ?? ""
                });
            }

            return lista;
        }
        finally
        {
            reader.Dispose();
        }
    }

    /// <summary>
    /// Builds the engine for a deposit, or returns null when the Access path is blank or the
    /// connection code is not in the XML file. The caller owns the result and must dispose it.
    /// </summary>
    private static IDatabaseEngine? CreateEngine(DepositInfo deposit, string appDataPath)
    {
        if (deposit.IsAccess)
        {
            if (string.IsNullOrWhiteSpace(deposit.FileAccess))
                return null;

            return new AccessDatabaseEngine(deposit.FileAccess);
        }

        var connection = ConnectionsXmlReader.LoadConnectionByCodigo(appDataPath, deposit.IdConnection);
        if (connection == null)
            return null;

        return DatabaseEngineFactory.Create(new DbBlkInfo
        {
            TipoDb = deposit.TipoBd,
            Conexion = connection,
            GeodataDb = deposit.BdGeodata
        });
    }
    public static List<GrupoInfo> ReadGrupos(DepositInfo deposit, string appDataPath)
    {
        var lista = new List<GrupoInfo>();
        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return lista;

        string sql = "SELECT idgrupo, grupo FROM " + engine.EscapeIdentifier("grupos") + " ORDER BY grupo";

        var reader = engine.ExecuteReader(sql);
        try
        {
            lista.Add(new GrupoInfo { IdGrupo = -99, Nombre = "(*) Todos" });
            while (reader.Read())
            {
                lista.Add(new GrupoInfo
                {
                    IdGrupo = reader["idgrupo"] == DBNull.Value ? 0 : Convert.ToInt32(reader["idgrupo"]),
                    Nombre = reader["grupo"]?.ToString() ?? ""
                });
            }

            return lista;
        }
        finally
        {
            reader.Dispose();
        }
    }
    /// <summary>
    /// Returns an empty list without querying when no engine can be created.
    /// </summary>
    public static List<ZonaInfo> ReadZonas(DepositInfo deposit, string appDataPath)
    {
        using var engine = CreateEngine(deposit, appDataPath);
        return engine == null ? new List<ZonaInfo>() : ReadZonas(engine);
    }

    /// <summary>
    /// Returns an empty list when the zonas table does not exist instead of failing. Rows are
    /// sorted by name, and a null idzona reads as 0.
    /// </summary>
    public static List<ZonaInfo> ReadZonas(IDatabaseEngine eng)
    {
        var zonas = new List<ZonaInfo>();
        if (!eng.TableExists("zonas"))
            return zonas;
        var sql = $@"
SELECT 
    {eng.EscapeIdentifier("idzona")},
    {eng.EscapeIdentifier("zona")}
FROM {eng.EscapeIdentifier("zonas")}
ORDER BY {eng.EscapeIdentifier("zona")}";
        using var reader = eng.ExecuteReader(sql);
        while (reader.Read())
        {
            zonas.Add(new ZonaInfo
            {
                IdZona = reader["idzona"] == DBNull.Value ? 0 : Convert.ToInt32(reader["idzona"]),
                Nombre = reader["zona"]?.ToString() ?? ""
            });
        }

        return zonas;
    }
    /// <summary>
    /// Returns section names from secvis sorted by name, skipping null or blank names. Duplicates
    /// are kept because the query has no DISTINCT.
    /// </summary>
    public static List<string> ReadSecciones(DepositInfo deposit, string appDataPath)
    {
        var list = new List<string>();
        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;

        var sql = $@"
SELECT {engine.EscapeIdentifier("nombre")}
FROM {engine.EscapeIdentifier("secvis")}
ORDER BY {engine.EscapeIdentifier("nombre")}";

        var reader = engine.ExecuteReader(sql);
        try
        {
            while (reader.Read())
            {
                var valor = reader["nombre"]?.ToString();
                if (!string.IsNullOrWhiteSpace(valor))
                    list.Add(valor);
            }

            return list;
        }
        finally
        {
            reader.Dispose();
        }
    }

    /// <summary>
    /// Returns distinct section names whose seleccion flag is set. The literal TRUE must be valid
    /// in the engine's SQL dialect.
    /// </summary>
    public static List<string> ReadSelecciones(DepositInfo deposit, string appDataPath)
    {
        var list = new List<string>();
        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;

        var sql = $@"
SELECT DISTINCT {engine.EscapeIdentifier("seccion")}
FROM {engine.EscapeIdentifier("secciones")}
WHERE {engine.EscapeIdentifier("seleccion")} = TRUE
ORDER BY {engine.EscapeIdentifier("seccion")}";

        var reader = engine.ExecuteReader(sql);
        try
        {
            while (reader.Read())
            {
                var valor = reader["seccion"]?.ToString();
                if (!string.IsNullOrWhiteSpace(valor))
                    list.Add(valor);
            }

            return list;
        }
        finally
        {
            reader.Dispose();
        }
    }
    /// <summary>
    /// Returns the distinct cat values of sondeos as strings, in the database's sort order.
    /// </summary>
    public static List<string> ReadCategorias(DepositInfo deposit, string appDataPath)
    {
        var list = new List<string>();
        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;
        string sql = @$"
SELECT DISTINCT {engine.EscapeIdentifier("cat")}
FROM {engine.EscapeIdentifier("sondeos")}
ORDER BY {engine.EscapeIdentifier("cat")}";
        var reader = engine.ExecuteReader(sql);
        try
        {
            while (reader.Read())
            {
                // A null cat becomes "0", so nulls and a real 0 merge into one entry. For rows
                // NULL, 0 and 2 with nulls sorted first, the list is ["0", "2"]. The "0" sits
                // where the database places nulls, which may not be where a stored 0 would sort.
                var valor = reader["cat"] is DBNull ? "0" : reader["cat"]?.ToString();
                if (!string.IsNullOrWhiteSpace(valor) && !list.Contains(valor))
                    list.Add(valor);
            }

            return list;
        }
        finally
        {
            reader.Dispose();
        }
    }

    /// <summary>
    /// A blank table base name returns an empty list without opening an engine, as does a deposit
    /// with no engine.
    /// </summary>
    public static List<ElementoInfo> ReadElementos(
        DepositInfo deposit,
        string appDataPath,
        string tableBaseName,
        string usuario)
    {
        var result = new List<ElementoInfo>();
        if (string.IsNullOrWhiteSpace(tableBaseName))
            return result;

        using var engine = CreateEngine(deposit, appDataPath);
        return engine == null
            ? result
            : ReadElementos(engine, tableBaseName, usuario);
    }

    /// <summary>
    /// Elements come from the Draft table that SondeoSampleControlService.Load builds for this
    /// user, not from a direct query. Select with an empty filter returns all rows sorted by Order
    /// and then ElementId. The direct casts throw if a column holds DBNull or another type. Tabla
    /// is taken from Visible, Calculo from Calculations and Colores from Legend.
    /// </summary>
    public static List<ElementoInfo> ReadElementos(
        IDatabaseEngine engine,
        string tableBaseName,
        string usuario)
    {
        var state = SondeoSampleControlService.Load(
            engine,
            new SondeoDataSourceContext { AssayFieldsTable = tableBaseName },
            usuario);

        return state.Draft.Select("", "Order, ElementId")
            .Select(row => new ElementoInfo
            {
                Elemento = (int)row["ElementId"],
                Nombre = (string)row["Name"],
                Unidad = (string)row["Unit"],
                Tabla = (bool)row["Visible"],
                Calculo = (bool)row["Calculations"],
                Orden = (int)row["Order"],
                Decimales = (int)row["Decimals"],
                Colores = (string)row["Legend"]
            })
            .ToList();
    }
    /// <summary>
    /// Reads only nombre and unidad from the named table, sorted by nombre. The other ElementoInfo
    /// fields keep their defaults. A blank table name or a missing engine gives an empty list.
    /// </summary>
    public static List<ElementoInfo> ReadElementos_antes(
        DepositInfo deposit,
    string appDataPath, string tableName)
    {
        var list = new List<ElementoInfo>();
        if (string.IsNullOrWhiteSpace(tableName))
            return list;

        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;
        string sql = $@"
SELECT 
    {engine.EscapeIdentifier("nombre")},
    {engine.EscapeIdentifier("unidad")}
FROM {engine.EscapeIdentifier(tableName)}
ORDER BY {engine.EscapeIdentifier("nombre")}";

        var reader = engine.ExecuteReader(sql);
        try
        {
            while (reader.Read())
            {
                list.Add(new ElementoInfo
                {
                    Nombre = reader["nombre"]?.ToString() ?? "",
                    Unidad = reader["unidad"]?.ToString() ?? ""
                });
            }

            return list;
        }
        finally
        {
            reader.Dispose();
        }
    }
    /// <summary>
    /// Opens an engine for the deposit and returns an empty list when none can be created.
    /// </summary>
    public static List<SondeoTablesService.SondeoDataRaw> ReadSelectedSondeosRaw(
        DepositInfo deposit,
        string appDataPath,
        string selectionId)
    {
        var list = new List<SondeoDataRaw>();

        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;
        return ReadSelectedSondeosRaw(engine, selectionId);
    }

    public static List<SondeoTablesService.SondeoDataRaw> ReadSelectedSondeosRaw(
        IDatabaseEngine eng,
        string selectionId)
    {
        var list = new List<SondeoDataRaw>();

        const string sql = @"
SELECT s.idsondeo, s.sondeo, s.este, s.norte, s.elevacion, s.control, s.plan
FROM sondeo_selections ss
INNER JOIN sondeos s ON s.idsondeo = ss.idsondeo
WHERE ss.selection_id = @sel
ORDER BY s.sondeo";
        var param = eng.CreateParameter("@sel", selectionId);
        using var reader = eng.ExecuteReader(sql, param);
        while (reader.Read())
        {
            list.Add(new SondeoDataRaw
            {
                Id = Convert.ToInt32(reader["idsondeo"]),
                IsGC = reader["control"] != DBNull.Value && Convert.ToBoolean(reader["control"]),
                IsPlanned = reader["plan"] != DBNull.Value && Convert.ToBoolean(reader["plan"]),
                Nombre = reader["sondeo"].ToString() ?? "",
                X0 = Convert.ToDouble(reader["este"]),
                Y0 = Convert.ToDouble(reader["norte"]),
                Z0 = Convert.ToDouble(reader["elevacion"]),
            });
        }

        return list;
    }
    /// <summary>
    /// Opens an engine and returns an empty list when none can be created.
    /// </summary>
    public static List<SondeoDesviacionRaw> ReadDesviaciones(
    DepositInfo deposit,
    string appDataPath,
    int idSondeo)
    {

        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return new List<SondeoDesviacionRaw>();

        return ReadDesviaciones(engine, idSondeo);
    }

    public static List<SondeoDesviacionRaw> ReadDesviaciones(
        IDatabaseEngine eng,
        int idSondeo)
    {
        var list = new List<SondeoDesviacionRaw>();

        const string sql = @"
SELECT distancia, direccion, inclinacion
FROM angulos
WHERE idsondeo = @id
ORDER BY distancia";
        var param = eng.CreateParameter("@id", idSondeo);
        using var reader = eng.ExecuteReader(sql,param);
        while (reader.Read())
        {
            list.Add(new SondeoDesviacionRaw
            {
                Distancia = Convert.ToDouble(reader["distancia"]),
                Azimut = Convert.ToDouble(reader["direccion"]),
                Inclinacion = Convert.ToDouble(reader["inclinacion"])
            });
        }

        return list;
    }

    /// <summary>
    /// Unlike the other deposit overloads, this one throws InvalidOperationException when no engine
    /// can be created instead of returning an empty result.
    /// </summary>
    public static Dictionary<int, List<SondeoDesviacionRaw>> ReadDesviacionesBySondeo(
        DepositInfo deposit, string appDataPath, IEnumerable<int> ids)
    {
        using var engine = CreateEngine(deposit, appDataPath)
            ?? throw new InvalidOperationException("Database connection not found.");
        return ReadDesviacionesBySondeo(engine, ids);
    }

    /// <summary>
    /// Groups survey rows by hole for many ids at once. The ids are de-duplicated and split into
    /// chunks of KeyBatchSize, which must be at least 1, so each IN list stays bounded; for
    /// example, 250 distinct ids with a size of 100 run three queries of 100, 100 and 50. Holes
    /// with no rows are left out of the dictionary rather than given an empty list. An empty ids
    /// sequence runs no query.
    /// </summary>
    public static Dictionary<int, List<SondeoDesviacionRaw>> ReadDesviacionesBySondeo(
        IDatabaseEngine eng, IEnumerable<int> ids)
    {
        var result = new Dictionary<int, List<SondeoDesviacionRaw>>();
        var invalidDeviations = new HashSet<int>();
        foreach (var part in ids.Distinct().Chunk(eng.KeyBatchSize))
        {
            // Parameter names restart at @id0 in each chunk; this is allowed because each chunk
            // runs as a separate statement.
            var parameters = part.Select((id, i) => eng.CreateParameter("@id" + i, id)).ToArray();
            string sql = $@"
SELECT {eng.EscapeIdentifier("idsondeo")}, {eng.EscapeIdentifier("distancia")},
       {eng.EscapeIdentifier("direccion")}, {eng.EscapeIdentifier("inclinacion")}
FROM {eng.EscapeIdentifier("angulos")}
WHERE {eng.EscapeIdentifier("idsondeo")} IN ({string.Join(", ", parameters.Select(p => eng.ParameterPlaceholder(p.ParameterName!)))})
ORDER BY {eng.EscapeIdentifier("idsondeo")}, {eng.EscapeIdentifier("distancia")}";
            using var reader = eng.ExecuteReader(sql, parameters);
            while (reader.Read())
            {
                // The id is converted outside the try block, so a bad id propagates instead of
                // being skipped.
                int id = Convert.ToInt32(reader.GetValue(0));
                // Once a hole has a row that fails conversion, its remaining rows are skipped, so
                // a partly valid survey is never returned.
                if (invalidDeviations.Contains(id))
                    continue;
                if (!result.TryGetValue(id, out var list))
                    result.Add(id, list = new List<SondeoDesviacionRaw>());
                try
                {
                    list.Add(new SondeoDesviacionRaw
                    {
                        Distancia = Convert.ToDouble(reader.GetValue(1)),
                        Azimut = Convert.ToDouble(reader.GetValue(2)),
                        Inclinacion = Convert.ToDouble(reader.GetValue(3))
                    });
                }
                catch (Exception ex) when (ex is InvalidCastException or FormatException or OverflowException)
                {
                    // A DBNull or malformed value drops the whole hole. Distinct ids place each
                    // hole in one chunk, so it cannot be added again by a later chunk.
                    invalidDeviations.Add(id);
                    result.Remove(id);
                }
            }
        }
        return result;
    }
    /// <summary>
    /// Lists the lithology table sets that are ready.
    /// </summary>
    public static List<TableOption> ReadTablasLitologias(
    DepositInfo deposit, string appDataPath)
        => ReadSets(deposit, appDataPath, SondeoTableSetKind.Lithology);

    /// <summary>
    /// Lists the sample table sets that are ready.
    /// </summary>
    public static List<TableOption> ReadTablasMuestras(
    DepositInfo deposit, string appDataPath)
        => ReadSets(deposit, appDataPath, SondeoTableSetKind.Samples);

    /// <summary>
    /// Keeps only the sets of the given kind whose Ready flag is set, mapping DataTable to
    /// TableName and Name to Caption. Returns an empty list when no engine can be created.
    /// </summary>
    private static List<TableOption> ReadSets(DepositInfo deposit, string appDataPath, SondeoTableSetKind kind)
    {
        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return [];
        return SondeoTableSetService.List(engine).Where(s => s.Kind == kind && s.Ready)
            .Select(s => new TableOption { TableName = s.DataTable, CatalogTable = s.CatalogTable, Caption = s.Name })
            .ToList();
    }
    /// <summary>
    /// Returns the assay intervals of the selection's holes, ordered by hole and from-depth. Each
    /// interval carries one value per active element in Orden order, with null where the cell is
    /// DBNull. Throws when an element's column is missing from the table.
    /// </summary>
    public static List<AssayIntervalRaw> ReadMuestrasIntervalsRaw(
    DepositInfo deposit,
    string appDataPath,
    string selectionId,
    string tablaMuestras,
    List<ElementoInfo> elementosActivos)
    {
        var list = new List<AssayIntervalRaw>();

        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;
        var selTable = engine.EscapeIdentifier("sondeo_selections");
        var muesTable = engine.EscapeIdentifier(tablaMuestras);
        var schemaAssay = engine.GetTableSchema(tablaMuestras);

        var muestraCols = new List<string>();

        // OrderBy is stable, so elements with equal Orden keep their input order. The same array
        // fixes both the SELECT column order and the order of Valores.
        var orderedElementos = elementosActivos
            .OrderBy(e => e.Orden)
            .ToArray();

        foreach (var el in orderedElementos)
        {
            // Each element maps to a column named "Elemento " plus its number. It is matched
            // against the schema without regard to case, and the schema's own spelling is escaped
            // and used.
            string originalName = "Elemento " + el.Elemento;

            var actualMuestra = schemaAssay
                .FirstOrDefault(c => string.Equals(c.Name, originalName, StringComparison.OrdinalIgnoreCase))
                ?.Name;

            if (actualMuestra == null)
                throw new InvalidOperationException(
                    $"Column '{originalName}' was not found in '{tablaMuestras}'.");

            muestraCols.Add($"m.{engine.EscapeIdentifier(actualMuestra)}");
        }

        // With no active elements only the three fixed columns are selected, and each Valores list
        // stays empty.
        var muestraSelect = muestraCols.Count == 0
            ? ""
            : ",\n    " + string.Join(",\n    ", muestraCols);

        string sql = $@"
SELECT 
    m.{engine.EscapeIdentifier("idsondeo")},
    m.{engine.EscapeIdentifier("desde")},
    m.{engine.EscapeIdentifier("hasta")}
    {muestraSelect}
FROM ({selTable} s
INNER JOIN {muesTable} m 
    ON m.{engine.EscapeIdentifier("idsondeo")} = s.{engine.EscapeIdentifier("idsondeo")}
)
WHERE s.{engine.EscapeIdentifier("selection_id")} = @sel
ORDER BY m.{engine.EscapeIdentifier("idsondeo")}, 
         m.{engine.EscapeIdentifier("desde")}";

        var param = engine.CreateParameter("@sel", selectionId);
        using var reader = engine.ExecuteReader(sql, param);

        while (reader.Read())
        {
            var item = new AssayIntervalRaw
            {
                IdSondeo = Convert.ToInt32(reader.GetValue(0)),
                Desde = Convert.ToDouble(reader.GetValue(1)),
                Hasta = Convert.ToDouble(reader.GetValue(2)),
                Valores = new List<object?>(orderedElementos.Length)
            };

            for (int i = 0; i < orderedElementos.Length; i++)
            {
                // Element values start at reader column 3, after idsondeo, desde and hasta. For
                // example, elements with Orden 2 (Elemento 7) and Orden 1 (Elemento 3) put
                // Elemento 3 at column 3 and in Valores[0].
                var val = reader.GetValue(i + 3);
                item.Valores.Add(val == DBNull.Value ? null : val);
            }

            list.Add(item);
        }

        return list;
    }
    /// <summary>
    /// Returns the lithology intervals of the selection's holes with their legend short name,
    /// description and color, ordered by hole and from-depth. The inner join to the legend drops
    /// any interval whose idlito has no legend row. The "nombre corto" column name contains a
    /// space, so it is escaped.
    /// </summary>
    public static List<LitoIntervalRaw> ReadLithologyIntervalsRaw(
        DepositInfo deposit,
        string appDataPath,
        string selectionId,
        string tablaLitologias,
        string tablaLeyenda)
    {
        var list = new List<LitoIntervalRaw>();

        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;
        var selTable = engine.EscapeIdentifier("sondeo_selections");
        var litoTable = engine.EscapeIdentifier(tablaLitologias);
        var leyenda = engine.EscapeIdentifier(tablaLeyenda);
        var shortName = engine.EscapeIdentifier("nombre corto");

        string sql = $@"
SELECT 
    l.idsondeo,
    l.desde,
    l.hasta,
    l.idlito,
    y.{shortName},
    y.descripcion,
    y.color
FROM ({selTable} s
INNER JOIN {litoTable} l 
    ON l.idsondeo = s.idsondeo
) INNER JOIN {leyenda} y 
    ON y.idlito = l.idlito
WHERE s.selection_id = @sel
ORDER BY l.idsondeo, l.desde";

        var param = engine.CreateParameter("@sel", selectionId);
        using var reader = engine.ExecuteReader(sql, param);

        while (reader.Read())
        {
            // Convert.ToInt32 on color or idlito throws when the value is null.
            list.Add(new LitoIntervalRaw
            {
                IdSondeo = Convert.ToInt32(reader["idsondeo"]),
                Desde = Convert.ToDouble(reader["desde"]),
                Hasta = Convert.ToDouble(reader["hasta"]),
                IdLito = Convert.ToInt32(reader["idlito"]),
                NombreCorto = reader["nombre corto"]?.ToString() ?? "",
                Descripcion = reader["descripcion"]?.ToString() ?? "",
                ColorArgb = Convert.ToInt32(reader["color"])
            });
        }

        return list;
    }
    /// <summary>
    /// Runs the caller's SQL as given, with or without parameters. The result must include sondeo
    /// and idsondeo columns, and a null idsondeo makes the conversion throw.
    /// </summary>
    public static List<SondeoTablesService.SondeoListItem> ReadSondeosBySql(
        DepositInfo deposit,
        string appDataPath, string sql, List<System.Data.IDataParameter>? parameters = null)
    {
        var list = new List<SondeoListItem>();

        using var engine = CreateEngine(deposit, appDataPath);
        if (engine == null)
            return list;
        var reader = parameters == null
            ? engine.ExecuteReader(sql)
            : engine.ExecuteReader(sql, parameters);
        try
        {
            while (reader.Read())
            {
                list.Add(new SondeoListItem
                {
                    Nombre = reader["sondeo"]?.ToString() ?? "",
                    IdSondeo = Convert.ToInt32(reader["idsondeo"])
                });
            }

            return list;
        }
        finally
        {
            reader.Dispose();
        }
    }
    /// <summary>
    /// One zone interval along a hole: hole id, zone id, from- and to-depth, and zone name.
    /// </summary>
    public sealed record ZoneIntervalRaw(int IdSondeo, int IdZona, double Desde, double Hasta, string Nombre);

    /// <summary>
    /// Returns an empty list when no engine can be created.
    /// </summary>
    public static List<ZoneIntervalRaw> ReadZoneIntervalsRaw(DepositInfo deposit, string appDataPath, string selectionId)
    {
        using var engine = CreateEngine(deposit, appDataPath);
        return engine == null ? [] : ReadZoneIntervalsRaw(engine, selectionId);
    }

    /// <summary>
    /// Column finds a column in a table schema without regard to case, escapes its actual spelling
    /// and throws when it is absent; E only escapes a name. The query returns intersections with a
    /// positive zone id for the selection's holes, joined to their zone names and ordered by hole
    /// and from-depth. If either table is missing, the result is empty.
    /// </summary>
    public static List<ZoneIntervalRaw> ReadZoneIntervalsRaw(IDatabaseEngine engine, string selectionId)
    {
        string Column(List<RMFreeCore.Data.Infrastructure.DbColumnInfo> schema, string name)
            => engine.EscapeIdentifier(schema.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))?.Name
               ?? throw new InvalidOperationException("Column '" + name + "' was not found."));
        string E(string name) => engine.EscapeIdentifier(name);
        if (!engine.TableExists("intersecciones") || !engine.TableExists("zonas"))
        {
            return [];
        }

        var intersections = engine.GetTableSchema("intersecciones");
        var zones = engine.GetTableSchema("zonas");
        // The AS aliases give the reader fixed column names whatever the case of the underlying
        // columns.
        var sql = $"SELECT i.{Column(intersections, "idsondeo")} AS {E("HoleId")}, i.{Column(intersections, "idzona")} AS {E("ZoneId")},\n i.{Column(intersections, "desde")} AS {E("DepthFrom")}, i.{Column(intersections, "hasta")} AS {E("DepthTo")}, z.{Column(zones, "zona")} AS {E("ZoneName")}\nFROM ({E("sondeo_selections")} s INNER JOIN {E("intersecciones")} i ON s.{E("idsondeo")}=i.{Column(intersections, "idsondeo")})\nINNER JOIN {E("zonas")} z ON i.{Column(intersections, "idzona")}=z.{Column(zones, "idzona")}\nWHERE s.{E("selection_id")}={engine.ParameterPlaceholder("@sel")} AND i.{Column(intersections, "idzona")}>0\nORDER BY i.{Column(intersections, "idsondeo")}, i.{Column(intersections, "desde")}";
        var rows = new List<ZoneIntervalRaw>();
        using var reader = engine.ExecuteReader(sql, engine.CreateParameter("@sel", selectionId));
        while (reader.Read())
        {
            // Skips a row when any of the five selected columns, read by ordinal, is null.
            if (Enumerable.Range(0, 5).Any(reader.IsDBNull))
                continue;
            double from = Convert.ToDouble(reader["DepthFrom"]), to = Convert.ToDouble(reader["DepthTo"]);
            string name = Convert.ToString(reader["ZoneName"])?.Trim() ?? "";
            // Keeps a row only when both depths are finite, the to-depth exceeds the from-depth
            // and the trimmed name is non-empty. From 12.5 to 12.5 is dropped, while from 10 to 14
            // with name " A " is kept as "A".
            if (double.IsFinite(from) && double.IsFinite(to) && to > from && name.Length > 0)
                rows.Add(new ZoneIntervalRaw(Convert.ToInt32(reader["HoleId"]), Convert.ToInt32(reader["ZoneId"]), from, to, name));
        }
        return rows;
    }

    /// <summary>
    /// A hole id and name pair; ToString returns the name, so a list control shows it.
    /// </summary>
    public sealed class SondeoListItem
    {
        public int IdSondeo { get; set; }
        public string Nombre { get; set; } = "";
        public override string ToString() => Nombre;
    }
}
