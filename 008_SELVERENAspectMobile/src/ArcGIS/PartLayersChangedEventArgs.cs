/*
 * Carries, as event data, the FeatureLayer whose part layers changed; the layer is set once in the
 * constructor and is read-only afterwards.
 */
using System;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class PartLayersChangedEventArgs : EventArgs
    {
        #region Constructors

        public PartLayersChangedEventArgs(FeatureLayer featureLayer)
        {
            FeatureLayer = featureLayer;
        }

        #endregion

        #region Properties

        public FeatureLayer FeatureLayer { get; private set; }

        #endregion
    }
}
