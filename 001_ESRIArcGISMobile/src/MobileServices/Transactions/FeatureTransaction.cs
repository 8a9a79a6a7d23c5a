/*
 * Transaction base whose layer is viewed as a FeatureLayer; it is null for other layer types.
 */
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices.Transactions
{
	internal abstract class FeatureTransaction : Transaction
	{
		protected FeatureTransaction(FeatureLayer layer)
			: base(layer)
		{
		}

		public FeatureLayer FeatureLayer
		{
			get { return this.Layer as FeatureLayer; }
		}
	}
}
