/*
 * Checks the attribute picker's limit of six selections and its reset, building it directly from
 * name and selected pairs, without the program or the UI thread.
 */
using System.Collections.Generic;
using System.Linq;
using SELVEREN.Aspect.Desktop.ViewModels;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The report's attribute list (the columns of its parts list): at most six selected.
    /// </summary>
    public class ReportAttributesTests
    {
        private static KeyValuePair<string, bool> Attribute(string name, bool selected)
        {
            return new KeyValuePair<string, bool>(name, selected);
        }

        [Fact]
        public void With_six_attributes_selected_from_the_start_the_others_cannot_be_selected()
        {
            var names = new[] { "A", "B", "C", "D", "E", "F" }.Select(name => Attribute(name, true)).Concat(new[] { Attribute("G", false) });
            var attributes = new SelectScheduleAttributesViewModel(names);

            // With six already selected, an unselected attribute is disabled while the selected
            // ones stay enabled.
            Assert.False(attributes.Attributes.Single(attribute => attribute.Name == "G").Enabled);
            Assert.True(attributes.Attributes.Single(attribute => attribute.Name == "A").Enabled);
        }

        [Fact]
        public void A_selected_attribute_listed_again_is_no_longer_selected_once_deselected()
        {
            var attributes = new SelectScheduleAttributesViewModel(new[] { Attribute("Owner", true), Attribute("Height", false) });
            // Reset with the same attribute still marked selected; clearing it afterwards must
            // leave nothing selected.
            attributes.ResetAttributes(new[] { Attribute("Owner", true) });

            attributes.Attributes.Single(attribute => attribute.Name == "Owner").Selected = false;

            Assert.Empty(attributes.GetSelectedAttributes());
        }
    }
}
