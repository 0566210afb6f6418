/*
 * Transforms an ellipsoid by rebuilding it from its transformed semi-axes. Each axis direction is
 * scaled and rotated without translation, then multiplied by its radius. The outer products are
 * summed into a symmetric matrix, which Jacobi rotations diagonalize into squared radii and axis
 * directions. Those are converted back to azimuth, dip and roll, while the center takes the full
 * transform.
 */
using System;
using System.Linq;
namespace GarmeRen
{
    public static class EntityTransformEllipsoid
    {
        public static EllipsoidDefinition Apply(EllipsoidDefinition source, EntityTransformParameters p)
        {
            Point3D[] axes = source.Axes();
            double[] radii = [source.RadiusA, source.RadiusB, source.RadiusC];
            double[,] matrix = new double[3, 3]; double[,] vectors = new double[3, 3];
            for (int i = 0; i < 3; i++)
            {
                Point3D u = p.Vector(axes[i]);
                double[] d = [u.X * radii[i], u.Y * radii[i], u.Z * radii[i]];
                // Summing d·dᵀ keeps the shape exact under non-uniform scaling; with orthonormal
                // axes and no transform, radii 3, 2, 1 give eigenvalues 9, 4, 1.
                for (int r = 0; r < 3; r++) for (int c = 0; c < 3; c++) matrix[r, c] += d[r] * d[c];
                vectors[i, i] = 1;
            }
            for (int iteration = 0; iteration < 60; iteration++)
            {
                int a = 0, b = 1;
                // Each pass zeroes the largest off-diagonal entry, for at most 60 passes.
                for (int i = 0; i < 3; i++) for (int j = i + 1; j < 3; j++) if (Math.Abs(matrix[i, j]) > Math.Abs(matrix[a, b])) { a = i; b = j; }
                // Stops once that entry is negligible relative to the largest diagonal value, with
                // a floor of 1e-14.
                if (Math.Abs(matrix[a, b]) <= 1e-14 * Math.Max(1, Math.Max(matrix[0, 0], Math.Max(matrix[1, 1], matrix[2, 2])))) break;
                double angle = .5 * Math.Atan2(2 * matrix[a, b], matrix[b, b] - matrix[a, a]);
                double c = Math.Cos(angle), s = Math.Sin(angle);
                double aa = matrix[a, a], bb = matrix[b, b], ab = matrix[a, b];
                for (int i = 0; i < 3; i++) if (i != a && i != b)
                { double va = matrix[i, a], vb = matrix[i, b]; matrix[a, i] = matrix[i, a] = c * va - s * vb; matrix[b, i] = matrix[i, b] = s * va + c * vb; }
                matrix[a, a] = c * c * aa - 2 * s * c * ab + s * s * bb;
                matrix[b, b] = s * s * aa + 2 * s * c * ab + c * c * bb;
                matrix[b, a] = matrix[a, b] = 0;
                // Applying each rotation to the columns keeps every column an eigenvector of the
                // original matrix.
                for (int row = 0; row < 3; row++)
                {
                    double va = vectors[row, a], vb = vectors[row, b];
                    vectors[row, a] = c * va - s * vb;
                    vectors[row, b] = s * va + c * vb;
                }
            }
            int[] order = Enumerable.Range(0, 3).OrderByDescending(k => matrix[k, k]).ToArray();
            static double Dot(Point3D left, Point3D right) => left.X * right.X + left.Y * right.Y + left.Z * right.Z;
            Point3D majorAxis = new(vectors[0, order[0]], vectors[1, order[0]], vectors[2, order[0]]), middleAxis = new(vectors[0, order[1]], vectors[1, order[1]], vectors[2, order[1]]);
            var result = source.Clone(); Point3D center = p.Apply(new Point3D(source.X, source.Y, source.Z)); result.X = center.X; result.Y = center.Y; result.Z = center.Z;
            result.RadiusA = Math.Sqrt(matrix[order[0], order[0]]); result.RadiusB = Math.Sqrt(matrix[order[1], order[1]]); result.RadiusC = Math.Sqrt(matrix[order[2], order[2]]);
            // Azimuth runs from +Y toward +X, wrapped to [0,360): a major axis (-1,0,0) gives -90,
            // then 270. The clamp stops Asin returning NaN when rounding pushes Z past ±1.
            result.Azimuth = (Math.Atan2(majorAxis.X, majorAxis.Y) * 180 / Math.PI + 360) % 360; result.Dip = -Math.Asin(Math.Clamp(majorAxis.Z, -1, 1)) * 180 / Math.PI;
            var unrolledAxes = new EllipsoidDefinition { Azimuth = result.Azimuth, Dip = result.Dip }.Axes();
            // Roll is the middle axis's angle in the plane of the second and third axes of an
            // unrolled ellipsoid with the same azimuth and dip.
            result.Roll = Math.Atan2(Dot(middleAxis, unrolledAxes[2]), Dot(middleAxis, unrolledAxes[1])) * 180 / Math.PI;
            if (!result.IsValid) throw new ArgumentException("InvalidResult");
            return result;
        }
    }
}
