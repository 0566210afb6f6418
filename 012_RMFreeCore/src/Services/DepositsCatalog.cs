/*
 * Loads a storage's PROJECTS catalogue into a DataTable once, at construction. Add and Import
 * change only that table until Save writes it back. Deposit reads the same column names that Add
 * writes. Import first matches or creates server connections in the storage's connection
 * catalogue, saving that catalogue at once, then renames clashing deposits and calls Add.
 */
using System.Data;
using System.Globalization;
using RMFreeCore.Common;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RMFreeCore.Services;

/// <summary>The deposit catalogue (PROJECTS_{schema,data}.xml) of a user storage.</summary>
public sealed class DepositsCatalog
{
    public DepositsCatalog(RecMinUserStorage storage)
    {
        Storage = storage ?? throw new ArgumentNullException(nameof(storage));
        // Resolved once, so Save and the lookups all use the same absolute folder.
        DirectoryPath = Path.GetFullPath(storage.CatalogDirectory);
        Table = RecMinProCatalog.ReadTable(DirectoryPath, "PROJECTS", true);
    }

    public RecMinUserStorage Storage { get; }

    public string DirectoryPath { get; }

    public DataTable Table { get; }

    /// <summary>The cell as text; a missing column or a null cell gives "".</summary>
    public static string Text(DataRow row, string column) =>
        row.Table.Columns.Contains(column) && row[column] is not DBNull
            ? Convert.ToString(row[column], CultureInfo.InvariantCulture) ?? ""
            : "";

    /// <summary>
    /// Display names for the three server kinds; any other kind shows its enum name, such as
    /// "SQLite".
    /// </summary>
    public static string DatabaseTypeLabel(BlockDatabaseType type) => type switch
    {
        BlockDatabaseType.PostgreSql => "PostgreSQL",
        BlockDatabaseType.MySql => "MySQL",
        BlockDatabaseType.MariaDb => "MariaDB",
        _ => type.ToString()
    };

    /// <summary>A catalogue row as a deposit, read as DepositsXmlReader reads it.</summary>
    public static DepositInfo Deposit(DataRow row)
    {
        // Empty or unparsable numbers read as 0 instead of throwing, so one bad cell does not stop
        // a row from being read.
        static int Number(string text) => int.TryParse(text.Trim(), out int value) ? value : 0;
        static double Real(string text) => double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : 0;
        DepositInfo deposit = new()
        {
            Nombre = Text(row, "NOMBRE").Trim(),
            ZonaUtm = Number(Text(row, "USO")),
            Hemi = Text(row, "HEMISFERIO").Trim(),
            Codigo = Number(Text(row, "CODIGO")),
            IdConnection = Number(Text(row, "ID_CONEXION")),
            TipoBd = DepositsXmlReader.ReadDatabaseType(Text(row, "TIPO_DB")),
            Directorio = Text(row, "DIRECTORIO").Trim(),
            BdGeodata = Text(row, "BD_GEODATA").Trim(),
            OrigenX = Real(Text(row, "ORIGEN_X")),
            OrigenY = Real(Text(row, "ORIGEN_Y")),
            Descripcion = Text(row, "DESCRIPCION")
        };
        if (deposit.IsAccess)
        {
            string file = Text(row, "ARCHIVO_MDB").Trim();
            // Without ARCHIVO_MDB, the file is taken as Directorio\geo_data\<BdGeodata>.mdb; for
            // example, BdGeodata "north" gives geo_data\north.mdb.
            deposit.FileAccess = file.Length > 0 ? file : Path.Combine(deposit.Directorio, "geo_data", deposit.BdGeodata + ".mdb");
        }
        return deposit;
    }

