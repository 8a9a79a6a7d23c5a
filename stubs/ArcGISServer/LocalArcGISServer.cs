// Stand-in for the ArcGIS Server REST services that ESRI.ArcGIS.Mobile's ServerCatalog,
// TokenGenerator and LocatorService call: a local HTTP listener that answers in the server's JSON
// for a small fixed site.
//
// Three roots are served on the one address:
//   arcgis/rest/         an open 10.22 server (item info and cache info resources);
//   v10/arcgis/rest/     an open 10.0 server (services describe themselves on their own resource);
//   secure/arcgis/rest/  a token-secured 10.22 server; its token service is
//                        secure/arcgis/tokens/generateToken (user "field", password "field.2010").
// Each holds the services Basemap (MapServer, compact tile cache), the online basemaps the desktop
// and handheld programs name (World_Imagery, World_Street_Map, World_Topo_Map), Geocode
// (GeocodeServer) and the folder Field with Parcels as MapServer, FeatureServer and MobileServer;
// the cached map services serve their tiles (tile/level/row/column, levels 0 to 3) as PNG images
// of one colour each, drawn from the tile's level, row and column. The geocode service
// knows three addresses (see Addresses) and answers findAddressCandidates and reverseGeocode.
// The feature service Field/Parcels/FeatureServer holds the layer Poles and answers the replica
// requests of a handheld (see FeatureService.cs); Field/Parcels/MapServer/MobileServer answers the
// binary requests of the 9.3 cache classes on the same poles (see MobileServer.cs).
// Errors are answered as the server does, with status 200 and an "error" object; only the token
// service refuses bad credentials with 403.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

namespace ArcGISServer
{
    public sealed partial class LocalArcGISServer : IDisposable
    {
        /// <summary>The address used when neither the ArcGISServer setting nor the ARCGIS_SERVER variable names one.</summary>
        public const string DefaultAddress = "http://localhost:8643/";

        public const string UserName = "field";
        public const string Password = "field.2010";

        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;
        private readonly string _prefix;
        private readonly List<string> _requests = new List<string>();
        private readonly HashSet<string> _tokens = new HashSet<string>();
        private int _tokenCount;

        /// <summary>
        /// One address known to the geocode service: street, city, state, postal code and its
        /// location in WGS 1984 degrees.
        /// </summary>
        public sealed class Address
        {
            public Address(string street, string city, string state, string zip, double x, double y)
            {
                Street = street;
                City = city;
                State = state;
                Zip = zip;
                X = x;
                Y = y;
            }

            public string Street { get; private set; }
            public string City { get; private set; }
            public string State { get; private set; }
            public string Zip { get; private set; }
            public double X { get; private set; }
            public double Y { get; private set; }

            public string FullAddress
            {
                get { return string.Format(CultureInfo.InvariantCulture, "{0}, {1}, {2}, {3}", Street, City, State, Zip); }
            }
        }

        public static readonly IList<Address> Addresses = new List<Address>
        {
            new Address("380 New York St", "Redlands", "CA", "92373", -117.19568, 34.05648),
            new Address("380 Orange St", "Redlands", "CA", "92374", -117.18263, 34.05562),
            new Address("3900 Main St", "Riverside", "CA", "92501", -117.37531, 33.98063),
        }.AsReadOnly();

        /// <summary>
        /// The address to serve on: the ArcGISServer application setting, else the ARCGIS_SERVER
        /// environment variable, else <see cref="DefaultAddress"/>.
        /// </summary>
        public static string ConfiguredAddress
        {
            get
            {
                string address = ConfigurationManager.AppSettings["ArcGISServer"];
                if (string.IsNullOrEmpty(address))
                {
                    address = Environment.GetEnvironmentVariable("ARCGIS_SERVER");
                }
                if (string.IsNullOrEmpty(address))
                {
                    address = DefaultAddress;
                }
                return address.EndsWith("/", StringComparison.Ordinal) ? address : address + "/";
            }
        }

        public LocalArcGISServer() : this(ConfiguredAddress)
        {
        }

        /// <param name="prefix">The address to answer on, such as http://localhost:8643/.</param>
        public LocalArcGISServer(string prefix)
        {
            _prefix = prefix.EndsWith("/", StringComparison.Ordinal) ? prefix : prefix + "/";
            _listener.Prefixes.Add(_prefix);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "Local ArcGIS Server" };
            _thread.Start();
        }

