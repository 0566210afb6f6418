namespace GarmeRen
{
    /// <summary>
    /// Georeferenced raster whose six GT coefficients map pixel (col,row) to world XY as an affine
    /// transform; Z is always 0.
    /// </summary>
    public class RasterImageEntity
    {
        /// <summary>Ancho en píxeles.</summary>
        public int PixelWidth;

        /// <summary>Alto en píxeles.</summary>
        public int PixelHeight;

        /// <summary>Geotransform origen X (espacio mundo)</summary>
        public double GT0;
        /// <summary>Geotransform tamaño de píxel X</summary>
        public double GT1;
        /// <summary>Rotación en X</summary>
        public double GT2;
        /// <summary>Geotransform origen Y</summary>
        public double GT3;
        /// <summary>Rotación en Y</summary>
        public double GT4;
        /// <summary>Tamaño de píxel Y</summary>
        public double GT5;

        /// <summary>La imagen tiene información de posición en mundo y puede alinearse en el viewer 3D.</summary>
        public bool IsGeoreferenced;

        /// <summary>Indica el grupo al que pertenece el ráster.</summary>
        public int GroupIndex;

        /// <summary>Opacidad individual de este ráster (0.0 - 1.0).</summary>
        public double Opacity;

        /// <summary>Indica si el ráster está activo en la visualización.</summary>
        public bool Visible;

        public string FilePath = string.Empty;

        public RasterImageEntity Clone()
        {
            // Shallow copy; every field is a value type or an immutable string, so the clone
            // shares no mutable state.
            return (RasterImageEntity)this.MemberwiseClone();
        }

        public Point3D PixelToWorld(double col, double row)
        {
            // Example: GT0=1000, GT1=2, GT2=0, col=10, row=5 gives x = 1000 + 20 + 0 = 1020.
            double x = GT0 + col * GT1 + row * GT2;
            double y = GT3 + col * GT4 + row * GT5;
            return new Point3D(x, y, 0);
        }

        public bool TryWorldToPixel(double x, double y, out double col, out double row)
        {
            // Determinant of the 2x2 linear part; near zero the transform cannot be inverted, so
            // callers get false with col and row set to 0.
            double det = GT1 * GT5 - GT2 * GT4;
            if (Math.Abs(det) < 1e-12)
            {
                col = 0; row = 0;
                return false;
            }

            double dx = x - GT0;
            double dy = y - GT3;

            // Cramer's rule on the 2x2 system; results are fractional pixel coordinates, not
            // rounded.
            col = (dx * GT5 - dy * GT2) / det;
            row = (dy * GT1 - dx * GT4) / det;
            return true;
        }

        /// <summary>
        /// Corners use PixelWidth/PixelHeight, not width-1, so they sit on the outer edge of the
        /// last pixel, in order top-left, top-right, bottom-right, bottom-left.
        /// </summary>
        public Point3D[] GetWorldCorners()
        {
            return
            [
                PixelToWorld(0, 0),
                PixelToWorld(PixelWidth, 0),
                PixelToWorld(PixelWidth, PixelHeight),
                PixelToWorld(0, PixelHeight),
            ];
        }
    }
}
