// Stand-in for the geocode service (the REST GeocodeServer "find" and "findAddressCandidates"
// operations): a local HTTP listener that answers from its own small address table. An address
// matches when every word of the query is found in it, ignoring case.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace GeocodeServer
{
    public sealed class LocalGeocodeServer : IDisposable
    {
        private const double EarthRadius = 6378137.0;

        private static readonly Address[] Addresses =
        {
            new Address("380 New York St, Redlands, California, 92373", "380 New York St", "Redlands", "California", "92373", -117.1956, 34.0564),
            new Address("1 Main St, Springfield, Illinois, 62701", "1 Main St", "Springfield", "Illinois", "62701", -89.6501, 39.8017),
            new Address("100 Harbor Rd, Portland, Maine, 04101", "100 Harbor Rd", "Portland", "Maine", "04101", -70.2553, 43.6591),
        };

        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;

        /// <param name="prefix">The address to answer on, such as http://localhost:8644/.</param>
        public LocalGeocodeServer(string prefix)
        {
            _listener.Prefixes.Add(prefix);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "Local geocode server" };
            _thread.Start();
        }

        public void Dispose()
        {
            _listener.Close();
            _thread.Join(5000);
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    var answer = Answer(context.Request);
                    var bytes = Encoding.UTF8.GetBytes(answer.ToString());
                    context.Response.ContentType = "application/json";
                    context.Response.ContentLength64 = bytes.Length;
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
                finally
                {
                    context.Response.Close();
                }
            }
        }

        private static JObject Answer(HttpListenerRequest request)
        {
            var query = request.QueryString;
            // Only the Web Mercator ids 102100 and 3857 are honoured here; any other outSR, or
            // none, gives plain longitude and latitude labelled 4326, whereas the real service
            // projects into whichever outSR is asked for.
            var webMercator = query["outSR"] == "102100" || query["outSR"] == "3857";
            var spatialReference = new JObject { ["wkid"] = webMercator ? 102100 : 4326 };
            var operation = request.Url.AbsolutePath.TrimEnd('/');
            if (operation.EndsWith("/find", StringComparison.OrdinalIgnoreCase))
            {
                var found = Find(query["text"]);
                return new JObject
                {
                    ["spatialReference"] = spatialReference,
                    ["locations"] = new JArray(found.Select(a => a.ToLocation(webMercator))),
                };
            }
            if (operation.EndsWith("/findAddressCandidates", StringComparison.OrdinalIgnoreCase))
            {
                var found = Find(query["SingleLine"]);
                return new JObject
                {
                    ["spatialReference"] = spatialReference,
                    ["candidates"] = new JArray(found.Select(a => a.ToCandidate(webMercator))),
                };
            }
            return new JObject { ["error"] = new JObject { ["code"] = 400, ["message"] = "Unable to complete operation." } };
        }

        private static IEnumerable<Address> Find(string text)
        {
            var words = (text ?? string.Empty).Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 0)
            {
                return new Address[0];
            }
            // Each query word need only appear somewhere in the address text as a substring, and
            // every match is reported with score 100, whereas the real service scores and ranks
            // its candidates.
            return Addresses.Where(a => words.All(w => a.Text.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0)).ToList();
        }

        private sealed class Address
        {
            public Address(string text, string street, string city, string region, string postal, double longitude, double latitude)
            {
                Text = text;
                Street = street;
                City = city;
                Region = region;
                Postal = postal;
                Longitude = longitude;
                Latitude = latitude;
            }

            public string Text { get; private set; }
            public string Street { get; private set; }
            public string City { get; private set; }
            public string Region { get; private set; }
            public string Postal { get; private set; }
            public double Longitude { get; private set; }
            public double Latitude { get; private set; }

            private JObject Point(double longitude, double latitude, bool webMercator)
            {
                if (!webMercator)
                {
                    return new JObject { ["x"] = longitude, ["y"] = latitude };
                }
                return new JObject
                {
                    ["x"] = longitude * Math.PI / 180 * EarthRadius,
                    ["y"] = Math.Log(Math.Tan(Math.PI / 4 + latitude * Math.PI / 360)) * EarthRadius,
                };
            }

            private JObject Extent(bool webMercator)
            {
                var min = Point(Longitude - 0.005, Latitude - 0.005, webMercator);
                var max = Point(Longitude + 0.005, Latitude + 0.005, webMercator);
                return new JObject { ["xmin"] = min["x"], ["ymin"] = min["y"], ["xmax"] = max["x"], ["ymax"] = max["y"] };
            }

            public JObject ToLocation(bool webMercator)
            {
                return new JObject
                {
                    ["name"] = Text,
                    ["extent"] = Extent(webMercator),
                    ["feature"] = new JObject
                    {
                        ["geometry"] = Point(Longitude, Latitude, webMercator),
                        ["attributes"] = new JObject
                        {
                            ["Score"] = 100,
                            ["Addr_Type"] = "PointAddress",
                            ["Type"] = string.Empty,
                            ["PlaceName"] = string.Empty,
                            ["StName"] = Street,
                            ["City"] = City,
                            ["Region"] = Region,
                            ["Postal"] = Postal,
                            ["Country"] = "USA",
                        },
                    },
                };
            }

            public JObject ToCandidate(bool webMercator)
            {
                return new JObject
                {
                    ["address"] = Text,
                    ["location"] = Point(Longitude, Latitude, webMercator),
                    ["score"] = 100,
                    ["attributes"] = new JObject { ["City"] = City, ["Region"] = Region, ["Postal"] = Postal },
                };
            }
        }
    }
}
