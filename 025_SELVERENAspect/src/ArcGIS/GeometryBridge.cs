/*
 * Converts geometries in both directions between the ArcGIS Mobile geometry types and the ArcGIS
 * Runtime client geometry types, as extension methods. Each direction has a dispatcher that checks
 * the geometry's type and hands off to a typed overload. Multi-part shapes are converted part by
 * part through a helper that copies each vertex's X and Y into the other library's collection
 * type. Only X and Y are carried across, and no spatial reference is set on any result. The class
 * holds no state.
 */
using System.Linq;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Mobile.Geometries;
using Envelope = ESRI.ArcGIS.Mobile.Geometries.Envelope;
using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;
using Polygon = ESRI.ArcGIS.Mobile.Geometries.Polygon;
using Polyline = ESRI.ArcGIS.Mobile.Geometries.Polyline;

namespace SELVEREN.Aspect.ArcGIS
{
    public static class GeometryBridge
    {
        #region To ArcGIS Runtime SDK

        public static ESRI.ArcGIS.Client.Geometry.Geometry ToArcGISRuntime(this ESRI.ArcGIS.Mobile.Geometries.Geometry geometry)
        {
            // Dispatches on GeometryType, so the geometry must not be null. Any type other than
            // point, polyline or polygon yields null, envelope included, so envelopes must be
            // converted through their own overload.
            switch (geometry.GeometryType)
            {
                case GeometryType.Point:
                    return ToArcGISRuntime((Point)geometry);

                case GeometryType.Polyline:
                    return ToArcGISRuntime((Polyline)geometry);

                case GeometryType.Polygon:
                    return ToArcGISRuntime((Polygon)geometry);

                default:
                    return null;
            }
        }

        public static ESRI.ArcGIS.Client.Geometry.Polygon ToArcGISRuntime(this Polygon polygon)
        {
            // The query is lazy, so each part is converted as the loop below runs. Each part
            // becomes one ring in the same order, so a polygon with two parts yields two rings.
            var q =  from cc in polygon.Parts
                     select GetPointCollection(cc);

            var result = new ESRI.ArcGIS.Client.Geometry.Polygon();

            foreach (var pc in q)
            {
                result.Rings.Add(new PointCollection(pc));
            }

            return result;
        }

        public static ESRI.ArcGIS.Client.Geometry.Envelope ToArcGISRuntime(this Envelope envelope)
        {
            // Bounds are passed in XMin, YMin, XMax, YMax order on both sides, so the corners map
            // unchanged.
            return new ESRI.ArcGIS.Client.Geometry.Envelope(envelope.XMin, envelope.YMin, envelope.XMax, envelope.YMax);
        }

        public static ESRI.ArcGIS.Client.Geometry.Polyline ToArcGISRuntime(this Polyline polyline)
        {
            // As with polygons, each part becomes one path, kept in order and converted lazily
            // during the loop.
            var q =  from cc in polyline.Parts
                     select GetPointCollection(cc);

            var result = new ESRI.ArcGIS.Client.Geometry.Polyline();

            foreach (var pc in q)
            {
                result.Paths.Add(pc);
            }

            return result;
        }

        public static ESRI.ArcGIS.Client.Geometry.MapPoint ToArcGISRuntime(this Point point)
        {
            return new ESRI.ArcGIS.Client.Geometry.MapPoint(point.Coordinate.X, point.Coordinate.Y);
        }

        public static ESRI.ArcGIS.Client.Geometry.PointCollection GetPointCollection(CoordinateCollection coordinateCollection)
        {
            // Every coordinate becomes a new MapPoint built from X and Y alone. ToList
            // materialises them before the collection is constructed.
            var coordinates = coordinateCollection.Select(coordinate => new ESRI.ArcGIS.Client.Geometry.MapPoint(coordinate.X, coordinate.Y)).ToList();

            return new ESRI.ArcGIS.Client.Geometry.PointCollection(coordinates);
        }
        #endregion

        #region To ArcGIS Mobile SDK

        public static ESRI.ArcGIS.Mobile.Geometries.Geometry ToMobileSdk(this ESRI.ArcGIS.Client.Geometry.Geometry geometry)
        {
            // The type tests run in this order. A null geometry fails all of them and returns null
            // rather than throwing, and any type not tested here also returns null.
            if (geometry is ESRI.ArcGIS.Client.Geometry.MapPoint)
            {
                return ToMobileSdk((MapPoint) geometry);
            }
            else if (geometry is ESRI.ArcGIS.Client.Geometry.Polygon)
            {
                return ToMobileSdk((ESRI.ArcGIS.Client.Geometry.Polygon)geometry);
            }
            else if (geometry is ESRI.ArcGIS.Client.Geometry.Polyline)
            {
                return ToMobileSdk((ESRI.ArcGIS.Client.Geometry.Polyline)geometry);
            }

            return null;
        }

        public static ESRI.ArcGIS.Mobile.Geometries.Point ToMobileSdk(this ESRI.ArcGIS.Client.Geometry.MapPoint point)
        {
            return new ESRI.ArcGIS.Mobile.Geometries.Point(point.X, point.Y);
        }

        public static ESRI.ArcGIS.Mobile.Geometries.Polyline ToMobileSdk(this ESRI.ArcGIS.Client.Geometry.Polyline polyline)
        {
            var result = new ESRI.ArcGIS.Mobile.Geometries.Polyline();

            // Each path becomes one Mobile part in the same order, and the query is evaluated as
            // the loop runs.
            var cc  = from p in polyline.Paths
                      select GetCoordinateCollection(p);

            foreach (var c in cc)
            {
                result.Parts.Add(c);
            }

            return result;
        }

        public static ESRI.ArcGIS.Mobile.Geometries.Polygon ToMobileSdk(this ESRI.ArcGIS.Client.Geometry.Polygon polygon)
        {
            var result = new ESRI.ArcGIS.Mobile.Geometries.Polygon();

            var cc  = from p in polygon.Rings
                      select GetCoordinateCollection(p);

            foreach (var c in cc)
            {
                result.Parts.Add(c);
            }

            return result;
        }

        public static ESRI.ArcGIS.Mobile.Geometries.Envelope ToMobileSdk(this ESRI.ArcGIS.Client.Geometry.Envelope envelope)
        {
            return new Envelope(envelope.XMin, envelope.YMin, envelope.XMax, envelope.YMax);
        }

        /// <summary>
        /// Builds the Mobile coordinate list from a lazy sequence of X/Y coordinates, one per
        /// point, in point order.
        /// </summary>
        private static ESRI.ArcGIS.Mobile.Geometries.CoordinateCollection GetCoordinateCollection(ESRI.ArcGIS.Client.Geometry.PointCollection pointCollection)
        {
            var coordinates =  from p in pointCollection
                               select new ESRI.ArcGIS.Mobile.Geometries.Coordinate(p.X, p.Y);

            return new CoordinateCollection(coordinates);
        }

        #endregion
    }
}
