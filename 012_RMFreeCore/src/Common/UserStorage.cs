/*
 * Resolves the per-user data root and creates its subfolders on demand. The first time a folder is
 * requested, it is seeded from legacy locations and given default files where none exist. Copies
 * never overwrite existing files, and JSON and XML files are parsed both before and after copying.
 * A failed copy is recorded as a warning and the next source is tried, so startup does not abort.
 * Folder runs each folder's seeding step once per instance, under a lock. When a test environment
 * variable is set, the root moves there and no legacy sources are used.
 */
using System.Diagnostics;
using System.Text.Json;
using System.Xml;

namespace RMFreeCore.Common;
/// <summary>
/// Legacy locations to seed from; a null entry means there is nothing to copy for that folder.
/// </summary>
public sealed class RecMinStorageSources
{
    public string? Draw { get; init; }
    public string? Projects { get; init; }
    public string? Documents { get; init; }
    public string? Install { get; init; }
    public string? Pit { get; init; }
    public string? Reports { get; init; }
    public string? ReportManager { get; init; }
    public string? OreControl { get; init; }
    public string? Identity { get; init; }
    public static RecMinStorageSources Windows() => new()
    {
        Draw = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RecMin Pro", "Draw"),
        Projects = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RecMin Pro", "Projects"),
        Documents = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "RecMin_Files"),
        Install = RecMinPaths.AppInstallPath,
        Pit = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RecMin", "PitOptimization"),
        Reports = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RecMinX", "Plantillas", "ReportBLK"),
        ReportManager = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RecMinX", "Informes", "ReportBLK"),
        OreControl = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "OreControl"),
        Identity = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RecMinX", "api-identity.bin")
    };
}

