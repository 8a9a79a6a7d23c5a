/*
 * Keeps an in-memory copy of one map layer's parts from a ProjectStorage and draws them. The
 * constructor subscribes to the storage's part and label events and then loads every part of the
 * layer's type. After that, the handlers add, modify or delete entries in four dictionaries keyed
 * by part key (geometry, label text, label position, on-screen flag) and raise DataChanged with
 * the envelope that needs redrawing. Draw walks the geometry map, passes each part that intersects
 * the map extent to the subclass's DrawPart, and records which parts were on screen;
 * GetPartsNearTap uses those flags for hit testing.
 */
#region

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;

#endregion

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
	public abstract class FeatureLayer : MapLayerEx
	{
		#region Public and Private Properties

		/// <summary>
		/// Layers whose labels are updated when a part's label is modified; may be null, in which
		/// case that step is skipped.
		/// </summary>
		public IList<AttachedGeometryLayer> AttachedGeometryLayers { get; set; }

		/// <summary>
		/// Key of the highlighted part, or null. Assigning a key that has no geometry entry clears
		/// the selection instead. Every effective change raises DataChanged with the union of the
		/// old and new parts' extents, e.g. moving the selection from a part at A to one at B
		/// redraws the envelope covering both; the event is raised even when neither part has
		/// geometry and the extent is null.
		/// </summary>
		public Key SelectedPart
		{
			get { return this._selectedPart; }
			set
			{
				// Reassigning the current key does nothing, so no redraw is requested.
				if(this._selectedPart == value)
				{
					return;
				}

				Envelope changedExtent = null;
				if(this._selectedPart != null && this._partsGeometryMap.ContainsKey(this._selectedPart) &&
				   this._partsGeometryMap[this._selectedPart] != null)
				{
					changedExtent = this._partsGeometryMap[this._selectedPart].Extent;
				}

				if(value != null)
				{
					if(!this._partsGeometryMap.ContainsKey(value))
					{
						this._selectedPart = null;
					}
					else
					{
						this._selectedPart = value;
						Envelope selectedPartExtent = null;
						if(this._partsGeometryMap[value] != null)
						{
							selectedPartExtent = this._partsGeometryMap[value].Extent;
						}
						if(changedExtent == null)
						{
							changedExtent = selectedPartExtent;
						}
						else if(selectedPartExtent != null)
						{
							changedExtent.Union(selectedPartExtent);
						}
					}
				}
				else
				{
					this._selectedPart = null;
				}

				OnDataChanged(new DataChangedEventArgs(changedExtent));
			}
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Returns this layer's parts that were on screen at the last Draw and lie near the tapped
		/// point. A polygon containing the point matches at once; any other geometry, or a polygon
		/// not containing the point, matches when its nearest vertex is within maxDistance. Parts
		/// never drawn are never returned. Each match is paired with this layer so results from
		/// several layers can be merged.
		/// </summary>
		public IList<KeyValuePair<Key, FeatureLayer>> GetPartsNearTap(Point point, double maxDistance)
		{
			var parts = new List<KeyValuePair<Key, FeatureLayer>>();
			// Iterates a copy of the on-screen map so that changes to it during the loop do not
			// break the enumeration.
			var partsOnScreenMap = new Dictionary<Key, bool>(this._partsOnScreenMap);
			foreach (KeyValuePair<Key, bool> entry in partsOnScreenMap)
			{
				if (entry.Value) 
				{
					Geometry geometry = this._partsGeometryMap[entry.Key];
					if (geometry != null)
					{
						if(geometry is Polygon)
						{
							var polygon = geometry as Polygon;
							if(polygon.Intersects(point))
							{
								parts.Add(new KeyValuePair<Key, FeatureLayer>(entry.Key, this));
								continue;
							}
						}
						
						var nearestVertex = new Coordinate();
						int partIndex = 0;
						int vertexIndex = 0;
						double distance = 0;
						geometry.GetNearestVertex(point, nearestVertex, ref partIndex, ref vertexIndex, ref distance);
						if (distance <= maxDistance)
						{
							parts.Add(new KeyValuePair<Key, FeatureLayer>(entry.Key, this));
						}
					}
				}
			}
			return parts;
		}

		#endregion

		#region Protected Methods

		/// <summary>
		/// Rejects a null storage or an empty layer name. Subscribing happens before the initial
		/// load; because AddPart skips keys it already holds, a part that is both loaded and
		/// announced by an Add event is stored once.
		/// </summary>
		protected FeatureLayer(LayerKey layerKey, GeometryType geometryType, ProjectStorage projectStorage)
			: base(LayerHelper.GetLayerId(layerKey), geometryType, layerKey)
		{
			if(projectStorage == null)
			{
				throw new ArgumentNullException("projectStorage");
			}

			if(string.IsNullOrEmpty(layerKey.LayerName))
			{
				throw new ArgumentNullException("The layer name cannot be null or empty.", "layerKey");
			}

			this._storage = projectStorage;

			Name = layerKey.LayerName;

			SubscribeToStorage();
			LoadLayer();
		}

		protected abstract void DrawPart(MapSurface mapSurface, Geometry geometry, bool selected, string label,
		                                 Coordinate labelPosition);

		#endregion

		#region Private Methods

		private static Coordinate GetLabelPosition(Point labelLocation)
		{
			return new Coordinate(labelLocation.Coordinate.X, labelLocation.Coordinate.Y);
		}

		/// <summary>
		/// Stores a new part with its geometry (null allowed) and an off-screen flag, and grows the
		/// layer extent for non-null geometry. An already-known key keeps its existing geometry,
		/// yet the returned extent is that of the passed geometry, or null when that geometry is
		/// null.
		/// </summary>
		private Envelope AddPart(Key partKey, Geometry geometry)
		{
			if(!this._partsGeometryMap.ContainsKey(partKey))
			{
				this._partsGeometryMap.Add(partKey, geometry);
				if(geometry != null)
				{
					AddToExtent(geometry);
				}
			}

			if(!this._partsOnScreenMap.ContainsKey(partKey))
			{
				this._partsOnScreenMap.Add(partKey, false);
			}

			if(geometry != null)
			{
				return geometry.Extent;
			}

			return null;
		}

		/// <summary>
		/// Removes a part from every map and returns its old geometry's extent for redraw, or null
		/// for an unknown key or a part without geometry. Clearing the selection first raises its
		/// own DataChanged for the selected part.
		/// </summary>
		private Envelope DeletePart(Key partKey)
		{
			Envelope changedExtent = null;
			if(this._partsGeometryMap.ContainsKey(partKey))
			{
				if(partKey == SelectedPart)
				{
					SelectedPart = null;
				}

				if(this._partsGeometryMap.ContainsKey(partKey))
				{
					Geometry geometry = this._partsGeometryMap[partKey];
					if(geometry != null)
					{
						// Called before the entry is removed, so the values passed still include
						// this geometry.
						RemoveFromExtent(geometry, this._partsGeometryMap.Values);
						changedExtent = geometry.Extent;
					}

					this._partsGeometryMap.Remove(partKey);
				}

				if(this._partsOnScreenMap.ContainsKey(partKey))
				{
					this._partsOnScreenMap.Remove(partKey);
				}

				if(this._partsLabelMap.ContainsKey(partKey))
				{
					this._partsLabelMap.Remove(partKey);
				}

				if(this._partsLabelPositions.ContainsKey(partKey))
				{
					this._partsLabelPositions.Remove(partKey);
				}
			}
			return changedExtent;
		}

		/// <summary>
		/// Returns null for any geometry, so a label without its own location gets no stored
		/// position.
		/// </summary>
		private Coordinate GetLabelPosition(Geometry geometry)
		{
			return null;
		}

		/// <summary>
		/// Ignores events for the empty key and for parts whose feature type belongs to another
		/// layer, then dispatches on the change type. DataChanged is raised only when the chosen
		/// operation returns a non-null extent.
		/// </summary>
		private void OnPartChanged(object sender, ProjectPartChangedEventArgs e)
		{
			if(e.Part.Key == Key.Empty)
			{
				return;
			}

			if (e.Part.FeatureType.LayerKey != LayerKey)
			{
				return;
			}

			Envelope changedExtent = null;
			switch(e.DataChangeType)
			{
				case DataChangeType.Add:
					changedExtent = AddPart(e.Part.Key, e.Part.Geometry);
					break;
				case DataChangeType.Modify:
					changedExtent = UpdatePart(e.Part.Key, e.Part.Geometry);
					break;
				case DataChangeType.Delete:
					changedExtent = DeletePart(e.Part.Key);
					break;
			}
			if(changedExtent != null)
			{
				OnDataChanged(new DataChangedEventArgs(changedExtent));
			}
		}

		/// <summary>
		/// Deletions are ignored, so label text and position stay until the part itself is deleted.
		/// Add records a label only for a key not yet known; Modify inserts or replaces both text
		/// and position and forwards the new text to each attached geometry layer. In both cases
		/// the part's extent is then redrawn if the part has geometry.
		/// </summary>
		private void OnPartLabelChanged(object sender, FeatureLabelChangedEventArgs e)
		{
			if(e.ChangeType == DataChangeType.Delete)
			{
				return;
			}

			FeatureLabel featureLabel = e.FeatureLabel;
			if(e.FeatureLabel == null)
			{
				return;
			}

			if(e.ChangeType == DataChangeType.Add)
			{
				if(!this._partsLabelMap.ContainsKey(featureLabel.FeatureKey))
				{
					this._partsLabelMap.Add(featureLabel.FeatureKey, featureLabel.Text);

					// Position comes from the label's own location, otherwise from the part
					// geometry via GetLabelPosition.
					Coordinate labelPosition = null;
					if(featureLabel.Location != null)
					{
						labelPosition = GetLabelPosition(featureLabel.Location);
					}
					else if(this._partsGeometryMap.ContainsKey(featureLabel.FeatureKey))
					{
						labelPosition = GetLabelPosition(this._partsGeometryMap[featureLabel.FeatureKey]);
					}

					this._partsLabelPositions.Add(featureLabel.FeatureKey, labelPosition);
				}
			}
			else if(e.ChangeType == DataChangeType.Modify)
			{
				if(!this._partsLabelMap.ContainsKey(featureLabel.FeatureKey))
				{
					this._partsLabelMap.Add(featureLabel.FeatureKey, featureLabel.Text);
				}
				else
				{
					this._partsLabelMap[featureLabel.FeatureKey] = featureLabel.Text;
				}

				Coordinate labelPosition = null;
				if(featureLabel.Location != null)
				{
					labelPosition = GetLabelPosition(featureLabel.Location);
				}
				else if(this._partsGeometryMap.ContainsKey(featureLabel.FeatureKey))
				{
					labelPosition = GetLabelPosition(this._partsGeometryMap[featureLabel.FeatureKey]);
				}

				if(!this._partsLabelPositions.ContainsKey(featureLabel.FeatureKey))
				{
					this._partsLabelPositions.Add(featureLabel.FeatureKey, labelPosition);
				}
				else
				{
					this._partsLabelPositions[featureLabel.FeatureKey] = labelPosition;
				}

				if (AttachedGeometryLayers != null)
				{
					foreach (AttachedGeometryLayer attachedGeometryLayer in AttachedGeometryLayers)
					{
						attachedGeometryLayer.UpdateLabel(featureLabel.FeatureKey, featureLabel.Text);
					}
				}
			}

			if (this._partsGeometryMap.ContainsKey(featureLabel.FeatureKey))
			{
				Geometry geometry = this._partsGeometryMap[featureLabel.FeatureKey];
				if (geometry != null)
				{
					Envelope changedExtent = geometry.Extent;
					OnDataChanged(new DataChangedEventArgs(changedExtent));
				}
			}
		}

		/// <summary>
		/// Only updates a known key; an unknown key is ignored and null is returned. The stored
		/// label position is cleared first, so Draw passes a null position until a label event sets
		/// it again. The returned extent covers old and new geometry, e.g. moving a point from A to
		/// B yields an envelope over both.
		/// </summary>
		private Envelope UpdatePart(Key partKey, Geometry geometry)
		{
			Envelope changedExtent = null;
			if(this._partsLabelPositions.ContainsKey(partKey))
			{
				this._partsLabelPositions[partKey] = null;
			}

			if(this._partsGeometryMap.ContainsKey(partKey))
			{
				Geometry oldGeometry = this._partsGeometryMap[partKey];
				if(oldGeometry != null)
				{
					RemoveFromExtent(oldGeometry, this._partsGeometryMap.Values);
					changedExtent = oldGeometry.Extent;
				}

				this._partsGeometryMap[partKey] = geometry;
				if(geometry != null)
				{
					AddToExtent(geometry);
					if(changedExtent == null)
					{
						changedExtent = geometry.Extent;
					}
					else
					{
						changedExtent.Union(geometry.Extent);
					}
				}
			}
			return changedExtent;
		}

		#endregion

		#region Protected Methods

		/// <summary>
		/// Disposes the base first, then detaches the storage event handlers so the storage no
		/// longer references this layer, and empties the maps.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);

			if(disposing)
			{
				UnsubscribeFromStorage();

				if(this._partsGeometryMap != null)
				{
					this._partsGeometryMap.Clear();
				}

				if(this._partsLabelMap != null)
				{
					this._partsLabelMap.Clear();
				}

				if(this._partsLabelPositions != null)
				{
					this._partsLabelPositions.Clear();
				}

				if(this._partsOnScreenMap != null)
				{
					this._partsOnScreenMap.Clear();
				}
			}
		}

		/// <summary>
		/// Draws nothing until LoadLayer has finished, or while the layer is frozen or disabled, or
		/// when there is no map, or once drawing is canceled; cancellation is also checked before
		/// each part. Parts with null geometry are never drawn and keep their on-screen flag.
		/// </summary>
		protected override void Draw(MapSurface mapSurface)
		{
			if(!Loaded || Frozen || DisableDraw)
			{
				return;
			}

			if(mapSurface == null || mapSurface.Map == null)
			{
				return;
			}

			if(mapSurface.DrawingCanceled)
			{
				return;
			}

			foreach(KeyValuePair<Key, Geometry> entry in this._partsGeometryMap)
			{
				if(mapSurface.DrawingCanceled)
				{
					return;
				}

				if(entry.Value != null)
				{
					if(entry.Value.Intersects(mapSurface.Map.Extent))
					{
						this._partsOnScreenMap[entry.Key] = true;

						var label = string.Empty;
						Coordinate labelPosition = null;

						if(this._partsLabelMap.ContainsKey(entry.Key))
						{
							label = this._partsLabelMap[entry.Key];
						}

						if(this._partsLabelPositions.ContainsKey(entry.Key))
						{
							labelPosition = this._partsLabelPositions[entry.Key];
						}

						bool selected = (SelectedPart != null && SelectedPart == entry.Key);

						DrawPart(mapSurface, entry.Value, selected, label, labelPosition);
					}
					else
					{
						this._partsOnScreenMap[entry.Key] = false;
					}
				}
			}
		}

		#endregion

		#region Instance Methods

		private readonly ProjectStorage _storage;

		/// <summary>
		/// Geometry per part key. Its key set defines which parts the layer holds; DeletePart
		/// removes entries from the other maps along with it.
		/// </summary>
		private readonly Dictionary<Key, Geometry> _partsGeometryMap = new Dictionary<Key, Geometry>();
		private readonly Dictionary<Key, string> _partsLabelMap = new Dictionary<Key, string>();
		private readonly Dictionary<Key, Coordinate> _partsLabelPositions = new Dictionary<Key, Coordinate>();
		/// <summary>
		/// True for parts that intersected the map extent at the last Draw; AddPart starts each at
		/// false.
		/// </summary>
		private readonly Dictionary<Key, bool> _partsOnScreenMap = new Dictionary<Key, bool>();

		private Key _selectedPart;

		/// <summary>
		/// Each call adds another handler pair, so every call should be matched by
		/// UnsubscribeFromStorage; Dispose makes that call.
		/// </summary>
		public void SubscribeToStorage()
		{
			this._storage.PartLabelChanged += OnPartLabelChanged;
			this._storage.PartChanged += OnPartChanged;
		}

		public void UnsubscribeFromStorage()
		{
			this._storage.PartLabelChanged -= OnPartLabelChanged;
			this._storage.PartChanged -= OnPartChanged;
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Adds every part of this layer's type from storage, with its stored label text and
		/// position (null when the label has no location). It then sets Loaded, which lets Draw
		/// run, and requests a redraw of the full extent if one exists. Label entries overwrite any
		/// earlier ones for the same key.
		/// </summary>
		public void LoadLayer()
		{
			IList<SpatialFeature> parts = this._storage.GetFeatureListByType(LayerKey);
			foreach(SpatialFeature part in parts)
			{
				AddPart(part.Key, part.Geometry);

				FeatureLabel partLabel = this._storage.GetFeatureLabel(part.Key);
				if(partLabel != null)
				{
					this._partsLabelMap[part.Key] = partLabel.Text;

					this._partsLabelPositions[part.Key] =
					                              partLabel.Location != null
					                              	? new Coordinate(partLabel.Location.Coordinate.X,
					                              	                 partLabel.Location.Coordinate.Y)
					                              	: null;
				}
			}

			Loaded = true;

			if(FullExtent != null)
			{
				OnDataChanged(new DataChangedEventArgs(FullExtent));
			}
		}

		#endregion
	}
}
