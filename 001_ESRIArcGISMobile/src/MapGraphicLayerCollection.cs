/*
 * Keeps an ordered list of graphic layers in step with a native map. Inserts, replaces, removes
 * and clears are mirrored through native calls. While a layer is in the list, it is attached to
 * the owning map and its events are forwarded. Layer property changes come back as ItemChanged at
 * the layer's current index. Layer data changes go to the map.
 */
using System;
using System.ComponentModel;
using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile
{
	/// <summary>
	/// Represents a collection of <see cref="MapGraphicLayer"/> objects.
	/// </summary>
	public sealed class MapGraphicLayerCollection : Collection<MapGraphicLayer>
	{
		/// <summary>
		/// Backing delegate for ListChanged; it is null while no handler is attached, which
		/// OnListChanged checks.
		/// </summary>
		ListChangedEventHandler listChanged;
		Map m_map;

		public event ListChangedEventHandler ListChanged
		{
			add { listChanged += value; }
			remove { listChanged -= value; }
		}

		internal MapGraphicLayerCollection(Map map)
		{
			m_map = map;
		}

		Map Map
		{
			get { return m_map; }
		}

		/// <summary>
		/// Gets the graphic layer with the specified name argument.
		/// </summary>
		public MapGraphicLayer this[string name]
		{
			get
			{
				// Linear, case-insensitive, culture-invariant search; the first match wins and
				// null means no match.
				foreach (MapGraphicLayer layer in this)
				{
					if (String.Compare(layer.LayerName, name, true,
						System.Globalization.CultureInfo.InvariantCulture) == 0)
					{
						return layer;
					}
				}
				return null;
			}
		}

		/// <summary>
		/// Returns the first layer in the collection whose type matches the specified 
		/// type argument. This value may return null if there are no MapGraphicLayers
		/// of the specified type.
		/// </summary>
		/// <param name="type">The type of <see cref="MapGraphicLayer"/> to return.</param>
		public MapGraphicLayer GetFirstLayerOfType(Type type)
		{
			foreach (MapGraphicLayer layer in this)
			{
				// Exact type match only, so a layer of a derived type is not returned.
				if (layer.GetType() == type)
				{
					return layer;
				}
			}
			return null;
		}

		/// <summary>
		/// ReleaseLayer undoes both subscriptions and clears Map, so a layer leaving the list stops
		/// raising events into it.
		/// </summary>
		private void AttachLayer(MapGraphicLayer layer)
		{
			if (layer == null)
				return;
			layer.PropertyChanged += LayerPropertyChanged;
			layer.DataChanged += LayerDataChanged;
			layer.Map = m_map;
		}

		private void ReleaseLayer(MapGraphicLayer layer)
		{
			if (layer == null)
				return;
			layer.PropertyChanged -= LayerPropertyChanged;
			layer.DataChanged -= LayerDataChanged;
			layer.Map = null;
		}

		void LayerDataChanged(object sender, DataChangedEventArgs e)
		{
			Map.OnMapGraphicLayerDataChanged(sender, e);
		}

		void LayerPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			MapGraphicLayer layer = sender as MapGraphicLayer;
			if (layer == null)
				return;
			// A layer no longer in the list (index -1) raises nothing.
			int i = IndexOf(layer);
			if (i < 0)
				return;
			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, i));
		}

		private void OnListChanged(ListChangedEventArgs e)
		{
			if (listChanged == null)
				return;
			listChanged(this, e);
		}

		/// <inheritdoc/>
		protected override void InsertItem(int index, MapGraphicLayer item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			AttachLayer(item);
			NativeMethods.Map_InsertGraphicLayer(((IIMap)Map).NativeMap.Handle, item.NativeHandle, index);
			base.InsertItem(index, item);
			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
		}

		/// <inheritdoc/>
		protected override void SetItem(int index, MapGraphicLayer item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			// Assigning the layer already at that index does nothing: no native replace and no
			// event.
			if (item == this[index])
				return;
			AttachLayer(item);
			NativeMethods.Map_ReplaceGraphicLayer(((IIMap)Map).NativeMap.Handle, item.NativeHandle, index);
			// The old layer must be read before base.SetItem overwrites the slot.
			ReleaseLayer(this[index]);
			base.SetItem(index, item);
			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, index));
		}

		/// <inheritdoc/>
		protected override void RemoveItem(int index)
		{
			NativeMethods.Map_RemoveGraphicLayer(((IIMap)Map).NativeMap.Handle, index);
			// Read before base.RemoveItem shifts later items down.
			ReleaseLayer(this[index]);
			base.RemoveItem(index);
			OnListChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
		}

		/// <inheritdoc/>
		protected override void ClearItems()
		{
			// The native clear is skipped once the native handle is zero, but managed layers are
			// still released and the list emptied.
			if (((IIMap)Map).NativeMap.Handle != IntPtr.Zero)
				NativeMethods.Map_ClearGraphicLayers(((IIMap)Map).NativeMap.Handle);
			foreach (MapGraphicLayer layer in this)
			{
				ReleaseLayer(layer);
			}
			base.ClearItems();
			// Reset uses index -1 because no single item applies.
			OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
		}
	}
}
