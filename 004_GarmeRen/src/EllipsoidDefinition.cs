/*
 * Describes an ellipsoid by its centre, three radii and azimuth, dip and roll in degrees, checks
 * that the values are usable, and turns it into triangles. Axes turns the angles into three
 * perpendicular unit directions. Position scales unit-sphere coordinates by the radii along those
 * directions and adds the centre. Mesh passes sphere samples through Position.
 */
using System.Linq;
namespace GarmeRen;

public sealed class EllipsoidDefinition
{
    public double X { get; set; }
    public double Y { get; set; }
    public double Z { get; set; }
    public double RadiusA { get; set; } = 100;
    public double RadiusB { get; set; } = 50;
    public double RadiusC { get; set; } = 25;
    public double Azimuth { get; set; }
    public double Dip { get; set; }
    public double Roll { get; set; }
    public EllipsoidDefinition Clone() => (EllipsoidDefinition)MemberwiseClone();
    /// <summary>
    /// The last check rejects any centre where adding or subtracting a radius overflows, e.g. X =
    /// 1e308 with RadiusA = 1e308.
    /// </summary>
    public bool IsValid => new[] { X, Y, Z, RadiusA, RadiusB, RadiusC, Azimuth, Dip, Roll }.All(double.IsFinite) && RadiusA > 1e-9 && RadiusB > 1e-9 && RadiusC > 1e-9 && Math.Abs(Dip) <= 90 && new[] { X, Y, Z }.All(c => new[] { RadiusA, RadiusB, RadiusC }.All(r => double.IsFinite(c + r) && double.IsFinite(c - r)));
    public Point3D[] Axes()
    {
        // Azimuth and roll are reduced modulo 360 and keep their sign (-450 gives -90); dip is
        // used as given.
        double az = (Azimuth % 360) * Math.PI / 180, dip = Dip * Math.PI / 180, roll = (Roll % 360) * Math.PI / 180;
        // Azimuth turns from +Y toward +X, and a positive dip points down: az 0, dip 0 gives
        // (0,1,0), and az 90 gives (1,0,0).
        var n = new Point3D(Math.Sin(az) * Math.Cos(dip), Math.Cos(az) * Math.Cos(dip), -Math.Sin(dip));
        var e = new Point3D(Math.Cos(az), -Math.Sin(az), 0);
        var d = new Point3D(-Math.Sin(az) * Math.Sin(dip), -Math.Cos(az) * Math.Sin(dip), -Math.Cos(dip));
        // The second and third axes are e and d rotated by roll within their own plane; a roll of
        // 0 returns them unchanged.
        return [
            n,
            new Point3D(e.X * Math.Cos(roll) + d.X * Math.Sin(roll), e.Y * Math.Cos(roll) + d.Y * Math.Sin(roll), e.Z * Math.Cos(roll) + d.Z * Math.Sin(roll)),
            new Point3D(-e.X * Math.Sin(roll) + d.X * Math.Cos(roll), -e.Y * Math.Sin(roll) + d.Y * Math.Cos(roll), -e.Z * Math.Sin(roll) + d.Z * Math.Cos(roll))
        ];
    }
    public Point3D Position(double a, double b, double c)
    {
        var axes = Axes(); a *= RadiusA; b *= RadiusB; c *= RadiusC;
        return new Point3D(X + axes[0].X * a + axes[1].X * b + axes[2].X * c, Y + axes[0].Y * a + axes[1].Y * b + axes[2].Y * c, Z + axes[0].Z * a + axes[1].Z * b + axes[2].Z * c);
    }
    public (List<TriVertex>, List<Triangle>) Mesh(int groupIndex, int color)
    {
        if (!IsValid) throw new ArgumentException("Invalid ellipsoid parameters");
        var vertices = new List<TriVertex>();
        var triangles = new List<Triangle>();
        void Vertex(double a, double b, double c) => vertices.Add(new TriVertex { Position = Position(a, b, c) });
        void Face(int a, int b, int c) => triangles.Add(new Triangle { V0 = a, V1 = b, V2 = c, GroupIndex = groupIndex, ColorArgb = color });
        Vertex(0, 0, 1);
        // Ring r, sector s lands at index 1 + (r - 1) * 64 + s, so the rings fill indices 1 to
        // 1984.
        for (int ring = 1; ring <= 31; ring++)
            for (int sector = 0; sector < 64; sector++)
            {
                double u = Math.PI * ring / 32, v = 2 * Math.PI * sector / 64;
                Vertex(Math.Sin(u) * Math.Cos(v), Math.Sin(u) * Math.Sin(v), Math.Cos(u));
            }
        int last = vertices.Count; Vertex(0, 0, -1);
        for (int i = 0; i < 64; i++)
        {
            int j = (i + 1) % 64;
            Face(0, 1 + i, 1 + j);
            for (int ring = 0; ring < 30; ring++)
            {
                int a = 1 + ring * 64 + i, b = 1 + ring * 64 + j;
                Face(a, a + 64, b);
                Face(b, a + 64, b + 64);
            }
            // last - 64 + i is sector i of the final ring. The corners run in the opposite order
            // to the top fan, for 3968 triangles in all.
            Face(last, last - 64 + j, last - 64 + i);
        }
        return (vertices, triangles);
    }
}