    /// <summary>
    /// Adds the deposit as a catalogue row under the next free CODIGO, in the columns Deposit reads; a name already
    /// catalogued (ignoring case) throws Duplicate. Save writes it.
    /// </summary>
    public DataRow Add(DepositInfo deposit)
    {
        // Deleted rows are left out because reading their cells throws; they count neither for
        // names nor for codes.
        var rows = Table.Rows.Cast<DataRow>().Where(r => r.RowState != DataRowState.Deleted).ToList();
        if (string.IsNullOrWhiteSpace(deposit.Nombre)) throw new ArgumentException("InvalidName");
        if (rows.Any(r => Text(r, "NOMBRE").Trim().Equals(deposit.Nombre.Trim(), StringComparison.CurrentCultureIgnoreCase)))
            throw new ArgumentException("Duplicate");
        // The new code is one above the highest present, counting unparsable codes as 0. Codes 1,
        // 4 and 2 give 5, and an empty table gives 1; gaps are not reused.
        deposit.Codigo = rows.Select(r => int.TryParse(Text(r, "CODIGO"), out int v) ? v : 0).DefaultIfEmpty(0).Max() + 1;
        var values = new Dictionary<string, object>
        {
            ["CODIGO"] = deposit.Codigo, ["NOMBRE"] = deposit.Nombre.Trim(), ["USO"] = deposit.ZonaUtm, ["HEMISFERIO"] = deposit.Hemi,
            ["ID_CONEXION"] = deposit.IdConnection, ["TIPO_DB"] = deposit.TipoBd.ToString(), ["DIRECTORIO"] = deposit.Directorio,
            ["BD_GEODATA"] = deposit.BdGeodata, ["ARCHIVO_MDB"] = deposit.IsAccess ? deposit.FileAccess : "",
            ["ORIGEN_X"] = deposit.OrigenX, ["ORIGEN_Y"] = deposit.OrigenY, ["DESCRIPCION"] = deposit.Descripcion
        };
        DataRow row = Table.NewRow();
        foreach (var pair in values)
        {
            // A column missing from the table is added as text, and each value is converted to its
            // column's type with invariant culture; for example, OrigenX 1.5 is stored as "1.5".
            DataColumn column = Table.Columns[pair.Key] ?? Table.Columns.Add(pair.Key, typeof(string));
            row[column] = Convert.ChangeType(pair.Value, column.DataType, CultureInfo.InvariantCulture);
        }
        Table.Rows.Add(row);
        return row;
    }

