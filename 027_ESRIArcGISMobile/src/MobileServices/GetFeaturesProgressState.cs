/*
 * Progress data for a feature request: a step count and an extent. TotalSteps returns 0 here.
 */
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public class GetFeaturesProgressState : RequestProgressState
    {
		public int TotalSteps
		{
			get { return 0; }
		}

        public int CurrentStep
        {
            set {  }
        }

        public Envelope Extent
        {
            set {  }
        }
    }
}
