/*
 * Carries the arguments for a feature change notification: the layer, the kind of change, and the
 * affected feature ids. An optional second id list is available through NewFids. Both constructors
 * store the caller's list references as given, so later changes to those lists show through the
 * properties.
 */
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public class FeaturesChangedEventArgs : EventArgs
    {
        private FeatureLayer m_featureLayer;
        private FeaturesChangedType m_type;
        private IList<int> m_fids;
        private IList<int> m_newFids;

        public FeaturesChangedEventArgs(FeatureLayer featureLayer, FeaturesChangedType type, IList<int> fids)
        {
           m_featureLayer = featureLayer;
           m_type = type;
           m_fids = fids;
        }

        /// <summary>
        /// Only this overload sets NewFids; when the three-argument constructor is used, NewFids
        /// stays null.
        /// </summary>
        public FeaturesChangedEventArgs(FeatureLayer featureLayer, FeaturesChangedType type,
            IList<int> fids, IList<int> newFids):this(featureLayer, type, fids)
        {
            m_newFids = newFids;
        }

        public FeatureLayer FeatureLayer
        {
            get { return m_featureLayer; }
        }

        public FeaturesChangedType FeaturesChangedType
        {
            get { return m_type; }
        }

        public IList<int> Fids
        {
            get { return m_fids; }
        }

        public IList<int> NewFids
        {
            get { return m_newFids; }
        }
    }
}
