#region using

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;


using System.ComponentModel;

using ESRI.ArcGIS.Mobile.CoreApi;

using ESRI.ArcGIS.Mobile.Properties;
using System.Collections.ObjectModel;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Globalization;
using ESRI.ArcGIS.Mobile.FeatureCaching;

#endregion

namespace ESRI.ArcGIS.Mobile
{
	/// <summary>
	/// Represents the collection of MapLayer objects that belongs to a Map.
	/// </summary>
	public sealed class MapLayerCollection : Collection<MapLayer>
	{
		/// <summary>
		/// Cached union of every layer's full extent. It is cleared on list changes and layer data
		/// changes and rebuilt lazily by FullExtent.
		/// </summary>
		private Envelope _fullExtent;
        /// <summary>
        /// While true, InsertItem and SetItem skip the per-item extent notification so a range call
        /// raises it once at the end.
        /// </summary>
        private bool _bulkOperation;

		private MapLayerCollection() { }
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="map"></param>
		internal MapLayerCollection(IMap map)
            : this()
		{
			Map = map;
		}
        
		#region Private
        /// <summary>
        /// Hooks the layer's events and points it at this map. DetachLayer must undo exactly these
        /// steps so a removed layer stops raising notifications here.
        /// </summary>
        private void AttachLayer(MapLayer mapLayer)
        {
            if (mapLayer == null)
                return;
            
            mapLayer.PropertyChanged += OnMapLayerPropertyChanged;
            mapLayer.DataChanged += OnLayerDataChanged;
            mapLayer.Map = Map;
        }

        private void DetachLayer(MapLayer mapLayer)
        {
            if (mapLayer == null)
                return;
            
            mapLayer.PropertyChanged -= OnMapLayerPropertyChanged;
            mapLayer.DataChanged -= OnLayerDataChanged;
            mapLayer.Map = null;
        }

        /// <summary>
        /// Layer property changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapLayerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (Map == null)
                return;

            // Property changes can be raised from a non-UI thread, so the handler re-enters itself
            // on the map's control thread before touching map state.
            if (Map.InvokeRequired)
            {
                Map.Invoke((System.ComponentModel.PropertyChangedEventHandler)((sd, ed) => { OnMapLayerPropertyChanged(sd, ed); }), new object[] { sender, e });
                return;
            }

            MapLayer layer = sender as MapLayer;
            if (layer == null)
                return;
            else if (e.PropertyName == "SpatialReference")
                ((IIMap)Map).InitializeAndValidate(layer);
            else
                ((IIMap)Map).OnMapLayerVisibilityChanged();
        }

        /// <summary>
		/// Update layer list after the collection is changed.
		/// </summary>
        internal void OnListChanged(ListChangedEventArgs e)
        {
            if (Map == null)
                return;

        	// Drop the cached extent so the next FullExtent read recomputes it from the new layer
        	// list.
        	_fullExtent = null;
			((IIMap)Map).OnMapLayerListChanged(e);
        }
        
        /// <summary>
        /// The map that this collection belongs to.
        /// </summary>
        private IMap Map { get; set; }
		#endregion

		#region Public APIs
        /// <summary>
        /// Gets the full extent of all the layers in the collection.
        /// </summary>
        internal Envelope FullExtent
        {
			get
			{
				// An empty collection leaves the field null, so the getter returns null when there
				// are no layers.
				if (_fullExtent == null)
				{
					foreach (var layer in this)
					{
						if (_fullExtent == null)
							_fullExtent = layer.FullExtent;
						else
							_fullExtent.Union(layer.FullExtent);
					}
				}

				return _fullExtent;
			}
        }

        /// <summary>
        /// Gets the layer with the specific name.
        /// Returns null if no layer with the name is found.
        /// </summary>
        /// <param name="name">the layer's name.</param>
        /// <returns> the layer with the specified name. null if not found</returns>
        public MapLayer this[string name]
        {
            get
            {
                foreach (MapLayer layer in this)
                {
                    // Case-insensitive, culture-invariant match. When several layers share a name,
                    // the first in list order wins.
                    if (string.Compare(layer.Name, name, true, CultureInfo.InvariantCulture) == 0)
                        return layer;
                }

                return null;
            }
        }

        public void Add(MobileCache mobileCache)
        {
            // The cache is opened before the layer is built from it.
            if (!mobileCache.IsOpen)
                mobileCache.Open();

			MobileCacheMapLayer mapLayer = new MobileCacheMapLayer(mobileCache);
            base.Add(mapLayer);
        }

