// Stand-in for the OSR spatial reference bindings (OSGeo.OSR): the native GDAL library and its PROJ
// database are not served here. Coordinate systems and transforms hand on to the served ProjNET; the
// EPSG codes it knows are built from their parameters: 4326 (WGS 84), 326zz/327zz (WGS 84 / UTM zone zz
// north/south) and 258zz (ETRS89 / UTM zone zz north). Other codes are refused as an unknown EPSG code.
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace OSGeo.OSR
{
    public enum AxisMappingStrategy { OAMS_TRADITIONAL_GIS_ORDER, OAMS_AUTHORITY_COMPLIANT, OAMS_CUSTOM }

    public class SpatialReference : IDisposable
    {
        // OGRERR_UNSUPPORTED_SRS
        const int Unsupported = 7;

        public SpatialReference(string wkt)
        {
            Wkt = wkt ?? "";
            if (Wkt.Length > 0) System = new CoordinateSystemFactory().CreateFromWkt(Wkt);
        }

        internal string Wkt { get; private set; }

        internal CoordinateSystem? System { get; private set; }

        internal AxisMappingStrategy Strategy { get; private set; } = AxisMappingStrategy.OAMS_AUTHORITY_COMPLIANT;

        public int ImportFromEPSG(int code)
        {
            CoordinateSystem? system = code switch
            {
                4326 => GeographicCoordinateSystem.WGS84,
                >= 32601 and <= 32660 => ProjectedCoordinateSystem.WGS84_UTM(code - 32600, true),
                >= 32701 and <= 32760 => ProjectedCoordinateSystem.WGS84_UTM(code - 32700, false),
                >= 25828 and <= 25838 => new CoordinateSystemFactory().CreateFromWkt(Etrs89Utm(code - 25800)),
                _ => null,
            };
            if (system == null) return Unsupported;
            System = system;
            Wkt = system.WKT;
            return 0;
        }

        static string Etrs89Utm(int zone) =>
            $"PROJCS[\"ETRS89 / UTM zone {zone}N\",GEOGCS[\"ETRS89\",DATUM[\"European_Terrestrial_Reference_System_1989\"," +
            "SPHEROID[\"GRS 1980\",6378137,298.257222101],TOWGS84[0,0,0,0,0,0,0]],PRIMEM[\"Greenwich\",0]," +
            "UNIT[\"degree\",0.0174532925199433],AUTHORITY[\"EPSG\",\"4258\"]],PROJECTION[\"Transverse_Mercator\"]," +
            $"PARAMETER[\"latitude_of_origin\",0],PARAMETER[\"central_meridian\",{zone * 6 - 183}],PARAMETER[\"scale_factor\",0.9996]," +
            $"PARAMETER[\"false_easting\",500000],PARAMETER[\"false_northing\",0],UNIT[\"metre\",1],AUTHORITY[\"EPSG\",\"258{zone}\"]]";

        public void SetAxisMappingStrategy(AxisMappingStrategy strategy) => Strategy = strategy;

        public int IsProjected() => System is ProjectedCoordinateSystem ? 1 : 0;

        public int IsGeographic() => System is GeographicCoordinateSystem ? 1 : 0;

        public string ExportToWkt() => Wkt;

        // The authority order of a geographic system puts latitude first.
        internal bool SwapsAxes => Strategy == AxisMappingStrategy.OAMS_AUTHORITY_COMPLIANT && IsGeographic() == 1;

        public void Dispose() { }
    }

    public class CoordinateTransformation : IDisposable
    {
        readonly SpatialReference source, target;
        readonly MathTransform transform;

        public CoordinateTransformation(SpatialReference source, SpatialReference target)
        {
            if (source.System == null || target.System == null) throw new ArgumentException("The spatial reference is empty.");
            this.source = source;
            this.target = target;
            transform = new CoordinateTransformationFactory().CreateFromCoordinateSystems(source.System, target.System).MathTransform;
        }

        /// <summary>Transforms one point into the first three items of <paramref name="output"/>.</summary>
        public void TransformPoint(double[] output, double x, double y, double z)
        {
            if (TransformPointWithErrorCode(output, x, y, z, 0) != 0) throw new ApplicationException("The point can't be transformed.");
        }

        /// <summary>Transforms one point; 0 on success, otherwise an error code and infinite coordinates.</summary>
        public int TransformPointWithErrorCode(double[] output, double x, double y, double z, double t)
        {
            if (source.SwapsAxes) (x, y) = (y, x);
            try
            {
                var point = transform.Transform(new[] { x, y, z });
                (x, y, z) = (point[0], point[1], point.Length > 2 ? point[2] : z);
            }
            catch (Exception e) when (e is ArgumentException or ArithmeticException)
            {
                x = y = z = double.PositiveInfinity;
            }
            var ok = !double.IsNaN(x) && !double.IsInfinity(x) && !double.IsNaN(y) && !double.IsInfinity(y);
            if (ok && target.SwapsAxes) (x, y) = (y, x);
            output[0] = ok ? x : double.PositiveInfinity;
            output[1] = ok ? y : double.PositiveInfinity;
            if (output.Length > 2) output[2] = ok ? z : double.PositiveInfinity;
            if (output.Length > 3) output[3] = t;
            return ok ? 0 : 1;
        }

        public void Dispose() { }
    }
}
