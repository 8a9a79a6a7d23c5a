namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
	/// <summary>
	/// Represents the results from a Locator.
	/// </summary>
	public class LocatorResult
	{
		public LocatorResult(){}

		public string ResultString
		{
            set {;}
		}

		public LocationType LocationType
		{
			set{ ;}
		}

		public void Dispose() {  }
		protected virtual void Dispose(bool disposing) {  }
	}
}
