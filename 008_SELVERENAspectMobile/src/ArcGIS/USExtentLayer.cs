/*
 * Supplies a map layer that carries only a fixed Web Mercator spatial reference and a fixed full
 * extent.
 */
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class USExtentLayer : MapLayer
    {
        /// <summary>
        /// Built once per process from the WKT text and shared by every instance through the
        /// SpatialReference override.
        /// </summary>
        private static readonly SpatialReference Reference = SpatialReference.Create(
            "PROJCS[\"WGS_1984_Web_Mercator_Auxiliary_Sphere\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]]," +
            "PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],PROJECTION[\"Mercator_Auxiliary_Sphere\"],PARAMETER[\"False_Easting\",0.0]," +
            "PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0],PARAMETER[\"Standard_Parallel_1\",0.0],PARAMETER[\"Auxiliary_Sphere_Type\",0.0]," +
            "UNIT[\"Meter\",1.0]]");

        public USExtentLayer()
        {
            Name = "Dummy";
        }

        public override SpatialReference SpatialReference
        {
            get { return Reference; }
        }

        public override Envelope FullExtent
        {
            get
            {
                // Coordinates are in the reference's meter units and are passed in left, top,
                // right, bottom order. A new Envelope is made on each get.
                double left = -1.779883042371850E+07;
                double top = 1.289849865193050E+06;
                double right = -5.169560396401250E+06;
                double bottom = 1.202472938841270E+07;

                return new Envelope(left, top, right, bottom);
            }
        }

    }
}
