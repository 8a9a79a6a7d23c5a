/*
 * Geocodes a free-text address with the ArcGIS client Locator task and turns each candidate into
 * an AddressResult with its address, a point and an extent to zoom to. The public FindAddress
 * validates the text and wraps it in single-line parameters. The private overload then queries the
 * service, ranks candidates by score and converts their WGS84 coordinates through
 * LatLongConverter. Cancellation is checked before and after the service call and returns null
 * rather than a list.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Threading;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Tasks;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Common.Logging;
using SELVEREN.Aspect.ArcGIS;
using Envelope = ESRI.ArcGIS.Client.Geometry.Envelope;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;
using SpatialReference = ESRI.ArcGIS.Client.Geometry.SpatialReference;

namespace SELVEREN.Aspect.Location
{
    public class ArcGISOnlineAddressFinder : IAddressFinder
    {
        private const string ERROR_MESSAGE = "An error occurred while finding the address.";
        /// <summary>
        /// The geocode service, from the GeocodeServer setting; by default a service on this machine.
        /// </summary>
        public static readonly string GeocodeServer = ConfigurationManager.AppSettings["GeocodeServer"] ?? @"http://localhost:8644/arcgis/rest/services/World/GeocodeServer";

        /// <summary>
        /// This field is declared after GeocodeServer, and static initializers run in declaration
        /// order, so the setting has already been read when this copy is made.
        /// </summary>
        private static readonly string TASK_URL = GeocodeServer;

        /// <summary>
        /// Finds the address specified and returns the result
        /// </summary>
        /// <param name="address">The address to find.</param>
        /// <param name="token">The cancellation token.</param>
        /// <exception cref="FindAddressException">An error occurs while finding the address.</exception>
        public IList<AddressResult> FindAddress(string address, CancellationToken token)
        {
            // An empty or null address throws here, outside the try block, so this exception is
            // not wrapped in FindAddressException.
            if (string.IsNullOrEmpty(address))
            {
                throw new ArgumentNullException(@"address");
            }

            var parameters = new AddressToLocationsParameters();

            // see http://help.arcgis.com/en/arcgisonline/content/site/find/find-addresses-and-places.html
            parameters.Address.Add(@"SingleLine", address);
            if (token.IsCancellationRequested)
            {
                return null;
            }

            return FindAddress(parameters, token);
        }

        private IList<AddressResult> FindAddress(AddressToLocationsParameters parameters, CancellationToken token)
        {
            var locator = new Locator(TASK_URL);
            // A query with no candidates returns this empty list; only cancellation returns null.
            IList<AddressResult> results = new List<AddressResult>();

            try
            {
                if (token.IsCancellationRequested)
                {
                    return null;
                }

                var candidates = locator.AddressToLocations(parameters);
                if (token.IsCancellationRequested)
                {
                    return null;
                }

                if (candidates != null && candidates.Count > 0)
                {
                    // Candidates are sorted with the highest score first, and the results keep
                    // that order.
                    var temp = (from c in candidates
                                orderby c.Score descending
                                select c);

                    Envelope envelope;

                    Point bottomLeft;
                    Point topRight;
                    foreach (var candidate in temp)
                    {
                        // The candidate's Y is passed before its X when the coordinate is built.
                        var wgs = LatLongConverter.ConvertToPoint(new LatLongConverter.Wgs84Coordinate(candidate.Location.Y, candidate.Location.X));

                        // If the y extents match, then it is saying geocoding is accurate to whole address. Otherwise,
                        // it's approximating across an area, so we derive a bounding box from latlong.
                        //
                        if (Math.Abs(candidate.Location.Extent.YMax - candidate.Location.Extent.YMin) < double.Epsilon)
                        {
                            // Because double.Epsilon is the smallest positive double, the test
                            // above holds only when YMax equals YMin exactly. The box is then the
                            // converted point plus or minus 150 on each axis, so X=1000, Y=2000
                            // gives 850,1850 to 1150,2150.
                            envelope = new Envelope(wgs.Coordinate.X - 150, wgs.Coordinate.Y - 150, wgs.Coordinate.X + 150, wgs.Coordinate.Y + 150);
                        }
                        else
                        {
                            // For an area match, the two corners of the extent are converted
                            // separately: bottom-left from YMin and XMin, top-right from YMax and
                            // XMax.
                            bottomLeft = LatLongConverter.ConvertToPoint(new LatLongConverter.Wgs84Coordinate(candidate.Location.Extent.YMin, candidate.Location.Extent.XMin));
                            topRight = LatLongConverter.ConvertToPoint(new LatLongConverter.Wgs84Coordinate(candidate.Location.Extent.YMax, candidate.Location.Extent.XMax));
                            envelope = new Envelope(bottomLeft.ToArcGISRuntime(), topRight.ToArcGISRuntime());
                            envelope.SpatialReference = new SpatialReference(102100);
                        }

                        results.Add(new AddressResult(candidate.Address, wgs.ToArcGISRuntime(), envelope));
                    }
                }
            }
            catch (Exception e)
            {
                // Any failure in the query or in the conversion reaches the caller as
                // FindAddressException, with the original exception as its inner exception.
                throw new FindAddressException(ERROR_MESSAGE, e);
            }

            return results;
        }
    }
}
