// Stand-in for DotSpatial.Projections: a projection read from ESRI WKT (as a .prj holds it), handing on to
// GDAL's OSR (through the OSGeo.GDAL stand-in).
using OSGeo.OSR;

namespace DotSpatial.Projections
{
    public partial class ProjectionInfo
    {
        /// <summary>Throws for text that OSR can't read as a coordinate system.</summary>
        public static ProjectionInfo FromEsriString(string esriString)
        {
            var reference = new SpatialReference(esriString);
            reference.ExportToWkt(out _);
            reference.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
            return new ProjectionInfo(reference);
        }
    }
}
