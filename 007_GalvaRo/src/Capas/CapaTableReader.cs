/*
 * Builds a CapaGroup from a DataTable in which each row describes one triangular unit through
 * three vertices (ID, center, normal, thickness) plus area, average thickness and density. Column
 * names are matched case-insensitively. The 24 per-vertex columns become shared vertices, and
 * every other column, IDPP, P_R, AREA and DENSIDAD included, becomes a field definition whose
 * values are copied into each unit. A vertex ID seen in several rows is stored once and must agree
 * across those rows. Any missing column, NULL required value, duplicate IDPP or bad geometry
 * throws a DataException, so no partial group is returned.
 */
using System.Data;
using GarmeRen;

namespace GalvaRo.Capas;

public static class CapaTableReader {
    public static CapaGroup Read(DataTable table, string calculationName, long calculationId,
        CapaVariant variant, object? sourceContext = null, CancellationToken cancellationToken = default) {
        cancellationToken.ThrowIfCancellationRequested();
        // Enum.IsDefined rejects integers cast to CapaVariant that match no named member.
        if(!Enum.IsDefined(variant)) throw new ArgumentOutOfRangeException(nameof(variant));
        var columns = table.Columns.Cast<DataColumn>()
            .ToDictionary(c => c.ColumnName, StringComparer.OrdinalIgnoreCase);
        var required = new List<string> { "IDPP","P_R","AREA","DENSIDAD" };
        // Adds ID, center, normal and thickness columns for vertices 1 to 3, so required ends up
        // with 28 names.
        for(int i=1;i<=3;i++) required.AddRange([$"NPSIDA{i}",$"X{i}",$"Y{i}",$"Z{i}",$"NX{i}",$"NY{i}",$"NZ{i}",$"P_R{i}"]);
        foreach(var name in required) if(!columns.ContainsKey(name))
            throw new DataException("Required capa field not found: " + name);
        // These are the 24 per-vertex names; they are left out of Fields because their data ends
        // up in Vertices instead.
        var geometryColumns = required.Where(n => n != "IDPP" && n != "P_R" && n != "AREA" && n != "DENSIDAD")
            .ToHashSet(StringComparer.OrdinalIgnoreCase);
        var fieldColumns = table.Columns.Cast<DataColumn>()
            .Where(c => !geometryColumns.Contains(c.ColumnName)).ToArray();
        // Each field's Index equals its position in every unit's Values array, because both are
        // built from fieldColumns in the same order.
        var group = new CapaGroup {
            Name = $"{calculationName} ({variant})", CalculationName = calculationName,
            CalculationId = calculationId, Variant = variant, DataSourceContext = sourceContext,
            Fields = fieldColumns.Select((c,i) => new BlockFieldDef {
                Index = i, Name = c.ColumnName, DataType = FieldType(c.DataType),
                IsLey = c.ColumnName.StartsWith('<') && c.ColumnName.EndsWith('>')
            }).ToList()
        };
        // Maps a vertex ID to its index in group.Vertices; matching is ordinal and case-sensitive,
        // unlike the column lookup.
        var vertexMap = new Dictionary<string,int>(StringComparer.Ordinal);
        var seenUnits = new HashSet<long>();
        // SingleOrDefault throws if more than one column ends with ".ACTIVO"; with none, every
        // unit is active.
        DataColumn? activeColumn = columns.Values.SingleOrDefault(c =>
            c.ColumnName.EndsWith(".ACTIVO", StringComparison.OrdinalIgnoreCase));
        foreach(DataRow row in table.Rows) {
            cancellationToken.ThrowIfCancellationRequested();
            object? Value(DataColumn c) => row.IsNull(c) ? null : row[c];
            object RequiredValue(string name) => row.IsNull(columns[name])
                ? throw new DataException("NULL capa field " + name + ".")
                : row[columns[name]];
            // Converts with the invariant culture, so a string cell such as "1.5" parses the same
            // in any locale, and rejects NaN and infinities.
            double D(string name) {
                double v = Convert.ToDouble(RequiredValue(name), System.Globalization.CultureInfo.InvariantCulture);
                if(!double.IsFinite(v)) throw new DataException("Non-finite capa field " + name + ".");
                return v;
            }
            long id = Convert.ToInt64(RequiredValue("IDPP"), System.Globalization.CultureInfo.InvariantCulture);
            if(!seenUnits.Add(id)) throw new DataException("Duplicate capa IDPP: " + id);
            var idx = new int[3];
            for(int i=0;i<3;i++) {
                int n = i + 1;
                string? vid = Convert.ToString(RequiredValue($"NPSIDA{n}"), System.Globalization.CultureInfo.InvariantCulture);
                if(string.IsNullOrWhiteSpace(vid))
                    throw new DataException("Empty vertex ID at IDPP " + id + ".");
                var v = new CapaVertex(vid,
                    new Point3D(D($"X{n}"),D($"Y{n}"),D($"Z{n}")),
                    new Point3D(D($"NX{n}"),D($"NY{n}"),D($"NZ{n}")), D($"P_R{n}"));
                var nrm = v.Normal;
                // The normal must have unit length: (0.6, 0.8, 0) has squared length 1.0 and
                // passes, while (1, 1, 0) gives 2 and fails.
                if(Math.Abs(nrm.X*nrm.X+nrm.Y*nrm.Y+nrm.Z*nrm.Z-1) > 1e-4 || v.Thickness < 0)
                    throw new DataException($"Invalid normal or thickness at IDPP {id}, vertex {vid}.");
                // A repeated ID reuses the stored vertex only if center and normal match per axis,
                // and thickness matches, within 1e-5; the first row's values are the ones kept.
                if(vertexMap.TryGetValue(vid,out int old)) {
                    var o = group.Vertices[old];
                    if(!Near(o.Center,v.Center) || !Near(o.Normal,v.Normal) || Math.Abs(o.Thickness-v.Thickness)>1e-5)
                        throw new DataException($"Inconsistent shared vertex {vid} at IDPP {id}.");
                } else {
                    old = group.Vertices.Count;
                    vertexMap.Add(vid,old);
                    group.Vertices.Add(v);
                }
                idx[i] = old;
            }
            // Three distinct indices means the row named three distinct vertex IDs.
            if(idx.Distinct().Count() != 3) throw new DataException("Repeated triangle vertex at IDPP " + id + ".");
            var a = group.Vertices[idx[0]].Center; var b = group.Vertices[idx[1]].Center; var c = group.Vertices[idx[2]].Center;
            double ux=b.X-a.X,uy=b.Y-a.Y,uz=b.Z-a.Z,vx=c.X-a.X,vy=c.Y-a.Y,vz=c.Z-a.Z;
            // Cross product of edges AB and AC; its squared length is four times the squared
            // triangle area, so the 1e-24 limit rejects areas up to 5e-13.
            double nx=uy*vz-uz*vy,ny=uz*vx-ux*vz,nz=ux*vy-uy*vx;
            if(nx*nx+ny*ny+nz*nz <= 1e-24)
                throw new DataException("Degenerate central triangle at IDPP " + id + ".");
            double area=D("AREA"), pr=D("P_R"), density=D("DENSIDAD");
            // Area must be positive, while thickness and density may be zero.
            if(area <= 0 || pr < 0 || density < 0) throw new DataException("Invalid capa quantities at IDPP " + id + ".");
            // The unit is active when there is no active column or its cell is NULL; ColorArgb
            // takes the group's value at read time.
            group.Units.Add(new CapaEntity {
                IdPP = id, V0=idx[0], V1=idx[1], V2=idx[2], Area=area, AverageThickness=pr, Density=density,
                ColorArgb = group.ColorArgb,
                Active = activeColumn is null || row.IsNull(activeColumn) || Convert.ToBoolean(row[activeColumn],System.Globalization.CultureInfo.InvariantCulture),
                Values = fieldColumns.Select(Value).ToArray()
            });
        }
        return group;
    }
    /// <summary>
    /// Compares each axis separately rather than by Euclidean distance.
    /// </summary>
    private static bool Near(Point3D a, Point3D b) => Math.Abs(a.X-b.X)<=1e-5 && Math.Abs(a.Y-b.Y)<=1e-5 && Math.Abs(a.Z-b.Z)<=1e-5;
    /// <summary>
    /// Any type not listed, such as string, char or unsigned integers, maps to String.
    /// </summary>
    private static BlockFieldType FieldType(Type t) =>
        t == typeof(bool) ? BlockFieldType.Boolean :
        t == typeof(DateTime) ? BlockFieldType.Date :
        t == typeof(float) ? BlockFieldType.Single :
        t == typeof(double) || t == typeof(decimal) ? BlockFieldType.Double :
        t == typeof(byte) || t == typeof(short) || t == typeof(int) || t == typeof(long) ? BlockFieldType.Integer : BlockFieldType.String;
}
