namespace GalvaRo.Blocks;

/// <summary>A parsed block or borehole table: unique header names and the text rows under them.</summary>
public sealed class BlockImportTable
{
    public string Source { get; set; } = "";
    public string[] Headers { get; set; } = [];
    public List<string[]> Rows { get; set; } = [];
    public string Sheet { get; set; } = "";
    public string[] Sheets { get; set; } = [];
    /// <summary>The text separator; '\0' for a workbook.</summary>
    public char Separator { get; set; }
    public bool HasHeader { get; set; } = true;
    /// <summary>The row cap stopped the read before the end of the file.</summary>
    public bool IsTruncated { get; set; }
    /// <summary>Only a sample of a text file was read; the full file is streamed when importing.</summary>
    public bool IsTextSample { get; set; }
    public long FileLength { get; set; }
    public DateTime FileWriteUtc { get; set; }

    /// <summary>Blank names become field_N and repeats get a _2, _3 ... suffix (case-insensitive), so
    /// every column can be named on its own.</summary>
    public static string[] UniqueHeaders(IReadOnlyList<string> names)
    {
        var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var result = new string[names.Count];
        for (int i = 0; i < names.Count; i++)
        {
            string name = string.IsNullOrWhiteSpace(names[i]) ? $"field_{i + 1}" : names[i].Trim();
            string unique = name;
            for (int n = 2; !used.Add(unique); n++) unique = $"{name}_{n}";
            result[i] = unique;
        }
        return result;
    }
}
