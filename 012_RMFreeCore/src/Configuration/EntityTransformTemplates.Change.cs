using System.Text.Json;

namespace RMFreeCore.Configuration;

public sealed partial class EntityTransformTemplates
{
    /// <summary>
    /// Reads the file, applies the edit and writes the result through a temporary file, all under
    /// the shared lock, so concurrent edits are not lost and a failed edit leaves the file as it was.
    /// </summary>
    private void Change(Func<EntityTransformTemplateFile, EntityTransformTemplateFile> edit)
    {
        lock (Gate)
        {
            EntityTransformTemplateFile next = edit(Read());
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_file))!);
            string temporary = _file + "." + Guid.NewGuid().ToString("N") + ".tmp";
            try
            {
                File.WriteAllText(temporary, JsonSerializer.Serialize(next, new JsonSerializerOptions { WriteIndented = true }));
                File.Move(temporary, _file, true);
            }
            finally
            {
                if (File.Exists(temporary)) File.Delete(temporary);
            }
        }
    }
}
