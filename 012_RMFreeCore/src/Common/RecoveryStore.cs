/*
 * Keeps crash-recovery snapshots of open projects and a diagnostic trail for each run of the
 * process, in a per-session folder under the user's data root. Each session holds an exclusive
 * lock file for as long as it lives, and writes a "clean" marker on normal shutdown. A later
 * session reads the lock and the marker to tell a session that crashed from one that is still
 * running or that ended normally. Callers get a path from CandidatePath, write the snapshot there,
 * and then call Commit, which renames it and writes its metadata beside it. PreviousVersions
 * offers snapshots from crashed sessions. PruneCleanBackups deletes files left by sessions that
 * ended cleanly.
 */
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace RMFreeCore.Common;

public sealed class RecoveryOptions
{
    public bool Enabled { get; set; } = true;
    public int IntervalMinutes { get; set; } = 5;
    public int Versions { get; set; } = 3;
    public int TransientDelaySeconds { get; set; } = 60;
    /// <summary>
    /// Required bytes are 320 MiB plus 72 per vertex plus 12 per face, with negative counts treated
    /// as zero; for example, 1,000,000 vertices and 2,000,000 faces need 335,544,320 + 72,000,000 +
    /// 24,000,000 = 431,544,320 bytes. An unknown (null) amount of free memory always passes.
    /// </summary>
    public static bool HasMemoryForMesh(long? available, long vertices, long faces)
        => available is null || available.Value >= 320L * 1048576L + Math.Max(0, vertices) * 72L + Math.Max(0, faces) * 12L;
    public void Normalize()
    {
        IntervalMinutes = Math.Clamp(IntervalMinutes, 1, 120);
        Versions = Math.Clamp(Versions, 1, 10);
        // Only two delays are possible: any value up to 30 becomes 30, and anything larger becomes
        // 60.
        TransientDelaySeconds = TransientDelaySeconds <= 30 ? 30 : 60;
    }
    static string FilePath => Path.Combine(RecMinUserStorage.Default.Root, "Configuracion", "Recuperacion.json");
    public static RecoveryOptions Load()
    {
        // A file holding JSON null falls back to defaults; on read or parse failure the defaults
        // are returned as they are, since they are already within range.
        try { var options = JsonSerializer.Deserialize<RecoveryOptions>(File.ReadAllText(FilePath)) ?? new(); options.Normalize(); return options; }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException) { return new(); }
    }
    public void Save() { Normalize(); RecoveryStore.WriteJson(FilePath, this); }
}

public sealed class RecoveryVersion
{
    public int SchemaVersion { get; set; } = 1;
    public string Name { get; set; } = "";
    public string OriginalPath { get; set; } = "";
    public string ProjectId { get; set; } = "";
    public string FileName { get; set; } = "";
    public long Bytes { get; set; }
    public DateTime CreatedUtc { get; set; }
    public long Revision { get; set; }
    public string SHA256 { get; set; } = "";
    /// <summary>
    /// The paths are not serialized; ReadVersions rebuilds them from the folder the metadata was
    /// found in.
    /// </summary>
    [System.Text.Json.Serialization.JsonIgnore] public string SnapshotPath { get; set; } = "";
    [System.Text.Json.Serialization.JsonIgnore] public string MetadataPath { get; set; } = "";
    [System.Text.Json.Serialization.JsonIgnore] public string DisplayTime => CreatedUtc.ToLocalTime().ToString("g");
}

