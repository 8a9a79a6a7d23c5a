// Stand-in for ESRI.ArcGIS.Client.Tasks (WPF map API): the locator asks the geocode service at
// the address it is given (a local replacement in tests) for candidates; the geometry service
// projects between geographic WGS 84 and Web Mercator itself.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Web;
using ESRI.ArcGIS.Client.Geometry;
using Newtonsoft.Json.Linq;

namespace ESRI.ArcGIS.Client.Tasks
{
    public class AddressToLocationsParameters
    {
        public AddressToLocationsParameters()
        {
            Address = new Dictionary<string, string>();
        }

        public Dictionary<string, string> Address { get; private set; }

        public SpatialReference OutSpatialReference { get; set; }
    }

    public class AddressCandidate
    {
        public AddressCandidate(string address, MapPoint location, int score, IDictionary<string, object> attributes)
        {
            Address = address;
            Location = location;
            Score = score;
            Attributes = attributes ?? new Dictionary<string, object>();
        }

        public string Address { get; private set; }

        public MapPoint Location { get; private set; }

        public int Score { get; private set; }

        public IDictionary<string, object> Attributes { get; private set; }
    }

    public class Locator
    {
        public Locator(string url)
        {
            Url = url;
        }

        public string Url { get; set; }

        /// <summary>
        /// Asks the service's findAddressCandidates operation; an error answer is thrown.
        /// </summary>
        public List<AddressCandidate> AddressToLocations(AddressToLocationsParameters parameters)
        {
            var query = string.Join("&", parameters.Address.Select(a => HttpUtility.UrlEncode(a.Key) + "=" + HttpUtility.UrlEncode(a.Value)));
            if (parameters.OutSpatialReference != null)
            {
                query += "&outSR=" + parameters.OutSpatialReference.WKID.ToString(CultureInfo.InvariantCulture);
            }
            string text;
            using (var client = new WebClient())
            {
                text = client.DownloadString(Url.TrimEnd('/') + "/findAddressCandidates?f=json&" + query);
            }
            var answer = JObject.Parse(text);
            if (answer["error"] != null)
            {
                throw new InvalidOperationException((string)answer["error"]["message"]);
            }
            var spatialReference = answer["spatialReference"] != null ? new SpatialReference((int)answer["spatialReference"]["wkid"]) : null;
            var candidates = new List<AddressCandidate>();
            foreach (var candidate in answer["candidates"] ?? new JArray())
            {
                var location = new MapPoint((double)candidate["location"]["x"], (double)candidate["location"]["y"], spatialReference);
                var attributes = candidate["attributes"] is JObject
                    ? ((JObject)candidate["attributes"]).Properties().ToDictionary(p => p.Name, p => (object)p.Value.ToString())
                    : null;
                candidates.Add(new AddressCandidate((string)candidate["address"], location, (int)Math.Round((double)candidate["score"]), attributes));
            }
            return candidates;
        }
    }

    public class GeometryService
    {
        private const double EarthRadius = 6378137.0;

        public GeometryService(string url)
        {
            Url = url;
        }

        public string Url { get; set; }

        /// <summary>
        /// Projects copies of the graphics' geometries between WGS 84 (4326) and Web Mercator.
        /// </summary>
        public IList<Graphic> Project(IList<Graphic> graphics, SpatialReference outSpatialReference)
        {
            var result = new List<Graphic>();
            foreach (var graphic in graphics)
            {
                var projected = new Graphic { Geometry = Project(graphic.Geometry, outSpatialReference) };
                foreach (var attribute in graphic.Attributes)
                {
                    projected.Attributes[attribute.Key] = attribute.Value;
                }
                result.Add(projected);
            }
            return result;
        }

        private static ESRI.ArcGIS.Client.Geometry.Geometry Project(ESRI.ArcGIS.Client.Geometry.Geometry geometry, SpatialReference target)
        {
            if (geometry == null)
            {
                return null;
            }
            // A geometry with no spatial reference is read as WGS 84 (4326), and the target WKID
            // is passed through Normalize before the two are compared.
            var from = geometry.SpatialReference == null ? 4326 : SpatialReference.Normalize(geometry.SpatialReference.WKID);
            var to = SpatialReference.Normalize(target.WKID);
            Func<MapPoint, MapPoint> project;
            if (from == to)
            {
                project = p => new MapPoint(p.X, p.Y);
            }
            else if (from == 4326 && to == 102100)
            {
                project = ToWebMercator;
            }
            else if (from == 102100 && to == 4326)
            {
                project = ToGeographic;
            }
            else
            {
                // Any pair other than WGS 84 and Web Mercator, in either direction, throws
                // NotSupportedException here, and Url is never read. The service's project
                // operation sends the request to the server and handles many more spatial
                // references.
                throw new NotSupportedException(string.Format(CultureInfo.InvariantCulture, "Projection from {0} to {1} is not supported.", from, to));
            }

            ESRI.ArcGIS.Client.Geometry.Geometry result;
            if (geometry is MapPoint)
            {
                result = project((MapPoint)geometry);
            }
            else if (geometry is Envelope)
            {
                var envelope = (Envelope)geometry;
                // An envelope is projected from its two corners only, so the result is again an
                // axis-aligned box built from the two projected corners.
                result = new Envelope(project(new MapPoint(envelope.XMin, envelope.YMin)), project(new MapPoint(envelope.XMax, envelope.YMax)));
            }
            else if (geometry is Polyline)
            {
                var polyline = new Polyline();
                foreach (var path in ((Polyline)geometry).Paths)
                {
                    polyline.Paths.Add(new PointCollection(path.Select(project)));
                }
                result = polyline;
            }
            else if (geometry is Polygon)
            {
                var polygon = new Polygon();
                foreach (var ring in ((Polygon)geometry).Rings)
                {
                    polygon.Rings.Add(new PointCollection(ring.Select(project)));
                }
                result = polygon;
            }
            else
            {
                // Geometry types other than point, envelope, polyline and polygon throw
                // NotSupportedException in this stub.
                throw new NotSupportedException(geometry.GetType().Name);
            }
            result.SpatialReference = new SpatialReference(target.WKID);
            return result;
        }

        private static MapPoint ToWebMercator(MapPoint point)
        {
            var x = point.X * Math.PI / 180 * EarthRadius;
            var y = Math.Log(Math.Tan(Math.PI / 4 + point.Y * Math.PI / 360)) * EarthRadius;
            return new MapPoint(x, y);
        }

        private static MapPoint ToGeographic(MapPoint point)
        {
            var x = point.X / EarthRadius * 180 / Math.PI;
            var y = (2 * Math.Atan(Math.Exp(point.Y / EarthRadius)) - Math.PI / 2) * 180 / Math.PI;
            return new MapPoint(x, y);
        }
    }
}
