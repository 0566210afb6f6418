// Stand-in for the OSR spatial reference bindings (OSGeo.OSR): the native GDAL library is not served
// here. Only what the OGR stand-in's signatures name: a spatial reference that holds its WKT text.
namespace OSGeo.OSR
{
    public class SpatialReference : IDisposable
    {
        public SpatialReference(string wkt) => Wkt = wkt ?? "";

        internal string Wkt { get; }

        public void Dispose() { }
    }
}