        /// <summary>The address served on, ending in a slash.</summary>
        public string Prefix
        {
            get { return _prefix; }
        }

        /// <summary>The REST root of the open 10.22 server.</summary>
        public string RestUrl
        {
            get { return _prefix + "arcgis/rest"; }
        }

        /// <summary>The REST root of the open 10.0 server.</summary>
        public string Rest100Url
        {
            get { return _prefix + "v10/arcgis/rest"; }
        }

        /// <summary>The REST root of the token-secured server.</summary>
        public string SecureRestUrl
        {
            get { return _prefix + "secure/arcgis/rest"; }
        }

        /// <summary>The geocode service of the open server.</summary>
        public string GeocodeServiceUrl
        {
            get { return RestUrl + "/services/Geocode/GeocodeServer/findAddressCandidates"; }
        }

        /// <summary>The reverse geocode service of the open server.</summary>
        public string ReverseGeocodeServiceUrl
        {
            get { return RestUrl + "/services/Geocode/GeocodeServer/reverseGeocode"; }
        }

        /// <summary>The requests answered so far, as path and query.</summary>
        public IList<string> Requests
        {
            get
            {
                lock (_requests)
                {
                    return _requests.ToList();
                }
            }
        }

        public void ClearRequests()
        {
            lock (_requests)
            {
                _requests.Clear();
            }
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
                catch (HttpListenerException)
                {
                    return;
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                catch (InvalidOperationException)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(delegate { Answer(context); });
            }
        }

        private void Answer(HttpListenerContext context)
        {
            try
            {
                using (HttpListenerResponse response = context.Response)
                {
                    HttpListenerRequest request = context.Request;
                    lock (_requests)
                    {
                        _requests.Add(request.Url.PathAndQuery);
                    }
                    NameValueCollection parameters = new NameValueCollection(request.QueryString);
                    byte[] content = null;
                    if (request.HasEntityBody)
                    {
                        using (MemoryStream buffer = new MemoryStream())
                        {
                            request.InputStream.CopyTo(buffer);
                            content = buffer.ToArray();
                        }
                        if (request.ContentType == null || !request.ContentType.StartsWith("multipart/", StringComparison.OrdinalIgnoreCase))
                        {
                            parameters.Add(System.Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(content)));
                        }
                    }
                    int status = 200;
                    string contentType = "text/plain; charset=utf-8";
                    byte[] data = null;
                    string body = Route(request.Url.AbsolutePath.Trim('/'), parameters, content, request.ContentType, ref status, out contentType, out data);
                    response.StatusCode = status;
                    // Each answer closes its connection: Mono's client may otherwise send the next
                    // request on a kept connection the listener has just let go.
                    response.KeepAlive = false;
                    if (body != null || data != null)
                    {
                        byte[] bytes = data ?? (contentType.StartsWith("text/", StringComparison.Ordinal) ? Encoding.UTF8.GetBytes(body) : Encoding.ASCII.GetBytes(body));
                        response.ContentType = contentType;
                        response.ContentLength64 = bytes.Length;
                        response.OutputStream.Write(bytes, 0, bytes.Length);
                    }
                }
            }
            catch (HttpListenerException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
            catch (Exception error)
            {
                // A fault in a service answers 500, as a server does, instead of ending the process.
                try
                {
                    context.Response.StatusCode = 500;
                    context.Response.Close();
                }
                catch (Exception)
                {
                }
                Console.Error.WriteLine("Local ArcGIS Server: " + error);
            }
        }

