/*
 * Records a geometry change to one map graphic, together with its label position, so that the
 * change can be applied, undone and saved to project storage. The constructor takes the "undo"
 * geometry from the model the layer type points to (a spatial feature, or an attached geometry)
 * and the "execute" geometry from what the graphic currently shows. Execute and undo write one of
 * those snapshots back to the graphic, the model object and the label graphic. The two commit
 * overrides write the chosen snapshot to storage through the same type-specific helpers. Every
 * snapshot is cloned whenever it is read or written, so later changes to a graphic never alter the
 * stored copies.
 */
using System;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using ESRI.ArcGIS.Client.Geometry;
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	public class GeometryEdit : Edit
	{
		/// <summary>
		/// Only one of this field and _spatialFeatureGraphic is set, matching _editType; the other
		/// stays null.
		/// </summary>
		private readonly AttachedGeometryGraphic _attachedGraphic;
		private readonly GeometryEditType _editType;
		/// <summary>
		/// Geometry the graphic displayed when the edit was built; _undoGeometry holds the value
		/// from the model before the change.
		/// </summary>
		private readonly Geometry _executeGeometry;
		private readonly MapPoint _executeLabelPosition;
		private readonly FeatureOwnedGraphic _graphic;
		private readonly string _labelPositionAttributeName;
		private readonly LabeledLayer _layer;
		private readonly SpatialFeatureGraphic _spatialFeatureGraphic;
		private readonly IProjectStorage _storage;
		private readonly Geometry _undoGeometry;
		private readonly MapPoint _undoLabelPosition;
		/// <summary>
		/// Both snapshots are captured here, so build the edit after the graphic already shows the
		/// new geometry but before its model object has been updated.
		/// </summary>
		public GeometryEdit(IProjectStorage storage, FeatureOwnedGraphic graphic, LabeledLayer layer)
		{
			if (storage == null)
			{
				throw new ArgumentNullException("storage");
			}
			if (graphic == null)
			{
				throw new ArgumentNullException("graphic");
			}
			if (layer == null)
			{
				throw new ArgumentNullException("layer");
			}
			// The layer decides the edit type, and the graphic must be the matching subtype,
			// otherwise an ArgumentException is thrown before any field is set.
			if (layer is SpatialFeatureLayer)
			{
				this._editType = GeometryEditType.SpatialFeature;
				this._spatialFeatureGraphic = (graphic as SpatialFeatureGraphic);
				if (this._spatialFeatureGraphic == null)
				{
					throw new ArgumentException("The graphic must be a spatial feature graphic to match the layer.");
				}
				// The spatial feature keeps its geometry in the model's format, so it is converted
				// and cloned to serve as the restore point.
				this._undoGeometry = Geometry.Clone(GeometryBridge.ToArcGISRuntime(graphic.SpatialFeature.Geometry));
			}
			else
			{
				if (!(layer is AttachedGeometryLayer))
				{
					throw new ArgumentException("The layer has to be a spatial features or attached geometry layer.");
				}
				this._editType = GeometryEditType.AttachedGeometry;
				this._attachedGraphic = (graphic as AttachedGeometryGraphic);
				if (this._attachedGraphic == null)
				{
					throw new ArgumentException("The graphic must be an attached graphic to match the layer.");
				}
				// The attribute name comes from the attached geometry's name, so each attached
				// geometry stores its label position under its own attribute.
				this._labelPositionAttributeName = ReservedAttributes.GetAttachedLabelPositionName(this._attachedGraphic.GeometryName);
				this._undoGeometry = Geometry.Clone(this._attachedGraphic.CurrentGeometry);
			}
			this._storage = storage;
			this._graphic = graphic;
			this._layer = layer;
			this._executeGeometry = Geometry.Clone(graphic.Geometry);
			// The label graphic can be missing, in which case no undo label position is recorded.
			LabelGraphic labelGraphic = layer.LabelsLayer.FindGraphic(graphic.SpatialFeature.Key);
			if (labelGraphic != null)
			{
				this._undoLabelPosition = (Geometry.Clone(labelGraphic.Geometry) as MapPoint);
			}
			// The label position for the new geometry is computed from that geometry rather than
			// read from the current label graphic.
			this._executeLabelPosition = LabelGraphic.GetLabelPosition(this._executeGeometry);
		}
		protected override void CommitExecuted()
		{
			Geometry geometry = Geometry.Clone(this._executeGeometry);
			MapPoint labelPosition = Geometry.Clone(this._executeLabelPosition) as MapPoint;
			// There is no default branch, so any edit type other than the two listed commits
			// nothing.
			switch (this._editType)
			{
			case GeometryEditType.SpatialFeature:
				this.CommitSpatial(geometry, labelPosition);
				break;
			case GeometryEditType.AttachedGeometry:
				this.CommitAttached(geometry, labelPosition);
				break;
			}
		}
		protected override void CommitUndone()
		{
			Geometry geometry = Geometry.Clone(this._undoGeometry);
			MapPoint labelPosition = Geometry.Clone(this._undoLabelPosition) as MapPoint;
			switch (this._editType)
			{
			case GeometryEditType.SpatialFeature:
				this.CommitSpatial(geometry, labelPosition);
				break;
			case GeometryEditType.AttachedGeometry:
				this.CommitAttached(geometry, labelPosition);
				break;
			}
		}
		protected override void ExecuteEdit()
		{
			// The same snapshot goes to three places in turn: the displayed graphic, then the
			// model object (converted for a spatial feature, or the attached graphic's current
			// geometry), then the label.
			this._graphic.Geometry = Geometry.Clone(this._executeGeometry);
			if (this._editType == GeometryEditType.SpatialFeature)
			{
				this._spatialFeatureGraphic.SpatialFeature.Geometry = GeometryBridge.ToMobileSdk(this._executeGeometry);
			}
			else
			{
				this._attachedGraphic.CurrentGeometry = Geometry.Clone(this._executeGeometry);
			}
			// The label is looked up again on every execute, and it is only moved if a label
			// graphic exists at that moment.
			LabelGraphic labelGraphic = this._layer.LabelsLayer.FindGraphic(this._graphic.SpatialFeature.Key);
			if (labelGraphic != null)
			{
				MapPoint mapPoint = Geometry.Clone(this._executeLabelPosition) as MapPoint;
				labelGraphic.Geometry = mapPoint;
				// The label is updated twice: its map geometry and its stored location, converted
				// to the model's format.
				labelGraphic.FeatureLabel.Location = GeometryBridge.ToMobileSdk(mapPoint);
			}
		}
		protected override void UndoEdit()
		{
			this._graphic.Geometry = Geometry.Clone(this._undoGeometry);
			if (this._editType == GeometryEditType.SpatialFeature)
			{
				this._spatialFeatureGraphic.SpatialFeature.Geometry = GeometryBridge.ToMobileSdk(this._undoGeometry);
			}
			else
			{
				this._attachedGraphic.CurrentGeometry = Geometry.Clone(this._undoGeometry);
			}
			LabelGraphic labelGraphic = this._layer.LabelsLayer.FindGraphic(this._graphic.SpatialFeature.Key);
			if (labelGraphic != null)
			{
				MapPoint mapPoint = Geometry.Clone(this._undoLabelPosition) as MapPoint;
				labelGraphic.Geometry = mapPoint;
				labelGraphic.FeatureLabel.Location = GeometryBridge.ToMobileSdk(mapPoint);
			}
		}
		private void CommitAttached(Geometry geometry, MapPoint labelPosition)
		{
			// The geometry attribute is created on first commit and modified on later commits,
			// keyed by the feature key and the geometry name.
			GeometryAttribute geometryAttribute = this._storage.GetAttributeByName<GeometryAttribute>(this._graphic.SpatialFeature.Key, this._attachedGraphic.GeometryName);
			if (geometryAttribute == null)
			{
				geometryAttribute = new GeometryAttribute(this._attachedGraphic.GeometryName, GeometryBridge.ToMobileSdk(geometry));
				this._storage.Add(this._graphic.SpatialFeature, geometryAttribute);
			}
			else
			{
				geometryAttribute.Value = GeometryBridge.ToMobileSdk(geometry);
				this._storage.Modify(geometryAttribute);
			}
			// The label position follows the same pattern under its own attribute name. The early
			// return skips the Modify branch once a new attribute has been added.
			GeometryAttribute labelPositionAttribute = this._storage.GetAttributeByName<GeometryAttribute>(this._graphic.SpatialFeature.Key, this._labelPositionAttributeName);
			if (labelPositionAttribute == null)
			{
				labelPositionAttribute = new GeometryAttribute(this._labelPositionAttributeName, GeometryBridge.ToMobileSdk(labelPosition));
				this._storage.Add(this._graphic.SpatialFeature, labelPositionAttribute);
				return;
			}
			labelPositionAttribute.Value = GeometryBridge.ToMobileSdk(labelPosition);
			this._storage.Modify(labelPositionAttribute);
		}
		private void CommitSpatial(Geometry geometry, MapPoint labelPosition)
		{
			// The feature and its label are read fresh from storage by key, not taken from the
			// graphic, and then both are changed and written back.
			SpatialFeature spatialFeature = this._storage.GetFeature(this._graphic.SpatialFeature.Key);
			FeatureLabel featureLabel = this._storage.GetFeatureLabel(spatialFeature.Key);
			spatialFeature.Geometry = GeometryBridge.ToMobileSdk(geometry);
			featureLabel.Location = GeometryBridge.ToMobileSdk(labelPosition);
			this._storage.Modify(spatialFeature);
			this._storage.Modify(featureLabel);
		}
	}
}
