/*
 * Builds an in-memory project whose exact contents the DXF, KML and shapefile tests count on. It
 * holds a closed red 100 x 100 outline at z 100 with a solid orange fill, one topo segment, two
 * blue sample points and a two-triangle surface. It also holds one block, a vertical drill hole
 * with one lithology interval and one note. Only the first outline segment, the first sample
 * point, the hole and the note carry text, giving the four labels the DXF test searches for.
 */
using System.Drawing;
using GarmeRen;
using MelviLor;

namespace RecMin.Tests;

/// <summary>A small project for the 003 and 014 export tests: one visible group of each kind.</summary>
static class QuavaRexSampleProject
{
    internal static ProyectoGeom Make()
    {
        var p = new ProyectoGeom { Nombre = "Demo" };
        int l = p.Lineas.AddGroup("Pit outline");
        var outline = p.Lineas.Groups[l];
        outline.ColorArgb = Color.Red.ToArgb();
        outline.Closed = true;
        outline.FillMode = (int)GarmeRen.LineFillStyle.Solid;
        outline.FillColorArgb = Color.Orange.ToArgb();
        var square = new[] { new Point3D(0, 0, 100), new Point3D(100, 0, 100), new Point3D(100, 100, 100), new Point3D(0, 100, 100) };
        // Segment i joins corner i to corner (i + 1) % 4, so the fourth runs from (0, 100) back to
        // (0, 0) and closes the square.
        for (int i = 0; i < 4; i++)
            p.Lineas.AddSegmentToGroup(l, new LineSegment { StartPoint = square[i], EndPoint = square[(i + 1) % 4], ColorArgb = Color.Red.ToArgb(), LineWidth = 1, Text = i == 0 ? "crest" : "", HasText = i == 0 });
        int s = p.Superficies.AddGroup("Topo");
        p.Superficies.AddSegmentToGroup(s, new SurfaceSegment { StartPoint = new Point3D(0, 0, 90), EndPoint = new Point3D(50, 50, 95), ColorArgb = Color.Green.ToArgb() });
        int pt = p.Puntos.AddGroup("Samples");
        p.Puntos.Groups[pt].ColorArgb = Color.Blue.ToArgb();
        // Only this point has a label, so the shapefile export writes it twice and the second
        // point once.
        p.Puntos.AddPointToGroup(pt, new PointEntity { Position = new Point3D(10, 10, 101), ColorArgb = Color.Blue.ToArgb(), Text = "S1", HasText = true, Active = true });
        p.Puntos.AddPointToGroup(pt, new PointEntity { Position = new Point3D(20, 20, 102), ColorArgb = Color.Blue.ToArgb(), Active = true });
        int t = p.Triangulos.AddGroup("Surface");
        // AddVertex returns indices into a shared vertex list that the triangles then reference.
        int a = p.Triangulos.AddVertex(new Point3D(0, 0, 80)), b = p.Triangulos.AddVertex(new Point3D(100, 0, 82));
        int c = p.Triangulos.AddVertex(new Point3D(0, 100, 84)), d = p.Triangulos.AddVertex(new Point3D(100, 100, 86));
        // Triangles a-b-c and b-d-c share edge b-c and together cover the 100 x 100 square in
        // plan.
        p.Triangulos.AddTriangleToGroup(t, a, b, c, Color.Gray.ToArgb());
        p.Triangulos.AddTriangleToGroup(t, b, d, c, Color.Gray.ToArgb());
        int bk = p.Bloques.AddGroup("Blocks");
        p.Bloques.AddBlockToGroup(bk, new BlockEntity { Center = new Point3D(50, 50, 50), SizeX = 10, SizeY = 10, SizeZ = 5, ColorArgb = Color.Purple.ToArgb(), Active = true });
        int sg = p.Sondeos.AddGroup("Holes");
        var holes = p.Sondeos.Groups[sg];
        holes.DrawAxis = holes.DrawNames = holes.DrawLithology = true;
        holes.LithologyWidth = 2;
        // The path drops 40 units straight down from the collar, matching the axis the DXF test
        // reads back.
        var hole = new Sondeo { Id = "DH1", Nombre = "DH-001", X0 = 30, Y0 = 30, Z0 = 100, Puntos3D = { new Point3D(30, 30, 100), new Point3D(30, 30, 60) } };
        // Depths 0 to 20 map to z 100 down to 80 along the vertical hole.
        hole.Lithologias.Add(new SondeoIntervalo { Desde = 0, Hasta = 20, Valor = "OX", ColorArgb = Color.Brown.ToArgb(), PuntoInicio = new Point3D(30, 30, 100), PuntoFin = new Point3D(30, 30, 80) });
        p.Sondeos.AddSondeoToGroup(sg, hole);
        int n = p.Notas.AddGroup("Notes");
        p.Notas.AddNoteToGroup(n, new NoteEntity { Position = new Point3D(60, 60, 100), Text = "Ramp", FontFamily = "Arial", FontSize = 14, ColorArgb = Color.Black.ToArgb() });
        return p;
    }
}