        /// <summary>
        /// Every resource answers in JSON whatever the f parameter asks. A real ArcGIS Server
        /// answers HTML for f=html, and also when f is absent.
        /// </summary>
        private string Route(string path, NameValueCollection parameters, byte[] content, string requestType, ref int status, out string contentType, out byte[] data)
        {
            contentType = "text/plain; charset=utf-8";
            data = null;
            if (path.Equals("secure/arcgis/tokens/generateToken", StringComparison.OrdinalIgnoreCase))
            {
                return GenerateToken(parameters, ref status);
            }

            string rest;
            double version;
            bool secured = false;
            if (StartsWith(path, "arcgis/rest", out rest))
            {
                version = 10.22;
            }
            else if (StartsWith(path, "v10/arcgis/rest", out rest))
            {
                version = 10.0;
            }
            else if (StartsWith(path, "secure/arcgis/rest", out rest))
            {
                version = 10.22;
                secured = true;
            }
            else
            {
                status = 404;
                return null;
            }

            if (rest == "info")
            {
                return ServerInfo(path.Substring(0, path.Length - rest.Length), version, secured);
            }
            if (secured)
            {
                string token = parameters["token"];
                bool known;
                lock (_tokens)
                {
                    known = token != null && _tokens.Contains(token);
                }
                if (!known)
                {
                    // A token is accepted when this listener has issued it at any time. It never
                    // expires, and the client or referer it was requested for is not compared. A
                    // real server refuses an expired token with 498.
                    return Error(token == null ? 499 : 498, token == null ? "Token Required" : "Invalid Token");
                }
            }

            string services;
            if (rest == "services")
            {
                return Folder(null, version);
            }
            if (!StartsWith(rest, "services", out services))
            {
                return Error(404, "Requested resource not found.");
            }
            if (services.Equals("Field", StringComparison.OrdinalIgnoreCase))
            {
                return Folder("Field", version);
            }
            if (services.Equals("Geocode/GeocodeServer/findAddressCandidates", StringComparison.OrdinalIgnoreCase))
            {
                return FindAddressCandidates(parameters);
            }
            if (services.Equals("Geocode/GeocodeServer/reverseGeocode", StringComparison.OrdinalIgnoreCase))
            {
                return ReverseGeocode(parameters);
            }

            if (services.Equals(MobileServicePath, StringComparison.OrdinalIgnoreCase) && content != null)
            {
                contentType = "application/octet-stream";
                data = MobileServer(content);
                return null;
            }

            string feature;
            string answer;
            if (StartsWith(services, FeatureServicePath, out feature) && TryFeatureService(feature, parameters, content, requestType, out answer, out data))
            {
                if (data != null)
                {
                    contentType = "application/octet-stream";
                }
                return answer;
            }

            string[] tile = services.Split('/');
            if (tile.Length == 6 && tile[2] == "tile" && Services.Any(s => s.Cached && s.Path.Equals(tile[0] + "/" + tile[1], StringComparison.OrdinalIgnoreCase)))
            {
                return Tile(tile[3], tile[4], tile[5], ref status, out contentType, out data);
            }

            string resource = null;
            string service = services;
            if (EndsWith(services, "/info/iteminfo", out service))
            {
                resource = "iteminfo";
            }
            else if (EndsWith(services, "/cacheInfo", out service))
            {
                resource = "cacheInfo";
            }
            if (resource != null && version < 10.1)
            {
                return Error(404, "Requested resource not found.");
            }
            ServiceRecord record = Services.FirstOrDefault(s => s.Path.Equals(service, StringComparison.OrdinalIgnoreCase));
            if (record == null)
            {
                return Error(400, "Service " + service + " not found.");
            }
            if (resource == "iteminfo")
            {
                return ItemInfo(record);
            }
            if (resource == "cacheInfo")
            {
                return CacheInfo(record);
            }
            return Description(record);
        }

        private static bool StartsWith(string path, string root, out string rest)
        {
            rest = null;
            if (path.Equals(root, StringComparison.OrdinalIgnoreCase))
            {
                rest = string.Empty;
                return true;
            }
            if (path.StartsWith(root + "/", StringComparison.OrdinalIgnoreCase))
            {
                rest = path.Substring(root.Length + 1);
                return true;
            }
            return false;
        }

        private static bool EndsWith(string path, string end, out string head)
        {
            if (path.EndsWith(end, StringComparison.OrdinalIgnoreCase))
            {
                head = path.Substring(0, path.Length - end.Length);
                return true;
            }
            head = path;
            return false;
        }

        private sealed class ServiceRecord
        {
            public string Folder;
            public string Name;
            public string Type;
            public string Path;
            public string Title;
            public string Summary;
            public bool Cached;
            public int Wkid;
            public string SpatialReferenceName;
        }

