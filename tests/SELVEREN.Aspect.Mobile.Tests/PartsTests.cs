/*
 * Adds part types and user parts to the handheld catalog through their controllers, each with its
 * form attached as view, then checks the results in the catalog storage or walks the parts browser
 * down to one part. xunit builds a new instance for each test, so each test loads the catalog
 * manager again. AddPartType and AddPart dispose their forms at once. AddPart returns its
 * controller, so a test can read the key, type and category values it added.
 */
using System.Linq;
using Ninject;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M7: adding a part: a new part type and a user part in the handheld catalog, then the parts
    /// browser from part types through categories and values to the part.
    /// </summary>
    [Collection("Settings folder")]
    public class PartsTests
    {
        private readonly CatalogManager _catalogManager = MapScreen.LoadHandheldCatalog();

        private static void AddPartType(string name, string geometry)
        {
            var controller = new NewPartTypeController();
            using (var form = new NewPartTypeForm())
            {
                controller.View = form;
                // The geometry is given as text; the first test shows that "Line" is stored as
                // Polyline.
                controller.AddNewUserPartType(name, geometry);
            }
        }

        private static AddUserPartController AddPart(string partTypeName, string number, string description)
        {
            var controller = new AddUserPartController();
            using (var form = new AddUserPartForm())
            {
                controller.View = form;
                var partType = controller.GetUserPartTypes().Single(t => t.Name == partTypeName);
                // The part type is looked up by name among the controller's user part types;
                // Single throws if there is not exactly one match. The four text values given here
                // come back as the part's category values.
                controller.AddNewUserPart(partType, number, "Acme", description, "12");
            }
            return controller;
        }

        [Fact]
        public void NewPartTypeAndUserPartAreStoredInTheHandheldCatalog()
        {
            AddPartType("Valves", "Line");
            var added = AddPart("Valves", "V-100", "Gate valve");

            var storage = _catalogManager.CurrentCatalog.Storage;
            var partType = storage.GetPartType("Valves");
            Assert.Equal(ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polyline, partType.GeometryType);
            Assert.Equal("Valves", added.NewFeatureType.Name);
            Assert.NotNull(added.NewPartKey);
            // Both sides are sorted, so the order in which the catalog returns category values
            // does not matter.
            Assert.Equal(new[] { "Acme", "Gate valve", "V-100", "12" }.OrderBy(v => v),
                         added.NewPartCategoryValues.Select(v => v.Value).OrderBy(v => v));
        }

        [Fact]
        public void PartsBrowserLeadsFromPartTypesThroughCategoriesToThePart()
        {
            // A part type made on the handheld has no icon of its own: the browser shows icon 0.
            AddPartType("Valves", "Line");
            // Both parts go to Points, which AddPart finds among the existing user part types;
            // Valves is added but never browsed.
            AddPart("Points", "V-100", "Gate valve");
            AddPart("Points", "V-200", "Ball valve");

            using (var controller = new PartsBrowserController(new ObjectBrowser(_catalogManager)))
            using (var form = new PartsBrowserForm(Runner.NinjectKernel.Get<IconPackReader>()))
            {
                controller.View = form;
                var browser = controller.Browser;
                Assert.Equal(ObjectBrowserState.ObjectTypeMode, browser.State);
                // SelectItem takes an index into the list shown in the current state, so each
                // index is first looked up by name; each choice moves the browser one state on.
                controller.SelectItem(browser.PartTypes.ToList().FindIndex(t => t.Name == "Points"));
                Assert.Equal(ObjectBrowserState.CategoryMode, browser.State);

                controller.SelectItem(browser.MatchingCategories.ToList().FindIndex(c => c.CategoryName == "Description"));
                Assert.Equal(ObjectBrowserState.CategoryValueMode, browser.State);
                // Choosing Ball valve under Description narrows the parts to V-200 alone.
                controller.SelectItem(browser.MatchingCategoryValues.IndexOf("Ball valve"));

                // One part has that description: the browser lists it and a tap chooses it.
                Assert.Equal(ObjectBrowserState.ObjectMode, browser.State);
                Assert.Equal(1, browser.TotalMatchingParts);
                controller.SelectItem(0);
                Assert.NotNull(controller.SelectedFeature);
                Assert.Equal("Points", controller.CurrentFeatureType.Name);
                Assert.Contains(controller.SelectedPartCategoryValues, v => v.Value == "V-200");
            }
        }
    }
}
