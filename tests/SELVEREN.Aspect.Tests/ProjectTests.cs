/*
 * Checks that a project built by TestProject can be found, opened and locked, and that spatial
 * features in a project keep their attributes and labels and can be selected by attribute filters.
 * Each test creates its project through TestProject inside a using block, so the project folder is
 * deleted afterwards. Projects are opened only through TestProject.Open, and each open project is
 * disposed before the folder goes.
 */
using System;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using Xunit;

namespace SELVEREN.Aspect.Tests
{
    public class ProjectTests
    {
        [Fact]
        public void CreateOpenAndLockProject()
        {
            using (var test = new TestProject("Lock test"))
            {
                // The new project's id must appear among the keys FindLocalProjects returns, and
                // this is checked before any open.
                Assert.Contains(ProjectFactory.FindLocalProjects().Keys, p => p.Id == test.Info.Id);
                using (var project = test.Open())
                {
                    var stored = project.Storage.GetProjectInfo();
                    Assert.Equal("Lock test", stored.Name);
                    Assert.Equal("J-1", stored.JobNumber);

                    // A second open while the first holds the project's lock is refused.
                    Assert.Throws<ItemLockedException>(() => ProjectFactory.GetProject(test.Info, StorageEngine.SqlCe));
                }

                // Disposing the first open project releases its lock, so a fresh open now succeeds
                // and reads back the same id.
                using (var again = test.Open())
                {
                    Assert.Equal(test.Info.Id, again.Storage.GetProjectInfo().Id);
                }
            }
        }

        [Fact]
        public void FeaturesKeepAttributesAndLabelsAndFilterByAttribute()
        {
            using (var test = new TestProject("Features"))
            using (var project = test.Open())
            {
                var storage = project.Storage;
                var layer = TestProject.AddLayer(storage, "Valve");
                // Index i runs 0, 1, 2, placing the features at (1000,2000), (1001,2001) and
                // (1002,2002) with Depth 0, 10 and 20 and labels V0 to V2. ToList forces the lazy
                // Select to run now, so all three are stored before any query.
                var keys = new[] { "Open", "Closed", "Open" }.Select((state, i) =>
                {
                    // Key.Empty is passed for a new feature, and the key the storage assigns comes
                    // back from Add.
                    var feature = new SpatialFeature(layer, DataStorage.Key.Empty, new Point(1000 + i, 2000 + i));
                    var key = storage.Add(feature);
                    storage.Add(feature, new StringAttribute("State", state));
                    storage.Add(feature, new IntegerAttribute("Depth", 10 * i));
                    storage.Add(feature, new FeatureLabel { Text = "V" + i, Color = "#FF0000", FontSize = 10, Location = new Point(1000 + i, 2000 + i) });
                    return key;
                }).ToList();

                var second = storage.GetFeature(keys[1]);
                Assert.Equal(1001, ((Point)second.Geometry).X);
                Assert.Equal("Closed", storage.GetAttributeByName<StringAttribute>(keys[1], "State").Value);
                Assert.Equal(10, storage.GetAttributeByName<IntegerAttribute>(keys[1], "Depth").Value);
                Assert.Equal("V1", storage.GetFeatureLabel(keys[1]).Text);
                Assert.Equal(3, storage.GetFeatureCount(layer.LayerKey));

                // State is Open for indexes 0 and 2, so exactly those two keys must match. Both
                // sides are sorted by Id because the order of the filter's results is not
                // asserted.
                var open = storage.GetStringFilter("State", "Open", StringFilterComparison.IsExactly).GetMatchingObjectKeys(layer.LayerKey);
                Assert.Equal(new[] { keys[0], keys[2] }.OrderBy(k => k.Id), open.OrderBy(k => k.Id));
                // Depth >= 10 picks the values 10 and 20, which belong to the features at indexes
                // 1 and 2.
                var deep = storage.GetEqualityFilter("Depth", 10, EqualityFilterComparison.GreaterThanOrEqual).GetMatchingObjectKeys(layer.LayerKey);
                Assert.Equal(new[] { keys[1], keys[2] }.OrderBy(k => k.Id), deep.OrderBy(k => k.Id));

                // A removed feature drops out of its layer and of the filters.
                storage.Remove(second);
                Assert.Equal(new[] { keys[0], keys[2] }.OrderBy(k => k.Id), storage.GetFeatureListByType(layer.LayerKey).Select(f => f.Key).OrderBy(k => k.Id));
                Assert.Empty(storage.GetStringFilter("State", "Closed", StringFilterComparison.IsExactly).GetMatchingObjectKeys(layer.LayerKey));
            }
        }
    }
}