        private static readonly ServiceRecord[] Services =
        {
            new ServiceRecord { Folder = null, Name = "Basemap", Type = "MapServer", Path = "Basemap/MapServer", Title = "Basemap",
                Summary = "Streets and parcels of the field area, cached in compact bundles.", Cached = true, Wkid = 3857,
                SpatialReferenceName = "WGS_1984_Web_Mercator_Auxiliary_Sphere" },
            Online("World_Imagery"),
            Online("World_Street_Map"),
            Online("World_Topo_Map"),
            new ServiceRecord { Folder = null, Name = "Geocode", Type = "GeocodeServer", Path = "Geocode/GeocodeServer", Title = "Geocode",
                Summary = "Street addresses of the field area.", Wkid = 4326, SpatialReferenceName = "GCS_WGS_1984" },
            new ServiceRecord { Folder = "Field", Name = "Parcels", Type = "MapServer", Path = "Field/Parcels/MapServer", Title = "Parcels",
                Summary = "Parcels, drawn on request.", Wkid = 4326, SpatialReferenceName = "GCS_WGS_1984" },
            new ServiceRecord { Folder = "Field", Name = "Parcels", Type = "FeatureServer", Path = "Field/Parcels/FeatureServer", Title = "Parcels",
                Summary = "Parcels for editing.", Wkid = 4326, SpatialReferenceName = "GCS_WGS_1984" },
            new ServiceRecord { Folder = "Field", Name = "Parcels", Type = "MobileServer", Path = "Field/Parcels/MapServer/MobileServer", Title = "Parcels",
                Summary = "Parcels for the handheld.", Wkid = 4326, SpatialReferenceName = "GCS_WGS_1984" },
        };

        /// <summary>An online basemap the desktop and handheld programs name, cached as Basemap is.</summary>
        private static ServiceRecord Online(string name)
        {
            return new ServiceRecord { Name = name, Type = "MapServer", Path = name + "/MapServer", Title = name.Replace('_', ' '),
                Summary = "Online basemap, tiles drawn for their level, row and column.", Cached = true, Wkid = 3857,
                SpatialReferenceName = "WGS_1984_Web_Mercator_Auxiliary_Sphere" };
        }

        private string ServerInfo(string root, double version, bool secured)
        {
            StringBuilder json = new StringBuilder();
            json.Append("{\"currentVersion\":").Append(version.ToString(CultureInfo.InvariantCulture));
            json.Append(",\"fullVersion\":").Append(Quote(version == 10.0 ? "10.0" : "10.2.2"));
            json.Append(",\"soapUrl\":").Append(Quote(_prefix + root.Replace("/rest", "/services").TrimEnd('/')));
            json.Append(",\"secureSoapUrl\":null");
            json.Append(",\"authInfo\":{\"isTokenBasedSecurity\":").Append(secured ? "true" : "false");
            if (secured)
            {
                json.Append(",\"tokenServicesUrl\":").Append(Quote(_prefix + "secure/arcgis/tokens/generateToken"));
                json.Append(",\"shortLivedTokenValidity\":60");
            }
            json.Append("}}");
            return json.ToString();
        }

        private static string Folder(string folder, double version)
        {
            StringBuilder json = new StringBuilder();
            json.Append("{\"currentVersion\":").Append(version.ToString(CultureInfo.InvariantCulture));
            json.Append(",\"folders\":[").Append(folder == null ? Quote("Field") : string.Empty).Append("]");
            json.Append(",\"services\":[");
            bool first = true;
            foreach (ServiceRecord record in Services.Where(s => s.Folder == folder && s.Type != "MobileServer"))
            {
                if (!first)
                {
                    json.Append(',');
                }
                first = false;
                string name = folder == null ? record.Name : folder + "/" + record.Name;
                json.Append("{\"name\":").Append(Quote(name)).Append(",\"type\":").Append(Quote(record.Type)).Append('}');
            }
            if (folder != null)
            {
                foreach (ServiceRecord record in Services.Where(s => s.Folder == folder && s.Type == "MobileServer"))
                {
                    json.Append(",{\"name\":").Append(Quote(folder + "/" + record.Name)).Append(",\"type\":\"MobileServer\"}");
                }
            }
            json.Append("]}");
            return json.ToString();
        }

