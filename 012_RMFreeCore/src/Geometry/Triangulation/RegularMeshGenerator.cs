using RMFreeCore.Models;

namespace RMFreeCore.Geometry.Triangulation
{
    /// <summary>
    /// Re-meshes a TIN as a regular grid: grid nodes take Z from the triangle that holds them, and
    /// every grid cell whose four corners lie on the TIN becomes two triangles.
    /// </summary>
    public class RegularMeshGenerator
    {
        /// <summary>
        /// Linear (barycentric) Z of (x, y) on triangle abc seen in plan; false when the point is
        /// outside the triangle (beyond a tiny tolerance) or the triangle has no area in plan.
        /// </summary>
        public static bool TryInterpolateZ(double x, double y, TriPoint a, TriPoint b, TriPoint c, out double z)
        {
            z = 0;
            double d = (b.Y - c.Y) * (a.X - c.X) + (c.X - b.X) * (a.Y - c.Y);
            if (Math.Abs(d) < 1e-12) return false;
            double l1 = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / d;
            double l2 = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / d;
            double l3 = 1 - l1 - l2;
            const double tolerance = 1e-9;
            if (l1 < -tolerance || l2 < -tolerance || l3 < -tolerance) return false;
            z = l1 * a.Z + l2 * b.Z + l3 * c.Z;
            return true;
        }

        public static TriangulationResult Generate(TriangulationResult tin, double cellSize)
        {
            var result = new TriangulationResult();
            if (tin is null || tin.Triangles.Count == 0 || !(cellSize > 0) || !double.IsFinite(cellSize)) return result;
            double minX = tin.Vertices.Min(v => v.X), minY = tin.Vertices.Min(v => v.Y);
            int columns = (int)Math.Floor((tin.Vertices.Max(v => v.X) - minX) / cellSize) + 1;
            int rows = (int)Math.Floor((tin.Vertices.Max(v => v.Y) - minY) / cellSize) + 1;
            var nodes = new Dictionary<(int, int), int>();
            foreach (var (i0, i1, i2) in tin.Triangles)
            {
                TriPoint a = tin.Vertices[i0], b = tin.Vertices[i1], c = tin.Vertices[i2];
                int fromX = Math.Max(0, (int)Math.Ceiling((Math.Min(a.X, Math.Min(b.X, c.X)) - minX) / cellSize - 1e-9));
                int toX = Math.Min(columns - 1, (int)Math.Floor((Math.Max(a.X, Math.Max(b.X, c.X)) - minX) / cellSize + 1e-9));
                int fromY = Math.Max(0, (int)Math.Ceiling((Math.Min(a.Y, Math.Min(b.Y, c.Y)) - minY) / cellSize - 1e-9));
                int toY = Math.Min(rows - 1, (int)Math.Floor((Math.Max(a.Y, Math.Max(b.Y, c.Y)) - minY) / cellSize + 1e-9));
                for (int ix = fromX; ix <= toX; ix++)
                    for (int iy = fromY; iy <= toY; iy++)
                    {
                        if (nodes.ContainsKey((ix, iy))) continue;
                        double x = minX + ix * cellSize, y = minY + iy * cellSize;
                        if (!TryInterpolateZ(x, y, a, b, c, out double z)) continue;
                        nodes[(ix, iy)] = result.Vertices.Count;
                        result.Vertices.Add(new TriPoint(x, y, z));
                    }
            }
            for (int ix = 0; ix + 1 < columns; ix++)
                for (int iy = 0; iy + 1 < rows; iy++)
                    if (nodes.TryGetValue((ix, iy), out int p00) && nodes.TryGetValue((ix + 1, iy), out int p10) &&
                        nodes.TryGetValue((ix, iy + 1), out int p01) && nodes.TryGetValue((ix + 1, iy + 1), out int p11))
                    {
                        result.Triangles.Add((p00, p10, p11));
                        result.Triangles.Add((p00, p11, p01));
                    }
            return result;
        }
    }
}
