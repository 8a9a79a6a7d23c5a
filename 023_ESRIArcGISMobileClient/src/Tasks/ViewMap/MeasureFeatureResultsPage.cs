/*
 * Declares a page that overrides OnLoad and forwards disposal to the base page.
 */
using System;
using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client.Tasks.ViewMap
{
	public class MeasureFeatureResultsPage : Page
	{
		protected override void OnLoad(EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}
	}
}
