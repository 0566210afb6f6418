/*
 * Positional records holding block import data: a column analysis with settings and notes, a
 * problem tied to a row number, and the final result.
 */
using System.Collections.Generic;
using GarmeRen;

namespace GalvaRo.Blocks;

public sealed record BlockImportAnalysis(List<BlockImportColumn> Columns, BlockImportSettings Settings, List<string> Notes);
public sealed record BlockImportProblem(int Row, string Message);
/// <summary>
/// Origin and Size are plain arrays whose length the type does not fix.
/// </summary>
public sealed record BlockImportResult(
    List<BlockEntity> Blocks,
    List<BlockFieldDef> Fields,
    double[] Origin,
    double[] Size,
    int InvalidRows,
    int ReindexedAxes,
    List<BlockImportProblem> Problems);
