using System.Linq;
using System.Text.Json;
using GarmeRen;
using RMFreeCore.Common;

namespace RMFreeCore.Configuration;

/// <summary>A user-defined named set of entity geometry operation parameters.</summary>
public sealed record EntityTransformTemplate(string Name, EntityTransformParameters Parameters);

/// <summary>
/// Complete persisted state of the entity geometry operation: named
/// templates plus the last parameters used.
/// </summary>
public sealed record EntityTransformTemplateFile
{
    /// <summary>Unique document format version; validated on read, no legacy migration.</summary>
    public int Version { get; init; } = 1;

    /// <summary>Last complete set of parameters applied to the selection.</summary>
    public EntityTransformParameters Last { get; init; } = new();

    /// <summary>User-defined named templates, ordered by name.</summary>
    public List<EntityTransformTemplate> Templates { get; init; } = new();
}

/// <summary>
/// Persists geometry-operation templates in a JSON document.
/// </summary>
public sealed partial class EntityTransformTemplates
{
    /// <summary>
    /// One lock shared by every instance, so two objects pointing at the same file still serialize
    /// their reads and writes.
    /// </summary>
    private static readonly object Gate = new();

    private readonly string _file;

    /// <summary>Uses the standard draw-configuration directory unless a file path is injected.</summary>
    public EntityTransformTemplates(string? path = null)
    {
        _file = path ?? Path.Combine(RecMinPaths.AppDrawPath, "EntityTransformTemplates.json");
    }

    /// <summary>Reads a validated snapshot.</summary>
    public EntityTransformTemplateFile Read()
    {
        lock (Gate)
        {
            if (!File.Exists(_file)) return new EntityTransformTemplateFile();
            try
            {
                var data = JsonSerializer.Deserialize<EntityTransformTemplateFile>(File.ReadAllText(_file))
                    ?? throw new JsonException();
                // Only version 1 is accepted; any other version, or a missing Last or Templates,
                // makes the whole file invalid instead of being partly loaded.
                if (data.Version != 1 || data.Last == null || data.Templates is null)
                    throw new JsonException();
                data.Last.Validate();
                // Stored names are checked with the same rules as new ones, so a hand-edited
                // empty, over-long or control-character name rejects the file.
                foreach (var t in data.Templates) { Name(t.Name); t.Parameters.Validate(); }
                // Names must be unique ignoring case, which matches how Save and Delete look them
                // up; "Ramp" and "ramp" together make the file invalid.
                if (data.Templates.Select(t => t.Name).Distinct(StringComparer.OrdinalIgnoreCase).Count() != data.Templates.Count)
                    throw new JsonException();
                return data;
            }
            catch (Exception ex) when (ex is JsonException or ArgumentException or NullReferenceException)
            { throw new InvalidDataException("TemplateFileInvalid", ex); }
        }
    }

    private static string Name(string value)
    {
        value = value.Trim();
        // The trim happens before the checks, so "  " has length 0 and is rejected; 80 characters
        // is the largest accepted length.
        if (value.Length > 80 || value.Length == 0 || value.Any(char.IsControl))
            throw new ArgumentException("TemplateNameInvalid");
        return value;
    }

    /// <summary>Saves or replaces a user-defined template.</summary>
    public void Save(string name, EntityTransformParameters parameters, bool overwrite = false)
    {
        // Validation runs before Change, so bad input never touches the file.
        name = Name(name); parameters.Validate();
        Change(old =>
        {
            // The lookup ignores case, so saving "RAMP" when "ramp" exists counts as a clash
            // unless overwrite is set.
            if (!overwrite && old.Templates.Any(t => t.Name.Equals(name, StringComparison.OrdinalIgnoreCase)))
                throw new ArgumentException("TemplateExists");
            return old with
            {
                Templates = old.Templates
                    .Where(t => !t.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                    .Append(new EntityTransformTemplate(name, parameters))
                    .OrderBy(t => t.Name, StringComparer.CurrentCultureIgnoreCase).ToList()
            };
        });
    }

    /// <summary>Deletes a named template; missing names are treated as already absent.</summary>
    public void Delete(string name)
    {
        // A name that matches nothing leaves the list unchanged, and Delete does not throw for it.
        Change(old => old with
        {
            Templates = old.Templates.Where(t => !t.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).ToList()
        });
    }

    /// <summary>Saves the parameters that were last applied to the selection.</summary>
    public void SaveLast(EntityTransformParameters parameters)
    {
        parameters.Validate(); Change(old => old with { Last = parameters });
    }
}
