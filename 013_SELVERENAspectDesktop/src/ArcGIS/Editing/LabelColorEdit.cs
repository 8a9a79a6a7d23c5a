/*
 * Changes the colour of one feature label as an undoable edit. The constructor records the new
 * colour as a hex string, the label's current colour for undo, the feature key and the feature
 * layer that owns the label. ExecuteEdit and UndoEdit repaint the matching label graphics on
 * screen through UpdateLabels. CommitExecuted and CommitUndone reload the label from project
 * storage by key, set the matching colour and write it back. The on-screen copies and the stored
 * copy are updated by separate overrides called through the Edit base type.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    public class LabelColorEdit : Edit
    {
        private readonly string _executeColor;
        private readonly IProjectStorage _storage;
        /// <summary>
        /// Read from the label before any change is made, so it holds the colour that undo
        /// restores.
        /// </summary>
        private readonly string _undoColor;
        private readonly Key _featureKey;
        /// <summary>
        /// Stays null when the label's grandparent layer is neither a SpatialFeatureLayer nor an
        /// AttachedGeometryLayer; UpdateLabels then repaints nothing.
        /// </summary>
        private readonly SpatialFeatureLayer _owningFeatureLayer;

        public LabelColorEdit(IProjectStorage storage, LabelGraphic labelGraphic, Color color)
        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }
            if (labelGraphic == null)
            {
                throw new ArgumentNullException("labelGraphic");
            }
            _storage = storage;
            _executeColor = color.ToHexColorString();
            _undoColor = labelGraphic.FeatureLabel.Color;
            _featureKey = labelGraphic.FeatureLabel.FeatureKey;
            // A label on an attached geometry layer is resolved to the feature layer that layer
            // belongs to, so the edit reaches the main layer and all its attached layers alike.
            _owningFeatureLayer = labelGraphic.ParentLayer.ParentLayer as SpatialFeatureLayer;
            if (_owningFeatureLayer == null)
            {
                var attached = labelGraphic.ParentLayer.ParentLayer as AttachedGeometryLayer;
                if (attached != null)
                {
                    _owningFeatureLayer = attached.FeatureLayer;
                }
            }
        }

        protected override void CommitExecuted()
        {
            // The label is read from storage rather than taken from the graphic, and only its
            // colour is changed before it is written back.
            FeatureLabel label = _storage.GetFeatureLabel(_featureKey);
            label.Color = _executeColor;
            _storage.Modify(label);
        }

        protected override void CommitUndone()
        {
            FeatureLabel label = _storage.GetFeatureLabel(_featureKey);
            label.Color = _undoColor;
            _storage.Modify(label);
        }

        /// <summary>
        /// Collects the label graphic for this feature key from the owning layer and from each of
        /// its attached geometry layers, skipping layers without one. A feature shown on the main
        /// layer and two attached layers gets three graphics repainted.
        /// </summary>
        private void UpdateLabels(string color)
        {
            var labels = new List<LabelGraphic>();
            if (_owningFeatureLayer != null)
            {
                var mainLayerLabelGraphic = _owningFeatureLayer.LabelsLayer.FindGraphic(_featureKey);
                if (mainLayerLabelGraphic != null)
                {
                    labels.Add(mainLayerLabelGraphic);
                }
                foreach (var attachedLayer in _owningFeatureLayer.AttachedGeometryLayers)
                {
                    var attachedLabGRaphic = attachedLayer.LabelsLayer.FindGraphic(_featureKey);
                    if (attachedLabGRaphic != null)
                    {
                        labels.Add(attachedLabGRaphic);
                    }
                }
            }
            foreach (LabelGraphic labelGraphic in labels)
            {
                // Both the brush shown on screen and the hex string held on the graphic's label
                // are set, so later reads of the label see the new colour.
                labelGraphic.Symbol.Foreground = ColorHelper.GetBrushFromHex(color);
                labelGraphic.FeatureLabel.Color = color;
            }
        }

        protected override void ExecuteEdit()
        {
            UpdateLabels(_executeColor);
        }

        protected override void UndoEdit()
        {
            UpdateLabels(_undoColor);
        }
    }
}
