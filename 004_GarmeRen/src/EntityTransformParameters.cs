/*
 * Moves points from an old origin to a new one, optionally scaling each axis by Factor and
 * rotating by three turns in degrees. Apply handles positions and Vector handles directions, which
 * get no translation. EntityMask selects the entity types affected.
 */
using System;
using System.Linq;

namespace GarmeRen
{
    public sealed record EntityTransformParameters
    {
        public double OldX { get; init; }
        public double OldY { get; init; }
        public double OldZ { get; init; }
        public double NewX { get; init; }
        public double NewY { get; init; }
        public double NewZ { get; init; }
        public double TurnZ { get; init; }
        public double TurnNorth { get; init; }
        public double TurnEast { get; init; }
        public double Factor { get; init; } = 1;
        public bool Scale { get; init; }
        public bool ScaleX { get; init; } = true;
        public bool ScaleY { get; init; } = true;
        public bool ScaleZ { get; init; } = true;
        public bool ScaleSizes { get; init; }
        /// <summary>
        /// One bit per TipoEntidad value: 511 sets the nine low bits, and mask 5 selects the values
        /// 0 and 2.
        /// </summary>
        public int EntityMask { get; init; } = 511;
        public TipoEntidad[] Types() => Enum.GetValues<TipoEntidad>().Where(t => (EntityMask & (1 << (int)t)) != 0).ToArray();
        public bool HasRotation => TurnZ % 360 != 0 || TurnNorth % 360 != 0 || TurnEast % 360 != 0;
        public double SX => Scale && ScaleX ? Factor : 1;
        public double SY => Scale && ScaleY ? Factor : 1;
        public double SZ => Scale && ScaleZ ? Factor : 1;
        /// <summary>
        /// Exact comparisons, so a turn of 360 still counts as identity.
        /// </summary>
        public bool IsIdentity => OldX == NewX && OldY == NewY && OldZ == NewZ && !HasRotation && SX == 1 && SY == 1 && SZ == 1;
        public void Validate()
        {
            if (new[] { OldX, OldY, OldZ, NewX, NewY, NewZ, TurnZ, TurnNorth, TurnEast, Factor }.Any(v => !double.IsFinite(v)) || Factor <= 0 || EntityMask is < 0 or > 511) throw new ArgumentException("InvalidParameters");
        }
        public Point3D Rotate(Point3D p)
        {
            (double sz, double cz) = Rad(-TurnZ);
            (double sn, double cn) = Rad(TurnNorth);
            (double se, double ce) = Rad(-TurnEast);
            // Turns about Z first, then in the X-Z plane, then in the Y-Z plane. With TurnZ 90,
            // (1,0,0) becomes (0,-1,0).
            double x1 = p.X * cz - p.Y * sz, y1 = p.X * sz + p.Y * cz, z1 = p.Z;
            double x2 = x1 * cn + z1 * sn, z2 = -x1 * sn + z1 * cn;
            double y2 = y1 * ce - z2 * se, z3 = y1 * se + z2 * ce;
            return new(x2, y2, z3);
        }
        /// <summary>
        /// IEEERemainder folds degrees into [-180,180] first, so 370 becomes 10.
        /// </summary>
        internal static (double Sin, double Cos) Rad(double d) => Math.SinCos(Math.IEEERemainder(d, 360) * Math.PI / 180);
        public Point3D Vector(Point3D p) => Rotate(new(p.X * SX, p.Y * SY, p.Z * SZ));
        public Point3D Apply(Point3D p)
        {
            // Old origin (10,0,0), new origin zero and Factor 2 with Scale take (12,0,0) to
            // (2,0,0), then to (4,0,0).
            var v = Vector(new(p.X - OldX, p.Y - OldY, p.Z - OldZ));
            v = new(v.X + NewX, v.Y + NewY, v.Z + NewZ);
            if (!double.IsFinite(v.X) || !double.IsFinite(v.Y) || !double.IsFinite(v.Z)) throw new ArgumentException("InvalidResult");
            return v;
        }
    }
}
