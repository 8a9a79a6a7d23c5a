using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
	/// <summary>
	/// Base class for custom map layers. It tracks the union of its features' extents and keeps its
	/// own visibility state separately from the base MapLayer's. Freezing stops that state from
	/// being pushed to the base layer.
	/// </summary>
	public abstract class MapLayerEx : MapLayer, IDisposable
	{
		private Envelope _extent;
		private bool _frozen;
		private bool _previousLabelVisibility;
		private bool _showLabels;
		private bool _visible;

		protected MapLayerEx(string layerId, GeometryType geometryType, LayerKey layerKey)
		{
			// Every layer built from this base is fixed to spatial reference code 102100. The
			// setter below is sealed so subclasses cannot replace it with a different public
			// override.
			SpatialReference = SpatialReference.Create(102100);
			LayerId = layerId;
			GeometryType = geometryType;
			LayerKey = layerKey;
			// Starts from the base layer's visibility so the two agree until one of them is
			// changed.
			_visible = base.Visible;
		}

		public override Envelope FullExtent
		{
			// Returns an empty envelope instead of null when no geometry has been added, so
			// callers never receive null.
			get { return _extent ?? new Envelope(); }
		}

		public sealed override SpatialReference SpatialReference
		{
			get { return base.SpatialReference; }
			protected set { base.SpatialReference = value; }
		}

		/// <summary>
		///   Просмотр/сокрытие слоя слоя
		/// </summary>
		public sealed override bool Visible
		{
			get { return _visible; }
			set
			{
				if (_visible == value)
					return;

				// When hiding, the label flag is saved and cleared while the layer is still
				// visible, because ShowLabels ignores changes once Visible is false. When showing,
				// _visible is set first so restoring the labels is accepted.
				if (value == false)
				{
					_previousLabelVisibility = ShowLabels;
					ShowLabels = false;
					_visible = value;
				}
				else
				{
					_visible = value;
					ShowLabels = _previousLabelVisibility;
				}

				// While the layer is Frozen, only the local flag changes. The base layer picks up
				// the value when the layer is unfrozen.
				if (!Frozen && base.Visible != _visible)
				{
					base.Visible = _visible;
				}
			}
		}
        
		/// <summary>
		///   Отключить отображение графических данных слоя
		/// </summary>
		public bool DisableDraw { get; set; }

		/// <summary>
		///   Заморозка слоя
		/// </summary>
		public bool Frozen
		{
			get { return _frozen; }
			set
			{
				if (_frozen == value)
					return;

				_frozen = value;
                
				// Unfreezing pushes any visibility change made while frozen. Freezing leaves the
				// base visibility as it was.
				if (!_frozen)
				{
					base.Visible = _visible;
				}
			}
		}

		/// <summary>
		///   Тип геометрии объектов слоя
		/// </summary>
		public GeometryType GeometryType { get; private set; }

		/// <summary>
		///   Идентификатор слоя
		/// </summary>
		public string LayerId { get; private set; }

		public LayerKey LayerKey { get; private set; }

		/// <summary>
		///   Загружен ли слой
		/// </summary>
		public bool Loaded { get; protected set; }

		/// <summary>
		///   Отображение подписей объектов слоя
		/// </summary>
		public bool ShowLabels
		{
			get { return _showLabels; }
			set
			{
				// Changes made while the layer is hidden are dropped. Visible restores the saved
				// label state when the layer is shown again.
				if (!Visible)
					return;

				if (_showLabels == value)
					return;

				_showLabels = value;

				// Незагруженные слои не могут быть отображены
				// Перезагружаем слой, для отображения/скрытия подписей
				if (_extent != null)
					OnDataChanged(new DataChangedEventArgs(_extent));
			}
		}

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion

		protected void AddToExtent(Geometry geometry)
		{
			if (geometry == null)
				return;

			if (_extent == null)
			{
				// Stores the geometry's own Extent object, which later Union calls then change in
				// place.
				_extent = geometry.Extent;
			}
			else
			{
				_extent.Union(geometry.Extent);
			}
		}

		protected void RemoveFromExtent(Geometry geometry, IEnumerable<Geometry> geometries)
		{
			if (geometry == null)
				return;

			if (_extent == null)
				return;
            
			// The extents of the layer's other geometries are unioned back into one envelope, as
			// the removed one can overlap theirs, and _extent becomes null if nothing is left.
			IEnumerable<Envelope> envelopes = geometries.Where(other => other != null && other != geometry).Select(other => other.Extent);

			_extent = null;
			foreach (Envelope envelope in envelopes)
			{
				if (_extent == null)
				{
					_extent = envelope;
				}
				else
				{
					_extent.Union(envelope);
				}
			}
		}
	}
}
