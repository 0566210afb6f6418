// A small stand-in for the outside library CDT (constrained Delaunay triangulation): its robust geometric
// predicates. A floating-point filter answers most calls; the rest are computed exactly with BigInteger.
using System.Numerics;

namespace CDT.Predicates
{
    public static class PredicatesAdaptive
    {
        /// <summary>
        /// Twice the signed area of triangle a, b, c: positive when c lies left of a to b, negative when right,
        /// zero when the three points are collinear. The sign is always exact.
        /// </summary>
        public static double Orient2d(double ax, double ay, double bx, double by, double cx, double cy)
        {
            double adx = ax - cx, bdx = bx - cx, ady = ay - cy, bdy = by - cy;
            double left = adx * bdy, right = ady * bdx, det = left - right;
            if (Math.Abs(det) > 3.3306690738754716e-16 * (Math.Abs(left) + Math.Abs(right))) return det;
            // A difference is zero only when its two coordinates are equal, so this zero is exact.
            if ((adx == 0 || bdy == 0) && (ady == 0 || bdx == 0)) return 0;
            var v = Exact(out int scale, ax, ay, bx, by, cx, cy);
            var exact = (v[0] - v[4]) * (v[3] - v[5]) - (v[1] - v[5]) * (v[2] - v[4]);
            return ToDouble(exact, 2 * scale);
        }

        /// <summary>Positive when d lies inside the circle through the counter-clockwise a, b, c; the sign is exact.</summary>
        internal static int InCircle(double ax, double ay, double bx, double by, double cx, double cy, double dx, double dy)
        {
            double adx = ax - dx, ady = ay - dy, bdx = bx - dx, bdy = by - dy, cdx = cx - dx, cdy = cy - dy;
            double alift = adx * adx + ady * ady, blift = bdx * bdx + bdy * bdy, clift = cdx * cdx + cdy * cdy;
            double bc = bdx * cdy - cdx * bdy, ca = cdx * ady - adx * cdy, ab = adx * bdy - bdx * ady;
            double det = alift * bc + blift * ca + clift * ab;
            double permanent = (Math.Abs(bdx * cdy) + Math.Abs(cdx * bdy)) * alift
                + (Math.Abs(cdx * ady) + Math.Abs(adx * cdy)) * blift
                + (Math.Abs(adx * bdy) + Math.Abs(bdx * ady)) * clift;
            if (Math.Abs(det) > 1.1102230246251577e-15 * permanent) return Math.Sign(det);
            var v = Exact(out _, ax, ay, bx, by, cx, cy, dx, dy);
            BigInteger xa = v[0] - v[6], ya = v[1] - v[7], xb = v[2] - v[6], yb = v[3] - v[7], xc = v[4] - v[6], yc = v[5] - v[7];
            return ((xa * xa + ya * ya) * (xb * yc - xc * yb)
                + (xb * xb + yb * yb) * (xc * ya - xa * yc)
                + (xc * xc + yc * yc) * (xa * yb - xb * ya)).Sign;
        }

        // Every double is an integer times a power of two: the values come back as integers in units of
        // 2^scale, the smallest power among them.
        private static BigInteger[] Exact(out int scale, params double[] values)
        {
            var mantissas = new long[values.Length];
            var exponents = new int[values.Length];
            scale = int.MaxValue;
            for (int i = 0; i < values.Length; i++)
            {
                long bits = BitConverter.DoubleToInt64Bits(values[i]);
                int exponent = (int)((bits >> 52) & 0x7FF);
                long mantissa = bits & 0xFFFFFFFFFFFFFL;
                if (exponent == 0) exponent = 1; else mantissa |= 1L << 52;
                exponents[i] = exponent - 1075;
                mantissas[i] = bits < 0 ? -mantissa : mantissa;
                if (mantissa != 0) scale = Math.Min(scale, exponents[i]);
            }
            if (scale == int.MaxValue) scale = 0;
            var result = new BigInteger[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                result[i] = mantissas[i] == 0 ? BigInteger.Zero : new BigInteger(mantissas[i]) << (exponents[i] - scale);
            }
            return result;
        }

        // value * 2^exponent as the nearest double that keeps the sign (a tiny nonzero value gives the smallest double).
        private static double ToDouble(BigInteger value, int exponent)
        {
            if (value.IsZero) return 0;
            int shift = value.ToByteArray().Length * 8 - 62;
            if (shift > 0)
            {
                value >>= shift;
                exponent += shift;
            }
            double result = (double)value;
            for (; exponent > 0; exponent -= Math.Min(exponent, 512)) result *= Math.Pow(2, Math.Min(exponent, 512));
            for (; exponent < 0; exponent += Math.Min(-exponent, 512)) result *= Math.Pow(2, -Math.Min(-exponent, 512));
            return result != 0 ? result : value.Sign * double.Epsilon;
        }
    }
}
