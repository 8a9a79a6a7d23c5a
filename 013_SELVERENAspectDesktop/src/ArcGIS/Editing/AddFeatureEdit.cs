/*
 * Adds a spatial feature to a layer as an undoable edit backed by project storage. The first
 * execution saves the feature, then its label and each attribute, to storage, records the
 * feature's key, adds the feature to the layer and finally removes it from storage. Later
 * executions only add the feature to the layer again. Undo removes it from the layer by the
 * recorded key, and committing adds the feature to storage or removes it, depending on whether the
 * edit was last executed or undone.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    public class AddFeatureEdit : Edit
    {
        #region Fields

        private readonly IList<FeatureAttribute> _attributes;
        private readonly SpatialFeatureLayer _layer;
        private readonly IProjectStorage _projectStorage;

        /// <summary>
        /// Starts as Key.Empty and doubles as a flag: while it is empty, ExecuteEdit takes the full
        /// save path, so the feature, its label and its attributes are written to storage only once
        /// per edit.
        /// </summary>
        private Key _featureKey;

        #endregion

        #region Properties

        public SpatialFeature Feature { get; private set; }

        public FeatureLabel Label { get; private set; }

        #endregion

        #region Constructor(s)

        public AddFeatureEdit(IProjectStorage projectStorage, SpatialFeatureLayer layer, SpatialFeature feature,
            FeatureLabel label, IList<FeatureAttribute> attributes)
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

            if (label == null)
            {
                throw new ArgumentNullException("label");
            }

            if (attributes == null)
            {
                throw new ArgumentNullException("attributes");
            }

            _projectStorage = projectStorage;
            _layer = layer;

            Feature = feature;
            Label = label;
            _attributes = attributes;
            _featureKey = Key.Empty;
        }

        #endregion

        #region Methods

        protected override void CommitExecuted()
        {
            _projectStorage.Add(Feature);
        }

        protected override void CommitUndone()
        {
            _projectStorage.Remove(Feature);
        }

        protected override void ExecuteEdit()
        {
            // Re-execution after an undo: the storage writes already happened, so only the layer
            // is repopulated.
            if (_featureKey != Key.Empty)
            {
                _layer.AddFeature(Feature);
            }
            else
            {
                Feature.Save(_projectStorage);
                // Read only after Save, and kept so that UndoEdit can remove the feature from the
                // layer by key.
                _featureKey = Feature.Key;

                Feature.SaveLabel(_projectStorage, Label);

                // An empty attribute list is allowed and simply saves no attributes.
                foreach (var attribute in _attributes)
                {
                    Feature.SaveAttribute(_projectStorage, attribute);
                }

                _layer.AddFeature(Feature);

                _projectStorage.Remove(Feature);
            }
        }

        protected override void UndoEdit()
        {
            // Removes by the key recorded on the first execution, not by the feature object.
            _layer.RemoveFeature(_featureKey);
        }

        #endregion
    }
}
