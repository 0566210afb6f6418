using System.Xml.Serialization;
using RMFreeCore.Common;

namespace QuavaRex.Labels;

/// <summary>Profile file in Recmin's shared Draw directory.</summary>
public static class LabelProfiles
{
    /// <summary>XML file path.</summary>
    public static string FilePath => Path.Combine(RecMinPaths.AppDrawPath, "LabelPrinting.xml");

    /// <summary>All saved settings, or an empty list when no file exists.</summary>
    public static List<LabelOptions> Load()
    {
        // Missing file means no profiles; a malformed file throws from the deserializer.
        if (!File.Exists(FilePath)) return [];
        using var file = File.OpenRead(FilePath);
        return (List<LabelOptions>)new XmlSerializer(typeof(List<LabelOptions>)).Deserialize(file)!;
    }

    /// <summary>Atomically replaces the user's saved settings file.</summary>
    public static void Save(IEnumerable<LabelOptions> profiles)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        // A unique temporary name keeps two concurrent saves from writing into the same file.
        var temporary = FilePath + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            using (var file = File.Create(temporary))
                new XmlSerializer(typeof(List<LabelOptions>)).Serialize(file, profiles.ToList());
            // The overwrite is a single move, so readers see either the old file or the complete
            // new one.
            File.Move(temporary, FilePath, true);
        }
        finally
        {
            // Only left behind when serializing or moving failed; after a successful move it no
            // longer exists.
            if (File.Exists(temporary)) File.Delete(temporary);
        }
    }
}
