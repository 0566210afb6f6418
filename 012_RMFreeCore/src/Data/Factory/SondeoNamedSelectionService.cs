/*
 * Manages named selections of sondeos, stored as rows in the "secciones" table that pair a name
 * (seccion) with an idsondeo and a seleccion flag; only rows whose flag is TRUE are read or
 * changed. Every public method first builds a Schema and calls Load, so a missing table or column
 * fails before any SQL runs. Save, Rename and Delete open one write transaction on that table.
 * They read the current names through Names on the transaction's own command, run parameterised
 * statements on it and commit at the end. Overloads taking a SondeoDataSourceContext create and
 * dispose their own engine.
 */
using System.Data;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using static RMFreeCore.Data.Factory.SondeoInformationService;

namespace RMFreeCore.Data.Factory;

public static class SondeoNamedSelectionService
{
	/// <summary>
	/// Count is the number of distinct non-null idsondeo values found under that name.
	/// </summary>
	public sealed record Entry(string Name, int Count);
	public static List<Entry> List(SondeoDataSourceContext source) { using var e = CreateEngine(source); return List(e); }
	/// <summary>
	/// Groups rows by name case-insensitively, and the dictionary keeps the first spelling seen.
	/// For example, rows ("A",1), ("a",1) and ("a",2) give one entry "A" with Count 2. Blank names
	/// are skipped, while a name whose ids are all null still appears with Count 0.
	/// </summary>
	public static List<Entry> List(IDatabaseEngine engine)
	{
		var s = new Schema(engine); s.Load();
		var d = new Dictionary<string, HashSet<int>>(StringComparer.OrdinalIgnoreCase);
		using var r = engine.ExecuteReader($"SELECT {s.C("seccion")}, {s.C("idsondeo")} FROM {s.Q(s.Table)} WHERE {s.Selected}", null);
		while (r.Read())
		{
			var name = Convert.ToString(r[0]) ?? "";
			if (string.IsNullOrWhiteSpace(name)) continue;
			if (!d.TryGetValue(name, out var ids)) d[name] = ids = [];
			if (!r.IsDBNull(1)) ids.Add(Convert.ToInt32(r[1]));
		}
		return [.. d.Select(p => new Entry(p.Key, p.Value.Count)).OrderBy(p => p.Name, StringComparer.CurrentCultureIgnoreCase)];
	}
	private static string Param(IDatabaseEngine e, Schema s, DatabaseWriteCommand cmd, string name, string field, object? value) { cmd.Parameters.Add(e.CreateFieldParameter(name, s.Field(field), value)); return e.ParameterPlaceholder(name); }
	private static string Where(IDatabaseEngine e, Schema s, DatabaseWriteCommand cmd, string name) => s.Selected + " AND " + s.C("seccion") + " = " + Param(e, s, cmd, "@name", "seccion", name);
	/// <summary>
	/// Reuses the caller's command, so it runs inside that transaction. Spellings that differ only
	/// in case come back as separate entries, which is why callers filter case-insensitively and
	/// act on every match.
	/// </summary>
	private static string[] Names(Schema s, DatabaseWriteCommand cmd)
	{
		cmd.Parameters.Clear();
		cmd.CommandText = $"SELECT DISTINCT {s.C("seccion")} FROM {s.Q(s.Table)} WHERE {s.Selected}";
		using var reader = cmd.ExecuteReader();
		var names = new List<string>();
		while (reader.Read()) if (!reader.IsDBNull(0)) names.Add(Convert.ToString(reader[0])!);
		return [.. names];
	}
	public static int Save(SondeoDataSourceContext source, string name, IEnumerable<int> ids, bool overwrite = false, CancellationToken cancellation = default) { using var e = CreateEngine(source); return Save(e, source, name, ids, overwrite, cancellation); }
	public static int Save(IDatabaseEngine e, SondeoDataSourceContext source, string name, IEnumerable<int> ids, bool overwrite = false, CancellationToken cancellation = default)
	{
		// The name is trimmed and validated before the ids are looked at.
		var s = new Schema(e); s.Load(); name = s.Name(name);
		var values = ids.Distinct().ToArray();
		if (values.Length == 0) throw new ArgumentException("NoActive");
		// Falls back to "sondeos" when SondeosTable is blank, matching the table name
		// case-insensitively.
		var sondeos = e.ListTableNames().FirstOrDefault(t => t.Equals(string.IsNullOrWhiteSpace(source.SondeosTable) ? "sondeos" : source.SondeosTable, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingTable");
		var key = e.GetTableSchema(sondeos).FirstOrDefault(c => c.Name.Equals("idsondeo", StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingTable");
		cancellation.ThrowIfCancellationRequested();
		using var tx = e.BeginWriteTransaction(s.Table); using var cmd = tx.CreateCommand(cancellation);
		var existing = Names(s, cmd).Where(n => n.Equals(name, StringComparison.OrdinalIgnoreCase)).ToArray();
		if (existing.Length != 0 && !overwrite) throw new ArgumentException("Exists");
		// Overwriting keeps the stored spelling of the first match rather than the caller's
		// casing.
		if (existing.Length != 0) name = existing[0];
		// Ids are checked in batches of at least one. For example, 250 ids with a batch size of
		// 100 give queries of 100, 100 and 50.
		var size = Math.Max(1, e.KeyBatchSize);
		for (var offset = 0; offset < values.Length; offset += size)
		{
			cmd.Parameters.Clear(); var batch = values.Skip(offset).Take(size).ToArray();
			var names = batch.Select((id, i) => { var p = "@id" + i; cmd.Parameters.Add(e.CreateFieldParameter(p, key, id)); return e.ParameterPlaceholder(p); }).ToArray();
			cmd.CommandText = $"SELECT {s.Q(key.Name)} FROM {s.Q(sondeos)} WHERE {s.Q(key.Name)} IN ({string.Join(", ", names)})";
			using var found = cmd.ExecuteReader(); var set = new HashSet<int>(); while (found.Read()) set.Add(Convert.ToInt32(found[0]));
			// Any id missing from the sondeos table aborts before any delete or insert runs.
			if (batch.Any(id => !set.Contains(id))) throw new ArgumentException("InvalidIds");
		}
		// Removes every case variant of the name before the new rows go in.
		foreach (var old in existing) { cmd.Parameters.Clear(); cmd.CommandText = "DELETE FROM " + s.Q(s.Table) + " WHERE " + Where(e, s, cmd, old); cmd.ExecuteNonQuery(); }
		foreach (var idValue in values)
		{
			cmd.Parameters.Clear(); var ps = new[] { Param(e, s, cmd, "@name", "seccion", name), Param(e, s, cmd, "@id", "idsondeo", idValue), Param(e, s, cmd, "@selected", "seleccion", true) };
			cmd.CommandText = $"INSERT INTO {s.Q(s.Table)} ({s.C("seccion")}, {s.C("idsondeo")}, {s.C("seleccion")}) VALUES ({string.Join(", ", ps)})";
			// Each insert must report exactly one affected row.
			if (cmd.ExecuteNonQuery() != 1) throw new ArgumentException("SaveFailed");
		}
		// Returns the count of distinct ids saved.
		tx.Commit(); return values.Length;
	}
	public static void Rename(SondeoDataSourceContext source, string oldName, string newName) { using var e = CreateEngine(source); Rename(e, oldName, newName); }
	public static void Rename(IDatabaseEngine e, string oldName, string newName)
	{
		var s = new Schema(e); s.Load(); newName = s.Name(newName);
		using var tx = e.BeginWriteTransaction(s.Table); using var cmd = tx.CreateCommand(default);
		var names = Names(s, cmd); var olds = names.Where(n => n.Equals(oldName, StringComparison.OrdinalIgnoreCase)).ToArray();
		if (olds.Length == 0) throw new ArgumentException("MissingSelection");
		// Changing only the casing of a name is allowed. Any other new name that matches an
		// existing one is rejected. oldName itself is not trimmed.
		if (!oldName.Equals(newName, StringComparison.OrdinalIgnoreCase) && names.Any(n => n.Equals(newName, StringComparison.OrdinalIgnoreCase))) throw new ArgumentException("Exists");
		// "@new" and the "@name" added by Where are distinct, so both fit in one statement.
		foreach (var old in olds) { cmd.Parameters.Clear(); var pn = Param(e, s, cmd, "@new", "seccion", newName); cmd.CommandText = $"UPDATE {s.Q(s.Table)} SET {s.C("seccion")} = {pn} WHERE {Where(e, s, cmd, old)}"; cmd.ExecuteNonQuery(); }
		tx.Commit();
	}
	public static void Delete(SondeoDataSourceContext source, IEnumerable<string> names) { using var e = CreateEngine(source); Delete(e, names); }
	public static void Delete(IDatabaseEngine e, IEnumerable<string> names)
	{
		var s = new Schema(e); s.Load();
		using var tx = e.BeginWriteTransaction(s.Table); using var cmd = tx.CreateCommand(default);
		var set = names.ToHashSet(StringComparer.OrdinalIgnoreCase);
		// Requested names are matched case-insensitively, and names not present are ignored.
		foreach (var old in Names(s, cmd).Where(set.Contains)) { cmd.Parameters.Clear(); cmd.CommandText = "DELETE FROM " + s.Q(s.Table) + " WHERE " + Where(e, s, cmd, old); cmd.ExecuteNonQuery(); }
		tx.Commit();
	}
	private sealed class Schema
	{
		private readonly IDatabaseEngine db;
		/// <summary>
		/// Finds the "secciones" table case-insensitively. Fields stays empty until Load fills it.
		/// </summary>
		public Schema(IDatabaseEngine engine) { db = engine; Table = db.ListTableNames().FirstOrDefault(n => n.Equals("secciones", StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingTable"); Fields = []; }
		public string Table { get; } public List<DbColumnInfo> Fields { get; }
		public DbColumnInfo Field(string name) => Fields.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("MissingTable");
		public string Q(string name) => db.EscapeIdentifier(name);
		public string C(string name) => Q(Field(name).Name);
		public string Selected => C("seleccion") + " = TRUE";
		/// <summary>
		/// Looking up the three required columns makes Load throw at once if one is absent.
		/// </summary>
		public void Load() { Fields.AddRange(db.GetTableSchema(Table)); Field("seccion"); Field("idsondeo"); Field("seleccion"); }
		/// <summary>
		/// The length limit applies only when the column reports a positive MaxLength, and the
		/// value then goes through DatabaseFieldValue.Validate.
		/// </summary>
		public string Name(string value) { value = value.Trim(); if (value.Length == 0) throw new ArgumentException("NameRequired"); if (Field("seccion").MaxLength > 0 && value.Length > Field("seccion").MaxLength) throw new ArgumentException("NameTooLong"); DatabaseFieldValue.Validate(Field("seccion"), value); return value; }
	}
}
