// Stand-in for DotSpatial.Projections: a projection known by its EPSG code, handing on to GDAL's OSR
// (through the OSGeo.GDAL stand-in), which reads PROJ's database.
using OSGeo.OSR;

namespace DotSpatial.Projections
{
    public partial class ProjectionInfo
    {
        internal SpatialReference Reference { get; }

        private ProjectionInfo(SpatialReference reference) => Reference = reference;

        /// <summary>Throws for a code that PROJ's database does not hold.</summary>
        public static ProjectionInfo FromEpsgCode(int epsgCode)
        {
            var reference = new SpatialReference("");
            reference.ImportFromEPSG(epsgCode);
            // Points go as x (easting or longitude), y (northing or latitude), whatever the authority's axis order.
            reference.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER);
            return new ProjectionInfo(reference);
        }

        /// <summary>The projection as ESRI WKT, as a shapefile's .prj holds it.</summary>
        public string ToEsriString()
        {
            using (SpatialReference esri = Reference.Clone())
            {
                esri.MorphToESRI();
                esri.ExportToWkt(out string wkt);
                return wkt;
            }
        }
    }
}
