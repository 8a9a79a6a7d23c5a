using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client.GeometryCollectionMethods
{
	public class GpsStreamingCollectionMethod : GeometryCollectionMethod
	{
		public GpsStreamingCollectionMethod()
		{
		}

		/// <summary>
		/// Declared only. Nothing here raises it.
		/// </summary>
		public event ActionItemEventHandler<ListViewActionItem> CreatingGeometryOptions;

		/// <summary>
		/// Called when the collection method is going to start
		/// </summary>
		protected override void OnStartGeometryCollection()
		{
		}
	}
}
