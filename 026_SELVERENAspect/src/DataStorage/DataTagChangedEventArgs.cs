/*
 * Carries the details of a change to a feature attribute in a layer: the constructor fills the
 * layer key, the attribute and the kind of change, and outside code can only read them afterward.
 */
using System;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.DataStorage
{
    public class DataTagChangedEventArgs : EventArgs
    {
        public DataTagChangedEventArgs(LayerKey layerKey, FeatureAttribute attribute, DataChangeType dataChangeType)
        {
            LayerKey = layerKey;
            FeatureAttribute = attribute;
            DataChangeType = dataChangeType;
        }

        public DataChangeType DataChangeType { get; private set; }
        public FeatureAttribute FeatureAttribute { get; private set; }
        public LayerKey LayerKey { get; private set; }
    }
}