        private static string ItemInfo(ServiceRecord record)
        {
            return "{\"title\":" + Quote(record.Title) +
                ",\"type\":" + Quote(record.Type == "MapServer" ? "Map Service" : record.Type) +
                ",\"summary\":" + Quote(record.Summary) +
                ",\"description\":" + Quote(record.Summary + " Served by the local stand-in.") +
                ",\"guid\":" + Quote(Guid(record.Path)) +
                ",\"thumbnail\":\"thumbnail/thumbnail.png\"" +
                ",\"spatialReference\":" + Quote(record.SpatialReferenceName) + "}";
        }

        private static string CacheInfo(ServiceRecord record)
        {
            if (record.Type != "MapServer")
            {
                return Error(400, "Unable to complete operation.");
            }
            if (!record.Cached)
            {
                return "{\"storageInfo\":null}";
            }
            return "{\"name\":" + Quote(record.Name) +
                ",\"tileInfo\":" + TileInfo() +
                ",\"storageInfo\":{\"storageFormat\":\"esriMapCacheStorageModeCompact\",\"packetSize\":128}}";
        }

        private static string TileInfo()
        {
            StringBuilder json = new StringBuilder();
            json.Append("{\"rows\":256,\"cols\":256,\"dpi\":96,\"format\":\"PNG\",\"compressionQuality\":0,");
            json.Append("\"origin\":{\"x\":-20037508.342787,\"y\":20037508.342787},");
            json.Append("\"spatialReference\":{\"wkid\":102100,\"latestWkid\":3857},\"lods\":[");
            double resolution = 156543.03392800014;
            double scale = 591657527.591555;
            for (int level = 0; level < 4; level++)
            {
                if (level > 0)
                {
                    json.Append(',');
                }
                json.AppendFormat(CultureInfo.InvariantCulture, "{{\"level\":{0},\"resolution\":{1},\"scale\":{2}}}", level, resolution, scale);
                resolution /= 2;
                scale /= 2;
            }
            json.Append("]}");
            return json.ToString();
        }

        /// <summary>
        /// The image of one tile of a cached service: levels 0 to 3, each 2^level tiles square
        /// (see <see cref="TileImage"/>). Tiles outside are not found.
        /// </summary>
        private static string Tile(string levelText, string rowText, string columnText, ref int status, out string contentType, out byte[] data)
        {
            contentType = "image/png";
            data = null;
            int level, row, column;
            if (!int.TryParse(levelText, NumberStyles.None, CultureInfo.InvariantCulture, out level) ||
                !int.TryParse(rowText, NumberStyles.None, CultureInfo.InvariantCulture, out row) ||
                !int.TryParse(columnText, NumberStyles.None, CultureInfo.InvariantCulture, out column) ||
                level > 3 || row >= 1 << level || column >= 1 << level)
            {
                status = 404;
                contentType = "text/plain; charset=utf-8";
                return "Tile not found.";
            }
            data = TileImage(level, row, column);
            return null;
        }

        /// <summary>The PNG served for a tile: 256 pixels square, all of the tile's colour.</summary>
        public static byte[] TileImage(int level, int row, int column)
        {
            using (Bitmap image = new Bitmap(256, 256))
            using (Graphics graphics = Graphics.FromImage(image))
            using (MemoryStream png = new MemoryStream())
            {
                graphics.Clear(TileColor(level, row, column));
                image.Save(png, ImageFormat.Png);
                return png.ToArray();
            }
        }

        /// <summary>The colour of a tile, from its level, row and column.</summary>
        public static Color TileColor(int level, int row, int column)
        {
            return Color.FromArgb(60 * level, 32 * row, 32 * column);
        }

