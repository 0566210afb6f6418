/*
 * Immutable records that describe a line as a header with 3D segments, and a catalog pairing line
 * headers with sectors.
 */
using System.Collections.Generic;

namespace RMFreeCore.Data.Factory
{
    public sealed record DatabaseLineSegment(double X1, double Y1, double Z1, double X2, double Y2, double Z2);

    public sealed record DatabaseLineData(DatabaseLineHeader Header, IReadOnlyList<DatabaseLineSegment> Segments);
    
    public sealed record DatabaseLineSector(int Id, string Name);
    
    /// <summary>
    /// Lists headers only, so catalog entries carry no segment geometry.
    /// </summary>
    public sealed record DatabaseLineCatalog(IReadOnlyList<DatabaseLineHeader> Lines, IReadOnlyList<DatabaseLineSector> Sectors);
}
