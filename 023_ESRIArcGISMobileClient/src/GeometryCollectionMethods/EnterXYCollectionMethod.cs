using ESRI.ArcGIS.Mobile.Client.Controls;

namespace ESRI.ArcGIS.Mobile.Client.GeometryCollectionMethods
{
	public class EnterXYCollectionMethod : GeometryCollectionMethod
	{
		/// <summary>
		/// Starting collection does nothing because the hook below is empty.
		/// </summary>
		public EnterXYCollectionMethod()
		{
		}

		public event ActionItemEventHandler<ListViewActionItem> CreatingGeometryOptions;

		/// <summary>
		/// Called when the collection method is going to start
		/// </summary>
		protected override void OnStartGeometryCollection()
		{
		}
	}
}
