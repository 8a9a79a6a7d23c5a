/*
 * Follows the default catalog from loading, through the object browser, to placing a chosen part
 * in a project with its attributes. The browser moves between states through SelectItem, whose
 * argument is an index into the list for the current state: catalogs, part types, categories,
 * category values, then parts. The scrubber turns the chosen catalog part and its values into a
 * new project feature type, a part and attribute tags. These are added to project storage with
 * each item's dependencies stored first.
 */
using System.Collections.Generic;
using System.Linq;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using Xunit;

namespace SELVEREN.Aspect.Tests
{
    public class CatalogTests
    {
        [Fact]
        public void DefaultCatalogIsBrowsedByCategoryAndPartCopiedIntoProject()
        {
            using (var catalog = new TestCatalog("Default"))
            using (var test = new TestProject("Copy target"))
            using (var project = test.Open())
            {
                // Fills the empty test catalog with the default data: the three valves and the
                // three selectable conditions checked next.
                new MasterCatalogDefaultLoader(catalog.Storage).LoadData();
                Assert.Equal(3, catalog.Storage.GetListOfParts("Valve").Count);
                Assert.Equal(new[] { "Good", "Fair", "Poor" }, catalog.Storage.GetSelectableValues("Valve", "Condition"));

                var browser = new ObjectBrowser(catalog.Manager);
                browser.Reset();
                // The browser does not always begin by asking for a catalog, so the test picks its
                // own catalog by Id only when it is asked.
                if (browser.State == ObjectBrowserState.DatabaseSelectionMode)
                {
                    browser.SelectItem(browser.AvailableCatalogs.ToList().FindIndex(c => c.Id == catalog.Info.Id));
                }
                Assert.Equal(ObjectBrowserState.ObjectTypeMode, browser.State);
                browser.SelectItem(browser.PartTypes.ToList().FindIndex(t => t.Name == "Valve"));

                Assert.Equal(ObjectBrowserState.CategoryMode, browser.State);
                Assert.Equal(new[] { "Manufacturer", "Model", "Size" }, browser.MatchingCategories.Select(c => c.CategoryName).OrderBy(n => n));
                browser.SelectItem(browser.MatchingCategories.ToList().FindIndex(c => c.CategoryName == "Manufacturer"));
                Assert.Equal(ObjectBrowserState.CategoryValueMode, browser.State);
                Assert.Equal(new[] { "Aquaflo", "Rainline" }, browser.MatchingCategoryValues.OrderBy(v => v));

                // Aquaflo makes one valve, so choosing it leads straight to that part.
                CatalogFeatureSelectedEventArgs selected = null;
                browser.PartSelected += (s, e) => selected = e;
                browser.SelectItem(browser.MatchingCategoryValues.IndexOf("Aquaflo"));
                // If several parts match, the browser lists them and the first one is taken.
                if (browser.State == ObjectBrowserState.ObjectMode)
                {
                    browser.SelectItem(0);
                }
                Assert.NotNull(selected);
                Assert.Contains(browser.SelectedPartCategoryValues, v => v.Value == "AV-200");

                var scrubber = new CatalogScrubber(project.Storage, catalog.Manager);
                var part = scrubber.GetProjectPart(browser.CurrentFeatureType);
                Assert.True(part.FeatureType.IsNew);
                // The symbol settings are copied from the catalog before the type, and the type is
                // pointed at the project copy's key.
                var symbol = catalog.Storage.GetSymbolSettings(browser.CurrentFeatureType.SymbolSettingsKey);
                project.Storage.Add(symbol);
                part.FeatureType.SymbolSettingsKey = symbol.Key;
                project.Storage.Add(part.FeatureType);
                part.Geometry = new ESRI.ArcGIS.Mobile.Geometries.Point(10, 20);
                // The part is stored after its type, and the returned key is used to read its
                // attributes back.
                var key = project.Storage.Add(part);
                // Tags come from the chosen category values and from the type's extra info fields;
                // each one is stored as an attribute of the part.
                var tags = scrubber.GetDataTags(browser.SelectedPartCategoryValues).Concat(scrubber.GetDataTags(browser.CurrentPartTypeAdditionalInfoFields)).ToList();
                foreach (var tag in tags)
                {
                    project.Storage.Add(part, tag);
                }

                var stored = project.Storage.GetAttributeListForFeature(key);
                // Category values become Category attributes, extra info fields become UserEntered
                // attributes that keep their data type, and selectable values become UserSelected
                // attributes.
                Assert.Equal("AV-200", ((StringAttribute)stored.Single(a => a.Name == "Model")).Value);
                Assert.Equal(AttributeType.Category, stored.Single(a => a.Name == "Model").AttributeType);
                Assert.Equal(AttributeDataType.Int, stored.Single(a => a.Name == "Depth").DataType);
                Assert.Equal(AttributeType.UserEntered, stored.Single(a => a.Name == "Depth").AttributeType);
                Assert.Equal(AttributeType.UserSelected, stored.Single(a => a.Name == "Condition").AttributeType);
            }
        }
    }
}
