/*
 * Reads one drillhole's data from its database: assay samples, lithology intervals, zone
 * intersections, collar position and deviation survey. Most readers come in two forms. One takes a
 * context, opens an engine through CreateEngine and disposes it after the query. The other takes
 * an open engine plus optional table names, and blank names fall back to fixed defaults. Column
 * names are matched case-insensitively against the table schema and escaped before they go into
 * SQL, while the drillhole id always travels as a parameter. ReadCombinedSamples runs the sample,
 * lithology and zone reads on one engine and passes the three tables to
 * SondeoCombinedSamples.Build.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Data.Infrastructure.Access;
using RMFreeCore.IO.Xml;
using RMFreeCore.Common;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

public static class SondeoInformationService
{
	/// <summary>
	/// Opens a single engine from the context, uses it for all three reads and disposes it when the
	/// method returns. The context supplies the sample, element, lithology and legend table names.
	/// </summary>
	public static DataTable ReadCombinedSamples(
		SondeoDataSourceContext context,
		int idSondeo,
		IEnumerable<SondeoSampleField> fields)
	{
		using IDatabaseEngine engine = CreateEngine(context);
		return ReadCombinedSamples(
			engine,
			idSondeo,
			fields,
			context.AssaysTable,
			context.AssayFieldsTable,
			context.LithologyTable,
			context.LithologyLegendTable);
	}

	/// <summary>
	/// Lithology is always read with its colour column. Zone intersections get no table names here,
	/// so they always come from "intersecciones" and "zonas". A missing column in any of the three
	/// reads throws before Build runs.
	/// </summary>
	public static DataTable ReadCombinedSamples(
		IDatabaseEngine engine,
		int idSondeo,
		IEnumerable<SondeoSampleField> fields,
		string? samplesTable = null,
		string? elementsTable = null,
		string? lithologyTable = null,
		string? legendTable = null)
	{
		DataTable samples = ReadSamples(engine, idSondeo, fields, samplesTable, elementsTable);
		DataTable lithology = ReadLithology(engine, idSondeo, lithologyTable, legendTable, true);
		DataTable zones = ReadZoneIntersections(engine, idSondeo);
		return SondeoCombinedSamples.Build(samples, lithology, zones);
	}

	/// <summary>
	/// Wraps the engine overload, taking the samples and elements table names from the context and
	/// disposing the engine afterwards.
	/// </summary>
	public static DataTable ReadSamples(
		SondeoDataSourceContext context,
		int idSondeo,
		IEnumerable<SondeoSampleField> fields)
	{
		using IDatabaseEngine engine = CreateEngine(context);
		return ReadSamples(engine, idSondeo, fields, context.AssaysTable, context.AssayFieldsTable);
	}

    /// <summary>
    /// Builds one SELECT over the samples table that returns DepthFrom, DepthTo and one AssayN
    /// column per visible field, ordered by depth. It then sets each Assay column's caption and
    /// extended properties. A blank samplesTable becomes "muestras".
    /// </summary>
    public static DataTable ReadSamples(
        IDatabaseEngine engine,
        int idSondeo,
        IEnumerable<SondeoSampleField> fields,
        string? samplesTable = null,
        string? elementsTable = null)
    {
        ArgumentNullException.ThrowIfNull(engine);
        ArgumentNullException.ThrowIfNull(fields);

		samplesTable = string.IsNullOrWhiteSpace(samplesTable)
			? "muestras"
			: samplesTable;
		List<DbColumnInfo> schema = engine.GetTableSchema(samplesTable);
        // Maps a required column name to its spelling in the schema, ignoring case, so the SQL
        // uses the database's own spelling. An absent column throws.
        DbColumnInfo Column(string name)
        {
			return schema.FirstOrDefault(
				x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
				?? throw new InvalidOperationException($"Column '{name}' was not found in '{samplesTable}'.");
        }

        // Hidden fields are dropped. The stable sort by Order fixes the Assay indexes: the visible
        // field with the lowest Order becomes Assay0, and fields with equal Order keep their input
        // order.
        List<SondeoSampleField> visible = fields
            .Where(f => f.IsVisible)
            .OrderBy(f => f.Order)
            .ToList();

		List<string> projection = [
			$"m.{engine.EscapeIdentifier(Column("desde").Name)} AS {engine.EscapeIdentifier("DepthFrom")}",
			$"m.{engine.EscapeIdentifier(Column("hasta").Name)} AS {engine.EscapeIdentifier("DepthTo")}"
		];
        List<DbColumnInfo> sourceColumns = [];
        // The index i ties each visible field to the alias "Assay"+i and to sourceColumns[i], and
        // the second loop relies on both sharing that index. For example, visible Cu (Order 1) and
        // Au (Order 2) become Assay0 and Assay1.
        for (int i = 0; i < visible.Count; i++)
        {
            SondeoSampleField field = visible[i];
            // A visible field with no source column stops the whole read instead of leaving a gap
            // in the Assay numbering.
            if (string.IsNullOrWhiteSpace(field.SourceColumnName))
            {
                throw new InvalidOperationException(
					$"The source column for sample element '{field.Name}' is unavailable.");
            }

			DbColumnInfo sourceColumn = Column(field.SourceColumnName);
            sourceColumns.Add(sourceColumn);
            projection.Add(
				$"m.{engine.EscapeIdentifier(sourceColumn.Name)} AS {engine.EscapeIdentifier("Assay" + i.ToString())}");
        }

        // Table and column names cannot be parameters, so they are escaped identifiers; only the
        // drillhole id is bound through @id.
        string sql =
			$"SELECT {string.Join(", ", projection)}\n" +
			$"FROM {engine.EscapeIdentifier(samplesTable)} m\n" +
			$"WHERE m.{engine.EscapeIdentifier(Column("idsondeo").Name)} = @id\n" +
			$"ORDER BY m.{engine.EscapeIdentifier(Column("desde").Name)}";
        DataTable result = engine.ExecuteQuery(
            sql,
            [engine.CreateParameter("@id", idSondeo)]);

        // Element legends are fetched in one query for all visible fields that have no project
        // legend.
        Dictionary<int, string?> defaultSampleLegends = ReadDefaultSampleLegends(
            engine,
			visible,
			elementsTable);
        for (int i = 0; i < visible.Count; i++)
        {
            SondeoSampleField field = visible[i];
            // The null-forgiving operator holds because every visible field added its alias to the
            // projection above.
            DataColumn column = result.Columns["Assay" + i.ToString()]!;
            // When Name is blank, the source column name is used instead. A unit is appended in
            // brackets, so "Cu" with unit "%" gives the caption "Cu (%)".
            string elementName = string.IsNullOrWhiteSpace(field.Name)
                ? field.SourceColumnName!
                : field.Name;
            column.Caption = string.IsNullOrWhiteSpace(field.Unit)
                ? elementName
                : $"{elementName} ({field.Unit})";
            column.ExtendedProperties["NumDecimals"] = field.NumDecimals;
            int? sourceElementId = GetSourceElementId(field);
            // Legend priority: the trimmed project legend first, then the element table's legend
            // for the field's source element id, then the trimmed field default, and finally an
            // empty string.
            column.ExtendedProperties["LegendName"] = !string.IsNullOrWhiteSpace(field.ProjectLegendName)
                ? field.ProjectLegendName.Trim()
                : sourceElementId.HasValue && defaultSampleLegends.TryGetValue(sourceElementId.Value, out string? defaultLegendName)
                    ? defaultLegendName
				: field.DefaultLegendName?.Trim() ?? string.Empty;
            // The numeric flag comes from the source column's schema type, not from the loaded
            // DataColumn. It is true only for integer, floating-point and decimal types.
            column.ExtendedProperties["IsNumeric"] =
                Type.GetTypeCode(sourceColumns[i].DataType) is
                    TypeCode.Byte or TypeCode.SByte or TypeCode.Int16 or TypeCode.UInt16 or
                    TypeCode.Int32 or TypeCode.UInt32 or TypeCode.Int64 or TypeCode.UInt64 or
                    TypeCode.Single or TypeCode.Double or TypeCode.Decimal;
        }

        return result;
    }

    /// <summary>
    /// Uses the explicit SourceElementId when set. Otherwise it parses a source column name such as
    /// "Elemento 12" (any case, any whitespace) into 12, or "Elemento -3" into -3. Any other name,
    /// or a number too large for int, gives null.
    /// </summary>
    private static int? GetSourceElementId(SondeoSampleField field)
    {
        if (field.SourceElementId.HasValue)
        {
            return field.SourceElementId;
        }

        Match match = Regex.Match(
			field.SourceColumnName ?? string.Empty,
			@"^Elemento\s+(-?\d+)$",
            RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
        return match.Success && int.TryParse(match.Groups[1].Value, out int id) ? id : null;
    }

    /// <summary>
    /// Returns an empty dictionary when no field needs a legend, when the elements table is not
    /// listed, or when it lacks an "elemento" or "colores" column. In those cases the caller falls
    /// back to the field defaults instead of failing.
    /// </summary>
    private static Dictionary<int, string?> ReadDefaultSampleLegends(
        IDatabaseEngine engine,
        List<SondeoSampleField> fields,
        string? elementsTable)
    {
        Dictionary<int, string?> result = [];
        List<int> elementIds = fields.Where(f => string.IsNullOrWhiteSpace(f.ProjectLegendName))
            .Select(GetSourceElementId).Where(id => id.HasValue).Select(id => id!.Value).Distinct().ToList();
        if (elementIds.Count == 0) return result;
        elementsTable = string.IsNullOrWhiteSpace(elementsTable) ? "elementos" : elementsTable;
        // The table name is matched against the engine's table list ignoring case, and the listed
        // spelling is used in the query. A blank name defaults to "elementos".
        string? resolvedElementsTable = engine.ListTableNames().FirstOrDefault(
            name => name.Equals(elementsTable, StringComparison.OrdinalIgnoreCase));
        if (resolvedElementsTable is null) return result;
		elementsTable = resolvedElementsTable;
        List<DbColumnInfo> schema = engine.GetTableSchema(elementsTable);
        DbColumnInfo? idColumn = schema.FirstOrDefault(
            c => c.Name.Equals("elemento", StringComparison.OrdinalIgnoreCase));
        DbColumnInfo? nameColumn = schema.FirstOrDefault(
            c => c.Name.Equals("colores", StringComparison.OrdinalIgnoreCase));
        if (idColumn is null || nameColumn is null) return result;
        // Creates one parameter per distinct id, named @el0, @el1 and so on, and joins them into
        // the IN list. For example, ids 5 and 9 give "IN (@el0, @el1)".
        List<IDataParameter> parameters = elementIds
            .Select((id, index) => engine.CreateParameter("@el" + index.ToString(), id)).ToList();
        string idParameterList = string.Join(", ", parameters.Select(p => p.ParameterName));
        string sql =
			$"SELECT e.{engine.EscapeIdentifier(idColumn.Name)} AS {engine.EscapeIdentifier("ElementId")},\n" +
			$"       e.{engine.EscapeIdentifier(nameColumn.Name)} AS {engine.EscapeIdentifier("LegendName")}\n" +
			$"FROM {engine.EscapeIdentifier(elementsTable)} e\n" +
			$"WHERE e.{engine.EscapeIdentifier(idColumn.Name)} IN ({idParameterList})";
        DataTable table = engine.ExecuteQuery(sql, parameters);
        foreach (DataRow row in table.Rows)
        {
            // Rows with a null id are skipped. A repeated id overwrites the earlier entry, and a
            // null legend is stored as an empty string.
            if (row.IsNull("ElementId"))
            {
                continue;
            }

            result[Convert.ToInt32(row["ElementId"])] = Convert.ToString(row["LegendName"])?.Trim() ?? string.Empty;
        }

        return result;
    }

    /// <summary>
    /// Wraps the engine overload using the context's lithology and legend tables. By default the
    /// colour column is not requested.
    /// </summary>
    public static DataTable ReadLithology(
        SondeoDataSourceContext context,
        int idSondeo,
        bool includeColor = false)
    {
        using IDatabaseEngine engine = CreateEngine(context);
        return ReadLithology(
            engine,
            idSondeo,
            context.LithologyTable,
            context.LithologyLegendTable,
            includeColor);
    }

    /// <summary>
    /// Only the flag is passed on, so the default intersection and zone table names are used
    /// whatever the context holds.
    /// </summary>
    public static DataTable ReadZoneIntersections(
        SondeoDataSourceContext context,
        int idSondeo,
        bool includeIdentity = false)
    {
        using IDatabaseEngine engine = CreateEngine(context);
        return ReadZoneIntersections(engine, idSondeo, includeIdentity: includeIdentity);
    }

    /// <summary>
    /// Saves RequireConfiguredDeposit before ResolveConfigured replaces the context, so the
    /// caller's flag decides whether tables are validated. Non-Access deposits get a factory
    /// engine. Its connection comes from the context, or is loaded by code from the connections XML
    /// in the app data path, and the method throws if neither is available. Access deposits open
    /// their file. On success the caller owns the returned engine and must dispose it.
    /// </summary>
    internal static IDatabaseEngine CreateEngine(SondeoDataSourceContext context)
    {
        ArgumentNullException.ThrowIfNull(context);
		bool requireConfiguredDeposit = context.RequireConfiguredDeposit;
		context = SondeoSourceAvailability.ResolveConfigured(context);
		DepositInfo deposit = context.Deposit
			?? throw new InvalidOperationException("The drillhole has no database source.");
        IDatabaseEngine engine = !deposit.IsAccess
            ? DatabaseEngineFactory.Create(new DbBlkInfo {
				TipoDb = deposit.TipoBd,
				GeodataDb = deposit.BdGeodata,
				Conexion = context.Connection
					?? ConnectionsXmlReader.LoadConnectionByCodigo(
						RecMinPaths.AppDataPath,
						deposit.IdConnection)
					?? throw new InvalidOperationException(
						"The database connection is unavailable.")
			})
            : new AccessDatabaseEngine(deposit.FileAccess);
		if (requireConfiguredDeposit)
		{
			// The engine is disposed before the validation error is rethrown, so a failed call
			// leaves no open engine behind.
			try { SondeoSourceAvailability.ValidateTables(engine, context); }
			catch { engine.Dispose(); throw; }
		}
		return engine;
    }

    /// <summary>
    /// Wraps the engine overload with the context's drillhole and deviation table names and
    /// disposes the engine afterwards.
    /// </summary>
    public static DataSet ReadSituationAndDeviations(
        SondeoDataSourceContext context,
        int idSondeo)
    {
        using IDatabaseEngine engine = CreateEngine(context);
        return ReadSituationAndDeviations(
			engine,
			idSondeo,
			context.SondeosTable,
			context.DeviationsTable);
    }

    /// <summary>
    /// A blank sondeosTable or deviationsTable becomes "sondeos" or "angulos". Both schemas are
    /// read first, and each column is resolved while its SQL string is built, so a missing column
    /// throws before that query runs. The result DataSet holds a Collar table (East, North,
    /// Elevation) and a Deviations table (Distance, Inclination, Direction).
    /// </summary>
    public static DataSet ReadSituationAndDeviations(
        IDatabaseEngine engine,
        int idSondeo,
        string? sondeosTable = null,
        string? deviationsTable = null)
    {
        ArgumentNullException.ThrowIfNull(engine);
		// Unlike the resolver in ReadSamples, this one returns the name already escaped.
		string Column(List<DbColumnInfo> schema, string name)
		{
			string? actual = schema.FirstOrDefault(
				l => string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))?.Name;
			return actual is null ? throw new InvalidOperationException($"Column '{name}' was not found.")
				: engine.EscapeIdentifier(actual);
		}

		sondeosTable = string.IsNullOrWhiteSpace(sondeosTable)
			? "sondeos"
			: sondeosTable;
		deviationsTable = string.IsNullOrWhiteSpace(deviationsTable)
			? "angulos"
			: deviationsTable;
		List<DbColumnInfo> sondeosSchema = engine.GetTableSchema(sondeosTable);
		List<DbColumnInfo> deviationsSchema = engine.GetTableSchema(deviationsTable);

		const string PARAM_IDSONDEO = "@id";

        string sql =
			$"SELECT c.{Column(sondeosSchema, "este")} AS {engine.EscapeIdentifier("East")},\n" +
			$"       c.{Column(sondeosSchema, "norte")} AS {engine.EscapeIdentifier("North")},\n" +
			$"       c.{Column(sondeosSchema, "elevacion")} AS {engine.EscapeIdentifier("Elevation")}\n" +
			$"FROM {engine.EscapeIdentifier(sondeosTable)} c\n" +
			$"WHERE c.{Column(sondeosSchema, "idsondeo")} = {PARAM_IDSONDEO}";
        DataTable collar = engine.ExecuteQuery(
            sql,
            [engine.CreateParameter(PARAM_IDSONDEO, idSondeo)]);
        // No collar row throws. Deviations may legitimately come back empty, and the method
        // returns them as they are.
        if (collar.Rows.Count == 0)
        {
            throw new InvalidOperationException(
				"The drillhole collar was not found in its database.");
        }

        collar.TableName = "Collar";

		// The distance column is resolved once and used in both the select list and the ORDER BY,
		// so deviations come back in order of distance along the hole.
		string distanceColumn = Column(deviationsSchema, "distancia");
        sql =
			$"SELECT a.{distanceColumn} AS {engine.EscapeIdentifier("Distance")},\n" +
			$"       a.{Column(deviationsSchema, "inclinacion")} AS {engine.EscapeIdentifier("Inclination")},\n" +
			$"       a.{Column(deviationsSchema, "direccion")} AS {engine.EscapeIdentifier("Direction")}\n" +
			$"FROM {engine.EscapeIdentifier(deviationsTable)} a\n" +
			$"WHERE a.{Column(deviationsSchema, "idsondeo")} = {PARAM_IDSONDEO}\n" +
			$"ORDER BY a.{distanceColumn}";
        DataTable deviations = engine.ExecuteQuery(
            sql,
            [engine.CreateParameter(PARAM_IDSONDEO, idSondeo)]);
        deviations.TableName = "Deviations";

        DataSet result = new();
        result.Tables.Add(collar);
        result.Tables.Add(deviations);
        return result;
    }

    /// <summary>
    /// Joins intersections to zones on idzona and keeps only this drillhole's rows with a zone id
    /// above zero, ordered by DepthFrom. The inner join drops intersections that have no matching
    /// zone row.
    /// </summary>
    public static DataTable ReadZoneIntersections(
        IDatabaseEngine engine,
        int idSondeo,
        string? intersectionsTable = null,
        string? zonesTable = null,
        bool includeIdentity = false)
    {
        ArgumentNullException.ThrowIfNull(engine);
        string Column(List<DbColumnInfo> schema, string name)
        {
            string? actual = schema.FirstOrDefault(c =>
				string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))?.Name;
			return actual is null ? throw new InvalidOperationException($"Column '{name}' was not found.")
				: engine.EscapeIdentifier(actual);
        }

		intersectionsTable = string.IsNullOrWhiteSpace(intersectionsTable)
			? "intersecciones" : intersectionsTable;
		zonesTable = string.IsNullOrWhiteSpace(zonesTable)
			? "zonas"
			: zonesTable;
        List<DbColumnInfo> intersectionSchema = engine.GetTableSchema(intersectionsTable);
        List<DbColumnInfo> zoneSchema = engine.GetTableSchema(zonesTable);
        string from = Column(intersectionSchema, "desde");
        string to = Column(intersectionSchema, "hasta");
        string borehole = Column(intersectionSchema, "idsondeo");
        string intersectionZone = Column(intersectionSchema, "idzona");
        string zoneKey = Column(zoneSchema, "idzona");
        string name = Column(zoneSchema, "zona");
        DbColumnInfo? identityColumn = intersectionSchema.FirstOrDefault(
			c => c.Name.Equals("id", StringComparison.OrdinalIgnoreCase));
        // With includeIdentity, ZoneId is always added, and ZoneIntersectionId is added only when
        // the intersections table has an "id" column. If that column is missing, only the ZoneId
        // column is added.
        string identity = includeIdentity
            ? $", i.{intersectionZone} AS {engine.EscapeIdentifier("ZoneId")}" +
              (identityColumn is null
                  ? string.Empty
                  : $", i.{engine.EscapeIdentifier(identityColumn.Name)}" +
                    $" AS {engine.EscapeIdentifier("ZoneIntersectionId")}")
            : string.Empty;
        string sql =
			$"SELECT i.{from} AS {engine.EscapeIdentifier("DepthFrom")},\n" +
			$"       i.{to} AS {engine.EscapeIdentifier("DepthTo")},\n" +
			$"       z.{name} AS {engine.EscapeIdentifier("Zone")}{identity}\n" +
			$"FROM {engine.EscapeIdentifier(intersectionsTable)} i\n" +
			$"INNER JOIN {engine.EscapeIdentifier(zonesTable)} z ON i.{intersectionZone} = z.{zoneKey}\n" +
			$"WHERE i.{intersectionZone} > 0 AND i.{borehole} = @id\n" +
			$"ORDER BY i.{from}";
        return engine.ExecuteQuery(sql, [engine.CreateParameter("@id", idSondeo)]);
    }

    /// <summary>
    /// A blank lithologyTable or legendTable becomes "litologia" or "idlitologia". Intervals are
    /// joined on idlito to the legend's "nombre corto", which is returned as Lithology. Ids of zero
    /// or below are excluded, and intervals with no legend row are dropped by the inner join. The
    /// "color" column is required only when includeColor is set, and then it is returned as
    /// ColorArgb.
    /// </summary>
    public static DataTable ReadLithology(
        IDatabaseEngine engine,
        int idSondeo,
        string? lithologyTable = null,
        string? legendTable = null,
        bool includeColor = false)
    {
        ArgumentNullException.ThrowIfNull(engine);
        string Column(List<DbColumnInfo> schema, string name)
        {
            string? actual = schema.FirstOrDefault(
				c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))?.Name;
			return actual is null ? throw new InvalidOperationException($"Column '{name}' was not found.")
				: engine.EscapeIdentifier(actual);
        }

		lithologyTable = string.IsNullOrWhiteSpace(lithologyTable)
			? "litologia"
			: lithologyTable;
		legendTable = string.IsNullOrWhiteSpace(legendTable)
			? "idlitologia"
			: legendTable;
		List<DbColumnInfo> lithologySchema = engine.GetTableSchema(lithologyTable);
		List<DbColumnInfo> legendSchema = engine.GetTableSchema(legendTable);
		string desde = Column(lithologySchema, "desde");
		string hasta = Column(lithologySchema, "hasta");
		string sondeoColumn = Column(
			lithologySchema,
			"idsondeo");
		string idLitologia = Column(
			lithologySchema,
			"idlito");
		string litologiaKey = Column(
			legendSchema,
			"idlito");
		string nombreCorto = Column(
			legendSchema,
			"nombre corto");
		string colorExpression = includeColor
			? $", d.{Column(legendSchema, "color")} AS {engine.EscapeIdentifier("ColorArgb")}"
			: string.Empty;

		// The ORDER BY lists the drillhole column first, but the filter keeps a single drillhole,
		// so rows come back ordered by depth.
		string sql =
			$"SELECT l.{desde} AS {engine.EscapeIdentifier("DepthFrom")},\n" +
			$"       l.{hasta} AS {engine.EscapeIdentifier("DepthTo")},\n" +
			$"       d.{nombreCorto} AS {engine.EscapeIdentifier("Lithology")}{colorExpression}\n" +
			$"FROM {engine.EscapeIdentifier(lithologyTable)} l\n" +
			$"INNER JOIN {engine.EscapeIdentifier(legendTable)} d ON l.{idLitologia} = d.{litologiaKey}\n" +
			$"WHERE l.{idLitologia} > 0 AND l.{sondeoColumn} = @id\n" +
			$"ORDER BY l.{sondeoColumn}, l.{desde}";

		return engine.ExecuteQuery(
			sql,
			[engine.CreateParameter("@id", idSondeo)]);
    }
}
