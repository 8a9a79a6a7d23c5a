/*
 * Event data carrying an imported feature and its feature type, both set once in the constructor
 * and read-only to handlers.
 */
using System;
using System.Windows.Forms;
using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public class ImportedProjectPartArgs : EventArgs
    {
        public SpatialFeatureType PartType { get; private set; }
        public SpatialFeature Part { get; private set; }

        public ImportedProjectPartArgs(
            SpatialFeatureType partType,
            SpatialFeature part)
        {
            PartType = partType;
            Part = part;
        }
    }
}
