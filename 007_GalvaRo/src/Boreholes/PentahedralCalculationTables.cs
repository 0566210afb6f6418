/*
 * Converts a finished pentahedral calculation result into in-memory DataTables laid out in the
 * CAPAS schema, with no database connection. Build validates the identifiers, creates the schema
 * for each table and fills the rows from the source mesh, the borehole intersections, the vertex
 * contributions and each category variant. Vertex keys, triangle IDs and grade columns all come
 * from helpers in this class, so every table refers to the same vertex and triangle identifiers.
 * The tables come back in two groups: mesh and model tables that are shared, and tables whose
 * names carry the given name suffix.
 */
using GalvaRo.Boreholes;
using GarmeRen;
using System;
using System.Data;
using System.Dynamic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading;

namespace GalvaRo.Boreholes;

/// <summary>Tablas CAPAS para RECMIN sin conexión, cálculo, interpolación ni renderizado.</summary>
public static class PentahedralCalculationTables {
  public sealed record Tables(DataTable[] Shared, DataTable[] Calculation);
  /// <summary>
  /// Grade columns are named by wrapping the element name in angle brackets, so the same name gives
  /// the same column in every table.
  /// </summary>
  static string Grade(PentahedralCalculation.GradeField f) => $"<{f.Name}>";
  static DataTable Table(string name, params (string, Type, int)[] columns) {
    var t = new DataTable(name){ Locale = CultureInfo.InvariantCulture };
    // MaxLength is only set for string columns, so the size is ignored for numeric columns.
    foreach ((var n, var type, var size) in columns) { var c = t.Columns.Add(n, type); if (type == typeof(string)) c.MaxLength = size; }
    return t;
  }
  static void Column(DataTable t, string name, Type type, int size = 0) {
    var c = t.Columns.Add(name, type); if (type == typeof(string)) c.MaxLength = size;
  }
  /// <summary>
  /// Rejects names longer than 25 characters, bracketed column names over 63 UTF-8 bytes, control
  /// or reserved characters (which also stops a name from adding its own angle brackets), and
  /// duplicates. Columns added before the bad field stay on the table when it throws.
  /// </summary>
  static void Grades(DataTable t, PentahedralCalculation.GradeField[] fields) { foreach (var f in fields) { if (f.Name.Length > 25 || Encoding.UTF8.GetByteCount(Grade(f)) > 63 || f.Name.Any(c => char.IsControl(c) || "[]<>.!`".Contains(c)) || t.Columns.Contains(Grade(f))) throw new ArgumentException("Nombre de elemento incompatible con CAPAS: " + f.Name); Column(t, Grade(f), typeof(float)); } }
  /// <summary>
  /// Every float-typed value passes through here, so NaN, infinities or magnitudes beyond
  /// float.MaxValue throw instead of being stored as Infinity.
  /// </summary>
  static object F(double n) { if (!double.IsFinite(n) || Math.Abs(n) > float.MaxValue) throw new ArgumentException("Un resultado excede la precisión admitida por la base de datos."); return (float)n; }
  static void Point(DataRow r, Point3D p, string x, string y, string z) { r[x] = p.X; r[y] = p.Y; r[z] = p.Z; }
  /// <summary>
  /// Adds X1..Z3 as doubles and NX1..NZ3 as floats, the columns that SetTriangle fills.
  /// </summary>
  static void Coordinates(DataTable t) { for (var i = 1; i <= 3; i++) { foreach (var n in new[] { "X", "Y", "Z" }) Column(t, n + i, typeof(double)); } for (var i = 1; i <= 3; i++) { foreach (var n in new[] { "NX", "NY", "NZ" }) Column(t, n + i, typeof(float)); } }
  /// <summary>
  /// Coordinates and normals come from the mesh and normals passed in, not the source mesh, so each
  /// variant can write its own triangle geometry.
  /// </summary>
  static void SetTriangle(DataRow r, PentahedralPreparation.Surface mesh, Point3D[] normals, PentahedralPreparation.Face f) { var ids = new[] { f.A, f.B, f.C }; for (var i = 0; i < 3; i++) { var n = i + 1; Point(r, mesh.Vertices[ids[i]], "X" + n, "Y" + n, "Z" + n); var nn = normals[ids[i]]; r["NX" + n] = F(nn.X); r["NY" + n] = F(nn.Y); r["NZ" + n] = F(nn.Z); } }
  /// <summary>Construye DataTables en cualquier hilo; meshId identifica el modelo y firstTriangle el primer IDPP del lote.</summary>
  public static Tables Build(PentahedralCalculation.Result result, string name, int meshId, int firstTriangle, CancellationToken token = default) {
    var s = result.Source;
    var p = s.Settings;
    var mesh = s.Mesh;
    // Per-vertex normals, per-vertex adjacent face counts and per-face areas of the source mesh,
    // indexed the same way as mesh.Vertices and mesh.Faces.
    var (normals, adjacentFaces, areas) = PentahedralCalculation.Geometry(mesh, false);
    var invariant = CultureInfo.InvariantCulture;
    // Key is the mesh ID followed by two five-digit blocks taken from the vertex index, for
    // example meshId 7 and index 10000 give 1 and 1 after division and remainder by 9999, so 20
    // and 20 and the key "70002000020". The key has at most 13 characters, matching the NPSID
    // string columns.
    string VertexKey(int i) => meshId.ToString(invariant) + ((i / 9999 + 1) * 10).ToString("D5", invariant) + ((i % 9999 + 1) * 10).ToString("D5", invariant);
    if (meshId is < 1 or > 999 || firstTriangle < 1) throw new ArgumentException("Identificadores no válidos.");
    // 9999 × 9999 = 99,980,001 indices keep both blocks at most 99990, so each still fits in five
    // digits.
    if (mesh.Vertices.Length > 99_980_001) throw new ArgumentException("Demasiados vértices para los identificadores CAPAS.");
    var idt3 = Table("IDT3", ("ID", typeof(int), 0), ("IDNOMBRE", typeof(short), 0), ("NOMBRE", typeof(string), 50), ("ORIGEN_X", typeof(float), 0), ("ORIGEN_Y", typeof(float), 0));
    idt3.Rows.Add(meshId, (short)meshId, name, 0f, 0f);
    var npsid = Table("NPSID", ("ID1", typeof(int), 0), ("ID2", typeof(int), 0), ("ID", typeof(string), 13), ("Vx", typeof(double), 0), ("Vy", typeof(double), 0), ("Vz", typeof(double), 0), ("Nx", typeof(float), 0), ("Ny", typeof(float), 0), ("Nz", typeof(float), 0), ("IDNOMBRE", typeof(short), 0), ("NUM_N", typeof(short), 0));
    // NUM_N is the count of faces touching the vertex; the checked cast throws if it exceeds
    // short.MaxValue.
    for (var i = 0; i < mesh.Vertices.Length; i++) { token.ThrowIfCancellationRequested(); var v = mesh.Vertices[i]; var nn = normals[i]; npsid.Rows.Add(IdHigh(i), IdLow(i), VertexKey(i), v.X, v.Y, v.Z, F(nn.X), F(nn.Y), F(nn.Z), (short)meshId, checked((short)adjacentFaces[i])); }
    var tv3 = Table("TV3", ("ID", typeof(int), 0), ("IDNOMBRE", typeof(short), 0), ("NPSID1", typeof(string), 13), ("NPSID2", typeof(string), 13), ("NPSID3", typeof(string), 13), ("AREA", typeof(float), 0));
    // Triangle IDs run on from firstTriangle in face order; checked addition throws on int
    // overflow rather than wrapping.
    for (var i = 0; i < mesh.Faces.Length; i++) { var f = mesh.Faces[i]; tv3.Rows.Add(checked(firstTriangle + i), (short)meshId, VertexKey(f.A), VertexKey(f.B), VertexKey(f.C), F(areas[i])); }
    var idCalculos = Table("IDCALCULOS", ("IDNOMBRE", typeof(short), 0), ("NOMBRE", typeof(string), 50), ("CORTE", typeof(float), 0), ("POTMIN", typeof(float), 0), ("SOBRE", typeof(float), 0), ("ZONA", typeof(string), 50), ("PLANO", typeof(string), 50), ("DENSIDAD", typeof(float), 0), ("ESTERIL", typeof(float), 0), ("NUMCORTE", typeof(short), 0), ("DILUCION", typeof(float), 0));
    foreach (var i in Enumerable.Range(1, 4)) Column(idCalculos, "DIST_CAT" + i, typeof(float));
    Column(idCalculos, "ORIGEN_X", typeof(float)); Column(idCalculos, "ORIGEN_Y", typeof(float));
    var record = idCalculos.NewRow(); record["IDNOMBRE"] = (short)meshId; record["NOMBRE"] = name; record["CORTE"] = F(p.Cutoff); record["POTMIN"] = F(p.MinimumThickness); record["SOBRE"] = F(p.Overbreak); record["ZONA"] = s.Zone; record["PLANO"] = "NE"; record["DENSIDAD"] = F(p.Density); record["ESTERIL"] = F(p.MaximumWaste); record["NUMCORTE"] = (short)1; record["DILUCION"] = 0f; record["ORIGEN_X"] = 0f; record["ORIGEN_Y"] = 0f;
    // Only the first four category radii are written, and missing categories are stored as 0.
    for (var i = 0; i < 4; i++) record["DIST_CAT" + (i + 1)] = F(i < p.Categories.Length ? p.Categories[i].Radius : 0);
    idCalculos.Rows.Add(record);
    var eee = Table("EEE-" + name, ("NUMEROCALC", typeof(short), 0), ("CALCULOELE", typeof(short), 0), ("ELEMENTO", typeof(string), 25));
    // ELEMENTO numbers fall back to the field position plus one when no element ID is set.
    foreach (var field in s.Fields) eee.Rows.Add(checked((short)(field.ElementId ?? field.Index + 1)), checked((short)(field.Index + 1)), field.Name);
    var iii = Table("III-" + name, ("IDINTER", typeof(int), 0), ("IDSONDEO", typeof(int), 0), ("SONDEO", typeof(string), 25), ("CATEGORIA", typeof(short), 0), ("DESDE", typeof(float), 0), ("HASTA", typeof(float), 0), ("P_A", typeof(float), 0), ("P_R", typeof(float), 0), ("ANGULO", typeof(float), 0), ("CUTX", typeof(double), 0), ("CUTY", typeof(double), 0), ("CUTZ", typeof(double), 0), ("USAR", typeof(short), 0), ("MOVX", typeof(float), 0), ("MOVY", typeof(float), 0), ("MOVZ", typeof(float), 0), ("X1", typeof(double), 0), ("Y1", typeof(double), 0), ("Z1", typeof(double), 0), ("X2", typeof(double), 0), ("Y2", typeof(double), 0), ("Z2", typeof(double), 0), ("POTENCIA", typeof(float), 0), ("DISTMAX", typeof(float), 0));
    Grades(iii, s.Fields);
    var inc = Table("INC-" + name, ("IDINTER", typeof(int), 0), ("IDORIGEN", typeof(string), 100), ("SONDEO", typeof(string), 100), ("OCURRENCIA", typeof(int), 0), ("DESDE", typeof(double), 0), ("HASTA", typeof(double), 0), ("DIAGNOSTICO", typeof(string), 255), ("REFX", typeof(double), 0), ("REFY", typeof(double), 0), ("REFZ", typeof(double), 0));
    foreach (var row in s.Intersections) {
      inc.Rows.Add(row.Id, row.HoleId, row.HoleName, row.Occurrence, row.ZoneFrom, row.ZoneTo, row.Diagnostic, row.Reference.X, row.Reference.Y, row.Reference.Z);
      foreach (var piece in row.Intervals) {
        // IDSONDEO uses the hole ID when it parses as an integer, otherwise the numeric hole
        // number.
        var r = iii.NewRow(); r["IDINTER"] = row.Id; r["IDSONDEO"] = int.TryParse(row.HoleId, out int holeNumber) ? holeNumber : row.HoleNumber;
        // The check runs once for each interval, so a hole with no intervals is never checked
        // here.
        if (row.HoleName.Length > 25) throw new ArgumentException("El nombre del sondeo excede los 25 caracteres del formato CAPAS: " + row.HoleName);
        r["SONDEO"] = row.HoleName; r["CATEGORIA"] = (short)piece.Category; r["DESDE"] = F(piece.From); r["HASTA"] = F(piece.To); r["P_A"] = F(piece.Apparent); r["P_R"] = F(piece.TrueThickness); r["ANGULO"] = F(row.Angle); Point(r, row.Cut, "CUTX", "CUTY", "CUTZ"); r["USAR"] = (short)1; r["MOVX"] = F(piece.Shift.X); r["MOVY"] = F(piece.Shift.Y); r["MOVZ"] = F(piece.Shift.Z); Point(r, piece.Start, "X1", "Y1", "Z1"); Point(r, piece.End, "X2", "Y2", "Z2"); r["POTENCIA"] = F(p.Power); r["DISTMAX"] = F(p.Radius);
        for (var i = 0; i < s.Fields.Length; i++) r[Grade(s.Fields[i])] = F(piece.Grades[i]); iii.Rows.Add(r);
      }
    }
    var ccc = Table("CCC-" + name, ("IDCALC", typeof(int), 0), ("IDINTER", typeof(int), 0), ("NPSID", typeof(string), 13), ("DIST", typeof(float), 0), ("ANG", typeof(float), 0), ("POTENCIA", typeof(float), 0), ("PORCIEN", typeof(float), 0), ("USAR", typeof(short), 0), ("PORCIENPOS", typeof(float), 0), ("VX", typeof(double), 0), ("VY", typeof(double), 0), ("VZ", typeof(double), 0), ("NX", typeof(float), 0), ("NY", typeof(float), 0), ("NZ", typeof(float), 0));
    // IDCALC is generated by the DataTable's auto-increment, so the loop below never sets it.
    ccc.Columns["IDCALC"].AutoIncrement = true; ccc.PrimaryKey = new[] { ccc.Columns["IDCALC"] };
    foreach (var c in result.Contributions) { var r = ccc.NewRow(); r["IDINTER"] = c.IntersectionId; r["NPSID"] = VertexKey(c.Vertex); r["DIST"] = F(c.Distance); r["ANG"] = F(c.Spread); r["POTENCIA"] = F(p.Power); r["PORCIEN"] = F(c.Weight); r["USAR"] = (short)1; r["PORCIENPOS"] = F(c.PositionWeight); Point(r, mesh.Vertices[c.Vertex], "VX", "VY", "VZ"); var nn = normals[c.Vertex]; r["NX"] = F(nn.X); r["NY"] = F(nn.Y); r["NZ"] = F(nn.Z); ccc.Rows.Add(r); }
    var pp1 = Table("PP1-" + name, ("IDPP", typeof(int), 0), ("NPSID1", typeof(string), 13), ("NPSID2", typeof(string), 13), ("NPSID3", typeof(string), 13), ("AREA", typeof(float), 0)); Coordinates(pp1); foreach (var i in Enumerable.Range(1, 3)) Column(pp1, "P_R" + i, typeof(float)); pp1.PrimaryKey = new[] { pp1.Columns["IDPP"] };
    var campos = Table("CAMPOS-" + name, ("IDPP", typeof(int), 0), ("ACTIVO", typeof(bool), 0), ("COMODIN", typeof(short), 0)); campos.PrimaryKey = new[] { campos.Columns["IDPP"] };
    var rr = result.Variants.Select(v => { var x = Table("RR" + v.Category + "-" + name, ("IDPP", typeof(int), 0), ("TIPO", typeof(short), 0), ("P_R", typeof(float), 0), ("P_R1", typeof(float), 0), ("P_R2", typeof(float), 0), ("P_R3", typeof(float), 0), ("DENSIDAD", typeof(float), 0), ("AREA", typeof(float), 0), ("NPSIDA1", typeof(string), 13), ("NPSIDA2", typeof(string), 13), ("NPSIDA3", typeof(string), 13)); Coordinates(x); Grades(x, s.Fields); x.PrimaryKey = new[] { x.Columns["IDPP"] }; return x; }).ToArray();
    for (var i = 0; i < mesh.Faces.Length; i++) {
      token.ThrowIfCancellationRequested();
      var face = mesh.Faces[i]; var ids = new[] { face.A, face.B, face.C }; var id = checked(firstTriangle + i);
      // A face goes into PP1, CAMPOS and the RR tables only if all three vertices are calculated
      // with nonzero confidence in the first variant. The code reads Variants[0] and Variants[2],
      // so at least three variants are required.
      if (!ids.Any(id => !result.Variants[0].Vertices[id].Calculated || result.Variants[0].Vertices[id].Confidence == 0)) {
        // AREA is the mean face area over all variants, while the vertex coordinates, normals and
        // thicknesses come from the third variant.
        var r = pp1.NewRow(); r["IDPP"] = id; r["AREA"] = F(result.Variants.Average(v => v.Areas[i])); SetTriangle(r, result.Variants[2].Mesh, result.Variants[2].Normals, face);
        for (var j = 0; j < 3; j++) { r["NPSID" + (j + 1)] = VertexKey(ids[j]); r["P_R" + (j + 1)] = F(result.Variants[2].Vertices[ids[j]].Thickness); }
        pp1.Rows.Add(r); campos.Rows.Add(id, true, (short)0);
        // Each variant writes to the RR table of its category, so categories must run from 1 to
        // the number of variants. TIPO takes the highest confidence of the three vertices.
        foreach (var v in result.Variants) { var r2 = rr[v.Category - 1].NewRow(); var avg = ids.Average(id => v.Vertices[id].Thickness); r2["IDPP"] = id; r2["TIPO"] = (short)ids.Max(id => v.Vertices[id].Confidence); r2["P_R"] = F(avg); r2["DENSIDAD"] = F(p.Density); r2["AREA"] = F(v.Areas[i]); SetTriangle(r2, v.Mesh, v.Normals, face);
          for (var j = 0; j < 3; j++) { r2["P_R" + (j + 1)] = F(v.Vertices[ids[j]].Thickness); r2["NPSIDA" + (j + 1)] = VertexKey(ids[j]); }
          // Grade is the thickness-weighted mean, since 3 × avg equals the sum of the thicknesses.
          // For thicknesses 1, 2, 3 and grades 10, 10, 40 this gives (10 + 20 + 120) / 6 = 25. If
          // all thicknesses are zero the result is not finite and F throws.
          for (var field = 0; field < s.Fields.Length; field++) r2[Grade(s.Fields[field])] = F(ids.Sum(id => v.Vertices[id].Grades[field] * v.Vertices[id].Thickness) / (3 * avg));
          rr[v.Category - 1].Rows.Add(r2);
        }
      }
    }
    var par = Table("PAR-" + name, ("TIPO", typeof(short), 0), ("RADIO", typeof(double), 0), ("MIN_INTER", typeof(int), 0), ("ANGULO", typeof(double), 0), ("EXP_LEY", typeof(double), 0), ("EXP_POS", typeof(double), 0), ("RADIO_BUSQ", typeof(double), 0), ("OX", typeof(double), 0), ("OY", typeof(double), 0), ("OZ", typeof(double), 0), ("UX", typeof(double), 0), ("UY", typeof(double), 0), ("UZ", typeof(double), 0), ("VX", typeof(double), 0), ("VY", typeof(double), 0), ("VZ", typeof(double), 0));
    // One row for each category. Origin and axes come from the mesh coordinate frame, and the
    // exponents and search radius from the shared settings.
    for (var i = 0; i < p.Categories.Length; i++) { var c = p.Categories[i]; var f = mesh.Coordinates; par.Rows.Add((short)(i + 1), c.Radius, c.MinimumIntersections, c.MinimumSpread, p.Power, p.PositionPower, p.Radius, f.Origin.X, f.Origin.Y, f.Origin.Z, f.X.X, f.X.Y, f.X.Z, f.Y.X, f.Y.Y, f.Y.Z); }
    var ttt = Table("TTT-" + name, ("NPSID", typeof(string), 13), ("CATEGORIA", typeof(short), 0), ("TIPO", typeof(short), 0), ("P_R", typeof(float), 0), ("VX", typeof(double), 0), ("VY", typeof(double), 0), ("VZ", typeof(double), 0), ("NX", typeof(float), 0), ("NY", typeof(float), 0), ("NZ", typeof(float), 0), ("CUTX", typeof(double), 0), ("CUTY", typeof(double), 0), ("CUTZ", typeof(double), 0));
    Grades(ttt, s.Fields);
    // Vertices that were not calculated are skipped. Grade columns here hold grade × thickness
    // instead of the grade itself, and CUT stores the vertex shift.
    foreach (var v in result.Variants) for (var i = 0; i < v.Vertices.Length; i++) { var rv = v.Vertices[i]; if (!rv.Calculated) continue; var r = ttt.NewRow(); r["NPSID"] = VertexKey(i); r["CATEGORIA"] = (short)v.Category; r["TIPO"] = (short)rv.Confidence; r["P_R"] = F(rv.Thickness); Point(r, mesh.Vertices[i], "VX", "VY", "VZ"); Point(r, rv.Shift, "CUTX", "CUTY", "CUTZ"); r["NX"] = F(normals[i].X); r["NY"] = F(normals[i].Y); r["NZ"] = F(normals[i].Z); for (var field = 0; field < s.Fields.Length; field++) r[Grade(s.Fields[field])] = F(rv.Grades[field] * rv.Thickness); ttt.Rows.Add(r); }
    // The first array holds the mesh-level tables (model, vertices, triangles, calculation
    // record). The second holds the name-suffixed tables, with the RR tables in variant order
    // between CAMPOS and PAR.
    return new([idt3, npsid, tv3, idCalculos], [eee, iii, ccc, pp1, campos, ..rr, par, inc, ttt]);
  }
  /// <summary>
  /// Same high block as VertexKey without the mesh prefix, for example index 0 gives 10 and index
  /// 9999 gives 20.
  /// </summary>
  internal static int IdHigh(int i) => (i / 9999 + 1) * 10;
  /// <summary>
  /// Same low block as VertexKey, for example index 0 gives 10 and index 9998 gives 99990.
  /// </summary>
  internal static int IdLow(int i) => (i % 9999 + 1) * 10;
}
