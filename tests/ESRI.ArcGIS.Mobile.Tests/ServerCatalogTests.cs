/*
 * Tests the server catalog, service item infos and thumbnails, token security, the online tile
 * engine, the tile request service and the locator against the local server, which one fixture
 * starts for the whole "ArcGISServer" collection. Where a test needs full control over a single
 * response, it opens a bare HttpListener on a free loopback port instead. The probe for that port
 * binds port 0, reads the port the system picked and frees it again before the listener takes it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ArcGISServer;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.CatalogServices;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices;
using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators;
using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices;
using Xunit;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// The local stand-in of the server's REST services, started once for the tests that use it,
    /// on the address of the ArcGISServer setting.
    /// </summary>
    public sealed class ArcGISServerFixture : IDisposable
    {
        /// <summary>
        /// xUnit creates one instance of the fixture for the collection, passes it to each test
        /// class's constructor and disposes it after the collection's last test, which stops the
        /// server.
        /// </summary>
        public ArcGISServerFixture()
        {
            Server = new LocalArcGISServer();
        }

        public LocalArcGISServer Server { get; private set; }

        public void Dispose()
        {
            Server.Dispose();
        }
    }

    /// <summary>
    /// Binding the fixture to the collection name means ReplicaTests and ServerCatalogTests share
    /// one server and never run at the same time.
    /// </summary>
    [CollectionDefinition("ArcGISServer")]
    public class ArcGISServerCollection : ICollectionFixture<ArcGISServerFixture>
    {
    }

    /// <summary>
    /// The server catalog and the locator as the programs use them, against the local server.
    /// </summary>
    [Collection("ArcGISServer")]
    public class ServerCatalogTests
    {
        private readonly LocalArcGISServer _server;

        public ServerCatalogTests(ArcGISServerFixture fixture)
        {
            _server = fixture.Server;
        }

        /// <summary>
        /// Name alone is not unique here, since Parcels appears as a feature, mobile and map
        /// service; Single throws if no service or more than one matches.
        /// </summary>
        private static ServiceInfo Find(IEnumerable<ServiceInfo> services, string name, string serverType)
        {
            return services.Single(s => s.Name == name && s.ServerType == serverType);
        }

        [Fact]
        public void CatalogListsServicesAndFolders()
        {
            // The URL is given with a trailing slash, yet root.Url must come out as RestUrl +
            // "/services" with no doubled slash.
            ServerCatalog catalog = new ServerCatalog(_server.RestUrl + "/");
            ServiceFolder root = catalog.GetServicesInfo();

            Assert.Equal(10.22, catalog.CurrentVersion);
            Assert.False(catalog.IsTokenBasedSecurity);
            Assert.Equal(_server.RestUrl + "/services", root.Url);
            // The six root entries include the Field folder.
            Assert.Equal(6, root.Services.Count);
            Assert.Equal(_server.RestUrl + "/services/Basemap/MapServer", Find(root.Services, "Basemap", "MapServer").Url);
            Assert.Equal(ServiceInfoType.Service, Find(root.Services, "Geocode", "GeocodeServer").ServiceType);

            ServiceFolder field = (ServiceFolder)root.Services.Single(s => s.ServiceType == ServiceInfoType.Folder);
            Assert.Equal("Field", field.Name);
            Assert.Equal(3, field.Services.Count);
            Assert.Equal(_server.RestUrl + "/services/Field/Parcels/FeatureServer", Find(field.Services, "Parcels", "FeatureServer").Url);
            // Mobile services are reached beneath their map service.
            ServiceInfo mobile = Find(field.Services, "Parcels", "MobileServer");
            // A mobile service lives under its map service's URL. Asking for a connection to a
            // service that is not a mobile service throws InvalidOperationException.
            Assert.Equal(_server.RestUrl + "/services/Field/Parcels/MapServer/MobileServer", mobile.Url);
            Assert.Equal(mobile.Url, catalog.GetMobileServiceConnection(mobile).Url);
            Assert.Throws<InvalidOperationException>(() => catalog.GetMobileServiceConnection(Find(field.Services, "Parcels", "MapServer")));
        }

        [Fact]
        public void ItemInfosOfMapServicesComeFromItemAndCacheInfo()
        {
            // No trailing slash this time. Filtering on MapServer leaves only one service in the
            // Field folder.
            ServerCatalog catalog = new ServerCatalog(_server.RestUrl);
            ServiceItemFolder root = catalog.GetServicesItemInfos("MapServer");

            ServiceItemInfo basemap = (ServiceItemInfo)root.Services.Single(s => s.Name == "Basemap");
            Assert.Equal("Basemap", basemap.Title);
            Assert.Equal("MapServer", basemap.ServerType);
            Assert.True(basemap.IsSingleFusedCacheMap);
            Assert.Equal("WGS_1984_Web_Mercator_Auxiliary_Sphere", basemap.SpatialReference.CoordinateSystemString);
            Assert.Equal("thumbnail/thumbnail.png", basemap.ThumbnailPath);
            Assert.False(string.IsNullOrEmpty(basemap.Guid));

            ServiceItemFolder field = (ServiceItemFolder)root.Services.Single(s => s.ServiceType == ServiceInfoType.Folder);
            ServiceItemInfo parcels = (ServiceItemInfo)field.Services.Single();
            Assert.Equal("Parcels", parcels.Name);
            Assert.False(parcels.IsSingleFusedCacheMap);
        }

        [Fact]
        public void OlderServersDescribeServicesOnTheirOwnResource()
        {
            // The 10.0 endpoint reports its version as 10.0, and its item infos are read from each
            // service's own resource.
            ServerCatalog catalog = new ServerCatalog(_server.Rest100Url);
            ServiceFolder root = catalog.GetServicesInfo();
            Assert.Equal(10.0, catalog.CurrentVersion);

            ServiceItemInfo basemap = catalog.GetServiceItemInfo(Find(root.Services, "Basemap", "MapServer"));
            Assert.Equal("Basemap", basemap.Title);
            Assert.True(basemap.IsSingleFusedCacheMap);
            Assert.Equal(3857, basemap.SpatialReference.FactoryCode);
            Assert.Contains("Mercator", basemap.SpatialReference.CoordinateSystemString);
            // Item infos are kept: asking again sends no request.
            _server.ClearRequests();
            Assert.Same(basemap, catalog.GetServiceItemInfo(Find(root.Services, "Basemap", "MapServer")));
            Assert.Empty(_server.Requests.Where(r => r.Contains("/v10/")));
        }

        [Fact]
        public void ThumbnailStaysUsableAfterItsItemInfoIsCollected()
        {
            // Port 0 makes the system choose a free port; the listener is stopped at once so the
            // HttpListener below can take that port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string prefix = "http://localhost:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            System.Drawing.Bitmap thumbnail = null;
            using (HttpListener listener = new HttpListener())
            {
                listener.Prefixes.Add(prefix);
                listener.Start();
                // The item info is made and dropped on a thread of its own, so only the thumbnail is kept.
                Thread caller = new Thread(() => thumbnail = new ServiceItemInfo("Basemap", prefix + "Basemap/MapServer") { ThumbnailPath = "thumbnail.png" }.GetThumbnail());
                caller.Start();
                // GetContext blocks until the thumbnail request arrives, and it is answered with
                // the PNG of the level 0 tile.
                HttpListenerContext context = listener.GetContext();
                byte[] png = LocalArcGISServer.TileImage(0, 0, 0);
                context.Response.OutputStream.Write(png, 0, png.Length);
                context.Response.Close();
                caller.Join();
            }
            GC.Collect();
            GC.WaitForPendingFinalizers();
            using (System.Drawing.Bitmap target = new System.Drawing.Bitmap(8, 8))
            using (System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(target))
            {
                graphics.DrawImage(thumbnail, 0, 0);
            }
        }

        [Fact]
        public void SecuredServerIsAskedWithATokenFromItsTokenService()
        {
            // Create is given the credentials, reads that the server uses token security and finds
            // the URL of its token service.
            ServerCatalog catalog = ServerCatalog.Create(_server.SecureRestUrl, new TokenCredential(LocalArcGISServer.UserName, LocalArcGISServer.Password), null);
            Assert.True(catalog.IsTokenBasedSecurity);
            Assert.Equal(_server.Prefix + "secure/arcgis/tokens/generateToken", catalog.TokenServicesUrl);

            _server.ClearRequests();
            ServiceFolder root = catalog.GetServicesInfo();
            Assert.Equal(6, root.Services.Count);
            // Every request to the services resource must carry a token in its query.
            Assert.All(_server.Requests.Where(r => r.Contains("/rest/services")), r => Assert.Contains("token=", r));

            // A wrong password does not fail in Create; the 403 surfaces as a
            // TokenCredentialException on the first catalog call.
            ServerCatalog refused = ServerCatalog.Create(_server.SecureRestUrl, new TokenCredential(LocalArcGISServer.UserName, "wrong"), null);
            TokenCredentialException error = Assert.Throws<TokenCredentialException>(() => refused.GetServicesInfo());
            Assert.Equal(403, error.StatusCode);
        }

        [Fact]
        public void OnlineTileLayerFetchesMissingTilesIntoItsLocalCache()
        {
            // A folder of its own under the temporary path, which the engine must remove when it
            // is closed.
            string cache = Path.Combine(Path.GetTempPath(), "ESRI.ArcGIS.Mobile.Tests", "online-" + Guid.NewGuid().ToString("N"));
            TileWebEngine engine = new TileWebEngine(_server.RestUrl + "/services/Basemap/MapServer", cache);
            List<TileMapLayerErrorEventArgs> errors = new List<TileMapLayerErrorEventArgs>();
            int arrived = 0;
            engine.TileRequestErrorCallBack = errors.Add;
            // Arrivals are counted with Interlocked and read with Volatile, since the callback can
            // run on a different thread from the test.
            engine.DataChangedCallBack = extent => Interlocked.Increment(ref arrived);
            engine.Open();
            try
            {
                Assert.Empty(errors);
                Assert.True(engine.IsOpen);
                Assert.Equal(4, engine.TileCacheInfo.TileInfo.Lods.Count);
                Assert.Equal(-20037508.342787, engine.TileCacheInfo.TileInfo.Origin.X, 6);
                Assert.Equal(-13100000, engine.TileCacheInfo.FullExtent.XMin);

                // The north-west quarter of the world at level 1 is the tile at row 0, column 0.
                Envelope view = new Envelope(-20000000, 100, -100, 20000000);
                // A view 20,000,000 m wide on 256 pixels is about 78,125 m a pixel, and the engine
                // picks level 1 for it. The tile is not cached yet, so the single entry is null
                // and a request for it is sent.
                MapTiles first = engine.GetMapTiles(view, view, 256, 256);
                Assert.Equal(1, first.Level);
                Assert.Null(Assert.Single(first.Tiles));

                // Waits at most 20 seconds for the tile to arrive, then requires exactly one data
                // change.
                SpinWait.SpinUntil(() => Volatile.Read(ref arrived) > 0, 20000);
                Assert.Equal(1, arrived);
                MapTiles second = engine.GetMapTiles(view, view, 256, 256);
                byte[] expected = LocalArcGISServer.TileImage(1, 0, 0);
                // The cached file is read back in whole blocks, so the image may be padded.
                Assert.Equal(expected, Assert.Single(second.Tiles).Take(expected.Length).ToArray());
                Assert.Empty(errors);
            }
            finally
            {
                // Close runs even when an assertion fails; afterwards the cache folder must no
                // longer exist.
                engine.Close();
            }
            Assert.False(Directory.Exists(cache));
        }

        [Fact]
        public void TileRequestsGoOnAfterAnErrorBodyThatDoesNotParse()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            string prefix = "http://localhost:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            List<TileMapLayerErrorEventArgs> errors = new List<TileMapLayerErrorEventArgs>();
            TileIndex arrived = null;
            using (ManualResetEvent retrieved = new ManualResetEvent(false))
            using (HttpListener listener = new HttpListener())
            {
                listener.Prefixes.Add(prefix);
                listener.Start();
                TileRequestService service = new TileRequestService(errors.Add, (index, data) => { arrived = index; retrieved.Set(); }, ex => false);
                service.Start();
                try
                {
                    // Both tiles are queued before any answer is given, and the listener receives
                    // the requests in turn. If the error body that fails to parse stopped the
                    // service, the second request would never come and the wait would fail after
                    // 20 seconds.
                    service.SubmitRequest(new TileIndex(1, 0, 0), prefix + "tile/1/0/0");
                    service.SubmitRequest(new TileIndex(1, 1, 0), prefix + "tile/1/0/1");
                    // The first answer is an error body cut short, the second a tile.
                    Answer(listener.GetContext(), "text/plain; charset=utf-8", Encoding.UTF8.GetBytes("{\"error\":{\"code\":500,"));
                    Task<HttpListenerContext> second = listener.GetContextAsync();
                    Assert.True(second.Wait(20000), "The second tile was never asked for.");
                    Answer(second.Result, "image/png", LocalArcGISServer.TileImage(1, 0, 1));
                    Assert.True(retrieved.WaitOne(20000));
                }
                finally
                {
                    service.Stop();
                }
            }
            // Only the second tile, column 1, arrives, and the truncated answer for column 0 is
            // reported as exactly one error.
            Assert.Equal(1, arrived.Column);
            TileMapLayerErrorEventArgs error = Assert.Single(errors);
            Assert.Equal(0, error.TileIndex.Column);
        }

        /// <summary>
        /// Closing the response sends the body written to it and ends the exchange.
        /// </summary>
        private static void Answer(HttpListenerContext context, string contentType, byte[] body)
        {
            context.Response.ContentType = contentType;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        [Fact]
        public void LocatorFindsCandidatesAndTheNearestAddress()
        {
            // Takes one service URL for geocoding and another for reverse geocoding.
            LocatorService locator = new LocatorService(_server.GeocodeServiceUrl, _server.ReverseGeocodeServiceUrl);

            IList<LocationResult> candidates = locator.FindLocations(new AddressLocation { Address = "380 New York St", City = "Redlands" });
            LocationResult best = Assert.Single(candidates);
            Assert.Equal("380 New York St, Redlands, CA, 92373", best.Address);
            Assert.Equal(100, best.Score);
            // The coordinates are compared to nine decimal places.
            Assert.Equal(-117.19568, best.Location.X, 9);
            Assert.Equal(34.05648, best.Location.Y, 9);

            // Another house number in the same street is a weaker match.
            LocationResult near = Assert.Single(locator.FindLocations(new AddressLocation { Address = "100 New York St" }));
            Assert.Equal(80, near.Score);
            Assert.Empty(locator.FindLocations(new AddressLocation { Address = "1 Nowhere Rd" }));

            AddressResult found = locator.FindAddress(new Coordinate(-117.1827, 34.0557), 100);
            Assert.Equal("380 Orange St", found.Address.Address);
            Assert.Equal("Redlands", found.Address.City);
            Assert.Equal("92374", found.Address.Zip);
            Assert.Equal(-117.18263, found.Location.X, 9);

            // Nothing within the distance: the server answers with an error and no address.
            AddressResult none = locator.FindAddress(new Coordinate(-117.0, 34.2), 100);
            Assert.Null(none.Address);
        }
    }
}
