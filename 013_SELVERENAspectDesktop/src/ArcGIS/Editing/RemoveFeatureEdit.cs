/*
 * Removes one spatial feature from its map layer as an undoable edit. The constructor snapshots
 * the feature's geometry and its label's position as clones, so undo can put both back.
 * ExecuteEdit and UndoEdit change only the layer, while CommitExecuted and CommitUndone change
 * only project storage. EditException is a plain exception type with the standard constructor set,
 * including the serialization one.
 */
using System;
using System.Runtime.Serialization;
using ESRI.ArcGIS.Client.Geometry;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    public class RemoveFeatureEdit : Edit
    {
        private readonly SpatialFeatureGraphic _feature;
        private readonly SpatialFeatureLayer _layer;
        private readonly IProjectStorage _projectStorage;
        private readonly Geometry _undoGeometry;
        private readonly Geometry _undoLabelPosition;

        public RemoveFeatureEdit(IProjectStorage projectStorage, SpatialFeatureLayer layer, SpatialFeatureGraphic feature)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }

            if (layer == null)
            {
                throw new ArgumentNullException("layer");
            }

            if (feature == null)
            {
                throw new ArgumentNullException("feature");
            }

            _projectStorage = projectStorage;
            _layer = layer;
            _feature = feature;
            // Both snapshots are clones, so later changes to the live graphic or label do not
            // alter what undo restores.
            _undoGeometry = Geometry.Clone(feature.Geometry);
            LabelGraphic label = layer.LabelsLayer.FindGraphic(feature.SpatialFeature.Key);
            _undoLabelPosition = Geometry.Clone(label.Geometry);
        }

        public Key FeatureKey
        {
            get { return _feature.SpatialFeature.Key; }
        }

        protected override void CommitExecuted()
        {
            _projectStorage.Remove((_feature.SpatialFeature));
        }

        protected override void CommitUndone()
        {
            _projectStorage.Add(_feature.SpatialFeature);
        }

        protected override void ExecuteEdit()
        {
            _layer.RemoveFeature(_feature.SpatialFeature.Key);
        }

        protected override void UndoEdit()
        {
            // The snapshot is cloned again rather than handed over, so it stays unchanged across
            // repeated undo and redo cycles.
            _feature.Geometry = Geometry.Clone(_undoGeometry);
            _layer.AddFeature(_feature);
            // The label is looked up after the feature is re-added. When no label is found, only
            // the feature geometry is restored.
            LabelGraphic label = _layer.LabelsLayer.FindGraphic(_feature.SpatialFeature.Key);
            if (label != null)
            {
                label.Geometry = Geometry.Clone(_undoLabelPosition);
            }
        }
    }

    public class EditException : Exception
    {
        public EditException()
        {
        }

        public EditException(string message)
            : base(message)
        {
        }

        public EditException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        protected EditException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
