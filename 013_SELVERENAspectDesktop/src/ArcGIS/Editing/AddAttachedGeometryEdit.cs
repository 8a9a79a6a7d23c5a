using System;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    /// <summary>
    /// Adds an attached geometry (such as a valve's coverage area) to a feature in a way that can be
    /// undone; the reverse of <see cref="RemoveAttachedGeometryEdit"/>. Executing shows the graphic
    /// on its layer; Commit writes the geometry to the feature's attributes or takes it out again.
    /// </summary>
    public class AddAttachedGeometryEdit : Edit
    {
        #region Private Fields

        private readonly AttachedGeometryGraphic _graphic;
        private readonly string _labelPositionAttributeName;
        private readonly AttachedGeometryLayer _layer;
        private readonly IProjectStorage _storage;

        #endregion

        public AddAttachedGeometryEdit(IProjectStorage storage, AttachedGeometryLayer layer, AttachedGeometryGraphic graphic)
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
        }

        public Key FeatureKey
        {
            get { return _graphic.SpatialFeature.Key; }
        }

        #region ICommit Members

        protected override void CommitExecuted()
        {
            // A feature holds one geometry of each name, so an earlier one is replaced.
            var geometry = _graphic.Geometry.ToMobileSdk();
            var geometryAttribute = _storage.GetAttributeByName<GeometryAttribute>(FeatureKey, _graphic.GeometryName);
            if (geometryAttribute != null)
            {
                geometryAttribute.Value = geometry;
                _storage.Modify(geometryAttribute);
            }
            else
            {
                _storage.Add(_graphic.SpatialFeature, new GeometryAttribute(_graphic.GeometryName, geometry));
            }
        }

        protected override void CommitUndone()
        {
            var geometryAttribute = _storage.GetAttributeByName<GeometryAttribute>(FeatureKey, _graphic.GeometryName);
            if (geometryAttribute != null)
            {
                _storage.Remove(geometryAttribute);
            }

            // Showing the graphic stored its label position; it goes with the geometry.
            var labelPositionAttribute = _storage.GetAttributeByName<GeometryAttribute>(FeatureKey, _labelPositionAttributeName);
            if (labelPositionAttribute != null)
            {
                _storage.Remove(labelPositionAttribute);
            }
        }

        #endregion

        #region IEdit Members

        protected override void ExecuteEdit()
        {
            _layer.AddFeature(_graphic);
        }

        protected override void UndoEdit()
        {
            _layer.RemoveFeature(FeatureKey);
        }

        #endregion
    }
}
