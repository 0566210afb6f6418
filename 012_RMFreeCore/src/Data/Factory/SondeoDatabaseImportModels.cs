/*
 * Carries one drill-hole import. Each hole holds collar coordinates and flags, survey stations,
 * lithology and zone intervals, and assay intervals whose values are keyed by element key. The
 * request adds the element definitions, case-insensitive colour and description maps used only for
 * new catalogue entries, and the switches that choose which tables are written and how. The result
 * returns the hole ids keyed by input key, the element ids, and counts of the submitted assay,
 * lithology and zone rows.
 */
using System;
using System.Collections.Generic;

namespace RMFreeCore.Data.Factory;

/// <summary>
/// Key is what assay Values use to refer to an element; Numeric picks double or string as the type
/// of a newly created element.
/// </summary>
public sealed record SondeoImportElement(
    string Key,
    string Name,
    string Unit,
    bool Numeric);

public sealed record SondeoImportSurvey(
    double Depth,
    double Azimuth,
    double Dip);

public sealed record SondeoImportInterval(
    double From,
    double To,
    string Category);

/// <summary>
/// Values is keyed by SondeoImportElement.Key, not by element name; the import turns each key into
/// an "elemento &lt;id&gt;" column.
/// </summary>
public sealed record SondeoImportAssay(
    double From,
    double To,
    Dictionary<string, object?> Values);

public sealed class SondeoDatabaseImportHole
{
    /// <summary>
    /// InputKey must be unique ignoring case across the request, and it keys the hole ids in the
    /// result.
    /// </summary>
    public string InputKey { get; init; } = "";
    public string Name { get; init; } = "";
    public double East { get; init; }
    public double North { get; init; }
    public double Elevation { get; init; }
    public bool HasCollar { get; set; }
    public bool Planned { get; init; }
    public bool GradeControl { get; init; }
    public List<SondeoImportSurvey> Survey { get; init; } = new();
    public List<SondeoImportInterval> Lithology { get; init; } = new();
    public List<SondeoImportInterval> Zones { get; init; } = new();
    public List<SondeoImportAssay> Assays { get; init; } = new();
}

public sealed class SondeoDatabaseImportRequest
{
    public List<SondeoDatabaseImportHole> Holes { get; init; } = new();
    public List<SondeoImportElement> Elements { get; init; } = new();
    public Dictionary<string, int> LithologyColorsArgb { get; init; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, string> LithologyDescriptions { get; init; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, string> ZoneDescriptions { get; init; } = new(StringComparer.OrdinalIgnoreCase);
    public bool WriteCollars { get; set; }
    public bool WriteSurvey { get; init; }
    public bool UpsertRecords { get; init; }
    /// <summary>
    /// Defaults to true; when false, every hole must already exist by trimmed name.
    /// </summary>
    public bool AllowNewHoles { get; set; } = true;
    public bool ReplaceIntervals { get; set; }
    public bool WriteAssays { get; set; }
    public bool WriteLithology { get; set; }
    public bool WriteZones { get; set; }
    /// <summary>
    /// When set, Save rebuilds the preview and refuses to write if its hash differs from this
    /// value.
    /// </summary>
    public string? ExpectedPreviewFingerprint { get; set; }
}

public sealed record SondeoDatabaseImportResult(
    Dictionary<string, int> HoleIds,
    Dictionary<string, int> ElementIds,
    int Samples,
    int Lithologies,
    int Zones);
