/*
 * Keeps an in-memory editing copy of a set of drill-hole tables. Each table holds an Original and
 * a Draft, and every draft row carries the index of its source row in the Token column, so rows
 * without a token are new. The snapshot looks tables up by case-insensitive name and falls back to
 * fixed names when the data source leaves one blank. It counts pending edits by comparing each
 * draft with its original.
 */
using System.Data;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory;

public sealed class SondeoBatchTable
{
    public const string Token = "__recmin_row";
    public string Name { get; init; } = "";
    public List<DbColumnInfo> Schema { get; init; } = [];
    public DataTable Original { get; init; } = new();
    public DataTable Draft { get; init; } = new();
    /// <summary>
    /// Returns the schema's own spelling of a case-insensitively matched name and throws when no
    /// column matches, so optional columns are checked with Has first.
    /// </summary>
    public string Column(string name) => Schema.First(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).Name;
    public bool Has(string name) => Schema.Any(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
    /// <summary>
    /// Scans the draft linearly; added rows have no token and never match.
    /// </summary>
    public DataRow? Row(int token) => Draft.Rows.Cast<DataRow>().FirstOrDefault(r => !r.IsNull(Token) && Convert.ToInt32(r[Token]) == token);
}

public sealed class SondeoBatchSnapshot
{
    public SondeoDataSourceContext Source { get; init; } = new();
    public Dictionary<string, SondeoBatchTable> Tables { get; init; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, DataTable> Catalogs { get; init; } = new(StringComparer.OrdinalIgnoreCase);
    public HashSet<int> Ids { get; init; } = [];
    public bool AllAssociated { get; init; }
    public bool WholeHoleDeletion { get; set; }
    public string CollarName => string.IsNullOrWhiteSpace(Source.SondeosTable) ? "sondeos" : Source.SondeosTable!;
    public string SurveyName => string.IsNullOrWhiteSpace(Source.DeviationsTable) ? "angulos" : Source.DeviationsTable!;
    public string SamplesName => string.IsNullOrWhiteSpace(Source.AssaysTable) ? "muestras" : Source.AssaysTable!;
    public string LithologyName => string.IsNullOrWhiteSpace(Source.LithologyTable) ? "litologia" : Source.LithologyTable!;
    public SondeoBatchTable Collar => Tables[CollarName];
    public SondeoBatchTable? Get(string name) => Tables.GetValueOrDefault(name);
    /// <summary>
    /// Returns the sondeo text of the collar row with this idsondeo, or its idsondeo when there is
    /// no sondeo column, or the id itself when no row matches.
    /// </summary>
    public string HoleName(int id) => Collar.Draft.Rows.Cast<DataRow>().FirstOrDefault(r => Convert.ToInt32(r[Collar.Column("idsondeo")]) == id)?[Collar.Has("sondeo") ? Collar.Column("sondeo") : Collar.Column("idsondeo")]?.ToString() ?? id.ToString();
    /// <summary>
    /// Deleted rows count as original rows minus tokened draft rows, plus every untokened or
    /// changed draft row. The token indexes Original.Rows. Example: 5 originals and 4 tokened rows
    /// (one edited) plus 2 new rows give 5-4+1+2 = 4.
    /// </summary>
    public int ChangedRows => Tables.Values.Sum(t => t.Original.Rows.Count - t.Draft.Rows.Cast<DataRow>().Count(r => !r.IsNull(SondeoBatchTable.Token)) + t.Draft.Rows.Cast<DataRow>().Count(r => r.IsNull(SondeoBatchTable.Token) || !SondeoBatchService.Equal(t.Original.Rows[Convert.ToInt32(r[SondeoBatchTable.Token])], r, t.Schema.Select(c => c.Name))));
}

public sealed record SondeoBatchChoice(int Id, string Name)
{
    public override string ToString() => Name;
}

public sealed record SondeoBatchElement(int Id, string Name, string Unit, string Column)
{
    public override string ToString() => Name + " (" + Unit + ") [" + Column + "]";
}
