/*
 * Looks up a free-text address through the Google geocoding response and turns each match into an
 * AddressResult. Each result carries a point for the location and a polyline across the viewport.
 * Both are built from WGS84 latitude/longitude through LatLongConverter and then turned into
 * ArcGIS runtime geometry. Cancellation or a non-OK status gives null rather than a list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Location;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Desktop.Google_Geocode
{
    public class GoogleAddressFinder : IAddressFinder
    {
        #region IAddressFinder Members

        public IList<AddressResult> FindAddress(string address, CancellationToken token)
        {
            // The token is checked only here, before the download; the download call does not
            // receive it, so a cancel requested during it is not seen.
            if (token.IsCancellationRequested)
            {
                return null;
            }
            GeocodeResponse results = GeocodeResponse.DownloadGeocodeResponse(address);
            // Every status other than OK returns null, so callers must handle null as well as a
            // list.
            if (results.Status == GeocodeResponseStatusCode.OK)
            {
                // The viewport's southwest corner is the polyline's first point and its northeast
                // corner is the second.
                var toReturn =
                        results.Results.Select(result => new AddressResult(result.FormattedAddress,
                                                                           SELVEREN.Aspect.ArcGIS.GeometryBridge.ToArcGISRuntime(LatLongConverter.ConvertToPoint(new LatLongConverter.Wgs84Coordinate(Convert.ToDouble(result.Geometry.Location.Lat), Convert.ToDouble(result.Geometry.Location.Lng)))),
                                                                           GeometryBridge.ToArcGISRuntime(LatLongConverter.ConvertToPolyLine(new LatLongConverter.Wgs84Coordinate(Convert.ToDouble(result.Geometry.Viewport.Southwest.Lat), Convert.ToDouble(result.Geometry.Viewport.Southwest.Lng)), new LatLongConverter.Wgs84Coordinate(Convert.ToDouble(result.Geometry.Viewport.Northeast.Lat), Convert.ToDouble(result.Geometry.Viewport.Northeast.Lng)))))
                            ).ToList();
                return toReturn;
            }
            return null;
        }

        #endregion

    }
}
