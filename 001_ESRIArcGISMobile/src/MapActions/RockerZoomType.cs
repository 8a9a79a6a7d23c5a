/*
 * Public enum for a rocker zoom direction, with None as the zero default.
 */
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;


namespace ESRI.ArcGIS.Mobile.MapActions
{
	#region RockerZoomType

	public enum RockerZoomType
	{
		None,
		ZoomIn,
		ZoomOut,
	}

	#endregion
}
