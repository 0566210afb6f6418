namespace GarmeRen;

/// <summary>
/// Orientation of one block as <c>Added ∘ Model</c>: <c>Model</c> rotates
/// the block about its own center, <c>Added</c> is the world orientation
/// applied after it. Both default to identity.
/// </summary>
public sealed record BlockPose
{
    /// <summary>
    /// Content rotation about the block's own center, applied before
    /// <see cref="Added"/>.
    /// </summary>
    public BlockBasis Model { get; init; } = new();

    /// <summary>
    /// Added rotation applied after <see cref="Model"/> (its origin is the
    /// block center).
    /// </summary>
    public BlockBasis Added { get; init; } = new();

    /// <summary>
    /// <c>Added ∘ Model</c> as one basis.
    /// </summary>
    public BlockBasis Effective() => Added.Compose(Model);

    /// <summary>
    /// World vector of a local vector, <c>Added(Model(p))</c>.
    /// </summary>
    public Point3D Vector(Point3D p) => Added.Vector(Model.Vector(p));

    /// <summary>
    /// Local vector of a world vector, <c>Model⁻¹(Added⁻¹(p))</c>.
    /// </summary>
    public Point3D Inverse(Point3D p) => Model.Inverse(Added.Inverse(p));

    /// <summary>
    /// Pose after a linear transformation: the added basis is mapped by
    /// <paramref name="p"/> (scaled when sizes are scaled, rotated only
    /// otherwise). A result whose determinant is not finite or not positive
    /// is rejected with <c>InvalidResult</c>.
    /// </summary>
    public BlockPose Transform(EntityTransformParameters p)
    {
        // When sizes are not scaled only the rotational part is applied, so the pose keeps the
        // block's dimensions.
        Point3D Map(Point3D v) => p.ScaleSizes ? p.Vector(v) : p.Rotate(v);
        var added = new BlockBasis { X = Map(Added.X), Y = Map(Added.Y), Z = Map(Added.Z) };
        // Unlike Inverse, this rejects negative determinants, so a transform that mirrors the pose
        // is refused.
        if (!double.IsFinite(added.Determinant()) || added.Determinant() <= 1e-24)
        {
            throw new ArgumentException("InvalidResult");
        }
        // Model is left unchanged; only the world orientation follows the transform.
        return this with { Added = added };
    }
}
