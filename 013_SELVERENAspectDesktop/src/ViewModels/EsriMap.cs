/*
 * Adapts an ArcGIS Map to the IEsriMap interface by forwarding the extent, cursor, minimum
 * resolution, zoom and extent-change event to it. Layers pass through a wrapper in both
 * directions, and GetNativeMap returns the underlying map for code that needs it directly.
 */
using System.Windows.Input;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class EsriMap : IEsriMap
    {
        private readonly Map _map;

        public EsriMap(Map map)
        {
            _map = map;
        }

        public Envelope Extent
        {
            get { return _map.Extent; }
            set { _map.Extent = value; }
        }

        public Cursor Cursor
        {
            get { return _map.Cursor; }
            set { _map.Cursor = value; }
        }

        public event System.EventHandler<ESRI.ArcGIS.Client.ExtentEventArgs> ExtentChanged
        {
            add { _map.ExtentChanged += value; }
            remove { _map.ExtentChanged -= value; }
        }

        /// <summary>
        /// Each read builds a new wrapper around the live collection, so two reads give different
        /// objects over the same layers. Setting unwraps the collection and assigns it to the map.
        /// </summary>
        public ILayerCollection Layers
        {
            get
            {
                return new LayerCollectionWrapper(_map.Layers);
            }
            set
            {
                _map.Layers = value.GetLayerCollection();
            }
        }

        /// <summary>
        /// The raw collection is wrapped only to pass it through the Layers setter, which unwraps
        /// it again.
        /// </summary>
        public void SetLayerCollection(LayerCollection layerCollection)
        {
            Layers = new LayerCollectionWrapper(layerCollection);
        }

        public event MouseButtonEventHandler PreviewMouseDown;

        public void ZoomTo(Geometry geometry)
        {
            _map.ZoomTo(geometry);
        }

        public double MinimumResolution
        {
            get { return _map.MinimumResolution; }
            set { _map.MinimumResolution = value; }
        }

        public Map GetNativeMap()
        {
            return _map;
        }
    }
}
