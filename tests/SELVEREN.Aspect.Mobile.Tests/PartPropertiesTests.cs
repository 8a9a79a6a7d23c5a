/*
 * Builds the part properties form for a point part with three string attributes, then checks what
 * FillDictionaryFromInputControls returns after one edit. The controller gets the attributes and
 * the feature, and the form is then assigned as its view, which links the form back to the
 * controller. The form's private detail view is read by reflection so its text items can be found
 * by label.
 */
using System;
using System.Linq;
using System.Reflection;
using Resco.Controls.DetailView;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M9: the part attributes editor: editable attributes come back from the form with what was
    /// typed, read-only ones are shown but not returned, and the label is not offered.
    /// </summary>
    [Collection("Settings folder")]
    public class PartPropertiesTests
    {
        [Fact]
        public void EditorReturnsOnlyTheEditableAttributesWithTheirEditedValues()
        {
            var partType = new SpatialFeatureType("Points", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, Guid.NewGuid());
            var feature = new SpatialFeature(partType, Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(10, 20));
            var attributes = new FeatureAttribute[]
            {
                new StringAttribute("Notes", "old") { AttributeType = AttributeType.EditableString },
                new StringAttribute("Serial", "S-1") { AttributeType = AttributeType.ReadOnlyString },
                new StringAttribute("Label", "P1") { AttributeType = AttributeType.EditableString }
            };

            using (var form = new PartPropertiesForm())
            {
                var controller = new PartPropertiesController(attributes, feature, null) { View = form };
                Assert.Same(controller, form.Controller);
                // Item labels are the attribute names with a colon added.
                var items = ((DetailView)typeof(PartPropertiesForm).GetField("detailViewReqInfo", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)).Items;
                var notes = items.OfType<ItemTextBox>().Single(i => i.Label == "Notes:");
                var serial = items.OfType<ItemTextBox>().Single(i => i.Label == "Serial:");
                Assert.True(serial.ReadOnly);
                // Label is marked editable yet gets no item on the form.
                Assert.DoesNotContain(items.OfType<ItemTextBox>(), i => i.Label == "Label:");

                notes.Text = "valve replaced";
                var values = form.FillDictionaryFromInputControls();

                // Only Notes comes back: Serial is read-only and Label never had a control.
                Assert.Equal(new[] { "Notes" }, values.Keys);
                Assert.Equal("valve replaced", values["Notes"]);
            }
        }
    }
}
