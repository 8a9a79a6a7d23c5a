using System;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Tasks.CollectFeatures;

namespace ESRI.ArcGIS.Mobile.Client.Controls.Groups
{
    /// <summary>
    /// Specifies a group that collects date attributes
    /// </summary>
    public sealed class DateAttributeGroup : Group
    {
        /// <summary>
        /// Initializes a new instance of DateAttributeGroup
        /// </summary>
        /// <param name="caption">The group's caption</param>
        /// <param name="value">The group's initial date-time value</param>
        public DateAttributeGroup(string caption, DateTime value) { }

        /// <summary>
        /// Gets or sets the current date-time value
        /// </summary>
        public DateTime DateTimeValue { set { } }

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
