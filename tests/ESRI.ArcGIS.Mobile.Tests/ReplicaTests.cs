/*
 * Synchronizes local caches with the shared local server in three ways: a feature service replica
 * that is created, edited on both sides, synchronized and unregistered; a mobile service cache
 * kept in step by a sync agent; and a mobile service that posts local edits and runs queued
 * requests. Each test uses its own temporary folder, which Dispose deletes. The server is one
 * instance for the whole "ArcGISServer" collection, so edits made by one test stay on it for the
 * next, and the assertions compare against its current pole list instead of fixed values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ArcGISServer;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using Xunit;
using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// A replica of the local server's feature service in a cache: created with its attachment,
    /// edited on both sides, synchronized, unregistered.
    /// </summary>
    [Collection("ArcGISServer")]
    public class ReplicaTests : IDisposable
    {
        /// <summary>
        /// Comes from the collection fixture and is shared with every other test in the collection.
        /// </summary>
        private readonly LocalArcGISServer _server;
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "ReplicaTests-" + Guid.NewGuid().ToString("N"));

        public ReplicaTests(ArcGISServerFixture fixture)
        {
            _server = fixture.Server;
        }

        public void Dispose()
        {
            try
            {
                Directory.Delete(_folder, true);
            }
            catch (IOException)
            {
            }
        }

        /// <summary>
        /// Reads every row the empty filter returns and keys each name by its Fid; ToDictionary
        /// throws if two rows share a Fid.
        /// </summary>
        private static Dictionary<int, string> Names(FeatureSource source)
        {
            return source.GetDataTable(new FeatureCaching.QueryFilter()).Rows.Cast<FeatureDataRow>().ToDictionary(r => r.Fid, r => (string)r["NAME"]);
        }

        [Fact]
        public void ReplicaIsCreatedEditedSynchronizedAndUnregistered()
        {
            // The cache is not opened here: CreateReplica fills the folder first, and the cache is
            // opened only after it has done so.
            using (MobileCache cache = new MobileCache(_folder))
            using (FeatureServiceReplicaManager manager = new FeatureServiceReplicaManager { Url = _server.FeatureServiceUrl, MobileCache = cache })
            {
                IDictionary<int, FeatureServiceReplicaResults> created = manager.CreateReplica();
                IList<LocalArcGISServer.Pole> served = _server.Poles;
                // The results are keyed by layer id; layer 0 holds the poles, and every served
                // pole must come down as a new feature.
                Assert.Equal(served.Count, created[0].NewFeaturesDownloaded.Count);

                cache.Open();
                Assert.True(manager.IsRegistered);
                FeatureSource poles = cache.FeatureSources["Poles"];
                Assert.Equal(served.ToDictionary(p => p.ObjectId, p => p.Name), Names(poles));
                Attachment photo = poles.AttachmentManager.GetAttachments(null).Single();
                Assert.Equal("photo.jpg", photo.Name);
                Assert.Equal("photo of pole P-1", File.ReadAllText(photo.FilePath));

                // Edits here: one pole renamed, one added, one deleted; and one renamed on the server.
                FeatureDataTable table = poles.GetDataTable(new FeatureCaching.QueryFilter());
                // The rename hits served[1] and the delete served[2], while the server later
                // renames served[0], so each edit falls on a different pole. SaveEdits returns 3,
                // one for each of the renamed, deleted and added rows.
                table.Rows.Cast<FeatureDataRow>().Single(r => r.Fid == served[1].ObjectId)["NAME"] = "R-checked";
                table.Rows.Cast<FeatureDataRow>().Single(r => r.Fid == served[2].ObjectId).Delete();
                FeatureDataRow added = table.NewRow();
                added.Geometry = new Point(-117.19, 34.055);
                added["NAME"] = "R-new";
                added["HEIGHT"] = 8.0;
                table.Rows.Add(added);
                Assert.Equal(3, poles.SaveEdits(table));
                _server.RenamePole(served[0].ObjectId, "R-moved");

                // One synchronize both uploads the three local edits, counted one per kind, and
                // downloads the single server rename.
                IDictionary<int, FeatureServiceReplicaResults> synchronized = manager.Synchronize();
                Assert.Single(synchronized[0].NewFeaturesUploaded);
                Assert.Single(synchronized[0].ModifiedFeaturesUploaded);
                Assert.Single(synchronized[0].DeletedFeaturesUploaded);
                Assert.Single(synchronized[0].ModifiedFeaturesDownloaded);

                // Both sides now hold the same poles, under the server's ids, and no edit is left.
                Dictionary<int, string> local = Names(poles);
                // The added pole is kept locally under the id the server gave it, so the local
                // table and the server's list compare equal by id.
                Assert.Equal(_server.Poles.ToDictionary(p => p.ObjectId, p => p.Name), local);
                // The local names are the superset here: all three edited names must appear among
                // them.
                Assert.Subset(new HashSet<string>(local.Values), new HashSet<string> { "R-moved", "R-checked", "R-new" });
                Assert.DoesNotContain(served[2].ObjectId, local.Keys);
                Assert.False(poles.HasEdits);

                // Once the replica is unregistered, Synchronize throws InvalidOperationException
                // instead of contacting the server.
                manager.UnregisterReplica();
                Assert.False(manager.IsRegistered);
                Assert.Throws<InvalidOperationException>(() => manager.Synchronize());
            }
        }

        /// <summary>The cache's agent and each layer's ran without an error.</summary>
        private static void AssertSynchronized(MobileServices.MobileCacheSyncAgent agent)
        {
            // Checks both the error of the whole run and the error of each layer's result, so a
            // failure in a single layer also fails the test.
            MobileServices.MobileCacheSyncResults results = (MobileServices.MobileCacheSyncResults)agent.Synchronize();
            Assert.Null(results.Exception);
            Assert.All(results.SyncResults.Values, r => Assert.Null(r.Exception));
        }

        [Fact]
        public void MobileServiceCacheIsCreatedAndSynchronizedBothWays()
        {
            // The connection uses the binary web service protocol for both cache creation and
            // synchronization.
            using (MobileServices.MobileServiceConnection connection = new MobileServices.MobileServiceConnection { Url = _server.MobileServiceUrl, WebClientProtocolType = MobileServices.WebClientProtocolType.BinaryWebService })
            {
                // CreateCache writes the cache into the folder; the pole count is checked only
                // after the agent's first synchronize has run.
                Assert.True(connection.CreateCache(_folder));
                using (MobileServices.MobileCache cache = new MobileServices.MobileCache(_folder))
                {
                    cache.Open();
                    MobileServices.MobileCacheSyncAgent agent = new MobileServices.MobileCacheSyncAgent(cache, connection);
                    AssertSynchronized(agent);
                    MobileServices.FeatureLayer poles = cache.FeatureLayers["Poles"];
                    Assert.Equal(_server.Poles.Count, poles.GetFeatureCount());

                    // A pole renamed here, one renamed on the server.
                    LocalArcGISServer.Pole first = _server.Poles.First(), last = _server.Poles.Last();
                    // The filter selects the first pole by its object id, so Rows[0] is that pole.
                    // SaveEdits then counts the rename and the added row, giving 2.
                    MobileServices.FeatureDataTable table = poles.GetDataTable(new Mobile.QueryFilter(new[] { first.ObjectId }));
                    table.Rows[0]["NAME"] = "P-handheld";
                    MobileServices.FeatureDataRow added = table.NewRow();
                    added[table.GeometryColumnIndex] = new Point(-117.19, 34.055);
                    added["NAME"] = "P-new";
                    table.Rows.Add(added);
                    Assert.Equal(2, poles.SaveEdits(table));
                    _server.RenamePole(last.ObjectId, "P-server");

                    // This second run pushes both local edits and pulls the rename made on the
                    // server.
                    AssertSynchronized(agent);
                    Assert.Equal("P-handheld", _server.Poles.Single(p => p.ObjectId == first.ObjectId).Name);
                    MobileServices.FeatureDataTable local = poles.GetDataTable(new Mobile.QueryFilter(new[] { last.ObjectId }));
                    Assert.Equal("P-server", local.Rows[0]["NAME"]);
                    Assert.False(poles.HasEdits);
                    // The pole added here is on the server, under the id the server gave it.
                    int newId = _server.Poles.Single(p => p.Name == "P-new").ObjectId;
                    Assert.Equal("P-new", poles.GetDataTable(new Mobile.QueryFilter(new[] { newId })).Rows[0]["NAME"]);
                }
            }
        }

        [Fact]
        public void MobileServicePostsLocalEditsAndCancelsQueuedRequests()
        {
            // The service is opened in Create mode, building its cache in the test's folder.
            using (MobileServices.MobileService service = new MobileServices.MobileService(_folder, _server.MobileServiceUrl, MobileServices.CacheOpenMode.Create, MobileServices.WebClientProtocolType.BinaryWebService))
            {
                service.Open();
                MobileServices.FeatureLayer poles = service.FeatureLayers["Poles"];
                MobileServices.FeatureDataTable table = poles.GetDataTable();
                MobileServices.FeatureDataRow added = table.NewRow();
                added[table.GeometryColumnIndex] = new Point(-117.19, 34.055);
                added["NAME"] = "P-posted";
                table.Rows.Add(added);
                Assert.Equal(1, poles.SaveEdits(table));

                // Waits at most 30 seconds for the posted features before checking the request's
                // error and the features it added.
                MobileServices.PostFeaturesRequest request = service.PostFeaturesAsync(null);
                Assert.True(request.AsyncWaitHandle.WaitOne(30000));
                Assert.Null(request.Exception);
                Assert.Single(request.AddedFeatures["Poles"]);
                Assert.Contains(_server.Poles, p => p.Name == "P-posted");

                // A request cancelled while it waits in the queue ends once the queue runs.
                service.RequestManager.StopDispatching();
                MobileServices.GetFeatureCountRequest count = service.GetFeatureCountAsync(poles, new Mobile.QueryFilter(), null);
                Task cancel = Task.Run(() => count.Cancel());
                while (!count.Canceled)
                {
                    Thread.Sleep(10);
                }
                service.RequestManager.StartDispatching();
                // Both the cancel call and the request must end once dispatching resumes.
                Assert.True(cancel.Wait(10000));
                Assert.True(count.IsCompleted);
            }
        }
    }
}
