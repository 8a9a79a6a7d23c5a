using System;
using ESRI.ArcGIS.Mobile.Client.Controls.Groups;

namespace ESRI.ArcGIS.Mobile.Client
{
    /// <summary>
    /// A type derived from EventArgs that encapsulates the modifications made with an EditAttributesDialog.
    /// </summary>
    public class FeatureModifedEventArgs : EventArgs
    { 
        /// <summary>
        /// Initializes an instance of FeatureModifiedEventArgs
        /// </summary>
        /// <param name="row">The modified row</param>
        public FeatureModifedEventArgs(ESRI.ArcGIS.Mobile.MobileServices.FeatureDataRow row)
		{
		}

		/// <summary>
		/// The ID and layer name are dropped. The getters return 0 and "" regardless.
		/// </summary>
		public FeatureModifedEventArgs(int objectId, string featureLayerName)
		{
		}

		public ESRI.ArcGIS.Mobile.MobileServices.FeatureDataRow DataRow
		{
			get
			{
				// Always null, even when the row constructor was used.
				return null;
			}
		}

		public int ObjectId
		{
			get 
			{
				return 0;
			}
		}

		public string FeatureLayerName
		{
			get
			{
				return "";
			}
		}
	}
}