        private static string Description(ServiceRecord record)
        {
            StringBuilder json = new StringBuilder();
            // The service description gives currentVersion 10.0 on every root, the 10.22 ones
            // included. A real server reports its own version in this field.
            json.Append("{\"currentVersion\":10.0");
            json.Append(",\"serviceDescription\":").Append(Quote(record.Summary));
            json.Append(",\"description\":").Append(Quote(record.Summary + " Served by the local stand-in."));
            json.Append(",\"spatialReference\":{\"wkid\":").Append(record.Wkid.ToString(CultureInfo.InvariantCulture)).Append('}');
            if (record.Type == "MapServer")
            {
                json.Append(",\"mapName\":\"Layers\"");
                json.Append(",\"singleFusedMapCache\":").Append(record.Cached ? "true" : "false");
                if (record.Cached)
                {
                    json.Append(",\"tileInfo\":").Append(TileInfo());
                }
                if (record.Wkid == 3857)
                {
                    json.Append(",\"initialExtent\":{\"xmin\":-13050000,\"ymin\":4035000,\"xmax\":-13040000,\"ymax\":4040000,\"spatialReference\":{\"wkid\":3857}}");
                    json.Append(",\"fullExtent\":{\"xmin\":-13100000,\"ymin\":4000000,\"xmax\":-13000000,\"ymax\":4100000,\"spatialReference\":{\"wkid\":3857}}");
                }
                else
                {
                    json.Append(",\"initialExtent\":{\"xmin\":-117.2,\"ymin\":34.05,\"xmax\":-117.18,\"ymax\":34.06,\"spatialReference\":{\"wkid\":4326}}");
                    json.Append(",\"fullExtent\":{\"xmin\":-117.4,\"ymin\":33.9,\"xmax\":-117.1,\"ymax\":34.1,\"spatialReference\":{\"wkid\":4326}}");
                }
                json.Append(",\"units\":").Append(Quote(record.Wkid == 3857 ? "esriMeters" : "esriDecimalDegrees"));
                json.Append(",\"documentInfo\":{\"Title\":").Append(Quote(record.Title)).Append(",\"Author\":\"\",\"Subject\":\"\"}");
            }
            json.Append('}');
            return json.ToString();
        }

        private string GenerateToken(NameValueCollection parameters, ref int status)
        {
            if (parameters["username"] != UserName || parameters["password"] != Password)
            {
                status = 403;
                return "Invalid user name or password.";
            }
            string token = "token-" + Interlocked.Increment(ref _tokenCount).ToString(CultureInfo.InvariantCulture);
            lock (_tokens)
            {
                _tokens.Add(token);
            }
            // The expiry goes out as one hour ahead, in milliseconds since 1970, but nothing in
            // this stub enforces it. Any expiration parameter the client sends is ignored.
            long expires = (long)(DateTime.UtcNow.AddHours(1) - new DateTime(1970, 1, 1)).TotalMilliseconds;
            return "{\"token\":" + Quote(token) + ",\"expires\":" + expires.ToString(CultureInfo.InvariantCulture) + "}";
        }

        /// <summary>
        /// Candidates for the address given: 100 for the same street (and the same city, when one
        /// is given), 80 for the same street name with another house number, best first.
        /// </summary>
        private static string FindAddressCandidates(NameValueCollection parameters)
        {
            string street = Normalize(parameters["Address"] ?? parameters["SingleLine"]);
            string city = Normalize(parameters["City"]);
            List<KeyValuePair<Address, int>> found = new List<KeyValuePair<Address, int>>();
            if (street.Length > 0)
            {
                foreach (Address address in Addresses)
                {
                    if (city.Length > 0 && city != Normalize(address.City))
                    {
                        continue;
                    }
                    string known = Normalize(address.Street);
                    if (known == street)
                    {
                        found.Add(new KeyValuePair<Address, int>(address, 100));
                    }
                    else if (StreetName(known) == StreetName(street) && StreetName(street).Length > 0)
                    {
                        found.Add(new KeyValuePair<Address, int>(address, 80));
                    }
                }
            }
            StringBuilder json = new StringBuilder("{\"spatialReference\":{\"wkid\":4326},\"candidates\":[");
            bool first = true;
            foreach (KeyValuePair<Address, int> candidate in found.OrderByDescending(c => c.Value))
            {
                if (!first)
                {
                    json.Append(',');
                }
                first = false;
                json.Append("{\"address\":").Append(Quote(candidate.Key.FullAddress));
                json.Append(",\"location\":").Append(Location(candidate.Key));
                json.Append(",\"score\":").Append(candidate.Value.ToString(CultureInfo.InvariantCulture));
                // The outFields parameter is not read, so every candidate carries empty
                // attributes. A real geocode service returns the fields asked for.
                json.Append(",\"attributes\":{}}");
            }
            json.Append("]}");
            return json.ToString();
        }

