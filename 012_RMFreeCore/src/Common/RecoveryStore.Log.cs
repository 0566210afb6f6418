namespace RMFreeCore.Common;

public sealed partial class RecoveryStore
{
    /// <summary>
    /// Appends a time-stamped line, with secrets masked by Redact, to the session's Diagnostico.log.
    /// Nothing is written after Dispose, and a failed write is dropped.
    /// </summary>
    public void Log(string message, Exception? ex = null)
    {
        lock (logGate)
        {
            if (disposed) return;
            string line = DateTime.UtcNow.ToString("O") + " " + Redact(message) +
                (ex is null ? "" : " | " + ex.GetType().Name + ": " + Redact(ex.Message)) + Environment.NewLine;
            try { File.AppendAllText(LogPath, line); }
            catch (Exception e) when (e is IOException or UnauthorizedAccessException) { }
        }
    }
}
