/*
 * Declares a search results page that overrides load, the left soft key and disposal, and adds a
 * public BrowseOnMap method.
 */
using System;
using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.SearchFeatures
{
	public class SearchResultsPage : Page
	{
		protected override void OnLoad(EventArgs e)
		{
		}

		protected override void LeftSoftKeyClick(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			// Forwards disposal to the base page.
			base.Dispose(disposing);
		}

		public void BrowseOnMap()
		{
		}
	}
}
