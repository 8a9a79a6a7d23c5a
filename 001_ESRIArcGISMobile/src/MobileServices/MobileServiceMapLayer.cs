using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// The map layer that draws a layer of a mobile service's cache: the native core draws the
    /// cached layer through a map layer made for it when the layer joins a map.
    /// </summary>
    [Obsolete]
    public class MobileServiceMapLayer : MapLayer, IDataSourceMapLayer
    {
        private readonly MobileServiceLayer _layer;

        public MobileServiceMapLayer(MobileServiceLayer layer)
        {
            if (layer == null)
            {
                throw new ArgumentNullException("layer");
            }
            _layer = layer;
            Name = layer.Name;
        }

        /// <summary>
        /// The cache layer this map layer draws.
        /// </summary>
        public MobileServiceLayer Layer
        {
            get { return _layer; }
        }

        Layer IDataSourceMapLayer.Layer
        {
            get { return _layer; }
        }

        public override SpatialReference SpatialReference
        {
            get { return _layer.DataSource == null ? null : _layer.DataSource.SpatialReference; }
        }

        public override Envelope FullExtent
        {
            get { return _layer.GetExtent(); }
        }

        protected override void OnMapChanging(IMap newMap)
        {
            NativeHandle.Close();
            if (newMap == null)
            {
                return;
            }
            NativeHandle = NativeMethods.MapLayer_Create(_layer.NativeHandle, ((IIMap)newMap).NativeMap);
        }
    }
}
