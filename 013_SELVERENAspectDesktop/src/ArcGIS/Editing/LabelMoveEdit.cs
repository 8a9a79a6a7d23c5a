/*
 * Moves a feature's label between two positions captured when the edit is created, and writes the
 * move to storage. The new position is the graphic's point geometry at that moment, and the old
 * one is the label's stored location. ExecuteEdit and UndoEdit change only the in-memory graphic
 * and its label. CommitExecuted and CommitUndone save the matching position, on the label record
 * for a SpatialFeatureLayer parent or in a reserved geometry attribute for an
 * AttachedGeometryLayer parent. Each step finds the graphic again by feature key and does nothing
 * if it is gone.
 */
using System;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;

using Geometry = ESRI.ArcGIS.Client.Geometry;
using Mobile = ESRI.ArcGIS.Mobile.Geometries;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	public class LabelMoveEdit : Edit
	{
		private readonly MapPoint _executeLabelPosition;
		private readonly IProjectStorage _storage;
		private readonly LabelsLayer _layer;
		private readonly MapPoint _undoLabelPosition;
		private readonly Key _featureKey;


		/// <summary>
		/// A geometry that is not a MapPoint leaves the new position null, since it is read with
		/// as.
		/// </summary>
		public LabelMoveEdit(IProjectStorage storage, LabelsLayer layer, LabelGraphic labelGraphic)
		{
			if (storage == null)
			{
				throw new ArgumentNullException("storage");
			}

			if (layer == null)
			{
				throw new ArgumentNullException("layer");
			}

			_storage = storage;
			_layer = layer;
			
			_executeLabelPosition = labelGraphic.Geometry as MapPoint;
			_undoLabelPosition = labelGraphic.FeatureLabel.Location.ToArcGISRuntime();
			_featureKey = labelGraphic.SpatialFeature.Key;
		}



		protected override void CommitExecuted()
		{
			var graphic = FindGraphic();

			if (graphic == null)
			{
				return;
			}

			// Parent layers of any other type are not written to storage. For a
			// SpatialFeatureLayer, the label record is reread by feature key before its location
			// is set.
			var spatialFeatureLayer = _layer.ParentLayer as SpatialFeatureLayer;
			if (spatialFeatureLayer != null)
			{
				var label = _storage.GetFeatureLabel(graphic.FeatureLabel.FeatureKey);
				label.Location = _executeLabelPosition.ToMobileSdk();
				_storage.Modify(label);
				return;
			}

			var attachedGeometryLayer = _layer.ParentLayer as AttachedGeometryLayer;
			if (attachedGeometryLayer != null)
			{
				// The reserved attribute is named from the layer's geometry name; it is added to
				// the feature when absent and modified otherwise.
				string positionName = ReservedAttributes.GetAttachedLabelPositionName(attachedGeometryLayer.GeometryName);
				var labelPosition = _storage.GetAttributeByName<GeometryAttribute>(graphic.FeatureLabel.FeatureKey, positionName);
				Mobile.Point mobilePosition = _executeLabelPosition.ToMobileSdk();
				if (labelPosition == null)
				{
					labelPosition = new GeometryAttribute(positionName, mobilePosition);
					_storage.Add(graphic.SpatialFeature, labelPosition);
				}
				else
				{
					labelPosition.Value = mobilePosition;
					_storage.Modify(labelPosition);
				}
			}
		}



		/// <summary>
		/// Undo only overwrites an existing reserved label position attribute and never adds one, so a
		/// first-time attribute added on commit is left in place.
		/// </summary>
		protected override void CommitUndone()
		{
			var graphic = FindGraphic();

			if (graphic == null)
			{
				return;
			}

			if (_layer.ParentLayer is SpatialFeatureLayer)
			{
				var label = _storage.GetFeatureLabel(graphic.FeatureLabel.FeatureKey);
				label.Location = _undoLabelPosition.ToMobileSdk();
				_storage.Modify(label);
				return;
			}

			if (_layer.ParentLayer is AttachedGeometryLayer)
			{
				var labelPosition = _storage.GetAttributeByName<GeometryAttribute>(graphic.FeatureLabel.FeatureKey, ReservedAttributes.GetAttachedLabelPositionName(((AttachedGeometryLayer)_layer.ParentLayer).GeometryName));
				if (labelPosition != null)
				{
					labelPosition.Value = _undoLabelPosition.ToMobileSdk();
					_storage.Modify(labelPosition);
				}
			}
		}



		protected override void ExecuteEdit()
		{
			var graphic = FindGraphic();

			if (graphic == null)
			{
				return;
			}

			graphic.Geometry = _executeLabelPosition;
			graphic.FeatureLabel.Location = _executeLabelPosition.ToMobileSdk();
		}



		protected override void UndoEdit()
		{
			var graphic = FindGraphic();

			if (graphic == null)
			{
				return;
			}

			graphic.Geometry = _undoLabelPosition;
			graphic.FeatureLabel.Location = _undoLabelPosition.ToMobileSdk();
		}


		/// <summary>
		/// Returns null when the labels layer has no graphic for the key, and every caller then
		/// returns without change.
		/// </summary>
		private LabelGraphic FindGraphic()
		{
			return _layer.FindGraphic(_featureKey);
		}
	}
}