public sealed class RecMinUserStorage
{
    public static RecMinUserStorage Default { get; } = CreateDefault();
    static RecMinUserStorage CreateDefault()
    {
        var testRoot = Environment.GetEnvironmentVariable("RECMINX_TEST_DATA_ROOT");
        // Empty sources mean nothing is copied into the test root from the machine's real folders.
        if (!string.IsNullOrWhiteSpace(testRoot)) return new(testRoot, new());
        return new(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LanriTra", "RecMinX"), RecMinStorageSources.Windows());
    }
    public string Root { get; }
    public RecMinStorageSources Sources { get; }
    readonly object gate = new();
    /// <summary>
    /// Relative folder names that have already been seeded, compared without regard to case.
    /// </summary>
    readonly HashSet<string> ready = new(StringComparer.OrdinalIgnoreCase);
    readonly List<string> warnings = new();
    public RecMinUserStorage(string root, RecMinStorageSources sources) { Root = Path.GetFullPath(root); Sources = sources; }
    public string[] MigrationWarnings { get { lock (gate) return warnings.ToArray(); } }
    /// <summary>
    /// Each entry has the form "file name: message", for example "turnos.xml: Access to the path is
    /// denied."
    /// </summary>
    public void Warn(string file, Exception ex) { lock (gate) { var m = Path.GetFileName(file) + ": " + ex.Message; warnings.Add(m); Trace.TraceWarning(m); } }
    /// <summary>
    /// Returns true only when this call created the file. The content is written to a temp file,
    /// which is then moved without overwriting. If another writer created the destination first,
    /// the move fails and the call returns false. Exceptions thrown by write propagate, and the
    /// temp file is always removed.
    /// </summary>
    public static bool CreateIfMissing(string destination, Action<string> write)
    {
        if (File.Exists(destination)) return false;
        Directory.CreateDirectory(Path.GetDirectoryName(destination)!);
        var temp = destination + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try { write(temp); try { File.Move(temp, destination); return true; } catch (IOException) when (File.Exists(destination)) { return false; } }
        finally { if (File.Exists(temp)) File.Delete(temp); }
    }
    /// <summary>
    /// Parsing throws JsonException or XmlException when the content is malformed. DTDs are
    /// prohibited and there is no resolver, so no external content is loaded. Other extensions are
    /// not checked.
    /// </summary>
    static void Validate(string file, string? originalExtension = null)
    {
        var extension = originalExtension ?? Path.GetExtension(file);
        // The caller passes originalExtension when validating a temp copy, because that file ends
        // in .tmp.
        if (extension.Equals(".json", StringComparison.OrdinalIgnoreCase)) using (JsonDocument.Parse(File.ReadAllText(file))) { }
        if (extension.Equals(".xml", StringComparison.OrdinalIgnoreCase) || extension.Equals(".config", StringComparison.OrdinalIgnoreCase) || extension.Equals(".xsd", StringComparison.OrdinalIgnoreCase))
        {
            using var reader = XmlReader.Create(file, new() { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
            System.Xml.Linq.XDocument.Load(reader);
        }
    }
    /// <summary>
    /// The first candidate that exists and validates wins. A candidate that fails is logged as a
    /// warning and the next one is tried.
    /// </summary>
    public void CopyMissing(string destination, IEnumerable<string?> candidates)
    {
        if (File.Exists(destination)) return;
        foreach (var candidate in candidates)
        {
            if (string.IsNullOrWhiteSpace(candidate) || !File.Exists(candidate)) continue;
            try
            {
                Validate(candidate);
                CreateIfMissing(destination, temp =>
                {
                    File.Copy(candidate, temp);
                    Validate(temp, Path.GetExtension(candidate));
                });
                return;
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or XmlException or JsonException)
            {
                Warn(candidate, ex);
            }
        }
    }
    /// <summary>
    /// Copies only configuration-like file types, never overwrites, and skips a source that is the
    /// destination itself. Recursion does not enter reparse points.
    /// </summary>
    void CopyTree(string? source, string destination, bool recursive)
    {
        if (string.IsNullOrWhiteSpace(source) || !Directory.Exists(source) || Path.GetFullPath(source).Equals(Path.GetFullPath(destination), StringComparison.OrdinalIgnoreCase)) return;
        try
        {
            foreach (var file in Directory.EnumerateFiles(source))
            {
                var extension = Path.GetExtension(file);
                if (new[] { ".xml", ".json", ".config", ".xsd", ".cfg", ".usr", ".bak" }.Contains(extension, StringComparer.OrdinalIgnoreCase)) CopyMissing(Path.Combine(destination, Path.GetFileName(file)), new[] { file });
            }
            if (recursive) foreach (var directory in Directory.EnumerateDirectories(source))
            {
                if ((File.GetAttributes(directory) & FileAttributes.ReparsePoint) == 0)
                    CopyTree(directory, Path.Combine(destination, Path.GetFileName(directory)), true);
            }
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { Warn(source, ex); }
    }
    /// <summary>
    /// The directory is recreated on every call, but the seeding step runs once per relative path.
    /// If seeding throws, the path is not marked ready, so the next access tries again. Concurrent
    /// callers wait on the lock while seeding runs.
    /// </summary>
    string Folder(string relative, Action<string>? initialize = null)
    {
        lock (gate)
        {
            var directory = Path.Combine(Root, relative);
            Directory.CreateDirectory(directory);
            if (!ready.Contains(relative)) { initialize?.Invoke(directory); ready.Add(relative); }
            return directory;
        }
    }
    public string SettingsDirectory => Folder("Settings");
    public string ConfigurationDirectory => Folder("Configuracion", directory =>
    {
        // Draw is copied before Documents; because copies never overwrite, Draw's file wins when
        // both hold the same name.
        CopyTree(Sources.Draw, directory, false);
        CopyTree(Sources.Documents, directory, false);
        CopyMissing(Path.Combine(directory, "GlobalColourLegends.xml"), new[] { Sources.Install is null ? null : Path.Combine(Sources.Install, "GlobalColourLegends.xml") });
        System.Xml.Linq.XNamespace ns = "http://lanritra.es/recminpro/xml/colours/namespace";
        // Runs only if the install copy was missing or invalid, and leaves a minimal legend
        // document with one unnamed set.
        CreateIfMissing(Path.Combine(directory, "GlobalColourLegends.xml"), temp => new System.Xml.Linq.XDocument(new System.Xml.Linq.XElement(ns + "ColourLegendDefinitions", new System.Xml.Linq.XAttribute("version", "1.0"), new System.Xml.Linq.XElement(ns + "ColourLegendSets", new System.Xml.Linq.XElement(ns + "ColourLegendSet", new System.Xml.Linq.XAttribute("name", ""))))).Save(temp));
    });
    public string CatalogDirectory => Folder("Catalogos", directory =>
    {
        CopyTree(Sources.Projects, directory, false);
        foreach (var table in new[] { "PROJECTS", "CONNECTIONS_SERVER" })
        {
            // Each table gets an empty schema file and an empty data file containing only string
            // columns, unless those files already exist.
            using var schema = new System.Data.DataTable(table);
            foreach (var column in table == "PROJECTS" ? new[] { "NOMBRE", "CODIGO", "ID_CONEXION", "TIPO_DB", "DIRECTORIO", "BD_GEODATA", "USO", "HEMISFERIO", "ORIGEN_X", "ORIGEN_Y", "DESCRIPCION" } : new[] { "NOMBRE", "CODIGO", "HOST", "PORT", "USER", "PASSWORDCRP", "TIPO", "DATABASE" })
                schema.Columns.Add(column, typeof(string));
            CreateIfMissing(Path.Combine(directory, table + "_schema.xml"), temp => schema.WriteXmlSchema(temp));
            CreateIfMissing(Path.Combine(directory, table + "_data.xml"), temp => schema.WriteXml(temp));
        }
    });
    public string PitDirectory => Folder(Path.Combine("Plantillas", "CortaEconomica"), directory => CopyTree(Sources.Pit, directory, true));
    /// <summary>
    /// Created empty; nothing is copied into it.
    /// </summary>
    public string ReportDirectory => Folder(Path.Combine("Plantillas", "ReportBLK"));
    public string ReportManagerDirectory => Folder(Path.Combine("Configuracion", "ReportBLK"), directory => CopyTree(Sources.ReportManager, directory, false));
    public string OreControlDirectory => Folder(Path.Combine("Configuracion", "OreControl"), directory =>
    {
        CopyTree(Sources.OreControl, directory, false);
        CreateIfMissing(Path.Combine(directory, "turnos.xml"), temp => new System.Xml.Linq.XDocument(new System.Xml.Linq.XElement("Turnos")).Save(temp));
    });
    /// <summary>
    /// Retries the copy on every access while the file is missing, so the returned path may not
    /// exist yet.
    /// </summary>
    public string IdentityPath
    {
        get
        {
            var destination = Path.Combine(SettingsDirectory, "api-identity.bin");
            CopyMissing(destination, new[] { Sources.Identity });
            return destination;
        }
    }
    /// <summary>
    /// Looks first in the configuration folder, which is seeded on first use, then in Documents,
    /// then in the install folder. Returns null when none of them holds the file.
    /// </summary>
    public string? LegacyTemplate(string name)
        => new[] { Path.Combine(ConfigurationDirectory, name), Sources.Documents is null ? null : Path.Combine(Sources.Documents, name), Sources.Install is null ? null : Path.Combine(Sources.Install, name) }.FirstOrDefault(p => p is not null && File.Exists(p));
    /// <summary>
    /// Reading each property forces its folder to be created and seeded. The settings folder is
    /// created through IdentityPath.
    /// </summary>
    public void Initialize() { _ = ConfigurationDirectory; _ = CatalogDirectory; _ = PitDirectory; _ = ReportDirectory; _ = ReportManagerDirectory; _ = OreControlDirectory; _ = IdentityPath; }
}
