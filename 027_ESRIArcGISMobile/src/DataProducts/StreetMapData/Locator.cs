namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
	/// <summary>
	/// Represents a single Locator. Multiple locators are available as part of a StreetMapData Catalog.
	/// </summary>
	public class Locator
	{
	    /// <summary>
	    /// A single locator within a StreetMapData catalog.
	    /// </summary>
	    public Locator(){}	    

		public string Name
        {
            set { ;}
        }

		public void Reset() {  }

		/// <summary>
		/// The public Dispose is paired with a virtual Dispose(bool) that subclasses can extend.
		/// </summary>
		public void Dispose() {  }
		protected virtual void Dispose(bool disposing) {  }
	}
}
