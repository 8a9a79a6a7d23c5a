/*
 * Removes one attached geometry and its label position from a feature, as an undoable edit in two
 * stages. The constructor stores cloned copies of the geometry and the label point, so undo can
 * restore them after the layer has dropped the graphic. ExecuteEdit and UndoEdit change only the
 * map layer. CommitExecuted and CommitUndone change only project storage, removing or re-adding
 * the geometry attribute and the label-position attribute.
 */
using System;
using ESRI.ArcGIS.Client.Geometry;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    public class RemoveAttachedGeometryEdit : Edit
    {
        #region Private Fields

        private readonly Geometry _geometry;
        private readonly AttachedGeometryGraphic _graphic;
        private readonly MapPoint _labelPosition;
        private readonly string _labelPositionAttributeName;
        private readonly AttachedGeometryLayer _layer;
        private readonly IProjectStorage _storage;

        #endregion

        public RemoveAttachedGeometryEdit(IProjectStorage storage, AttachedGeometryLayer layer, AttachedGeometryGraphic graphic)
        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }
            if (layer == null)
            {
                throw new ArgumentNullException("layer");
            }
            if (graphic == null)
            {
                throw new ArgumentNullException("graphic");
            }

            _storage = storage;
            _layer = layer;
            _graphic = graphic;

            _labelPositionAttributeName = ReservedAttributes.GetAttachedLabelPositionName(graphic.GeometryName);

            // Cloned so that later changes to graphic.Geometry do not alter the copy that undo and
            // CommitUndone rebuild from.
            _geometry = Geometry.Clone(graphic.Geometry);

            // The label graphic is found by the feature key. If there is none, _labelPosition
            // stays null, and CommitUndone then re-adds only the geometry attribute.
            var temp = layer.LabelsLayer.FindGraphic(graphic.SpatialFeature.Key);
            if (temp != null)
            {
                _labelPosition = Geometry.Clone(temp.Geometry) as MapPoint;
            }
        }

        public Key FeatureKey
        {
            get { return _graphic.SpatialFeature.Key; }
        }

        #region ICommit Members

        protected override void CommitExecuted()
        {
            // Each attribute is looked up by name and removed only if found, so a missing geometry
            // or label attribute is skipped without error.
            var geometryAttribute = _storage.GetAttributeByName<GeometryAttribute>(_graphic.SpatialFeature.Key, _graphic.GeometryName);
            if (geometryAttribute != null)
            {
                _storage.Remove(geometryAttribute);
            }

            var attachedLabelPositionAttribute = _storage.GetAttributeByName<GeometryAttribute>(_graphic.SpatialFeature.Key, _labelPositionAttributeName);
            if (attachedLabelPositionAttribute != null)
            {
                _storage.Remove(attachedLabelPositionAttribute);
            }
        }

        protected override void CommitUndone()
        {
            // Cheat on the generic storeage being as generic as we want it.
            var attribute = new GeometryAttribute(_graphic.GeometryName, _geometry.ToMobileSdk());
            // Recreates the geometry attribute from the stored clone, converted by ToMobileSdk,
            // and attaches it to the same spatial feature.
            _storage.Add(_graphic.SpatialFeature, attribute);

            // The label attribute is restored only when a label point was captured at
            // construction.
            if (_labelPosition != null)
            {
                var labelAttribute = new GeometryAttribute(_labelPositionAttributeName, _labelPosition.ToMobileSdk());
                _storage.Add(_graphic.SpatialFeature, labelAttribute);
            }
        }

        #endregion

        #region IEdit Members

        protected override void ExecuteEdit()
        {
            _layer.RemoveFeature(_graphic.SpatialFeature.Key);
        }

        protected override void UndoEdit()
        {
            // A fresh clone goes onto the graphic, so the stored copy stays unchanged across
            // repeated undo and redo.
            _graphic.Geometry = Geometry.Clone(_geometry);
            _layer.AddFeature(_graphic);
            // The label graphic is looked up only after AddFeature and, if present, its position
            // is reset to the captured point.
            var temp = _layer.LabelsLayer.FindGraphic(_graphic.SpatialFeature.Key);
            if (temp != null)
            {
                temp.Geometry = Geometry.Clone(_labelPosition);
            }
        }

        #endregion
    }
}
