using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using System.Collections.Generic;
namespace RMFreeCore.Data.Blocks{/// <summary>Definición validable de una futura tabla de bloques.</summary>
/// <summary>
/// Original supplies the columns, indexes and row count that Validate checks the planned Fields
/// against.
/// </summary>
public sealed record BlockTablePlan(BlockTableSnapshot Original,BlockInfo Metadata,IReadOnlyList<BlockTableField> Fields,bool KeepComplexIndexes=true);}
