/*
 * Reads another catalogue folder's projects and server connections and classifies each project
 * against a destination catalogue, so the entries show whether it can be imported. Read
 * fingerprints the source files, loads both tables, resolves each project's paths and connection,
 * then assigns a state by checking validity, connection, target and name in that order. The
 * fingerprint is kept with the result, and CheckCurrent recomputes it so that a change to the
 * files raises ProSourceChanged.
 */
using System.Data;
using System.Net;
using System.Text;
using System.Security.Cryptography;
using RMFreeCore.Models;
using RMFreeCore.Services;

namespace RMFreeCore.IO.Xml;

public sealed class RecMinProCatalog
{
    /// <summary>
    /// Holds the hash of the source files taken at the start of Read, which CheckCurrent compares
    /// against.
    /// </summary>
    private readonly string? fingerprint;
    /// <summary>
    /// Order matters, because Fingerprint skips the first two names to hash only the connection
    /// files.
    /// </summary>
    internal static readonly string[] Files = new[] {
        "PROJECTS_schema.xml","PROJECTS_data.xml",
        "CONNECTIONS_SERVER_schema.xml","CONNECTIONS_SERVER_data.xml" };
    public sealed class Entry
    {
        internal DataRow? Row, Connection; internal DepositInfo Deposit = null!;
        public string Name => Deposit.Nombre;
        public string Type => DepositsCatalog.DatabaseTypeLabel(Deposit.TipoBd);
        /// <summary>
        /// Access shows the file path, and a server project without a matched connection shows only
        /// the database name. Otherwise it shows host:port / database, e.g. srv:5432 / geo for a
        /// PostgreSQL connection with no port.
        /// </summary>
        public string Target => Deposit.IsAccess ? Deposit.FileAccess : Connection == null
            ? Deposit.BdGeodata : DepositsCatalog.Text(Connection, "HOST") + ":" +
            RecMinProCatalog.Port(Connection) + " / " + Deposit.BdGeodata;
        public ProDepositState State { get; internal set; }
        public bool CanImport => State is ProDepositState.Pending or ProDepositState.Rename;
    }
    public string DirectoryPath { get; }
    public System.Collections.Generic.IReadOnlyList<Entry> Entries { get; }
    private RecMinProCatalog(string directory, System.Collections.Generic.IReadOnlyList<Entry> entries,
        string revision) { DirectoryPath = directory; Entries = entries; fingerprint = revision; }
    internal static string Fingerprint(string directory, bool connectionsOnly = false)
    {
        using var sha = IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
        foreach (string name in Files.Skip(connectionsOnly ? 2 : 0))
        {
            string file = Path.Combine(directory, name);
            sha.AppendData(Encoding.UTF8.GetBytes(name));
            // Each name is hashed before its content, and a missing file contributes a single zero
            // byte in place of its content.
            sha.AppendData(File.Exists(file) ? File.ReadAllBytes(file) : new byte[1]);
        }
        return Convert.ToHexString(sha.GetHashAndReset());
    }
    internal void CheckCurrent()
    {
        if (Fingerprint(DirectoryPath) != fingerprint) throw new ArgumentException("ProSourceChanged");
    }
    internal static DataTable ReadTable(string directory, string name, bool optional = false)
    {
        DataTable table = new();
        string schema = Path.Combine(directory, name + "_schema.xml"),
            data = Path.Combine(directory, name + "_data.xml");
        // An optional table with neither file yields an empty table, but one file without the
        // other still throws.
        if (optional && !File.Exists(schema) && !File.Exists(data))
        { table.TableName = name; return table; }
        if (!File.Exists(schema) || !File.Exists(data))
            throw new ArgumentException("MissingProCatalog");
        table.ReadXmlSchema(schema); table.ReadXml(data);
        return table;
    }
    internal static string Family(string type)
    {
        // Type text is compared with non-alphanumerics stripped, so "MySQL / MariaDB" matches
        // MySQLMariaDB. Empty text counts as MDB, and an unrecognised type returns "", which Read
        // treats as an invalid entry.
        string t = new string(type.Where(char.IsLetterOrDigit).ToArray());
        if (t.Length == 0) return "MDB";
        if (t.Equals("PostgreSQL", StringComparison.OrdinalIgnoreCase) || t.Equals("PostgreSql", StringComparison.OrdinalIgnoreCase))
            return "PG";
        if (new[] { "MySQL", "MariaDb", "MySQLMariaDB" }.Contains(t, StringComparer.OrdinalIgnoreCase)) return "MYSQL";
        if (new[] { "MDB", "MDBFREE" }.Contains(t, StringComparer.OrdinalIgnoreCase)) return "MDB";
        return "";
    }
    internal static string Port(DataRow connection)
    {
        // A missing, non-numeric, zero or negative port falls back to 5432 for PostgreSQL
        // connections and 3306 for all others.
        if (!int.TryParse(DepositsCatalog.Text(connection, "PORT").Trim(), out int p) || p <= 0)
            return Family(DepositsCatalog.Text(connection, "TIPO")) == "PG" ? "5432" : "3306";
        return p.ToString(System.Globalization.CultureInfo.InvariantCulture);
    }
    /// <summary>
    /// Builds the identity used to spot duplicate targets. Access files use the upper-cased full
    /// path, and server projects with no connection use the connection id and database. Otherwise
    /// it joins family, upper-cased host, port and database, e.g. PG|SRV|5432|geo.
    /// </summary>
    internal static string TargetKey(DepositInfo deposit, DataRow? connection) => deposit.IsAccess
        ? "MDB|" + Path.GetFullPath(deposit.FileAccess).ToUpperInvariant()
        : connection == null ? "UNRESOLVED|" + deposit.IdConnection + "|" + deposit.BdGeodata
        : Family(DepositsCatalog.DatabaseTypeLabel(deposit.TipoBd)) + "|" +
            DepositsCatalog.Text(connection, "HOST").Trim().ToUpperInvariant() + "|" +
            Port(connection) + "|" + deposit.BdGeodata;
    internal static DataRow? ConnectionById(DataTable table, int id)
    {
        // Rows whose CODIGO is not an integer never match, and with no match the result is null.
        return table.Rows.Cast<DataRow>().FirstOrDefault(r =>
            int.TryParse(DepositsCatalog.Text(r, "CODIGO"), out int x) && x == id);
    }
    private static bool ValidConnection(DataRow connection)
    {
        string value = DepositsCatalog.Text(connection, "PORT").Trim();
        // The host must be non-blank. A blank or 0 port is accepted because Port then supplies the
        // default, and any other value must lie between 1 and IPEndPoint.MaxPort.
        return !string.IsNullOrWhiteSpace(DepositsCatalog.Text(connection, "HOST")) &&
            (value.Length == 0 || value == "0" || int.TryParse(value, out int port) && port >= 1 && port <= IPEndPoint.MaxPort);
    }
    internal static DepositInfo SourceDeposit(DataRow row, string directory)
    {
        DepositInfo deposit = DepositsCatalog.Deposit(row);
        // A blank directory becomes the source folder, and a relative one is resolved against the
        // source folder rather than the working directory.
        deposit.Directorio = Path.GetFullPath(string.IsNullOrWhiteSpace(deposit.Directorio) ? directory :
            Path.IsPathFullyQualified(deposit.Directorio) ? deposit.Directorio :
            Path.Combine(directory, deposit.Directorio));
        if (deposit.IsAccess)
        {
            string file = DepositsCatalog.Text(row, "ARCHIVO_MDB");
            // A blank ARCHIVO_MDB gives directory\geo_data\<database>.mdb, and a relative file
            // name is resolved under the project directory.
            deposit.FileAccess = string.IsNullOrWhiteSpace(file)
                ? Path.Combine(deposit.Directorio, "geo_data", deposit.BdGeodata + ".mdb")
                : Path.GetFullPath(Path.IsPathFullyQualified(file) ? file : Path.Combine(deposit.Directorio, file));
        }
        return deposit;
    }
    public static RecMinProCatalog Read(string directory, DepositsCatalog destination,
        System.Threading.CancellationToken cancellation = default)
    {
        cancellation.ThrowIfCancellationRequested();
        if (string.IsNullOrWhiteSpace(directory)) throw new ArgumentException("MissingProCatalog");
        directory = Path.GetFullPath(directory);
        if (directory.Equals(destination.DirectoryPath, StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("ProInvalidSource");
        // The files are hashed before the tables are read, so a change during reading makes the
        // final CheckCurrent fail.
        string revision = Fingerprint(directory);
        using DataTable projects = ReadTable(directory, "PROJECTS");
        using DataTable servers = ReadTable(directory, "CONNECTIONS_SERVER", true);
        // Both sets grow while rows are classified, so a later source project with the same target
        // or name as an earlier one is flagged too.
        var known = destination.ProKnownTargets();
        var names = new HashSet<string>(destination.Table.Rows.Cast<DataRow>()
            .Select(r => DepositsCatalog.Text(r, "NOMBRE").Trim()), StringComparer.CurrentCultureIgnoreCase);
        var entries = new System.Collections.Generic.List<Entry>();
        foreach (DataRow row in projects.Rows)
        {
            cancellation.ThrowIfCancellationRequested();
            DepositInfo deposit; DataRow? connection; Entry entry;
            try { deposit = SourceDeposit(row, directory); }
            catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException)
            {
                entries.Add(new Entry { Row = row, Deposit = new DepositInfo {
                    Nombre = DepositsCatalog.Text(row, "NOMBRE") }, State = ProDepositState.InvalidEntry });
                continue;
            }
            connection = deposit.IsServer ? ConnectionById(servers, deposit.IdConnection) : null;
            entry = new Entry { Row = row, Connection = connection, Deposit = deposit,
                State = ProDepositState.Pending };
            // The checks run in order and the first hit decides: invalid data, then an unusable or
            // type-mismatched connection, then a known target, then a name clash. The target is
            // recorded only when the first checks pass, and the name only when the target is new.
            if (Family(DepositsCatalog.Text(row, "TIPO_DB")) == "" || string.IsNullOrWhiteSpace(deposit.Nombre) ||
                string.IsNullOrWhiteSpace(deposit.BdGeodata))
                entry.State = ProDepositState.InvalidEntry;
            else if (deposit.IsServer && (connection == null || !ValidConnection(connection) ||
                Family(DepositsCatalog.Text(connection, "TIPO")) != Family(DepositsCatalog.Text(row, "TIPO_DB"))))
                entry.State = ProDepositState.MissingConnection;
            else if (!known.Add(TargetKey(deposit, connection)))
                entry.State = ProDepositState.AlreadyPresent;
            else if (!names.Add(deposit.Nombre))
                entry.State = ProDepositState.Rename;
            entries.Add(entry);
        }
        var catalog = new RecMinProCatalog(directory, entries
            .OrderBy(e => e.Name, StringComparer.CurrentCultureIgnoreCase).ToArray(), revision);
        // Recomputes the fingerprint so that files changed while the tables were read raise
        // ProSourceChanged instead of returning stale entries.
        catalog.CheckCurrent();
        cancellation.ThrowIfCancellationRequested();
        return catalog;
    }
}

/// <summary>How a project of another catalogue stands against the destination catalogue.</summary>
public enum ProDepositState { Pending, Rename, AlreadyPresent, MissingConnection, InvalidEntry }
