namespace QuavaRex.Gis;

public static partial class ShapeExporter
{
    /// <summary>Renames the finished temporary folder to the destination, beside it in the same parent;
    /// an existing destination is never replaced (the move fails).</summary>
    private static void Publish(string temporary, string destination, CancellationToken cancellation) =>
        Directory.Move(temporary, destination);
}
