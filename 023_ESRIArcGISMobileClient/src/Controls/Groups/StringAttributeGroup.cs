using System;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Tasks.CollectFeatures;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    /// <summary>
    /// Specifies a group that collects string attributes
    /// </summary>
    public sealed class StringAttributeGroup : Group
    {
        /// <summary>
        /// Initializes a new instance of StringAttributeGroup with the specified initial string value
        /// </summary>
        /// <param name="caption">The group's caption</param>
        /// <param name="value">The group's initial string value</param>
        /// <param name="isMultiLine">True if the group is used for multiline entry</param>
        public StringAttributeGroup(string caption, string value, bool isMultiLine) { }

        /// <summary>
        /// Initializes a new instance of StringAttributeGroup with the specified initial string value
        /// </summary>
        /// <param name="caption">The group's caption</param>
        /// <param name="value">The group's initial string value</param>
        /// <param name="isMultiLine">True if the group is used for multiline entry</param>
        /// <param name="maxLength">Maximum character length of the string value</param>
        public StringAttributeGroup(string caption, string value, bool isMultiLine, int maxLength) { }

        /// <summary>
        /// Gets or sets the current string value
        /// </summary>
        public string StringValue { set { } }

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
