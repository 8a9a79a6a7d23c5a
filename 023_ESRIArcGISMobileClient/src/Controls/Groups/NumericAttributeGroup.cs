using System;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Tasks.CollectFeatures;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    /// <summary>
    /// Specifies a group that collects numeric attributes
    /// </summary>
    public sealed class NumericAttributeGroup : Group
    {
        /// <summary>
        /// Initializes a new instance of NumericAttributeGroup that allows all numbers to be entered
        /// </summary>
        /// <param name="caption">The group's caption</param>
        /// <param name="value">The group's initial double value</param>
        /// <param name="useCommas">
        /// The determines if commas are to be used when parsing the input to the group, for displays in certain languages like French and Spanish. 
        /// If true, valid input will include commas as decimal demarcators.  If false, commas are invalid inputs.  If unsure, set to false.
        /// </param>
        public NumericAttributeGroup(string caption, double value, bool useCommas) { }

        /// <summary>
        /// Initializes a new instance of NumericAttributeGroup that allows numbers within the specified range to be entered
        /// </summary>
        /// <param name="caption">The group's caption</param>
        /// <param name="value">The group's initial double value</param>
        /// <param name="minimum">The group's minimum double value</param>
        /// <param name="maximum">The group's maximum double value</param>
        /// <param name="useCommas">
        /// The determines if commas are to be used when parsing the input to the group, for displays in certain languages like French and Spanish. 
        /// If true, valid input will include commas as decimal demarcators.  If false, commas are invalid inputs.  If unsure, set to false.
        /// </param>
        public NumericAttributeGroup(string caption, double value, double minimum, double maximum, bool useCommas) { }

        /// <summary>
        /// Gets or sets the current double value
        /// </summary>
        public double DoubleValue { set { } }

        /// <summary>
        /// Occurs when the group's value has changed
        /// </summary>
        public event EventHandler ValueChanged;

        /// <summary>
        /// Called when the group has been clicked by the user
        /// </summary>
        protected override void OnClicked() { }
    }
}