public sealed partial class RecoveryStore : IDisposable
{
    public static RecoveryStore? Current { get; private set; }
    public static RecoveryStore StartDefault()
    {
        // Later calls return the first store created, so there is at most one default store for
        // each process.
        Current ??= new RecoveryStore(RecMinUserStorage.Default.Root);
        return Current;
    }
    public string SessionId { get; } = Guid.NewGuid().ToString("N");
    public string Root { get; }
    public string SessionDirectory { get; }
    public string LogPath { get; }
    public bool HasPreviousUnexpectedExit { get; private set; }
    /// <summary>
    /// Held open with FileShare.None for the whole session; other sessions treat a lock file they
    /// cannot open as proof that its owner is still running.
    /// </summary>
    readonly FileStream sessionLock;
    readonly object logGate = new();
    readonly Timer watchdog;
    bool disposed;
    /// <summary>
    /// Holds UTC ticks of the last Heartbeat call; Sample subtracts it from the current time to
    /// report how long the UI has gone without reporting in.
    /// </summary>
    long heartbeat = DateTime.UtcNow.Ticks;
    string operation = "Startup";
    public RecoveryStore(string userRoot)
    {
        Root = Path.GetFullPath(Path.Combine(userRoot, "Recuperacion"));
        SessionDirectory = Path.Combine(Root, SessionId);
        Directory.CreateDirectory(SessionDirectory);
        // The lock is taken before anything else is written, so a concurrent PreviousVersions call
        // never mistakes this session for a crashed one.
        sessionLock = new FileStream(Path.Combine(SessionDirectory, "active.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
        LogPath = Path.Combine(SessionDirectory, "Diagnostico.log");
        WriteJson(Path.Combine(SessionDirectory, "session.json"), new { SessionId, ProcessId = Environment.ProcessId, StartedUtc = DateTime.UtcNow, Version = System.Reflection.Assembly.GetEntryAssembly()?.GetCustomAttribute<System.Reflection.AssemblyInformationalVersionAttribute>()?.InformationalVersion, Runtime = RuntimeInformation.FrameworkDescription });
        Log("Session started");
        // First fires after 15 seconds and then every 15 seconds.
        watchdog = new Timer(_ => Sample(), null, TimeSpan.FromSeconds(15), TimeSpan.FromSeconds(15));
        _ = Task.Run(PruneCleanBackups);
    }
    public void Heartbeat() => Interlocked.Exchange(ref heartbeat, DateTime.UtcNow.Ticks);
    public void Operation(string value) => Volatile.Write(ref operation, Redact(value));
    /// <summary>
    /// Matches key=value or key: value pairs, case-insensitively, and keeps only the key; for
    /// example "Password=abc;x" becomes "Password=[redacted];x". Quoted values are consumed up to
    /// their closing quote.
    /// </summary>
    public static string Redact(string? text)
        => Regex.Replace(text ?? "", @"(?i)(password|pwd|token|secret|authorization|api[_-]?key)[""']?\s*[:=]\s*(""[^""]*""|'[^']*'|[^;\r\n]+)", "$1=[redacted]");
    /// <summary>
    /// Set to 1 while a sample is running, so a timer tick that arrives during a slow sample is
    /// skipped instead of running alongside it.
    /// </summary>
    int sampling;
    void Sample()
    {
        if (Interlocked.Exchange(ref sampling, 1) != 0) return;
        try
        {
            using var process = Process.GetCurrentProcess();
            var uiDelay = TimeSpan.FromTicks(DateTime.UtcNow.Ticks - Interlocked.Read(ref heartbeat)).TotalSeconds;
            Log($"Heartbeat: UI delay={uiDelay:0}s; privateBytes={process.PrivateMemorySize64}; managedBytes={GC.GetTotalMemory(false)}; poolThreads={ThreadPool.ThreadCount}; queuedWork={ThreadPool.PendingWorkItemCount}; completedWork={ThreadPool.CompletedWorkItemCount}; operation={Volatile.Read(ref operation)}");
        }
        catch (Exception ex) { Log("Diagnostic sample failed", ex); }
        finally { Volatile.Write(ref sampling, 0); }
    }
    /// <summary>
    /// The JSON goes to a uniquely named temp file and is then moved over the target, so readers
    /// see either the old file or the new one in full. The finally block removes the temp file if
    /// serializing, writing or moving failed.
    /// </summary>
    public static void WriteJson<T>(string path, T value)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        var temp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try { File.WriteAllText(temp, JsonSerializer.Serialize(value, new JsonSerializerOptions { WriteIndented = true }), System.Text.Encoding.UTF8); File.Move(temp, path, true); }
        finally { if (File.Exists(temp)) File.Delete(temp); }
    }
    public string CandidatePath(string projectId)
    {
        // Requiring the 32-hex-digit "N" GUID form also keeps separators and ".." out of the
        // directory name.
        if (!Guid.TryParseExact(projectId, "N", out _)) throw new ArgumentException("Invalid project id");
        var directory = Path.Combine(SessionDirectory, projectId); Directory.CreateDirectory(directory);
        return Path.Combine(directory, Guid.NewGuid().ToString("N") + ".pending");
    }
    /// <summary>
    /// The candidate must be a .pending file directly under this session's project folder. It
    /// becomes .rmrx, and its .json metadata shares its base name. Bytes is read before the rename.
    /// Afterwards the newest copies are kept, with versions clamped to 1–10; with versions = 3 and
    /// five copies present, the two oldest are deleted. Delete failures are logged, not thrown.
    /// </summary>
    public RecoveryVersion Commit(string candidate, string name, string originalPath, string projectId, long revision, int versions, string checksum = "")
    {
        var full = Path.GetFullPath(candidate);
        // Appending the separator stops a sibling folder whose name merely starts with the project
        // id from passing the prefix test.
        if (!full.StartsWith(Path.Combine(SessionDirectory, projectId) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || Path.GetExtension(full) != ".pending") throw new ArgumentException("Invalid recovery candidate");
        var snapshot = Path.ChangeExtension(full, ".rmrx");
        var metadata = Path.ChangeExtension(full, ".json");
        var version = new RecoveryVersion { Name = name, OriginalPath = originalPath ?? "", ProjectId = projectId, FileName = Path.GetFileName(snapshot), CreatedUtc = DateTime.UtcNow, Revision = revision, SnapshotPath = snapshot, MetadataPath = metadata, SHA256 = checksum, Bytes = new FileInfo(full).Length };
        File.Move(full, snapshot);
        WriteJson(metadata, version);
        foreach (var old in ReadVersions(Path.GetDirectoryName(full)!).OrderByDescending(v => v.CreatedUtc).Skip(Math.Clamp(versions, 1, 10)))
            try { DeleteVersion(old); } catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { Log("Old recovery copy could not be pruned", ex); }
        Log($"Recovery committed: project={projectId}; revision={revision}; bytes={new FileInfo(snapshot).Length}");
        return version;
    }
    /// <summary>
    /// Runs lazily and silently skips metadata that cannot be read, has another schema, names a
    /// file with directory parts or without .rmrx, or points at a missing or empty snapshot.
    /// </summary>
    static IEnumerable<RecoveryVersion> ReadVersions(string directory)
    {
        foreach (var metadata in Directory.EnumerateFiles(directory, "*.json", SearchOption.TopDirectoryOnly))
        {
            RecoveryVersion? version = null;
            try { version = JsonSerializer.Deserialize<RecoveryVersion>(File.ReadAllText(metadata)); if (version is null || version.SchemaVersion != 1 || Path.GetFileName(version.FileName) != version.FileName || Path.GetExtension(version.FileName) != ".rmrx") continue; version.SnapshotPath = Path.Combine(directory, version.FileName); version.MetadataPath = metadata; if (!File.Exists(version.SnapshotPath) || new FileInfo(version.SnapshotPath).Length == 0) continue; }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException) { continue; }
            yield return version;
        }
    }
    /// <summary>
    /// Gathers versions only from other GUID-named sessions that have no "clean" marker and whose
    /// lock can be taken, which means their process is gone. Opening with OpenOrCreate leaves
    /// behind an active.lock where none existed. Projects marked "closed" are skipped, and results
    /// from all sessions are merged newest first.
    /// </summary>
    public IReadOnlyList<RecoveryVersion> PreviousVersions()
    {
        var result = new List<RecoveryVersion>();
        HasPreviousUnexpectedExit = false;
        foreach (var dir in Directory.EnumerateDirectories(Root))
        {
            if (dir == SessionDirectory || !Guid.TryParseExact(Path.GetFileName(dir), "N", out _)) continue;
            if (File.Exists(Path.Combine(dir, "clean"))) continue;
            try { using var probe = new FileStream(Path.Combine(dir, "active.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None); }
            catch (IOException) { continue; }
            catch (UnauthorizedAccessException) { continue; }
            // A crashed session counts as unexpected only until AcknowledgePrevious marks it.
            if (!File.Exists(Path.Combine(dir, "acknowledged"))) HasPreviousUnexpectedExit = true;
            foreach (var project in Directory.EnumerateDirectories(dir))
            {
                if (!Guid.TryParseExact(Path.GetFileName(project), "N", out _) || File.Exists(Path.Combine(project, "closed"))) continue;
                result.AddRange(ReadVersions(project));
            }
        }
        return result.OrderByDescending(v => v.CreatedUtc).ToArray();
    }
    /// <summary>
    /// FileMode.Open skips any folder that has no lock file, and any folder whose lock is held, so
    /// live sessions are never marked.
    /// </summary>
    public void AcknowledgePrevious()
    {
        foreach (var dir in Directory.EnumerateDirectories(Root))
        {
            if (dir == SessionDirectory) continue;
            try { using var probe = new FileStream(Path.Combine(dir, "active.lock"), FileMode.Open, FileAccess.ReadWrite, FileShare.None); File.WriteAllText(Path.Combine(dir, "acknowledged"), ""); }
            catch (IOException) { } catch (UnauthorizedAccessException) { }
        }
    }
    public bool VerifyVersion(RecoveryVersion version)
    {
        var full = Path.GetFullPath(version.SnapshotPath);
        if (!full.StartsWith(Root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) return false;
        try
        {
            using var stream = File.OpenRead(full);
            // The size is checked only when it was recorded, and the hash only when a checksum was
            // stored; the hex comparison ignores case.
            if (version.Bytes > 0 && stream.Length != version.Bytes) return false;
            return string.IsNullOrEmpty(version.SHA256)
                || string.Equals(Convert.ToHexString(SHA256.HashData(stream)), version.SHA256, StringComparison.OrdinalIgnoreCase);
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            Log("Recovery integrity check failed", ex);
            return false;
        }
    }
    public void CloseProject(string id)
    {
        // The marker makes PreviousVersions ignore this project's snapshots if the session later
        // crashes.
        var directory = Path.Combine(SessionDirectory, id); if (Directory.Exists(directory)) File.WriteAllText(Path.Combine(directory, "closed"), "");
    }
    void PruneCleanBackups()
    {
        try
        {
            foreach (var directory in Directory.EnumerateDirectories(Root))
            {
                if (directory == SessionDirectory || !Guid.TryParseExact(Path.GetFileName(directory), "N", out _)) continue;
                // Reparse points are skipped, so deletion never follows a link out of the recovery
                // root.
                if (!File.Exists(Path.Combine(directory, "clean")) || (File.GetAttributes(directory) & FileAttributes.ReparsePoint) != 0) continue;
                // Taking the lock exclusively keeps this cleanup off any session that is still
                // running. Only recovery file types are deleted, so folders, markers and the lock
                // file remain.
                try { using var lockStream = new FileStream(Path.Combine(directory, "active.lock"), FileMode.Open, FileAccess.ReadWrite, FileShare.None); foreach (var project in Directory.EnumerateDirectories(directory)) { if (!Guid.TryParseExact(Path.GetFileName(project), "N", out _) || (File.GetAttributes(project) & FileAttributes.ReparsePoint) != 0) continue; foreach (var file in Directory.EnumerateFiles(project)) { var fullFile = Path.GetFullPath(file); if (fullFile.StartsWith(Root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) && new[] { ".json", ".rmrx", ".pending", ".tmp" }.Contains(Path.GetExtension(file))) File.Delete(file); } } }
                catch (IOException) { } catch (UnauthorizedAccessException) { }
            }
        }
        catch (Exception ex) { Log("Clean recovery cleanup failed", ex); }
    }
    /// <summary>
    /// Metadata is deleted before the snapshot. If the snapshot path then falls outside Root, the
    /// exception comes after the metadata is already gone.
    /// </summary>
    public void DeleteVersion(RecoveryVersion version)
    {
        foreach (var path in new[] { version.MetadataPath, version.SnapshotPath })
        {
            var full = Path.GetFullPath(path);
            if (!full.StartsWith(Root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("Invalid recovery path");
            File.Delete(full);
        }
    }
    /// <summary>
    /// The timestamp is written in round-trip "O" format. Once this marker exists, later sessions
    /// skip this folder in PreviousVersions and empty it in PruneCleanBackups.
    /// </summary>
    public void MarkClean() { Log("Normal workspace shutdown"); File.WriteAllText(Path.Combine(SessionDirectory, "clean"), DateTime.UtcNow.ToString("O")); }
    public void Dispose()
    {
        // Stops scheduling further samples before the lock is released.
        watchdog.Dispose();
        lock (logGate)
        {
            disposed = true;
            // Closing the lock lets later sessions open it, so they can classify this folder as
            // clean or crashed.
            sessionLock.Dispose();
        }
    }
}
