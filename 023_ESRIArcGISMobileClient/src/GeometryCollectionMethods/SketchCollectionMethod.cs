namespace ESRI.ArcGIS.Mobile.Client.GeometryCollectionMethods
{
	/// <summary>
	/// Its start hook is empty, so no sketch session begins.
	/// </summary>
	public class SketchCollectionMethod : GeometryCollectionMethod
	{
		public SketchCollectionMethod()
		{
		}

		/// <summary>
		/// Called when the collection method is going to start
		/// </summary>
		protected override void OnStartGeometryCollection()
		{
		}
	}
}
