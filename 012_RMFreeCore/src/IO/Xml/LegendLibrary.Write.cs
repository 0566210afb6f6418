using System.Xml.Linq;

namespace RMFreeCore.IO.Xml;

public static partial class LegendLibrary
{
    /// <summary>
    /// Writes the library through a temporary file, after checking once more that nobody changed it
    /// since the caller read expectedFingerprint; raises Changed and returns the new fingerprint.
    /// </summary>
    private static string WriteDocument(string directory, XDocument doc, string expectedFingerprint)
    {
        Directory.CreateDirectory(directory);
        string path = Path.Combine(directory, FileName);
        string temporary = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            doc.Save(temporary);
            if (Fingerprint(directory) != expectedFingerprint) throw new IOException(Error("FileChanged"));
            File.Move(temporary, path, true);
        }
        finally
        {
            if (File.Exists(temporary)) File.Delete(temporary);
        }
        Changed?.Invoke(null, new LegendLibraryChangedEventArgs(directory));
        return Fingerprint(directory);
    }
}
