using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
	/// Represents a collection of DataSource objects
    /// </summary>
	/// <remarks>This class is used by the rendering engine. Do not attempt to create an instance of it.</remarks>
    public class DataSourceCollection : Collection<DataSource>
    {
        private Map m_map;

        internal DataSourceCollection(Map map)
        {
            m_map = map;
        }

        private Map Map
        {
            get { return m_map; }
        }

        /// <summary>
        /// In the designer, sources are only stored: no events are hooked and no map layers are
        /// added or removed.
        /// </summary>
        private bool DesignMode
        {
            get { return Map.Site != null && Map.Site.DesignMode; }
        }

        #region private methods

        /// <summary>
        /// Events are hooked even when the source is closed, so its layers are added later when
        /// InternalOpened fires.
        /// </summary>
        private void AttachToDataSource(DataSource dataSource)
        {
            dataSource.InternalOpened += OnDataSourceOpened;
            dataSource.Closing += OnDataSourceClosing;
            dataSource.Disposed += OnDataSourceDisposed;

            AddDataSourceLayers(dataSource);
        }

        private void DetachFromDataSource(DataSource dataSource)
        {
            // Detaching does nothing for sources no longer in the list. The overrides therefore
            // call it before the base method removes the item.
            if (!Contains(dataSource))
                return;

            dataSource.InternalOpened -= OnDataSourceOpened;
            dataSource.Closing -= OnDataSourceClosing;
            dataSource.Disposed -= OnDataSourceDisposed;

            ((IIMap)Map).StopDrawing();
            RemoveDataSourceLayers(dataSource);
        }

        private void AddDataSourceLayers(DataSource dataSource)
        {
            if (!dataSource.IsOpen)
                return;

            // A MobileService is added as one map layer and a MobileCache as a range of layers.
            // Any other DataSource type adds nothing.
            MobileService mobileService = dataSource as MobileService;
            if (mobileService != null)
            {
                Map.MapLayers.Add(mobileService);
                return;
            }

            MobileCache mobileCache = dataSource as MobileCache;
            if (mobileCache != null)
                Map.MapLayers.AddRange(mobileCache);
        }

        private void RemoveDataSourceLayers(DataSource dataSource)
        {
            // Matches are collected first and removed after the loop, so MapLayers is not changed
            // while it is being enumerated.
            List<MapLayer> layersFound = new List<MapLayer>();

            foreach (MapLayer maplayer in Map.MapLayers)
            {
                IDataSourceMapLayer ids = maplayer as IDataSourceMapLayer;
                // Matching is by reference to the DataSource. Layers that do not implement
                // IDataSourceMapLayer are never removed here.
                if (ids != null && object.ReferenceEquals(ids.Layer.DataSource, dataSource))
                {
                    layersFound.Add(maplayer);
                }
            }

            Map.MapLayers.RemoveRange(layersFound);
        }
        #endregion

        #region event handlers
        private void OnDataSourceOpened(object sender, EventArgs e)
        {
            DataSource data = sender as DataSource;

            if (data == null)
                return;

            AddDataSourceLayers(data);
        }

        /// <summary>
        /// Closing removes the layers but keeps the subscriptions, so reopening the source adds its
        /// layers back.
        /// </summary>
        private void OnDataSourceClosing(object sender, EventArgs e)
        {
            DataSource data = sender as DataSource;

            if (data == null)
                return;

            RemoveDataSourceLayers(data);
        }

        private void OnDataSourceDisposed(object sender, EventArgs e)
        {
            DataSource data = sender as DataSource;

            if (data == null)
                return;

            // Remove goes through RemoveItem, which unhooks the events and removes the layers.
            Remove(data);
        }
        #endregion

        #region overriden collection methods

        /// <summary>
        /// Replaces the element at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the <see cref="T:ESRI.ArcGIS.Mobile.DataSource"/> to replace.</param>
        /// <param name="item">The new value for the element at the specified index. The value can be null
        /// for reference types.
        /// </param>
        /// <exception cref="T:System.ArgumentNullException"><i>item</i> is <B>null</B>.</exception>
        protected override void SetItem(int index, DataSource item)
        {
            if (item == null)
                throw new ArgumentNullException("item");

            // Replacing an item with itself returns early, with no detach and reattach.
            if (object.ReferenceEquals(item, this[index]))
                return;

            if (!DesignMode)
            {
                DetachFromDataSource(this[index]);
                AttachToDataSource(item);
            }

            base.SetItem(index, item);
        }

        /// <summary>
        /// Removes the element at the specified index of the 
        /// <see cref="T:ESRI.ArcGIS.Mobile.DataSourceCollection"></see>.
        /// </summary>
        /// <param name="index">The zero-based index of the element to remove.</param>
        protected override void RemoveItem(int index)
        {
            if (!DesignMode)
                DetachFromDataSource(this[index]);
            
            base.RemoveItem(index);
        }

        /// <summary>
        /// Inserts an element into the <see cref="T:ESRI.ArcGIS.Mobile.DataSourceCollection"></see>
        /// </summary>
        /// <param name="index">The zero-based index at which item should be inserted.</param>
        /// <param name="item">The <see cref="T:ESRI.ArcGIS.Mobile.DataSourceCollection"></see> to insert.</param>
        /// <exception cref="T:System.ArgumentNullException"><i>item</i> is <B>null </B>.</exception>
        protected override void InsertItem(int index, DataSource item)
        {
            if (item == null)
                throw new ArgumentNullException("item");

            // A source already in the collection is ignored without an error, so a DataSource
            // appears at most once.
            if (Contains(item))
                return;

            if (!DesignMode)
                AttachToDataSource(item);

            base.InsertItem(index, item);
        }

        /// <summary>
        /// Removes all elements from the
        /// <see cref="T:ESRI.ArcGIS.Mobile.DataSourceCollection"></see>
        /// </summary>
        protected override void ClearItems()
        {
            foreach (DataSource data in this)
            {
                // Each source is detached while it is still in the list, which
                // DetachFromDataSource requires.
                DetachFromDataSource(data);
            }

            base.ClearItems();
        }
        #endregion
    }
}
