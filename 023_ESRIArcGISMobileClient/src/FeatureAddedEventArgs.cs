/*
 * Declares event data for an added feature, built from an object ID and a feature layer name; the
 * getters return 0 and an empty string.
 */
using System;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile.Client
{
	public class FeatureAddedEventArgs : EventArgs
	{
		public FeatureAddedEventArgs (int objectId, string featureLayerName)
		{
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
