/*
 * Converts WGS84 latitude and longitude values into the spatial reference created from code
 * 102100, which SpatialRef exposes to callers. One shared converter built from the two references
 * at type initialization serves every method. Each method builds ArcGIS Mobile coordinates with
 * longitude as X and latitude as Y before converting, while Wgs84Coordinate and
 * ConvertToCoordinate take latitude first.
 */
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace SELVEREN.Aspect.Location
{
    public static class LatLongConverter
    {
        /// <summary>
        /// Wgs84Ref and SpatialRef are declared before Converter, so both are already set when the
        /// converter is built during static initialization.
        /// </summary>
        private static readonly SpatialReference Wgs84Ref = SpatialReference.CreateWgs84SpatialReference();
        public static readonly SpatialReference SpatialRef = SpatialReference.Create(102100);
        private static readonly SpatialReferenceConverter Converter = new SpatialReferenceConverter(Wgs84Ref, SpatialRef);
        /// <summary>
        /// Converts a wgs84 bounding box to a polyline in the map's spatial reference
        /// </summary>
        /// <param name="southWest">The south west bounding box coordinate</param>
        /// <param name="northEast">The north east bounding box coordinate</param>
        /// <returns>a polyline</returns>
        public static Polyline ConvertToPolyLine(Wgs84Coordinate southWest, Wgs84Coordinate northEast)
        {
            // The two corners become a two-point polyline, the box's south-west to north-east
            // diagonal, not a closed rectangle.
            var collection = new CoordinateCollection
                {
                    new Coordinate(southWest.Longitude, southWest.Latitude),
                    new Coordinate(northEast.Longitude, northEast.Latitude)
                };
            collection = Converter.FromSpatialReference1ToSpatialReference2(collection);
            var ret = new Polyline(collection);
            return ret;
        }

        public static Point ConvertToPoint(Wgs84Coordinate point)
        {
            var collection = new Coordinate(point.Longitude, point.Latitude);
            var retCollection = Converter.FromSpatialReference1ToSpatialReference2(collection);
            return new Point(retCollection);
        }

        public static Coordinate ConvertToCoordinate(double latitude, double longitude)
        {
            var collection = new Coordinate(longitude, latitude);
            var retCollection = Converter.FromSpatialReference1ToSpatialReference2(collection);
            return retCollection;
        }

        /// <summary>
        /// Latitude and Longitude have private setters, so a coordinate cannot change after
        /// construction.
        /// </summary>
        public class Wgs84Coordinate
        {
            public Wgs84Coordinate(double lat, double lng)
            {
                Latitude = lat;
                Longitude = lng;
            }

            public double Latitude { get; private set; }
            public double Longitude { get; private set; }
        }
    }
}
