/*
 * Public enum for the geometry a selection is made with: an envelope, a point or a polygon.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.Sketch;


namespace ESRI.ArcGIS.Mobile
{
	#region SelectionType

	public enum SelectionType
	{
		Envelope = 0,
		Point = 1,
		Polygon = 2,
	}

	#endregion
}
