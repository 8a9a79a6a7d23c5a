using System.Security.Permissions;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices {
	/// <summary>
	/// Provides access to instances of a class returned by the FeatureLayerService.Decompose method.
	/// </summary>
	public class DecomposedExtent {
		private int m_featureCount;
		private Envelope m_extent;

		/// <summary>
		/// Only code in this assembly creates instances, and the private setters keep both values
		/// fixed afterwards.
		/// </summary>
		internal DecomposedExtent(int featureCount, Envelope extent)
		{
			this.FeatureCount = featureCount;
			this.Extent = extent;
		}
		/// <summary>
		/// Gets the number of features in the specified database at the current window extent.
		/// </summary>
		public int FeatureCount {
			get {
				return m_featureCount;
			}
			private set {
				m_featureCount = value;
			}
		}

		/// <summary>
		/// Gets an envelope corresponding to the current window bounds. This is aligned with the tile 
		/// boundaries and saved view bounds if any.
		/// </summary>
		public Envelope Extent {
			get {
				return m_extent;
			}
			private set {
				m_extent = value;
			}
		}
	}
}
