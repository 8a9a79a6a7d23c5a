/*
 * Event data for a change to a feature label, carrying the affected label and the kind of change.
 * Both are set once in the constructor and read-only afterwards.
 */
using System;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features
{
    public class FeatureLabelChangedEventArgs : EventArgs
    {
        public FeatureLabelChangedEventArgs(FeatureLabel featureLabel, DataChangeType dataChangeType)
        {
            FeatureLabel = featureLabel;
            ChangeType = dataChangeType;
        }

        public DataChangeType ChangeType { get; private set; }

        public FeatureLabel FeatureLabel { get; private set; }
    }
}
