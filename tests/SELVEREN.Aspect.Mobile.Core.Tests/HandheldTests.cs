/*
 * Runs the mobile core against real SqlCe projects and catalogs in the active shared folders. It
 * creates a catalog and a project and copies a catalog part into the project. It also checks area
 * and perimeter against geodesic values, attribute search and filters, layers with the same name,
 * project locking, photo attributes, preferences and icon pack lookup. Each test that makes a
 * folder or temporary file deletes it in finally, whether it passed or not.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Serialization;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Core.Tests
{
    /// <summary>
    /// The tests that use the reserved handheld catalog ID create and delete the same catalog
    /// folder, so they must not run at the same time.
    /// </summary>
    public class HandheldTests
    {
        [Fact]
        public void FirstRunCustomCatalogFeedsAPartIntoANewProject()
        {
            // The reserved ID fixes the catalog's folder, and the manager's filter below limits it
            // to this one catalog.
            var catalogInfo = new CatalogInfo(ReservedGuids.HandheldPartsCatalog) { Name = "Custom Catalog", CreatedBy = "Aspect" };
            var catalogDirectory = Path.Combine(Locations.ActiveCatalogsDirectory, catalogInfo.Id.ToString());
            var projectInfo = new ProjectInfo(Guid.NewGuid()) { Name = "Handheld", CreatedBy = "tester", Location = "Yard" };
            var projectDirectory = Path.Combine(Locations.ActiveProjectDirectory, projectInfo.Id.ToString());
            try
            {
                // The catalog and the project are both created on disk before the manager and the
                // project are opened.
                CatalogFactory.CreateCatalog(catalogInfo, StorageEngine.SqlCe);
                ProjectFactory.CreateProject(projectInfo, StorageEngine.SqlCe);
                using (var catalogs = new CatalogManager { CatalogFilter = c => c.Id.Equals(ReservedGuids.HandheldPartsCatalog) })
                using (var project = ProjectFactory.GetProject(projectInfo, StorageEngine.SqlCe))
                {
                    // The manager is refreshed first, so the new catalog is in the list that the
                    // next calls look up.
                    catalogs.RefreshCatalogs();
                    Assert.True(catalogs.HasExistingCatalog(ReservedGuids.HandheldPartsCatalog));
                    catalogs.LoadPartCatalog(ReservedGuids.HandheldPartsCatalog);
                    // The default loader fills the new catalog's storage, giving the Lines part
                    // type checked next.
                    new CustomCatalogDefaultLoader(catalogs.CurrentCatalog.Storage).LoadData();
                    var lines = catalogs.CurrentCatalog.Storage.GetPartType("Lines");
                    Assert.Equal(GeometryType.Polyline, lines.GeometryType);

                    project.Open();
                    // The scrubber builds a project part from the catalog's part type. Its symbol
                    // is added first, then the feature type with that symbol's key, and then the
                    // part itself.
                    var scrubber = new CatalogScrubber(project.Storage, catalogs);
                    var part = scrubber.GetProjectPart(lines);
                    var symbol = catalogs.CurrentCatalog.Storage.GetSymbolSettings(lines.SymbolSettingsKey);
                    Assert.Equal("#FF0000", symbol.Fill);
                    project.Storage.Add(symbol);
                    part.FeatureType.SymbolSettingsKey = symbol.Key;
                    project.Storage.Add(part.FeatureType);
                    // A line from (0,0) to (30,40) has length √(30² + 40²) = 50, which is checked
                    // to six decimals below.
                    part.Geometry = new Polyline(new CoordinateCollection { new Coordinate(0, 0), new Coordinate(30, 40) });
                    var key = project.Storage.Add(part);

                    var stored = project.Storage.GetFeature(key);
                    Assert.Equal("Lines", stored.FeatureType.Name);
                    Assert.Equal(50, ((Polyline)stored.Geometry).Length, 6);
                }
            }
            finally
            {
                // Only folders that exist are deleted, so a failure before creation doesn't throw
                // a second error here.
                foreach (var directory in new[] { catalogDirectory, projectDirectory }.Where(Directory.Exists))
                {
                    Directory.Delete(directory, true);
                }
            }
        }

        [Fact]
        public void AreaAndPerimeterOfAPartAwayFromTheFactorsLatitudeMatchTheGeodesicOnes()
        {
            // A square of 0.01 degree at 46.8 N, in the map's Web Mercator coordinates.
            var web = SpatialReference.Create(102100);
            // Coordinates are given as longitude, then latitude.
            var low = web.FromWgs84(new Coordinate(-71.2, 46.8));
            var high = web.FromWgs84(new Coordinate(-71.19, 46.81));
            // The ring lists the four corners in order and ends at its start.
            var square = new Polygon(new CoordinateCollection { low, new Coordinate(low.X, high.Y), high, new Coordinate(high.X, low.Y), low });

            // Both ratios must lie within 1%. Raw Web Mercator lengths at 46.8 N run about 1/cos
            // 46.8° ≈ 1.46 times the true length, and areas about 2.1 times.
            Assert.InRange(square.GetArea(MeasureUnit.Meters) / web.GeodesicArea(square), 0.99, 1.01);
            Assert.InRange(square.GetPerimeter(MeasureUnit.Meters) / web.GeodesicPerimeter(square), 0.99, 1.01);
        }

        [Fact]
        public void CatalogSearchAmongGivenPartsSkipsAPartWithoutTheValue()
        {
            var catalogInfo = new CatalogInfo(ReservedGuids.HandheldPartsCatalog) { Name = "Custom Catalog", CreatedBy = "Aspect" };
            var catalogDirectory = Path.Combine(Locations.ActiveCatalogsDirectory, catalogInfo.Id.ToString());
            try
            {
                CatalogFactory.CreateCatalog(catalogInfo, StorageEngine.SqlCe);
                using (var catalogs = new CatalogManager { CatalogFilter = c => c.Id.Equals(ReservedGuids.HandheldPartsCatalog) })
                {
                    catalogs.RefreshCatalogs();
                    catalogs.LoadPartCatalog(ReservedGuids.HandheldPartsCatalog);
                    var storage = catalogs.CurrentCatalog.Storage;
                    new CustomCatalogDefaultLoader(storage).LoadData();
                    var points = storage.GetPartType("Points");
                    // The keys passed to the search are read only after the parts have been added
                    // to storage.
                    var withoutValue = new CatalogFeature(points, Key.Empty);
                    var withValue = new CatalogFeature(points, Key.Empty);
                    storage.Add(withoutValue);
                    storage.Add(withValue);
                    // The attribute key pairs the attribute name with the part type name.
                    var description = new CatalogAttributeKey("Description", "Points");
                    storage.Add(new CatalogAttributeValue(description, withValue.Key, "Valve"));

                    // The search covers only the given keys, and the part with no Description
                    // value is left out rather than matched.
                    var matches = storage.GetMatchingParts(description, "Valve", new[] { withoutValue.Key, withValue.Key });
                    Assert.Equal(new[] { withValue.Key }, matches);
                }
            }
            finally
            {
                if (Directory.Exists(catalogDirectory))
                {
                    Directory.Delete(catalogDirectory, true);
                }
            }
        }

        [Fact]
        public void ALayerNameInTwoCatalogsKeepsEachCatalogsLayerAndFilters()
        {
            var projectInfo = new ProjectInfo(Guid.NewGuid()) { Name = "TwoCatalogs", CreatedBy = "tester" };
            var projectDirectory = Path.Combine(Locations.ActiveProjectDirectory, projectInfo.Id.ToString());
            try
            {
                ProjectFactory.CreateProject(projectInfo, StorageEngine.SqlCe);
                using (var project = ProjectFactory.GetProject(projectInfo, StorageEngine.SqlCe))
                {
                    project.Open();
                    var symbol = Symbology.SymbolSettings.New();
                    project.Storage.Add(symbol);
                    // The two Pipes layers differ in geometry and in the GUID given third, so
                    // storage must tell them apart by more than the name.
                    var first = new SpatialFeatureType("Pipes", GeometryType.Point, new Guid("00000000-0000-0000-0000-000000000001")) { SymbolSettingsKey = symbol.Key };
                    var second = new SpatialFeatureType("Pipes", GeometryType.Polyline, new Guid("00000000-0000-0000-0000-000000000002")) { SymbolSettingsKey = symbol.Key };
                    project.Storage.Add(first);
                    project.Storage.Add(second);
                    var feature = new SpatialFeature(second, Key.Empty, new Polyline(new CoordinateCollection { new Coordinate(0, 0), new Coordinate(30, 40) }));
                    var key = project.Storage.Add(feature);
                    // Material=Clay is stored on the feature for the filter below.
                    project.Storage.Add(feature, new StringAttribute("Material", "Clay"));

                    // Reading the feature back gives the polyline layer, not the first Pipes
                    // layer.
                    Assert.Equal(GeometryType.Polyline, project.Storage.GetFeature(key).FeatureType.GeometryType);

                    // A group with no filters sets no restriction on the other filters.
                    var filter = new AttributeMultiFilter(FilterCombinationType.And);
                    filter.AddFilter(project.Storage.GetStringFilter("Material", "Clay", StringFilterComparison.IsExactly));
                    filter.AddFilter(new AttributeMultiFilter(FilterCombinationType.Or));
                    // Matching on the second layer's key returns only the Clay feature.
                    Assert.Equal(new[] { key }, filter.GetMatchingObjectKeys(second.LayerKey));

                    // Removing the second feature type drops its layer and leaves the first layer
                    // in place.
                    project.Storage.Remove(second);
                    Assert.Null(project.Storage.GetFeatureLayer(second.LayerKey));
                    Assert.NotNull(project.Storage.GetFeatureLayer(first.LayerKey));
                }
            }
            finally
            {
                if (Directory.Exists(projectDirectory))
                {
                    Directory.Delete(projectDirectory, true);
                }
            }
        }

        [Fact]
        public void ASecondOpenOfAnOpenProjectIsRefused()
        {
            var projectInfo = new ProjectInfo(Guid.NewGuid()) { Name = "Locked", CreatedBy = "tester" };
            try
            {
                ProjectFactory.CreateProject(projectInfo, StorageEngine.SqlCe);
                // The first open is held until the using block ends, and a second GetProject on
                // the same info inside it must throw ItemLockedException.
                using (ProjectFactory.GetProject(projectInfo, StorageEngine.SqlCe))
                {
                    Assert.Throws<ItemLockedException>(() => ProjectFactory.GetProject(projectInfo, StorageEngine.SqlCe));
                }
            }
            finally
            {
                // The project folder is deleted after the using block has released the open
                // project.
                Directory.Delete(Path.Combine(Locations.ActiveProjectDirectory, projectInfo.Id.ToString()), true);
            }
        }

        [Fact]
        public void PhotoKeepsItsSizeThroughTheProjectAndGivesAThumbnail()
        {
            var photo = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jpg");
            using (var bitmap = new Bitmap(200, 100))
            {
                // A blank 200×100 bitmap saved as JPEG serves as the photo.
                bitmap.Save(photo, ImageFormat.Jpeg);
            }
            var projectInfo = new ProjectInfo(Guid.NewGuid()) { Name = "Photos", CreatedBy = "tester" };
            var projectDirectory = Path.Combine(Locations.ActiveProjectDirectory, projectInfo.Id.ToString());
            try
            {
                ProjectFactory.CreateProject(projectInfo, StorageEngine.SqlCe);
                using (var project = ProjectFactory.GetProject(projectInfo, StorageEngine.SqlCe))
                {
                    project.Open();
                    var symbol = Symbology.SymbolSettings.New();
                    project.Storage.Add(symbol);
                    // The layer takes the reserved handheld catalog ID as its catalog GUID.
                    var layer = new SpatialFeatureType("Points", GeometryType.Point, ReservedGuids.HandheldPartsCatalog) { SymbolSettingsKey = symbol.Key };
                    project.Storage.Add(layer);
                    var feature = new SpatialFeature(layer, Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(1, 1));
                    var key = project.Storage.Add(feature);
                    // The attribute is disposed once it has been added, so the size checks after
                    // this read a separately loaded copy.
                    using (var image = new JpegImageAttribute("Photo 1", photo) { AttributeType = AttributeType.Photo })
                    {
                        Assert.Equal(200, image.Width);
                        Assert.Equal(100, image.Height);
                        project.Storage.Add(feature, image);
                    }

                    using (var stored = project.Storage.GetAttributeByName<JpegImageAttribute>(key, "Photo 1"))
                    {
                        Assert.Equal(AttributeType.Photo, stored.AttributeType);
                        Assert.Equal(200, stored.Width);
                        // A 40×40 box holds the 2:1 image at a width of 40 and a height of 40 ×
                        // 100 / 200 = 20.
                        using (var thumbnail = stored.GetThumbnail(new Size(40, 40)))
                        {
                            Assert.Equal(new Size(40, 20), thumbnail.Size);
                        }
                    }
                }
            }
            finally
            {
                File.Delete(photo);
                if (Directory.Exists(projectDirectory))
                {
                    Directory.Delete(projectDirectory, true);
                }
            }
        }

        [Fact]
        public void PreferencesKeepGpsAndCollectionSettingsAndReadOlderNamespaces()
        {
            var file = Path.GetTempFileName();
            try
            {
                // Each value set next differs from its default, so the reload shows that it was
                // kept.
                var preferences = Preferences.Default;
                Assert.Equal(GpsBaudRate.BaudRate4800, preferences.GpsConnectionSettings.BaudRate);
                preferences.GpsConnectionSettings.PortName = "COM5";
                preferences.GpsConnectionSettings.BaudRate = GpsBaudRate.BaudRate9600;
                preferences.GeometryCollectionSettings.Style = GeometryCollectionStyle.Distance;
                preferences.GeometryCollectionSettings.NumberOfPointsToAverage = 7;
                var serializer = new XmlSerializer<Preferences>();
                preferences.Serialize(serializer, file);

                // A file written under older namespace addresses is rewritten to the current ones.
                var text = File.ReadAllText(file)
                    .Replace(Namespaces.PREFERENCES, "http://old.example/aspect/preferences")
                    .Replace(Namespaces.GPS_CONNECTION_SETTINGS, "http://old.example/aspect/gpsconnectionsettings");
                File.WriteAllText(file, text);
                // Sanitize rewrites the file in place before it is read back, and all four changed
                // values must survive.
                Preferences.Sanitize(file);
                var loaded = serializer.Deserialize(file);

                Assert.Equal("COM5", loaded.GpsConnectionSettings.PortName);
                Assert.Equal(GpsBaudRate.BaudRate9600, loaded.GpsConnectionSettings.BaudRate);
                Assert.Equal(GeometryCollectionStyle.Distance, loaded.GeometryCollectionSettings.Style);
                Assert.Equal(7, loaded.GeometryCollectionSettings.NumberOfPointsToAverage);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void IconSearchGivesTheIndexOfThe10x10MapIconAndNotOfAnotherFolder()
        {
            var file = Path.GetTempFileName();
            try
            {
                using (var zip = new Ionic.Zip.ZipFile())
                {
                    // Both entries are named for valve, in different folders. The expected 12 is
                    // the prefix of the MapIcons/10x10 entry, and the browser icon's 147 must be
                    // passed over.
                    zip.AddEntry("MapIcons/10x10/12-valve.jpg", new byte[1]);
                    zip.AddEntry("PartBrowserIcons/48x48/147-valve.jpg", new byte[1]);
                    zip.Save(file);
                }

                using (var reader = new IconPackReader(file))
                {
                    // The icon index is the number that prefixes the map icon's file name.
                    Assert.Equal(12, reader.TryGetIconIndex("valve"));
                }
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