    /// <summary>Writes the table to PROJECTS_schema.xml and PROJECTS_data.xml, each through a temporary file.</summary>
    public void Save()
    {
        Directory.CreateDirectory(DirectoryPath);
        if (string.IsNullOrEmpty(Table.TableName)) Table.TableName = "PROJECTS";
        string schema = Path.Combine(DirectoryPath, "PROJECTS_schema.xml"), data = Path.Combine(DirectoryPath, "PROJECTS_data.xml"),
            suffix = "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            // Both files are written under temporary names and moved over the real files only
            // after both writes succeed.
            Table.WriteXmlSchema(schema + suffix);
            Table.WriteXml(data + suffix);
            File.Move(schema + suffix, schema, true);
            File.Move(data + suffix, data, true);
            // Runs only after both moves, so a failed write leaves the table's pending changes in
            // place.
            Table.AcceptChanges();
        }
        finally
        {
            // Removes any temporary file left by a failure; after success, both have already been
            // moved.
            foreach (string file in new[] { schema + suffix, data + suffix })
                if (File.Exists(file)) File.Delete(file);
        }
    }

    /// <summary>
    /// Adds the chosen entries of another catalogue that can be imported. A server deposit takes a connection of
    /// this storage with the same type, host and port, or a copy of its own one; a name already used gets the
    /// first free " (n)" suffix. Save writes the catalogue.
    /// </summary>
    public IReadOnlyList<DepositInfo> Import(RecMinProCatalog source, IEnumerable<RecMinProCatalog.Entry> entries)
    {
        source.CheckCurrent();
        var added = new List<DepositInfo>();
        // Opened only when a server entry needs it, then shared by all later entries.
        DatabaseConnectionsCatalog? connections = null;
        foreach (var entry in entries.Where(e => e.CanImport))
        {
            var deposit = entry.Deposit;
            if (deposit.IsServer && entry.Connection != null)
            {
                connections ??= new DatabaseConnectionsCatalog(Storage);
                string type = Text(entry.Connection, "TIPO"), host = Text(entry.Connection, "HOST").Trim(), port = RecMinProCatalog.Port(entry.Connection);
                // Matches on type family, on host ignoring case, and on port; user and database
                // are not compared.
                DataRow? local = connections.Table.Rows.Cast<DataRow>().FirstOrDefault(r =>
                    RecMinProCatalog.Family(Text(r, "TIPO")) == RecMinProCatalog.Family(type) &&
                    Text(r, "HOST").Trim().Equals(host, StringComparison.OrdinalIgnoreCase) && RecMinProCatalog.Port(r) == port);
                if (local == null)
                {
                    // The new connection copies the source's fields and sets the type to
                    // PostgreSQL or MySQL by family. It stores the plain password, decrypting
                    // PASSWORDCRP when that is set; a PASSWORDCRP that AesLegacy cannot read
                    // throws FormatException and ends the import.
                    local = connections.Add();
                    foreach (string column in new[] { "NOMBRE", "HOST", "USER", "DATABASE" }) local[column] = Text(entry.Connection, column);
                    local["PORT"] = port;
                    local["TIPO"] = RecMinProCatalog.Family(type) == "PG" ? "PostgreSQL" : "MySQL";
                    string crp = Text(entry.Connection, "PASSWORDCRP");
                    local[DatabaseConnectionsCatalog.PasswordColumn] = crp.Length > 0 ? Security.AesLegacy.DecryptPasswordCrp(crp) : Text(entry.Connection, "PASSWORD");
                    // Saved as soon as it is created, so the connection persists even if a later
                    // step fails.
                    connections.Save();
                }
                deposit.IdConnection = int.Parse(Text(local, "CODIGO"), CultureInfo.InvariantCulture);
            }
            string name = deposit.Nombre.Trim();
            // Tries "name (2)", then "name (3)" and so on, until no live row has the name. With
            // "Pit" and "Pit (2)" already present, the deposit becomes "Pit (3)". The test matches
            // Add's comparison, so Add will not throw Duplicate.
            for (int n = 2; Table.Rows.Cast<DataRow>().Any(r => r.RowState != DataRowState.Deleted && Text(r, "NOMBRE").Trim().Equals(deposit.Nombre.Trim(), StringComparison.CurrentCultureIgnoreCase)); n++)
                deposit.Nombre = name + " (" + n.ToString(CultureInfo.InvariantCulture) + ")";
            // Add also sets the deposit's new CODIGO, so the returned list carries catalogue
            // codes.
            Add(deposit);
            added.Add(deposit);
        }
        return added;
    }

    /// <summary>The targets (file or server database) of the deposits already catalogued.</summary>
    internal HashSet<string> ProKnownTargets()
    {
        using DataTable servers = RecMinProCatalog.ReadTable(DirectoryPath, "CONNECTIONS_SERVER", true);
        HashSet<string> known = new(StringComparer.OrdinalIgnoreCase);
        foreach (DataRow row in Table.Rows)
        {
            DepositInfo deposit;
            // A row whose deposit cannot be built is skipped instead of failing the whole set.
            try { deposit = RecMinProCatalog.SourceDeposit(row, DirectoryPath); }
            catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException) { continue; }
            known.Add(RecMinProCatalog.TargetKey(deposit, deposit.IsServer ? RecMinProCatalog.ConnectionById(servers, deposit.IdConnection) : null));
        }
        return known;
    }

    /// <summary>Whether an Access deposit of the catalogue already uses this file.</summary>
    public bool IsKnownFreeSource(string path)
    {
        // Made full so a relative argument can match; it is compared with each Access deposit's
        // FileAccess, ignoring case.
        string full = Path.GetFullPath(path);
        return Table.Rows.Cast<DataRow>().Select(row => RecMinProCatalog.SourceDeposit(row, DirectoryPath))
            .Any(deposit => deposit.IsAccess && string.Equals(deposit.FileAccess, full, StringComparison.OrdinalIgnoreCase));
    }
}
