/*
 * Menu item that carries the layer and the part key it selects.
 */
#region

using System.Windows.Forms;
using SELVEREN.Aspect.DataStorage;

#endregion

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
	public class SelectablePartMenuItem : MenuItem
	{
		public FeatureLayer FeatureLayer { get; set; }

		public Key PartKey { get; set; }
	}
}
