using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Represents a DecomposedExtent which is used for the download process. It contains information for which new features will be downloaded.
	/// </summary>
	public class DecomposedExtent
	{
        public DecomposedExtent() { }

		/// <summary>
		/// The amount of features contained in this extent.
		/// </summary>
		public int FeatureCount
		{
            set { ; }
		}

		/// <summary>
		/// The area covered by the extent.
		/// </summary>
		public Envelope Extent
		{
            set { ; }
		}
	}
}