        /// <summary>
        /// The known address nearest to the location ("x,y" in degrees) within the distance in
        /// metres, or the server's error when there is none.
        /// </summary>
        private static string ReverseGeocode(NameValueCollection parameters)
        {
            // The location is read only in the form "x,y" in degrees, and any spatial reference
            // sent with it is ignored. A JSON point, which a real geocode service also accepts,
            // fails here with "Location is not valid."
            string[] parts = (parameters["location"] ?? string.Empty).Split(',');
            double x, y, distance;
            if (parts.Length != 2 ||
                !double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out x) ||
                !double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out y))
            {
                return Error(400, "Unable to complete operation.", "Location is not valid.");
            }
            if (!double.TryParse(parameters["distance"] ?? "0", NumberStyles.Float, CultureInfo.InvariantCulture, out distance))
            {
                return Error(400, "Unable to complete operation.", "Distance is not valid.");
            }
            Address nearest = null;
            double nearestDistance = double.MaxValue;
            foreach (Address address in Addresses)
            {
                double metres = Metres(x, y, address.X, address.Y);
                if (metres < nearestDistance)
                {
                    nearest = address;
                    nearestDistance = metres;
                }
            }
            if (nearest == null || nearestDistance > distance)
            {
                return Error(400, "Unable to find address for the specified location.");
            }
            return "{\"address\":{\"Address\":" + Quote(nearest.Street) + ",\"City\":" + Quote(nearest.City) +
                ",\"State\":" + Quote(nearest.State) + ",\"Zip\":" + Quote(nearest.Zip) + ",\"Country\":\"USA\"}" +
                ",\"location\":" + Location(nearest) + "}";
        }

        private static double Metres(double x1, double y1, double x2, double y2)
        {
            const double radius = 6371008.8;
            double phi1 = y1 * Math.PI / 180, phi2 = y2 * Math.PI / 180;
            double dPhi = phi2 - phi1, dLambda = (x2 - x1) * Math.PI / 180;
            double a = Math.Sin(dPhi / 2) * Math.Sin(dPhi / 2) + Math.Cos(phi1) * Math.Cos(phi2) * Math.Sin(dLambda / 2) * Math.Sin(dLambda / 2);
            return 2 * radius * Math.Asin(Math.Min(1, Math.Sqrt(a)));
        }

        private static string Location(Address address)
        {
            return string.Format(CultureInfo.InvariantCulture, "{{\"x\":{0},\"y\":{1},\"spatialReference\":{{\"wkid\":4326}}}}", address.X, address.Y);
        }

        private static string Normalize(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return string.Empty;
            }
            return string.Join(" ", text.Trim().ToUpperInvariant().Replace(",", " ").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
        }

        private static string StreetName(string normalized)
        {
            int space = normalized.IndexOf(' ');
            if (space > 0 && char.IsDigit(normalized[0]))
            {
                return normalized.Substring(space + 1);
            }
            return normalized;
        }

        private static string Guid(string path)
        {
            // A fixed id per service, made from its path.
            byte[] hash = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(path));
            return new System.Guid(hash).ToString();
        }

        private static string Error(int code, string message, params string[] details)
        {
            return "{\"error\":{\"code\":" + code.ToString(CultureInfo.InvariantCulture) + ",\"message\":" + Quote(message) +
                ",\"details\":[" + string.Join(",", details.Select(Quote)) + "]}}";
        }

        private static string Quote(string text)
        {
            if (text == null)
            {
                return "null";
            }
            StringBuilder quoted = new StringBuilder("\"");
            foreach (char c in text)
            {
                switch (c)
                {
                    case '"': quoted.Append("\\\""); break;
                    case '\\': quoted.Append("\\\\"); break;
                    case '\n': quoted.Append("\\n"); break;
                    case '\r': quoted.Append("\\r"); break;
                    case '\t': quoted.Append("\\t"); break;
                    default:
                        if (c < ' ')
                        {
                            quoted.AppendFormat(CultureInfo.InvariantCulture, "\\u{0:x4}", (int)c);
                        }
                        else
                        {
                            quoted.Append(c);
                        }
                        break;
                }
            }
            return quoted.Append('"').ToString();
        }
    }
}