		#region Override

		/// <summary>
		/// Changes the map layer at the specified index
		/// </summary>
		/// <param name="index">The specified index</param>
		/// <param name="item">The new map layer.</param>
		protected override void SetItem(int index, MapLayer item)
		{
			// Validation happens before any native call so a rejected item leaves the native map
			// and this list unchanged.
			if (item == null)
				throw new ArgumentNullException("item");

			MapLayer currentItem = this[index];
			// Replacing a layer with itself is a no-op and must not detach it.
			if (currentItem == item)
				return;

			// A layer can belong to only one map at a time.
			if (item.Map != null)
				throw new InvalidOperationException(Resources.InvalidOperationException_MapLayerAlreadyAttached);

			((IIMap)Map).InitializeAndValidate(item);

			// The new layer is attached and swapped into the native map before the old one is
			// detached, keeping the native list and this list at the same index.
			AttachLayer(item);
			NativeMethods.Map_ReplaceMapLayer(((IIMap)Map).NativeMap, item.NativeHandle, index);
			DetachLayer(currentItem);

			base.SetItem(index, item);

			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, index));
			if (!_bulkOperation)
				((IIMap)Map).OnExtentChanged();
		}
		
		/// <summary>
        /// Adds the map layer to the specified index
        /// </summary>
        /// <param name="index">The specified index</param>
        /// <param name="item">The map layer that will be inserted.</param>
		protected override void InsertItem(int index, MapLayer item)
		{
			if (item == null)
				throw new ArgumentNullException("item");

			// Same single-owner rule as SetItem: the layer must be detached from any other map
			// first.
			if (item.Map != null)
				throw new InvalidOperationException(Resources.InvalidOperationException_MapLayerAlreadyAttached);

			((IIMap)Map).InitializeAndValidate(item);

			AttachLayer(item);
			// The native insert uses the same index as the managed insert so both lists keep
			// identical order.
			NativeMethods.Map_InsertMapLayer(((IIMap)Map).NativeMap, item.NativeHandle, index);

			base.InsertItem(index, item);

			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
            if (!_bulkOperation)
                ((IIMap)Map).OnExtentChanged();
		}
		
		/// <summary>
        /// Removes the MapLayer from the Layers at the specified index.
        /// </summary>
        /// <param name="index">The specified index of the map layer.</param>
		protected override void RemoveItem(int index)
		{
			// The layer is read by index before base.RemoveItem shifts the list, so detach still
			// sees the removed item.
			NativeMethods.Map_RemoveMapLayer(((IIMap)Map).NativeMap, index);
			DetachLayer(this[index]);

			base.RemoveItem(index);

			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
			// Removal does not raise an extent change. Instead the map is reset once the last
			// layer is gone.
			VerifyMapValidity();
		}

        /// <summary>
        /// Clears the map layers.
        /// </summary>
        protected override void ClearItems()
        {
            // Skip the native clear when the native map handle is already invalid, for example
            // during teardown. Managed layers are still detached.
            if (!((IIMap)Map).NativeMap.IsInvalid)
                NativeMethods.Map_ClearMapLayers(((IIMap)Map).NativeMap);

            foreach (var layer in this)
                DetachLayer(layer);

            base.ClearItems();

            OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
            VerifyMapValidity();
        }
        
		#endregion

        /// <summary>
        /// Reset the Map if there is no layer in the list.
        /// </summary>
		private void VerifyMapValidity()
        {
			// reset parent map if no more layer in the collection
            if (Count == 0)
				((IIMap)Map).Reset();
        }

        #region "Range operations"

        /// <summary>
        /// Inserts range of map layers to the specified index of the layers.
        /// </summary>
        /// <param name="index">The specified index.</param>
        /// <param name="layers">The layers to be inserted.</param>
        public void InsertRange(int index, ICollection<MapLayer> layers)
        {
            if (layers == null || layers.Count == 0)
                return;

            // Inserting the collection into itself would enumerate a list while it grows, so it is
            // rejected.
            if (layers == this)
                throw new InvalidOperationException(Resources.InvalidOperationException_MapLayerAlreadyAttached);

            SetBulkOperation();

            try
            {
                foreach (var layer in layers)
                {
                    // Each layer goes through InsertItem, and index is advanced so the range keeps its
                    // given order: inserting [A,B] at 2 puts A at 2 and B at 3.
                    base.Insert(index, layer);
                    index++;
                }
            }
            finally
            {
                // Drawing is re-enabled before the single extent notification for the whole range.
                ResetBulkOperation();
            }
            ((IIMap)Map).OnExtentChanged();
        }

        public void Insert(int index, MobileCache mobileCache)
		{
			if (!mobileCache.IsOpen)
				mobileCache.Open();

            IList<FeatureSource> fSources = mobileCache.FeatureSources;
            // A cache with no feature sources adds no layer, unlike Add(MobileCache), which always
            // adds one.
            if (fSources == null || fSources.Count == 0)
				return;

			MobileCacheMapLayer mapLayer = new MobileCacheMapLayer(mobileCache);
			Insert(index, mapLayer);
		}

        public void Remove(MobileCache mobileCache)
		{
			if (mobileCache == null)
				throw new ArgumentNullException("mobileCache");

			// Matches are collected first because removing while enumerating this collection would
			// invalidate the enumerator.
			List<MapLayer> layers = new List<MapLayer>();
			foreach (var l in this)
			{
				MobileCacheMapLayer layer = l as MobileCacheMapLayer;
				if (layer != null && layer.MobileCache == mobileCache)
					layers.Add(l);
			}

			RemoveRange(layers);
		}

		public void RemoveRange(ICollection<MapLayer> mapLayers)
		{
			if (mapLayers == null)
				return;

			SetBulkOperation();

			foreach (var l in mapLayers)
				Remove(l);

			ResetBulkOperation();
		}

		public void RemoveRange(int index, int count)
		{
			List<MapLayer> mapLayers = new List<MapLayer>();

			// Layers are copied before removal because each removal shifts later indices. For
			// index 1 and count 2, items 1 and 2 are captured.
			for (int i = index, rangeLimit = index + count; i < rangeLimit; i++)
				mapLayers.Add(this[i]);

			RemoveRange(mapLayers);
		}

        /// <summary>
        /// Get the index of the layer at a given index and name.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="fromIndex">Get the index of the first layer with the name from this index.</param>
        /// <returns>The zero-based index of the layer with the specified name, or -1 if there is no such layer.</returns>
        public int IndexOf(string name, int fromIndex)
		{
			// A fromIndex at or past Count returns -1 without reading any item.
			for (int i = fromIndex, n = Count; i < n; i++)
			{
				if (string.Compare(this[i].Name, name, true, CultureInfo.InvariantCulture) == 0)
					return i;
			}

			return -1;
		}

		/// <summary>
		/// Adds a map layer for each layer of a data source of the older cache model (a mobile
		/// cache or mobile service), in the data source's layer order.
		/// </summary>
		internal void Add(MobileServices.MobileCache mobileCache)
		{
			AddRange(mobileCache);
		}

		/// <summary>
		/// Adds a map layer for each layer of a data source of the older cache model.
		/// </summary>
		internal void AddRange(MobileServices.MobileCache mobileCache)
		{
			if (mobileCache == null)
				throw new ArgumentNullException("mobileCache");

			List<MapLayer> layers = new List<MapLayer>();
			foreach (Layer layer in mobileCache.Layers)
				layers.Add(layer.MakeMapLayer());
			AddRange(layers);
		}

		public void AddRange(ICollection<MapLayer> layers)
		{
			if (layers == null || layers.Count == 0)
				return;

            if (layers == this)
                throw new InvalidOperationException(Resources.InvalidOperationException_MapLayerAlreadyAttached);

            SetBulkOperation();
            try
            {
                foreach (var layer in layers)
                {
                    Add(layer);
                }
            }
            finally
            {
                ResetBulkOperation();
            }
			((IIMap)Map).OnExtentChanged();
		}

        private void ResetBulkOperation()
        {
            // Drawing is enabled before the flag clears, the reverse order of SetBulkOperation.
            Map.EnableDrawing();
            _bulkOperation = false;
        }

        private void SetBulkOperation()
        {
            _bulkOperation = true;
            Map.DisableDrawing();
        }
        #endregion

        private void OnLayerDataChanged(object sender, DataChangedEventArgs args)
        {
            if (Map == null)
                return;

			// Layer data edits can change extents, so the cached union is discarded.
			_fullExtent = null;
			((IIMap)Map).OnMapLayerDataChanged(sender as MapLayer, args);
        }
        #endregion
		
	}
}
