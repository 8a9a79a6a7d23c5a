/*
 * Looks up free-text addresses through an ArcGIS REST geocode find endpoint and converts the JSON
 * reply into AddressResult objects. FindAddress obtains a client from the injected factory, sets
 * the query parameters, downloads the response, deserializes it with Json.NET into the nested
 * DataContract types, and builds one result per location with a point, an extent envelope and a
 * composed SubName. It returns null for blank input, cancellation, an empty reply or zero
 * locations, and a list otherwise.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Client.Geometry;
using SELVEREN.Aspect.WrappedWebClient;
using SELVEREN.Common.Logging;
using Newtonsoft.Json;
using System.Runtime.Serialization;
using System.Collections;
using System.Threading;

namespace SELVEREN.Aspect.Location
{
    public class ArcGISRestGeocoder : IAddressFinder
    {
        private readonly IWebClientFactory _webClientFactory;
        private readonly Uri _address;

        /// <summary>
        /// Default endpoint: the find operation appended to the geocode server address defined on
        /// ArcGISOnlineAddressFinder.
        /// </summary>
        public static readonly Uri DefaultGeocodeAddress = new Uri(ArcGISOnlineAddressFinder.GeocodeServer + "/find");

        /// <summary>
        /// The convenience constructors all delegate to the two-argument one, which does the null
        /// checks.
        /// </summary>
        public ArcGISRestGeocoder() :
            this(new WebClientFactory(), DefaultGeocodeAddress)
        {
        }

        public ArcGISRestGeocoder(Uri address) :
            this(new WebClientFactory(), address)
        {
        }

        public ArcGISRestGeocoder(IWebClientFactory factory) :
            this(factory, DefaultGeocodeAddress)
        {
        }

        public ArcGISRestGeocoder(IWebClientFactory factory, Uri address)
        {
            if (address == null)
            {
                throw new ArgumentNullException("address");
            }

            if (factory == null)
            {
                throw new ArgumentNullException("factory");
            }

            _webClientFactory = factory;
            _address = address;
        }

        /// <summary>
        /// Returns a list of addresses found with the specified string
        /// </summary>
        /// <param name="address">The address that we're trying to search</param>
        /// <returns>A collection of address results that were found</returns>
        public IList<AddressResult> FindAddress(string address, System.Threading.CancellationToken token)
        {
            // Null rather than an empty list is the no-result value throughout this method, so
            // callers must check for null.
            if (string.IsNullOrWhiteSpace(address))
            {
                return null;
            }

            var returnValue = new List<AddressResult>();

            using (var client = _webClientFactory.CreateClient())
            {
                // The query asks for pretty JSON, output in spatial reference 102100, the listed
                // attribute fields and at most 12 locations.
                client.Timeout = 15000;
                client.QueryString.Add("text", address);
                client.QueryString.Add("f", "pjson");
                client.QueryString.Add("outSR", "102100");
                client.QueryString.Add("outFields", "PlaceName,Region,City,Postal,PostalExt,Type,StName,Nbrhd");
                client.QueryString.Add("maxLocations", "12");

                // The token is only polled between steps; DownloadString is not given it, so a
                // request in progress runs until it returns before cancellation is noticed.
                if (token.IsCancellationRequested)
                {
                    return null;
                }

                var stringResult = client.DownloadString(_address);

                if (token.IsCancellationRequested)
                {
                    return null;
                }

                if (string.IsNullOrWhiteSpace(stringResult))
                {
                    ErrorLogger.Debug(string.Format("No results returned from geocode API when searching for {0}", address));
                    return null;
                }

                // Json.NET honours the DataMember names on the nested types, mapping lower-case
                // JSON keys such as "locations" onto these properties.
                var results = JsonConvert.DeserializeObject<ArcGISGeocodeResult>(stringResult);

                if (results.Locations.Length == 0)
                {
                    ErrorLogger.Debug("Failed to find matches for " + address);
                    return null;
                }

                if (token.IsCancellationRequested)
                {
                    return null;
                }

                foreach (var location in results.Locations)
                {
                    // SubName is built piece by piece, skipping empty parts and any part whose
                    // text already appears. Example: PlaceName "Mill Park", City "Springfield",
                    // Region "IL", Postal "62701" and Type "Park" give " Mill Park, Springfield,
                    // IL 62701 (Park)"; the leading space comes from the first piece.
                    string subName = string.Empty;

                    if (location.Feature.Attributes != null)
                    {
                        if (!string.IsNullOrWhiteSpace(location.Feature.Attributes.PlaceName) && !subName.Contains(location.Feature.Attributes.PlaceName))
                        {
                            subName = subName + " " + location.Feature.Attributes.PlaceName;
                        }

                        if (!string.IsNullOrWhiteSpace(location.Feature.Attributes.Neighborhood) && !subName.Contains(location.Feature.Attributes.Neighborhood))
                        {
                            subName = subName + " " + location.Feature.Attributes.Neighborhood;
                        }

                        if (!string.IsNullOrEmpty(location.Feature.Attributes.City) && !subName.Contains(location.Feature.Attributes.City))
                        {
                            // City and Region are joined with a comma, while PlaceName,
                            // Neighborhood and Postal are joined with a space.
                            var seperator = string.IsNullOrWhiteSpace(subName) ? string.Empty : ", ";
                            subName = subName + seperator + location.Feature.Attributes.City;
                        }

                        if (!string.IsNullOrEmpty(location.Feature.Attributes.Region) && !subName.Contains(location.Feature.Attributes.Region))
                        {
                            var seperator = string.IsNullOrWhiteSpace(subName) ? string.Empty : ", ";
                            subName = subName + seperator + location.Feature.Attributes.Region;
                        }

                        if (!string.IsNullOrEmpty(location.Feature.Attributes.Postal) && !subName.Contains(location.Feature.Attributes.Postal))
                        {
                            subName = subName + " " + location.Feature.Attributes.Postal;
                        }

                        // The type label is added only while the text is still under 40
                        // characters.
                        if (subName.Length < 40 && !string.IsNullOrEmpty(location.Feature.Attributes.Type))
                        {
                            subName = subName + " (" + location.Feature.Attributes.Type + ")";
                        }
                    }

                    // Envelope arguments are in xmin, ymin, xmax, ymax order, taken from the
                    // location's extent.
                    var env = new Envelope(
                        location.Extent.XMin,
                        location.Extent.YMin,
                        location.Extent.XMax,
                        location.Extent.YMax);

                    // The location name becomes the main text, and the point comes from the
                    // feature geometry.
                    returnValue.Add(new AddressResult(location.Name, new MapPoint(location.Feature.Geometry.X, location.Feature.Geometry.Y), env)
                        { 
                            SubName = subName 
                        });
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Top-level shape of the find response; FindAddress reads only Locations.
        /// </summary>
        [DataContract]
        public class ArcGISGeocodeResult
        {
            [DataMember(Name = "spatialreference")]
            public SpatialReference SpatialReference { get; set; }

            [DataMember(Name = "locations")]
            public Location[] Locations { get; set; }
        }

        [DataContract]
        public class Extent
        {
            [DataMember(Name = "xmin")]
            public double XMin { get; set; }

            [DataMember(Name = "ymin")]
            public double YMin { get; set; }

            [DataMember(Name = "xmax")]
            public double XMax { get; set; }

            [DataMember(Name = "ymax")]
            public double YMax { get; set; }
        }

        /// <summary>
        /// FindAddress reads PlaceName, Neighborhood, City, Region, Postal and Type from these
        /// attributes.
        /// </summary>
        [DataContract]
        public class Attributes
        {
            [DataMember(Name = "Type")]
            public string Type{ get; set; }

            [DataMember(Name = "City")]
            public string City{get;set;}

            [DataMember(Name = "Region")]
            public string Region{get;set;}

            [DataMember(Name = "Score")]
            public double Score{get;set;}

            [DataMember(Name = "Addr_Type")]
            public string AddressType{get;set;}

            [DataMember(Name = "Country")]
            public string Country{get;set;}

            [DataMember(Name = "PlaceName")]
            public string PlaceName{get;set;}

            [DataMember(Name = "Postal")]
            public string Postal{get;set;}

            [DataMember(Name = "PostalExt")]
            public string PostalExt{get;set;}

            [DataMember(Name = "StName")]
            public string StreetName{get;set;}

            [DataMember(Name = "Nbrhd")]
            public string Neighborhood{get;set;}
        }

        [DataContract]
        public class Location
        {
            [DataMember(Name = "name")]
            public string Name { get; set; }

            [DataMember(Name = "feature")]
            public Feature Feature { get; set; }

            [DataMember(Name = "extent")]
            public Extent Extent { get; set; }
        }

        [DataContract]
        public class Feature
        {
            [DataMember(Name = "geometry")]
            public Geometry Geometry { get; set; }

            [DataMember(Name = "attributes")]
            public Attributes Attributes { get; set; }
        }

        /// <summary>
        /// Coordinates are in the spatial reference requested through outSR.
        /// </summary>
        [DataContract]
        public class Geometry
        {
            [DataMember(Name = "x")]
            public double X { get; set; }

            [DataMember(Name = "y")]
            public double Y { get; set; }
        }

        /// <summary>
        /// WKID values are kept as strings.
        /// </summary>
        [DataContract]
        public class SpatialReference
        {
            [DataMember(Name = "wkid")]
            public string WKID { get; set; }

            [DataMember(Name = "latestwkid")]
            public string LatestWKID { get; set; }
        }
    }
}
