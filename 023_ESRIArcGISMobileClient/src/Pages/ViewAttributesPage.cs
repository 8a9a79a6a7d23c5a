/*
 * Declares a page for one Feature with a flag for a radius group, a static CreatingViewGroups
 * event, and a virtual hook that takes a FeatureDataReader and a Group<DataColumn>.
 */
using System;
using ESRI.ArcGIS.Mobile.Client.Controls;
using ESRI.ArcGIS.Mobile.Client.Controls.Groups;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Data;
using ESRI.ArcGIS.Mobile.MobileServices;
using System.Data;

namespace ESRI.ArcGIS.Mobile.Client.Pages
{
    public class ViewAttributesPage : Page
    {
		public ViewAttributesPage(Feature feature, bool showRadiusGroup)
		{
        }

		/// <summary>
		/// Static with custom accessors, so a subscription applies to every page instance.
		/// </summary>
		public static event EventHandler<CreatingViewGroupsEventArgs> CreatingViewGroups
		{
			add
			{
			}
			remove
			{
			}
        }

		protected override void OnLoad(EventArgs e)
		{
	     }

		protected virtual void CreateGroupAttributes(FeatureDataReader featureDataReader, Group<DataColumn> g)
		{
		}

		protected override void RightSoftKeyClick(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			// Forwards disposal to the base page.
			base.Dispose(disposing);
		}
    }
}
