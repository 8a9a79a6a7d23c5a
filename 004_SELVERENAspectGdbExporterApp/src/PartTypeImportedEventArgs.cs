/*
 * Event data carrying one imported feature type, set in the constructor and read-only afterwards.
 */
using System;
using System.Windows.Forms;
using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public class PartTypeImportedEventArgs : EventArgs
    {
        public SpatialFeatureType PartType { get; private set; }

        public PartTypeImportedEventArgs(SpatialFeatureType partType)
        {
            PartType = partType;
        }
    }
}
