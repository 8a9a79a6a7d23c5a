using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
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

        private static Dictionary<int, string> Names(FeatureSource source)
        {
            return source.GetDataTable(new FeatureCaching.QueryFilter()).Rows.Cast<FeatureDataRow>().ToDictionary(r => r.Fid, r => (string)r["NAME"]);
        }

        [Fact]
        public void ReplicaIsCreatedEditedSynchronizedAndUnregistered()
        {
            using (MobileCache cache = new MobileCache(_folder))
            using (FeatureServiceReplicaManager manager = new FeatureServiceReplicaManager { Url = _server.FeatureServiceUrl, MobileCache = cache })
            {
                IDictionary<int, FeatureServiceReplicaResults> created = manager.CreateReplica();
                Assert.Equal(3, created[0].NewFeaturesDownloaded.Count);

                cache.Open();
                Assert.True(manager.IsRegistered);
                FeatureSource poles = cache.FeatureSources["Poles"];
                Assert.Equal(new[] { "P-1", "P-2", "P-3" }, Names(poles).Values.OrderBy(n => n).ToArray());
                Attachment photo = poles.AttachmentManager.GetAttachments(null).Single();
                Assert.Equal("photo.jpg", photo.Name);
                Assert.Equal("photo of pole P-1", File.ReadAllText(photo.FilePath));

                // Edits here: one pole renamed, one added, one deleted; and one renamed on the server.
                FeatureDataTable table = poles.GetDataTable(new FeatureCaching.QueryFilter());
                table.Rows.Cast<FeatureDataRow>().Single(r => (string)r["NAME"] == "P-2")["NAME"] = "P-2 checked";
                table.Rows.Cast<FeatureDataRow>().Single(r => (string)r["NAME"] == "P-3").Delete();
                FeatureDataRow added = table.NewRow();
                added.Geometry = new Point(-117.19, 34.055);
                added["NAME"] = "P-4";
                added["HEIGHT"] = 8.0;
                table.Rows.Add(added);
                Assert.Equal(3, poles.SaveEdits(table));
                _server.RenamePole(_server.Poles.Single(p => p.Name == "P-1").ObjectId, "P-1 moved");

                IDictionary<int, FeatureServiceReplicaResults> synchronized = manager.Synchronize();
                Assert.Single(synchronized[0].NewFeaturesUploaded);
                Assert.Single(synchronized[0].ModifiedFeaturesUploaded);
                Assert.Single(synchronized[0].DeletedFeaturesUploaded);
                Assert.Single(synchronized[0].ModifiedFeaturesDownloaded);

                // Both sides now hold the same poles, under the server's ids, and no edit is left.
                Dictionary<int, string> local = Names(poles);
                Assert.Equal(_server.Poles.ToDictionary(p => p.ObjectId, p => p.Name), local);
                Assert.Equal(new[] { "P-1 moved", "P-2 checked", "P-4" }, local.Values.OrderBy(n => n).ToArray());
                Assert.False(poles.HasEdits);

                manager.UnregisterReplica();
                Assert.False(manager.IsRegistered);
                Assert.Throws<InvalidOperationException>(() => manager.Synchronize());
            }
        }
    }
}
