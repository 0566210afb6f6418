namespace GarmeRen;

/// <summary>
/// A basis bound to world coordinates. The columns are the images of the
/// local axes X, Y and Z; the basis is rigid when its determinant is 1.
/// Immutable canonical form of a block orientation; the default is identity.
/// </summary>
public sealed record BlockBasis
{
    /// <summary>
    /// Image of the local X axis.
    /// </summary>
    public Point3D X { get; init; } = new Point3D(1, 0, 0);

    /// <summary>
    /// Image of the local Y axis.
    /// </summary>
    public Point3D Y { get; init; } = new Point3D(0, 1, 0);

    /// <summary>
    /// Image of the local Z axis.
    /// </summary>
    public Point3D Z { get; init; } = new Point3D(0, 0, 1);

    /// <summary>
    /// Rotates a local vector into world coordinates.
    /// </summary>
    public Point3D Vector(Point3D p) => new(
        X.X * p.X + Y.X * p.Y + Z.X * p.Z,
        X.Y * p.X + Y.Y * p.Y + Z.Y * p.Z,
        X.Z * p.X + Y.Z * p.Y + Z.Z * p.Z);

    /// <summary>
    /// Basis of the transform that applies <paramref name="inner"/> first and
    /// then this map. Composition never repairs: an orientation that stops
    /// being rigid stays visible.
    /// </summary>
    public BlockBasis Compose(BlockBasis inner) => new()
    {
        X = Vector(inner.X),
        Y = Vector(inner.Y),
        Z = Vector(inner.Z),
    };

    /// <summary>
    /// Determinant of the matrix <c>[X Y Z]</c>, expanded along the first
    /// row. Rigid bases return 1.
    /// </summary>
    public double Determinant() => X.X * (Y.Y * Z.Z - Y.Z * Z.Y)
                                  - Y.X * (X.Y * Z.Z - X.Z * Z.Y)
                                  + Z.X * (X.Y * Y.Z - X.Z * Y.Y);

    /// <summary>
    /// Applies the inverse of this basis to <paramref name="p"/> by cofactor
    /// expansion. A basis whose determinant is not finite or is below 1e-24
    /// in magnitude is rejected with <c>InvalidResult</c>.
    /// </summary>
    public Point3D Inverse(Point3D p)
    {
        var determinant = Determinant();
        // Near-singular bases are rejected so that dividing by the determinant cannot blow up or
        // produce NaN.
        if (!double.IsFinite(determinant) || Math.Abs(determinant) < 1e-24)
        {
            throw new ArgumentException("InvalidResult");
        }
        // Each component is a row of the adjugate divided by the determinant, which makes this the
        // inverse matrix applied to p.
        return new Point3D(
            (p.X * (Y.Y * Z.Z - Y.Z * Z.Y) + p.Y * (Y.Z * Z.X - Y.X * Z.Z) + p.Z * (Y.X * Z.Y - Y.Y * Z.X)) / determinant,
            (p.X * (Z.Y * X.Z - Z.Z * X.Y) + p.Y * (Z.Z * X.X - Z.X * X.Z) + p.Z * (Z.X * X.Y - Z.Y * X.X)) / determinant,
            (p.X * (X.Y * Y.Z - X.Z * Y.Y) + p.Y * (X.Z * Y.X - X.X * Y.Z) + p.Z * (X.X * Y.Y - X.Y * Y.X)) / determinant);
    }
}
