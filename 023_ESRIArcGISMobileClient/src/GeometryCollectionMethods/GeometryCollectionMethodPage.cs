/*
 * Declares a ListViewActionItemPage built for an owning Feature. It has a write-only Feature, a
 * static CreatingGeometryCollectionMethods event, and overrides for the default action, item
 * activation and action-item creation.
 */
using ESRI.ArcGIS.Mobile.Client.Pages;
using ESRI.ArcGIS.Mobile.Client.Controls;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Client.GeometryCollectionMethods
{
	public class GeometryCollectionMethodPage : ListViewActionItemPage
	{
		public GeometryCollectionMethodPage(Feature owningFeature)
		{
		}

		public Feature Feature
		{
			set{}
        }

		/// <summary>
		/// Static, so a handler added here applies to every page instance, not one.
		/// </summary>
		public static event ActionItemEventHandler<ListViewActionItem> CreatingGeometryCollectionMethods;

		protected internal override void DoDefaultAction()
		{
		}

		protected override void OnItemActivated(ExtendedListViewItem item)
		{
		}

		protected override void OnCreatingActionItems()
		{
		}

		protected override void Dispose(bool disposing)
		{
			// Forwards disposal to the base page.
			base.Dispose(disposing);
		}
	}
}
