/*
 * Declares a page that overrides OnLoad and forwards disposal to the base page.
 */
using System;
using ESRI.ArcGIS.Mobile.Client.Controls;
using ESRI.ArcGIS.Mobile.Client.Controls.Groups;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.ViewMap
{
	public class IdentifyResultsPage : Page
	{
		protected override void OnLoad(EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			// Passes the same disposing flag on to the base page.
			base.Dispose(disposing);
		}
	}
}
